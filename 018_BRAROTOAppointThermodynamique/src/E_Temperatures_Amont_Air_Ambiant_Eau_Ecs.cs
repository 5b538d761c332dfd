/*
 * Defines seven choices stored in XML as "0" to "6". Each labelled member lists temperatures, and
 * its code equals how many it lists.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Air_Ambiant_Eau_Ecs
    {
        /// <summary>
        /// Zero value, so also the value of an unset field. It has no label and lists no
        /// temperature.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        /// <summary>
        /// Each following label repeats the previous list and appends one value. For example, code
        /// "3" lists 15, 20 and 10 °C, and code "6" ends with 5 °C.
        /// </summary>
        [XmlEnum("1")]
        [CSTB_Data_Enum("15°C")]
        Quinze_Celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("15°C, 20°C")]
        Quinze_Vingt_Celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("15°C, 20°C, 10°C")]
        Quinze_Vingt_Dix_Celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("15°C, 20°C, 10°C, 25°C")]
        Quinze_Vingt_Dix_VingtCinq_Celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("15°C, 20°C, 10°C, 25°C, 30°C")]
        Quinze_Vingt_Dix_VingtCinq_Trente_Celsius,

        [XmlEnum("6")]
        [CSTB_Data_Enum("15°C, 20°C, 10°C, 25°C, 30°C, 5°C")]
        Quinze_Vingt_Dix_VingtCinq_Trente_Cinq_Celsius
    }
}
