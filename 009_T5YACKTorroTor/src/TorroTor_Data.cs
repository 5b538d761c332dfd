/*
 * Describes an air-to-water heat pump generator that only serves domestic hot water. It is
 * exported through MEF and serialized to XML under the root "T5_YACK_TorroTor". The air, water,
 * ECS and priority properties return constants, are excluded from XML, and their setters only
 * accept the current value. The pivot COP, pivot absorbed power, auxiliary share and its status
 * are read by TorroTor_Moteur.Initialise to build its interpolation matrices.
 */
using System;
using System.ComponentModel.Composition;
using System.Xml;
using System.Xml.Serialization;  // S003 - ajout attribut XmlRoot pour les sérialisations 

using RT2012.Extensions;
using CSTB_Data;

namespace T5_YACK_TorroTor
{
    [Export(typeof(RT2012.Extensions.IData_Source_Ballon_Base_Extension))] [XmlRoot("T5_YACK_TorroTor")]
    public class TorroTor_Data : RT2012.Extensions.IData_Generateur_Thermodynamique,
        RT2012.Extensions.ICOMETH_Data_Generateur, RT2012.Extensions.IData_Source_Ballon_Base_Extension,
        RT2012.Extensions.IData_Service_ECS
    {

        # region Propriétés RT2012

        // Propriétés COMETH
        
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Identificateur du fluide amont. Doit valoir Air(2)", Min = "2", Max = "2")]
        public RT_Id_Fl_Amont Id_Fl_Amont // S003
        {
            get { return RT_Id_Fl_Amont.Id_Fluide_Air; }
            // The setter compares against the getter's constant and throws on any other value, so
            // assigning can only confirm Air; the message reports that expected value.
            set { if (value != this.Id_Fl_Amont) { throw new Exception(string.Format("Id_Fl_Amont non valide dans {0}, voulu={1}", this.Name, this.Id_Fl_Amont)); } }
        }


        [XmlIgnore]
        [CSTB_Data_Property(Title = "Non pris en compte")]
        [CSTB_Data_Link(Title = "Identifiant de la source amont, Non pris en compte", Link = "projet/generation/source_amont")]
        public int Id_Source_Amont { get; set; } // Non utilisé

        [CSTB_Data_Property(Title = "Index")]
        public int Index { get; set; }

        [CSTB_Data_Property(Title = "Nom")]
        public string Name { get; set; }

        /// <summary>
        /// The engine divides each step's demand by Rdim and multiplies the results back, so 3
        /// units facing 9000 Wh each handle 3000 Wh.
        /// </summary>
        [CSTB_Data_Property(Title = "Nombre de générateurs identiques", Min = "1", Max = "+infini")]
        public int Rdim { get; set; }

        [XmlIgnore]
        [CSTB_Data_Property(Title = "Identificateur du fluide aval. Doit valoir Eau(1)", Min = "1", Max = "1")] /// S003 - supp tooltips
        public E_Id_Fluide Id_Fl_Aval
        {
            get // S008
            { 
                return E_Id_Fluide.Eau;
            }
            set { if (value != this.Id_Fl_Aval) { throw new Exception(string.Format("Id_Fl_Aval non valide dans {0}, voulu={1}", this.Name, this.Id_Fl_Aval)); } }
        }

        [XmlIgnore]
        [CSTB_Data_Property(Title = "Fonction du générateur. Doit valoir ECS (3)", Min = "3", Max = "3")] 
        public RT_Types_Fonctionnements_Generateur Id_Fou_Gen
        {
            get { return RT_Types_Fonctionnements_Generateur.ECS; }
            set { if (value != this.Id_Fou_Gen) { throw new Exception(string.Format("Id_Fou_Gen non valide dans {0}, voulu={1}", this.Name, this.Id_Fou_Gen)); } }
        }

        /// <summary>
        /// The setter discards its value, so the priority always reads 1.
        /// </summary>
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Indice de priorité du générateur en ECS")] // R 17 -> V7
        public int Idpriorite_Ecs { get { return 1; } set { } }

        #endregion


        #region Propriétés specifiques 
        

        /// <summary>
        /// The engine places this value in the centre cell [2,2] of its COP matrix, at 7 upstream
        /// and 15 downstream, and scales it by fixed factors in the other cells.
        /// </summary>
        [CSTB_Data_Property(Title = "COP pivot à +7/55°C", Min = "0", Max = "+infini")]
        public double ValCOP_Pivot { get; set; } // R 13ab -> V7


        /// <summary>
        /// This value is in kW; the engine multiplies by 1000 to work in W.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance absorbée pivot à +7/55°C", Min = "0", Max = "+infini")] 
        public double ValPabs_Pivot { get; set; }


        /// <summary>
        /// Defaut makes the engine use 0.02 and ignore Taux, Justifiee uses Taux × 1.1 (0.05
        /// becomes 0.055), and Certifiee uses Taux unchanged.
        /// </summary>
        [CSTB_Data_Property(Title = "Statut de la valeur de Taux", Min = "0", Max = "2")] 
        public E_Valeur_Certifiee_Justifiee_Defaut_Taux Statut_Taux { get; set; }


        [CSTB_Data_Property(Title = "Part de puissance des auxiliaires", Min = "0", Max = "1")]
        public double Taux { get; set; }

        
        /// <summary>
        /// XmlEnum writes the members as the digits "0", "1" and "2" instead of their names.
        /// </summary>
        public enum E_Valeur_Certifiee_Justifiee_Defaut_Taux
        {
            [CSTB_Data_Enum("Valeur certifiée")]
            [XmlEnum("0")]
            Certifiee = 0,

            [CSTB_Data_Enum("Valeur justifiée")]
            [XmlEnum("1")]
            Justifiee = 1,

            [CSTB_Data_Enum("Valeur par défaut")]
            [XmlEnum("2")]
            Defaut = 2,
        }
        #endregion

    }





}
