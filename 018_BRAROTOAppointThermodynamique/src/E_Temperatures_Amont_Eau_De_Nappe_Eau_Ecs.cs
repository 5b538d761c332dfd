/*
 * Defines five choices coded "0" to "4". Each labelled member lists its code's number of
 * temperatures, rising by 5 degrees from 3.5°C.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Eau_De_Nappe_Eau_Ecs
    {
        /// <summary>
        /// Zero value, hence the default of an unset field. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("3.5°C")]
        Huit_Point_Cinq_Celsius,

        /// <summary>
        /// Code "2" lists 3.5 and 8.5 °C. The member names are not a reliable reading of the
        /// labels, so go by the label strings.
        /// </summary>
        [XmlEnum("2")]
        [CSTB_Data_Enum("3.5°C, 8.5°C")]
        Huit_Point_Cinq_Trois_Point_Cinq_Celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C")]
        Treize_Point_Cinq_Huit_Point_Cinq_Trois_Point_Cinq_Celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("3.5°C, 8.5°C, 13.5°C, 18.5°C")]
        DixHuit_Point_Cinq_Treize_Poit_Cinq_Huit_Point_Cinq_Trois_Point_Cinq_Celsius,
    }
}
