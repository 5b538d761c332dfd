/*
 * Describes one hot-water heat-pump generator as a plug-in data component: it is exported under
 * the balloon-source extension contract and serialized to XML under its own root element. The
 * flow, generator-mode, upstream-source and maximum-temperature values are fixed by their getters,
 * marked XmlIgnore, and so never written to or read from XML. Every other property is a plain
 * public auto-property carrying CSTB_Data_Property metadata: a title, a default written as a
 * string, bounds and a unit. All state lives in these properties, and no call order is required.
 */
using System;
using RT2012.Extensions;
using RT2012.Extensions.Helper;
using System.Xml.Serialization;
using System.ComponentModel.Composition;
using CSTB_Data;
using RT2012.Extensions.Enums;

namespace T5_Elvilio_TELDATIA_CET
{
    /// <summary>
    /// Export registers this class with MEF under the interface contract, so any importer of
    /// IData_Source_Ballon_Base_Extension can receive an instance.
    /// </summary>
    [Export(typeof(IData_Source_Ballon_Base_Extension))]
    [XmlRoot("T5_Elvilio_TELDATIA_CET")]
    public class T5_Elvilio_TELDATIA_CET_Data : IData_Source_Ballon_Base_Extension
    {
// **** RT_Data_Generateur

		private E_Id_Fluide _Id_Fl_Aval;
		[XmlIgnore]
		public E_Id_Fluide Id_Fl_Aval {
			// Returns AIR on every read, whatever value was passed to the private setter.
			get { return E_Id_Fluide.AIR ; }
			private set { _Id_Fl_Aval  = value; }
		}

		private RT_Types_Fonctionnements_Generateur _Id_Fou_Gen;
		[XmlIgnore]
		public RT_Types_Fonctionnements_Generateur Id_Fou_Gen {
			// Always reports the hot-water/deduction operating mode, so callers cannot switch this
			// generator to another mode through this property.
			get { return RT_Types_Fonctionnements_Generateur.ECS_OR_HP_DEDUCTION ; }
			private set { _Id_Fou_Gen  = value; }
		}

		private double _Theta_max_av_IGen;
		[XmlIgnore]
		public double Theta_max_av_IGen {
			// The downstream temperature limit is fixed at 100.0 °C here, separate from the
			// configurable Theta_Max_Av_Ecs below.
			get { return 100.0 ; }
			private set { _Theta_max_av_IGen  = value; }
		}

// **** RT_Data_Source_Ballon_Base
		private RT_Id_Fl_Amont _Id_Fl_Amont;
		[XmlIgnore]
		public RT_Id_Fl_Amont Id_Fl_Amont {
			// Constant upstream fluid; because of XmlIgnore it is neither read from nor written to
			// XML.
			get { return RT_Id_Fl_Amont.EAU_GLYCOLEE_LIGNE_EAU_OU_HP_REC ; }
			private set { _Id_Fl_Amont  = value; }
		}

		private int _Id_Source_Amont;
		[XmlIgnore]
		public int Id_Source_Amont {
			// Always reports source index 0.
			get { return 0 ; }
			private set { _Id_Source_Amont  = value; }
		}

        ~T5_Elvilio_TELDATIA_CET_Data()
        {
        }

		#region IData_Extension Generées==> NE PAS EFFACER

        /// <summary>
        /// Index and Name have no XmlIgnore, so the XML serializer writes and reads them along with
        /// the other public auto-properties.
        /// </summary>
        [CSTB_Data_Property(Title="Identifiant unique d'un composant")]
        public int Index { get; set; }

        [CSTB_Data_Property(Title="Nom du composant")]
        public string Name { get; set; }
		#endregion //IData_Extension


// ***** RT_Data_Generateur

        [CSTB_Data_Property(Title="Nombre de générateurs identiques")]
        public int Rdim { get; set; }

        [CSTB_Data_Property(Title = "Indice de priorité du générateur en chauffage")]
        public int Idpriorite_Ch { get; set; }

        [CSTB_Data_Property(Title = "Indice de priorité du générateur en ECS")]
        public int Idpriorite_Ecs { get; set; } 

