using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using System.ComponentModel.Composition;

using RT2012.Extensions;
using CSTB_Data;
using BRAROTO_VMCDF_2Fonctions;


namespace LorreNex
{
    /// <summary>
    /// Exported through MEF as the ventilation extension; the host discovers this class by that
    /// contract type and serializes it under the XML root LorreNex.
    /// </summary>
    [Export(typeof(IData_Ventilation_Mecanique_Extension))]
    [XmlRoot("LorreNex")]
    public class LorreNex_Data : Data_Object_Base, IData_Ventilation_Mecanique_Extension
    {
        #region Consigne
        /// <summary>
        /// Indicateur de fonctions du système.
        /// </summary>
        [CSTB_Data_Property(Title = "Indicateur de fonctions du système", Value = "1")]
        public E_Type_Fonct Id_fonction { get; set; }

        /// <summary>
        /// Type de mode chauffage boost.
        /// </summary>
        [CSTB_Data_Property(Title = "Type de mode chauffage boost", Value = "1")]
        public E_Type_Mode_Boost Id_mode_CH { get; set; }

        /// <summary>
        /// Type de mode refroidissement boost.
        /// </summary>
        [CSTB_Data_Property(Title = "Type de mode refroidissement boost", Value = "1")]
        public E_Type_Mode_Boost Id_mode_FR { get; set; }

        #region Puissance du système de ventilation mécanique

