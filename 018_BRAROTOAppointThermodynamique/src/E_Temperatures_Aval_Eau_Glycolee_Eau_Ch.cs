/*
 * Defines six choices serialized as "0" to "5". It has the same labels as
 * E_Temperatures_Aval_Eau_De_Nappe_Eau_Ch, and code n lists n temperatures.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Aval_Eau_Glycolee_Eau_Ch
    {
        /// <summary>
        /// Zero value and default for an unset field. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("32.5°C")]
        TrentDeux_Point_Cinq_celsius,

        /// <summary>
        /// Code "2" joins its two values with "et" instead of a comma.
        /// </summary>
        [XmlEnum("2")]
        [CSTB_Data_Enum("32.5°C et 42.5°C")]
        TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("32.5°C, 42.5°C, 51°C")]
        TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_Cinquante_Un_celsius,

        /// <summary>
        /// Code "4" prepends 23.5°C to the three values of code "3".
        /// </summary>
        [XmlEnum("4")]
        [CSTB_Data_Enum("23.5°C, 32.5°C, 42.5°C, 51°C")]
        VingtTrois_Point_Cinq_TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_Cinquante_Un_celsius,

        /// <summary>
        /// Code "5" adds 60°C, for five values.
        /// </summary>
        [XmlEnum("5")]
        [CSTB_Data_Enum("23.5°C, 32.5°C, 42.5°C, 51°C, 60°C")]
        VingtTrois_Point_Cinq_TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_Cinquante_Un_Soixante_celsius
    }
}