        /// <summary>
        /// The Min and Max bounds are strings in the attribute and describe the allowed enum codes
        /// 1 to 3; the property itself is not limited by them.
        /// </summary>
        [CSTB_Data_Property(Title = "Mode de régulation de la température du réseau du groupe", Min = "1", Max = "3", Unit="-")]
        public RT_Gest_2nd_Ch Gest_2nd_Ch { get; set; }

        /// <summary>
        /// "+infini" as Max is a display string and means no upper bound.
        /// </summary>
        [CSTB_Data_Property(Title = "Température de départ de dimensionnement du réseau du groupe", Min = "0", Max = "+infini", Unit = "°C")]
        public double Theta_Dep_Dim_Ch { get; set; }

        [CSTB_Data_Property(Title = "Différence nominale de température dans le réseau de distribution du groupe entre le départ et le retour, liée au dimensionnement chauffage", Min = "0", Max = "+infini", Unit = "°C")]
        public double Delta_Theta_Em_Dim_Ch { get; set; }

        [CSTB_Data_Property(Title = "Statut de la valeur pivot en Ecs, 1: valeur certifiée, 2: valeur justifiée, 3: valeur déclarée, 4: valeur par défaut", Value = "1", Min = "1", Max = "4")]
        public E_Valeur_Certifiee_Justifiee_Declaree_Defaut Statut_Val_Pivot_Ecs { get; set; }

        [CSTB_Data_Property(Title="Valeur pivot de la performance (COP ou EER) en ECS", Value = "0", Min="0")]
        public double Val_Cop_Ecs { get; set; }

        [CSTB_Data_Property(Title = "Valeur pivot de la puissance absorbée des machines en ECS", Value = "0", Min = "0", Unit = "kW")]
        public double Val_Pabs_Ecs { get; set; }

        [CSTB_Data_Property(Title = "Type de fonctionnement du compresseur", Value = "1")]
        public E_Fonctionnement_Compresseur Fonctionnement_Compresseur { get; set; }

        [CSTB_Data_Property(Title = "Statut des valeurs utilisées pour paramétrer le fonctionnement continu", Value = "1")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Fonctionnement_Continu { get; set;  }

        /// <summary>
        /// Load ratio between 0 and 1; CCP_LRcontmin is the performance correction applied at
        /// exactly this ratio, so the two are set together.
        /// </summary>
        [CSTB_Data_Property(Title="Taux minimal de charge en fonctionnement continu", Value="0", Min="0", Max="1")]
        public double LRcontmin { get; set; }

        [CSTB_Data_Property(Title="Correction performance en fonction de la charge à LRcontmin", Value="0", Min="0", Max="2")]
        public double CCP_LRcontmin { get; set; }

        [CSTB_Data_Property(Title = "Statut du Taux", Value = "0")]
        public E_Valeur_Certifie_Justifiee_Defaut Statut_Taux { get; set; } 

        /// <summary>
        /// Fraction between 0 and 1; for example, 0.05 means auxiliaries draw 5 % of total electric
        /// power.
        /// </summary>
        [CSTB_Data_Property(Title = "Part de la puissance électrique des auxiliaires dans la puissance électrique totale", Value = "0", Min = "0", Max = "1")]
        public double Taux { get; set; }


        /// <summary>
        /// The group label is attached to this property and names the temperature-limit settings
        /// that follow.
        /// </summary>
        [CSTB_Data_Group("Températures limites de fonctionnement")]
        [CSTB_Data_Property(Title = "Arrêt de la machine dû aux limites des températures des sources en ecs", Value = "1")]
        public E_Lim_T Lim_Theta_Ecs { get; set; }

        [CSTB_Data_Property(Title = "Température maximale aval au delà de laquelle la machine ne peut plus fonctionner en Ecs", Value = "0", Min = "0", Unit="°C")]
        public double Theta_Max_Av_Ecs { get; set; }

        /// <summary>
        /// Unlike Theta_Max_Av_Ecs, this property declares no Min, so negative upstream
        /// temperatures are allowed by its metadata.
        /// </summary>
        [CSTB_Data_Property(Title = "Température minimale amont en-dessous de laquelle la machine ne peut plus fonctionner en Ecs", Value = "0", Unit="°C")]
        public double Theta_Min_Am_Ecs { get; set; }

    }
}