        /// <summary>
        /// Puissance électrique totale du ou des ventilateurs de soufflage en residentiel en base.
        /// </summary>
        [CSTB_Data_Group("Puissance du système de ventilation mécanique")]
        [CSTB_Data_Property(Title = "Puissance électrique totale du ou des ventilateurs de soufflage en residentiel en base", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_base_souf { get; set; }

        /// <summary>
        /// Puissance électrique totale du ou des ventilateurs de soufflage en residentiel en pointe.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique totale du ou des ventilateurs de soufflage en residentiel en pointe", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_pointe_souf { get; set; }

        /// <summary>
        /// Puissance électrique totale du ou des ventilateurs de reprise en residentiel en base.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique totale du ou des ventilateurs de reprise en residentiel en base", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_base_rep { get; set; }

        /// <summary>
        /// Puissance électrique totale du ou des ventilateurs de reprise en residentiel en pointe.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique totale du ou des ventilateurs de reprise en residentiel en pointe", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_pointe_rep { get; set; }

        /// <summary>
        /// Puissance électrique nominale des ventilateurs de soufflage en non résidentiel en occupation.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique nominale des ventilateurs de soufflage en non résidentiel en occupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_souf_occ { get; set; }

        /// <summary>
        /// Puissance électrique nominale des ventilateurs de soufflage en non résidentiel en inoccupation.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique nominale des ventilateurs de soufflage en non résidentiel en inoccupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_souf_inocc { get; set; }

        /// <summary>
        /// Puissance électrique nominale des ventilateurs de reprise en non résidentiel en occupation.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique nominale des ventilateurs de reprise en non résidentiel en occupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rep_occ { get; set; }

        /// <summary>
        /// Puissance électrique nominale des ventilateurs de reprise en non résidentiel en inoccupation.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique nominale des ventilateurs de reprise en non résidentiel en inoccupation", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rep_inocc { get; set; }

        /// <summary>
        /// Puissance du ventilateur en reprise en mode chauffage boost.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance du ventilateur en reprise en mode chauffage boost", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_modeCH_rep { get; set; }

        /// <summary>
        /// Puissance du ventilateur en soufflage en mode chauffage boost.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance du ventilateur en soufflage en mode chauffage boost", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_modeCH_souf { get; set; }

        /// <summary>
        /// Puissance du ventilateur en reprise en mode Refroidissement boost.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance du ventilateur en reprise en mode Refroidissement boost", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_modeFR_rep { get; set; }

        /// <summary>
        /// Puissance du ventilateur en soufflage en mode Refroidissement boost.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance du ventilateur en soufflage en mode Refroidissement boost", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_modeFR_souf { get; set; }

        #endregion

        #region Caractéristiques de l'échangeur

        /// <summary>
        /// Fixed to double flow and not serialized, so a loaded file can never change the exchanger
        /// type.
        /// </summary>
        [XmlIgnore]
        public RT_Type_Echangeur_Ventilation Type_Echangeur { get { return RT_Type_Echangeur_Ventilation.Double_Flux; } }

        /// <summary>
        /// Certficat de l'efficacité de l'échangeur en mode ventilation seule
        /// </summary>
        [CSTB_Data_Group("Caractéristiques de l'échangeur")]
        [CSTB_Data_Property(Title = "Certification de l'efficacité de l'échangeur en mode ventilation seule.", Value = "0")]
        public RT_Certificat_Efficacite_Echangeur Certificat_Efficacite_Echangeur { get; set; }

        /// <summary>
        /// Efficacité de l'échangeur (sur le débit minimal, à réguler).                   
        /// </summary>
        [CSTB_Data_Property(Title = "Efficacite de l'echangeur pour une représentation simple en mode ventilation seule", Value = "0", Min = "0", Max = "1")]
        public double Epsilon { get; set; }

        /// <summary>
        /// Certficat de l'efficacité de l'échangeur en mode chauffage
        /// </summary>
        [CSTB_Data_Property(Title = "Certification de l'efficacité de l'échangeur en mode chauffage.", Value = "0")]
        public E_Certificat_Efficacite_Echangeur Certificat_Efficacite_Echangeur_Ch { get; set; }

        /// <summary>
        /// Efficacité de l'échangeur (sur le débit minimal, à réguler) en mode mode chauffage boost.                   
        /// </summary>
        [CSTB_Data_Property(Title = "Efficacite de l'echangeur pour une représentation simple en mode chauffage boost", Value = "0", Min = "0", Max = "1")]
        public double Epsilon_CH_saisi { get; set; }

        /// <summary>
        /// Certficat de l'efficacité de l'échangeur en mode Refroidissement
        /// </summary>
        [CSTB_Data_Property(Title = "Certification de l'efficacité de l'échangeur en mode Refroidissement.", Value = "0")]
        public E_Certificat_Efficacite_Echangeur Certificat_Efficacite_Echangeur_Fr { get; set; }

        /// <summary>
        /// Efficacité de l'échangeur (sur le débit minimal, à réguler) en mode mode Refroidissement boost.                   
        /// </summary>
        [CSTB_Data_Property(Title = "Efficacite de l'echangeur pour une représentation simple en mode Refroidissement boost", Value = "0", Min = "0", Max = "1")]
        public double Epsilon_FR_saisi { get; set; }

        /// <summary>
        /// Always returns 0 and is not serialized; it pairs with Type_Echangeur_Detaille being
        /// Aucun, so no detailed exchanger model is described.
        /// </summary>
        [XmlIgnore]
        public double UA
        {
            get
            {
                return 0;
            }
        }

        [XmlIgnore]
        public RT_Type_Echangeur_Detaille Type_Echangeur_Detaille
        {
            get { return RT_Type_Echangeur_Detaille.Aucun; }
        }

        #endregion

        #region Caractéristiques du ByPass

        /// <summary>
        /// Présence d'un by-pass
        /// </summary>
        [CSTB_Data_Property(Title = "Presence d'un by-pass", Value = "0")]
        [CSTB_Data_Group("Caractéristiques du ByPass")]
        public RT_Oui_Non Is_ByPass { get; set; }

        /// <summary>
        /// Température extérieure de consigne au dessus de laquelle l’échangeur peut être by-passé en période de chauffage.
        /// </summary>
        [CSTB_Data_Property(Title = "Température extérieure de consigne au dessus de laquelle l’échangeur peut être by-passé en période de chauffage", Unit = "°C", Value = "0")]
        public double T_ext_bp_hiver { get; set; }

        /// <summary>
        /// Température intérieure de consigne au dessus de laquelle l’échangeur peut être by-passé en période de chauffage.
        /// </summary>
        [CSTB_Data_Property(Title = "Température intérieure de consigne au dessus de laquelle l’échangeur peut être by-passé en période de chauffage", Unit = "°C", Value = "0")]
        public double T_int_bp_hiver { get; set; }

        /// <summary>
        /// Température extérieure de consigne au dessus de laquelle l’échangeur peut être by-passé hors période de chauffage.
        /// </summary>
        [CSTB_Data_Property(Title = "Température extérieure de consigne au dessus de laquelle l’échangeur peut être by-passé hors période de chauffage", Unit = "°C", Value = "0")]
        public double T_ext_bp_ete { get; set; }

        /// <summary>
        /// Température intérieure de consigne au dessus de laquelle l’échangeur peut être by-passé hors période de chauffage
        /// </summary>
        [CSTB_Data_Property(Title = "Température intérieure de consigne au dessus de laquelle l’échangeur peut être by-passé hors période de chauffage", Unit = "°C", Value = "0")]
        public double T_int_bp_ete { get; set; }
        #endregion

        #region Espace tampon

        /// <summary>
        /// Identifiant de l'espace tampon associé
        /// </summary>
        [CSTB_Data_Group("Espace tampon")]
        [CSTB_Data_Link(Title = "Identifiant de l'espace tampon associé", Link = "projet/batiment/espace_tampon")]
        public int Id_Et { get; set; }

        #endregion

        #region Rafraichissement nocturne

        /// <summary>
        /// Présence d'une fonction de rafraichissement nocturne associée au bouche-conduit
        /// (0 : Pas de rafnoc, 1 : rafnoc seulement en été, 2 : rafnoc toute l'année
        /// </summary>
        [CSTB_Data_Group("Rafraichissement nocturne")]
        [CSTB_Data_Property(Title = "Présence d'une fonction de rafraichissement nocturne associée au bouche-conduit (0 : Pas de rafnoc, 1 : rafnoc seulement en été, 2 : rafnoc toute l'année", Value = "0")]
        public RT_Type_Rafnoc Is_Raf_noc { get; set; }

        /// <summary>
        /// Integer view of Is_Raf_noc for the interface; it is excluded from XML because the enum
        /// property already holds the value, and its setter throws, so callers must assign
        /// Is_Raf_noc.
        /// </summary>
        [XmlIgnore]
        public int Is_Rafnoc
        {
            get { return (int)Is_Raf_noc; }
            set
            {
                throw new System.NotSupportedException();
            }
        }

        [XmlElement("Param_Rafnoc_MiSaison")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never),
        System.ComponentModel.Browsable(false)]
        public string Param_Rafnoc_MiSaison_DTO
        {
            get
            {
                // Throws if Param_Rafnoc_MiSaison is null, since the converter reads Length with
                // no null check, so the array must be set before saving.
                return ConvertDoubleArrayToString(this.Param_Rafnoc_MiSaison);
            }

            set
            {
                // Rebuilds the array from the XML text; an element with only spaces gives an empty
                // array, not null.
                this.Param_Rafnoc_MiSaison = ConvertStringToDoubleArray(value);
            }
        }

        /// <summary>
        /// Matrice des parametres pour le rafnoc MiSaison
        /// </summary>
        [CSTB_Data_Matrix(RowsNumber = 6, RowsHeader = "Hleg_deb_tafnoc Hleg_fin_rafnoc Theta_sd_dec_rafnoc Theta_sd_arr_rafnoc Delta_Theta_lim_rafnoc Theta_ext_rafnoc")]
        [XmlIgnore]
        [CSTB_Data_Property(Title = "Paramètre pour le rafraichissement nocturne en Mi Saison", Value = "0")]
        public double[] Param_Rafnoc_MiSaison { get; set; }

        /// <summary>
        /// Serialized form of Param_Rafnoc_Ete, following the same space-separated text scheme as
        /// the mid-season parameters.
        /// </summary>
        [XmlElement("Param_Rafnoc_Ete")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never),
        System.ComponentModel.Browsable(false)]
        public string Param_Rafnoc_Ete_DTO
        {
            get
            {
                // As with the mid-season array, saving fails if Param_Rafnoc_Ete is null.
                return ConvertDoubleArrayToString(this.Param_Rafnoc_Ete);
            }

            set
            {
                this.Param_Rafnoc_Ete = ConvertStringToDoubleArray(value);
            }
        }

