/*
 * Defines seven choices whose XML codes "0" to "6" follow declaration order, so each member's
 * integer value equals its code. Every member except the first also carries a French label.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Systeme_Thermodynamique_Double_Service
    {
        /// <summary>
        /// Sans_objet has only an XML name. Because its value is zero, it is also what an unset
        /// field holds.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        /// <summary>
        /// Changing these code strings would stop XmlSerializer from reading files written with the
        /// old codes. Renaming the members would not.
        /// </summary>
        [XmlEnum("1")]
        [CSTB_Data_Enum("Pac air exterieur / eau")]
        Pac_air_exterieur_eau,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Pac eau de nappe / eau")]
        Pac_eau_de_nappe_eau,

        [XmlEnum("3")]
        [CSTB_Data_Enum("Pac eau glycolee / eau")]
        Pac_eau_glycolee_eau,

        [XmlEnum("4")]
        [CSTB_Data_Enum("Pac sol / eau")]
        Pac_sol_eau,

        [XmlEnum("5")]
        [CSTB_Data_Enum("Pac air extrait / eau")]
        Pac_air_extrait_eau,

        [XmlEnum("6")]
        [CSTB_Data_Enum("Pac air ambiant / eau")]
        Pac_air_ambiant_eau,


    }
}
