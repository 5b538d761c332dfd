/*
 * Describes one mechanical ventilation unit as a parameter object that the host finds through the
 * MEF export and saves and reloads with XmlSerializer under the root element named on the class.
 * Each input is an auto-property whose CSTB_Data attributes give its display title, unit, default
 * value, bounds and group, but nothing in the class checks those bounds. Enum and double inputs
 * are written as they are. The two night-cooling parameter arrays are kept out of XML and carried
 * instead by string companion properties converted through Outils_Data. The interface members at
 * the end return fixed values and are never persisted.
 */
using System;
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;
using RT2012.Extensions;
using RT2012.Extensions.Ventilation_Mecanique;

namespace BRAROTO_UAT
{
    /// <summary>
    /// Exported through MEF as a ventilation extension, and saved under the XML root element
    /// BRAROTO_UAT.
    /// </summary>
    [XmlRoot("BRAROTO_UAT")]
    [Export(typeof(IData_Ventilation_Mecanique_Extension))]
    public class BRAROTO_UAT_Data : Data_Object_Base, IData_Ventilation_Mecanique_Extension, IData_Ventilation_Mecanique_DAV
    {
        /// <summary>
        /// Six fan power inputs in watts, for supply and extract at nominal occupied flow and at
        /// minimal flow when occupied and unoccupied. Value = "0" and Min = "0" are only metadata:
        /// the setters store any double, negatives included.
        /// </summary>
        [CSTB_Data_Group("Puissance du système de ventilation mécanique")]
        [CSTB_Data_Property(Title = "Puissance de ventilateurs en soufflage correspondant au debit nominal en occupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_souf_CH { get; set; }

        [CSTB_Data_Property(Title = "Puissance de ventilateurs en reprise correspondant au debit nominal en occupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rep_CH { get; set; }

        [CSTB_Data_Property(Title = "Puissance de ventilateurs en soufflage correspondant au debit minimal (zone neutre) en occupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_souf_ZN_occ { get; set; }

        [CSTB_Data_Property(Title = "Puissance de ventilateurs en soufflage correspondant au debit minimal (zone neutre) en inoccupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_souf_ZN_inocc { get; set; }

        [CSTB_Data_Property(Title = "Puissance de ventilateurs en reprise correspondant au debit minimal (zone neutre) en occupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rep_ZN_occ { get; set; }

        [CSTB_Data_Property(Title = "Puissance de ventilateurs en reprise correspondant au debit minimal (zone neutre) en inoccupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rep_ZN_inocc { get; set; }

        /// <summary>
        /// Declares the exchanger group; T_ext_bp_hiver further down carries the same group name.
        /// </summary>
        [CSTB_Data_Property(Title = "Type de l'échangeur.", Value = "0")]
        [CSTB_Data_Group("Caractéristiques de l'échangeur")]
        public RT_Type_Echangeur_Ventilation Type_Echangeur { get; set; }

        [CSTB_Data_Property(Title = "Certification de l'efficacité de l'échangeur.", Value = "0")]
        public RT_Certificat_Efficacite_Echangeur  Certificat_Efficacite_Echangeur { get; set; }

        /// <summary>
        /// Efficiency for the simple model, declared as a fraction from 0 to 1 (0.75, not 75); UA
        /// below is the input for the detailed representation instead.
        /// </summary>
        [CSTB_Data_Property(Title = "Efficacite de l'echangeur pour une représentation simple en mode ventilation seule", Value = "0", Min = "0", Max = "1")]
        public double Epsilon { get; set; }

        [CSTB_Data_Property(Title = "Coefficient d'échange global de l'échangeur pour une representation detaillee", Value = "0", Min = "0")]
        public double UA { get; set; }

        [CSTB_Data_Property(Title = "Type de l'échangeur détaillé", Value = "0")]
        public RT_Type_Echangeur_Detaille Type_Echangeur_Detaille { get; set; }

        [CSTB_Data_Property(Title = "Presence d'un by-pass", Value = "0")]
        public RT_Oui_Non Is_ByPass { get; set; }

        /// <summary>
        /// Its title limits it to wheel exchangers, yet it is stored whatever Type_Echangeur holds.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance de l'echangeur (échangeurs à roue)", Unit = "W", Value = "0", Min = "0")]
        public double Pelec_ech { get; set; }

        [CSTB_Data_Property(Title = "Sécurité antigel de l'échangeur", Value = "0")]
        public RT_Oui_Non Is_Antigel { get; set; }

        /// <summary>
        /// Its title ties this exhaust-side outlet limit to the antifreeze function, but it is
        /// stored whatever Is_Antigel holds.
        /// </summary>
        [CSTB_Data_Property(Title = "Température limite basse de sortie coté rejet de l’échangeur (fonction antigel)", Unit = "°C", Value = "0")]
        public double T_s_ech_rep_LIM { get; set; }

        [CSTB_Data_Property(Title = "Type de l'unité de toiture", Unit = "-", Value = "0")]
        public E_Type_UT_DF Id_Type_UT_DF { get; set; }

        [CSTB_Data_Property(Title = "Type de regulation du débit de l'unité de toiture", Unit = "-", Value = "0")]
        public E_Type_Regulation_Debit Id_Regulation_Debit { get; set; }

        [CSTB_Data_Property(Title = "Mode de fonctionnement en cycle économiseur", Unit = "-", Value = "0")]
        public E_Type_Regulation Type_regul_AN{ get; set; }

        /// <summary>
        /// Four bypass set points in °C, outdoor and indoor, for the heating season and outside it.
        /// </summary>
        [CSTB_Data_Property(Title = "Température extérieure de consigne au dessus de laquelle l’échangeur peut être by-passé en période de chauffage", Unit = "°C", Value = "0")]
        [CSTB_Data_Group("Caractéristiques de l'échangeur")]
        public double T_ext_bp_hiver { get; set; }

        [CSTB_Data_Property(Title = "Température intérieure de consigne au dessus de laquelle l’échangeur peut être by-passé en période de chauffage", Unit = "°C", Value = "0")]
        public double T_int_bp_hiver { get; set; }

        [CSTB_Data_Property(Title = "Température extérieure de consigne au dessus de laquelle l’échangeur peut être by-passé hors période de chauffage", Unit = "°C", Value = "0")]
        public double T_ext_bp_ete { get; set; }

        [CSTB_Data_Property(Title = "Température intérieure de consigne au dessus de laquelle l’échangeur peut être by-passé hors période de chauffage", Unit = "°C", Value = "0")]
        public double T_int_bp_ete { get; set; }

        /// <summary>
        /// Per their titles, T_ENC and T_ENF bound a band of outdoor temperature: below T_ENC and
        /// above T_ENF the fresh air rate is minimal.
        /// </summary>
        [CSTB_Data_Property(Title = "Température de l’air neuf en dessous de laquelle le taux d’air neuf est minimal", Unit = "°C", Value = "0")]
        public double T_ENC { get; set; }

        [CSTB_Data_Property(Title = "Température de l’air neuf au dessus de laquelle le taux d’air neuf est minimal", Unit = "°C", Value = "0")]
        public double T_ENF { get; set; }

        [CSTB_Data_Property(Title = "Température nominale d'air soufflé en chauffage", Unit = "°C", Value = "0")]
        public double T_sou_nom_chaud { get; set; }

        [CSTB_Data_Property(Title = "Température nominale d'air soufflé en refroidissement", Unit = "°C", Value = "0")]
        public double T_sou_nom_froid { get; set; }

        /// <summary>
        /// Holds only an integer identifier that the link attribute points at the buffer-space
        /// list, so only the number is saved in XML.
        /// </summary>
        [CSTB_Data_Group("Espace tampon")]
        [CSTB_Data_Link(Title = "Identifiant de l'espace tampon associé", Link="projet/batiment/espace_tampon")]
        public Int32 Id_Et { get; set; }

        [CSTB_Data_Property(Title = "Présence d'une fonction de rafraichissement nocturne associée au bouche-conduit (0 : Pas de rafnoc, 1 : rafnoc seulement en été, 2 : rafnoc toute l'année", Value = "0")]
        [CSTB_Data_Group("Rafraichissement nocturne")]
        public RT_Type_Rafnoc Is_Raf_noc { get; set;} //0 : Pas de rafnoc, 1 : rafnoc seulement en été, 2 : rafnoc toute l'année

        /// <summary>
        /// Integer view of Is_Raf_noc. It is left out of XML so the value is written once. The cast
        /// does not validate: setting 5 stores an undefined RT_Type_Rafnoc value rather than
        /// failing.
        /// </summary>
        [XmlIgnore]
        public Int32 Is_Rafnoc
        {
            get { return (Int32)Is_Raf_noc; }
            set { Is_Raf_noc = (RT_Type_Rafnoc)value; }
        }

        /// <summary>
        /// XML carrier for Param_Rafnoc_MiSaison, which is itself XmlIgnore. The getter turns the
        /// array into text on save, and the setter parses text back into the array on load. The two
        /// ComponentModel attributes keep it out of property grids and IntelliSense.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        [XmlElement("Param_Rafnoc_MiSaison")]
        public String Param_Rafnoc_MiSaison_DTO
        {
            get { return Outils_Data.ConvertDoubleArrayToString(Param_Rafnoc_MiSaison); }
            set { Param_Rafnoc_MiSaison = Outils_Data.ConvertStringToDoubleArray(value); }
        }
    
        /// <summary>
        /// RowsHeader lists six space-separated row names to match RowsNumber. With no initializer
        /// the array stays null until it is set or loaded, and its length is not checked here.
        /// </summary>
        [CSTB_Data_Property(Title = "Paramètre pour le rafraichissement nocturne en Mi Saison", Value = "0")]
        [CSTB_Data_Matrix(RowsNumber = 6, RowsHeader = "Hleg_deb_tafnoc Hleg_fin_rafnoc Theta_sd_dec_rafnoc Theta_sd_arr_rafnoc Delta_Theta_lim_rafnoc Theta_ext_rafnoc")]
        [XmlIgnore]
        public double[] Param_Rafnoc_MiSaison { get; set; }

        /// <summary>
        /// Same text round trip as the mid-season carrier, for the summer array.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        [XmlElement("Param_Rafnoc_Ete")]
        public String Param_Rafnoc_Ete_DTO
        {
            get { return Outils_Data.ConvertDoubleArrayToString(Param_Rafnoc_Ete); }
            set { Param_Rafnoc_Ete = Outils_Data.ConvertStringToDoubleArray(value); }
        }

        [CSTB_Data_Property(Title = "Paramètre pour le rafraichissement nocturne en été", Value = "0")]
        [CSTB_Data_Matrix(RowsNumber = 6, RowsHeader = "Hleg_deb_tafnoc Hleg_fin_rafnoc Theta_sd_dec_rafnoc Theta_sd_arr_rafnoc Delta_Theta_lim_rafnoc Theta_ext_rafnoc")]
        [XmlIgnore]
        public double[] Param_Rafnoc_Ete { get; set; }

        /// <summary>
        /// Night-cooling fan powers, kept apart from the occupied and minimal-flow fan powers of
        /// the first group.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique du ventilateur de reprise en rafraichissement nocturne", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rafnoc_rep { get; set; }

        [CSTB_Data_Property(Title = "Puissance électrique du ventilateur de soufflage en rafraichissement nocturne", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rafnoc_souf { get; set; }



        #region IData_Ventilation_Mecanique_Extension Members

        /// <summary>
        /// Each interface member is get-only and returns a constant, so XmlIgnore keeps it out of
        /// saved files.
        /// </summary>
        [XmlIgnore]
        public RT_Type_Ven_Meca Type_Ventilation_Mecanique
        {
            // Tells the host that this object is the BRAROTO_UAT ventilation type.
            get { return RT_Type_Ven_Meca.BRAROTO_UAT; }
        }
        /// <summary>
        /// Fixed at 1 for every instance; no input changes it.
        /// </summary>
        [XmlIgnore]
        public double T_aux_AN
        {
            get { return 1; }
        }

        /// <summary>
        /// Always 0; no setter or input feeds it.
        /// </summary>
        [XmlIgnore]
        public int Id_Puits_Climatique
        {
            get { return 0; }
        }

        #endregion
    }
}