        /// <summary>
        /// Matrice des parametres pour le rafnoc Été
        /// </summary>
        [CSTB_Data_Matrix(RowsNumber = 6, RowsHeader = "Hleg_deb_tafnoc Hleg_fin_rafnoc Theta_sd_dec_rafnoc Theta_sd_arr_rafnoc Delta_Theta_lim_rafnoc Theta_ext_rafnoc")]
        [CSTB_Data_Property(Title = "Paramètre pour le rafraichissement nocturne en été", Value = "0")]
        [XmlIgnore]
        public double[] Param_Rafnoc_Ete { get; set; }

        /// <summary>
        /// Puissance électrique du ventilateur de reprise en rafraichissement nocturne.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique du ventilateur de reprise en rafraichissement nocturne", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rafnoc_rep { get; set; }

        /// <summary>
        /// Puissance électrique du ventilateur de soufflage en rafraichissement nocturne.
        /// </summary>
        [CSTB_Data_Property(Title = "Puissance électrique du ventilateur de soufflage en rafraichissement nocturne", Unit = "W", Value = "0", Min = "0")]
        public double Pvent_rafnoc_souf { get; set; }
        #endregion

        #region Caractéristiques du mode chauffage boost par surdebits d'air neuf

        /// <summary>
        /// Débit volumique repris en mode chauffage boost par surdebits d'air repris.
        /// </summary>
        [CSTB_Data_Property(Title = "Débit volumique repris en mode chauffage boost par surdebits d'air repris", Unit = "m3/h", Value = "0", Min = "0")]
        [CSTB_Data_Group("Caractéristiques du mode chauffage boost par surdebits d'air neuf")]
        public double Qrep_modeCH_dep_saisi { get; set; }

