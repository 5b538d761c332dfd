/*
 * Defines five choices coded "0" to "4" in XML. Each label lists as many temperatures as its code,
 * ascending in 5-degree steps.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Eau_De_Nappe_Eau_Ch
    {
        /// <summary>
        /// Zero value, so the default for a field left unset. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("8.5°C")]
        Huit_Point_Cinq_celsius,

        /// <summary>
        /// Each step prepends or appends one value. "2" adds 3.5°C below 8.5°C, and "4" reaches
        /// 18.5°C.
        /// </summary>
        [XmlEnum("2")]
        [CSTB_Data_Enum("3.5°C, 8.5°C")]
        Trois_Point_Cinq_Huit_Point_Cinq_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C")]
        Trois_Point_Cinq_Huit_Point_Cinq_Treize_Point_Cinq_celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C, 18.5°C")]
        Trois_Point_Cinq_Huit_Point_Cinq_Treize_Point_Cinq_Dixhuit_Point_Cinq_celsius,
    }
}