        /// <summary>
        /// Débit volumique soufflé en mode chauffage boost par surdebits d'air neuf.
        /// </summary>
        [CSTB_Data_Property(Title = "Débit volumique soufflé en mode chauffage boost par surdebits d'air neuf", Unit = "m3/h", Value = "0", Min = "0")]
        public double Qsouf_modeCH_dep_saisi { get; set; }

        #endregion

        #region Caractéristiques du mode chauffage boost par recyclage d'air interieur

        /// <summary>
        /// Débit volumique recyclé pour le chauffage boost par recyclage d'air interieur
        /// </summary>
        [CSTB_Data_Group("Caractéristiques du mode chauffage boost par recyclage d'air interieur")]
        [CSTB_Data_Property(Title = "Débit volumique recyclé pour le chauffage boost par recyclage d'air interieur", Unit = "m3/h", Value = "0", Min = "0")]
        public double Qrecycle_CH { get; set; }

        /// <summary>
        /// Débit volumique recyclé pour le chauffage boost coté extraction de la centrale
        /// </summary>
        [CSTB_Data_Property(Title = "Débit volumique recyclé pour le chauffage boost coté extraction de la centrale", Unit = "m3/h", Value = "0", Min = "0")]
        public double Qrecycle_CH_ext { get; set; }

        #endregion

        #region Caractéristiques du mode Refroidissement boost par surdebits d'air neuf

        /// <summary>
        /// Débit volumique repris en mode Refroidissement boost par surdebits d'air repris.
        /// </summary>
        [CSTB_Data_Property(Title = "Débit volumique repris en mode Refroidissement boost par surdebits d'air repris", Unit = "m3/h", Value = "0", Min = "0")]
        [CSTB_Data_Group("Caractéristiques du mode Refroidissement boost par surdebits d'air neuf")]
        public double Qrep_modeFR_dep_saisi { get; set; }

        /// <summary>
        /// Débit volumique soufflé en mode Refroidissement boost par surdebits d'air neuf.
        /// </summary>
        [CSTB_Data_Property(Title = "Débit volumique soufflé en mode Refroidissement boost par surdebits d'air neuf", Unit = "m3/h", Value = "0", Min = "0")]
        public double Qsouf_modeFR_dep_saisi { get; set; }

        #endregion

        #region Caractéristiques du mode Refroidissement boost par recyclage d'air interieur

        /// <summary>
        /// Débit volumique recyclé pour le Refroidissement boost par recyclage d'air interieur.
        /// </summary>
        [CSTB_Data_Group("Caractéristiques du mode Refroidissement boost par recyclage d'air interieur")]
        [CSTB_Data_Property(Title = "Débit volumique recyclé pour le Refroidissement boost par recyclage d'air interieur", Unit = "m3/h", Value = "0", Min = "0")]
        public double Qrecycle_FR { get; set; }

        /// <summary>
        /// Débit volumique recyclé pour le Refroidissement boost coté extraction de la centrale.
        /// </summary>
        [CSTB_Data_Property(Title = "Débit volumique recyclé pour le Refroidissement boost coté extraction de la centrale", Unit = "m3/h", Value = "0", Min = "0")]
        public double Qrecycle_FR_ext { get; set; }

        /// <summary>
        /// Résistance thermique de la partie des réseaux de recyclage d'air intérieur située hors volume chauffé.
        /// </summary>
        [CSTB_Data_Property(Title = "Résistance thermique de la partie des réseaux de recyclage d'air intérieur située hors volume chauffé", Unit = "m2.K/W", Value = "0", Min = "0")]
        [CSTB_Data_Group("Caractéristiques du mode chauffage boost par recyclage d'air interieur")]
        public double Rrecyclage { get; set; }

        /// <summary>
        /// Ratio de surface des conduits de recyclage en volume chauffé.
        /// </summary>
        [CSTB_Data_Property(Title = "Ratio de surface des conduits de recyclage en volume chauffé", Unit = "-", Value = "0", Min = "0")]
        public double Rat_vc_recyclage { get; set; }

        /// <summary>
        /// Classe d'étanchéité du conduit de recyclage d'air intérieur.
        /// </summary>
        [CSTB_Data_Property(Title = "Classe d'étanchéité du conduit de recyclage d'air intérieur", Value = "0")]
        public E_Classe_Etancheite Classe_Etancheite_Recyclage { get; set; }

        #endregion
        #endregion


        #region IRT_Data_Ventil_Meca_Partie_I
        /// <summary>
        /// Fixed ventilation type that is not serialized, so it always reports SF_HY whatever the
        /// file contains.
        /// </summary>
        [XmlIgnore]
        public RT_Type_Ven_Meca Type_Ventilation_Mecanique { get { return RT_Type_Ven_Meca.SF_HY; } }
        #endregion

        #region IData_Ventilation_Mecanique_Extension

        /// <summary>
        /// Constant values required by the extension interface: the fresh-air rate factor is always
        /// 1 and the climatic well id is always 0, and neither is saved.
        /// </summary>
        [XmlIgnore]
        public double T_aux_AN { get { return 1; } }
        [XmlIgnore]
        public int Id_Puits_Climatique { get { return 0; } }

        #endregion

        #region Méthodes protégées

        /// <summary>
        /// Joins the values with single spaces using the invariant culture, so decimals always use
        /// a dot whatever the machine locale. For example, {0.5, 12, 3} gives "0.5 12 3".
        /// </summary>
        protected string ConvertDoubleArrayToString(double[] anArray)
        {
            StringBuilder thestr = new StringBuilder();

            for (int i = 0; i < anArray.Length; i++)
            {
                // Each value is followed by a space, so the last one leaves a trailing space.
                thestr.Append(anArray[i].ToString(System.Globalization.CultureInfo.InvariantCulture) + " ");
            }

            // Removes that final trailing space; an empty array skips this step and gives an empty
            // string.
            if (thestr.Length > 0)
                thestr = thestr.Remove(thestr.Length - 1, 1);

            return thestr.ToString();
        }

        /// <summary>
        /// Inverse of ConvertDoubleArrayToString. It splits on spaces and drops empty entries, so
        /// repeated spaces are tolerated. A null input throws, and text that is not a number makes
        /// Double.Parse throw.
        /// </summary>
        protected double[] ConvertStringToDoubleArray(string anArray)
        {
            string[] array = anArray.Split(new char[]{' '}, System.StringSplitOptions.RemoveEmptyEntries);
            double[] thedoublearray = new double[array.Length];
            int j = 0;

            foreach (string mystr in array)
            {
                // Replaces commas with dots before parsing with the invariant culture, so both
                // "1,5" and "1.5" read as 1.5. A comma used as a thousands separator would become
                // a second decimal point and fail to parse.
                thedoublearray[j] = Double.Parse(mystr.Trim().Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture);
                j++;
            }

            return thedoublearray;
        }
        #endregion
    }
}
