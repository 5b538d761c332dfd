/*
 * Defines seven choices serialized as "0" to "6". The label of code n lists n temperatures, each
 * member extending the previous list by one value.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Air_Extrait_Eau_Ecs
    {
        /// <summary>
        /// Zero value and default of an unset field. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("20°C")]
        Vingt_celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("20°C, 15°C")]
        Vingt_Quinze_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("20°C, 15°C, 25°C")]
        Vingt_Quinze_et_Vingt_Cinq_celsius,

        /// <summary>
        /// Traced example: code "4" keeps 20, 15 and 25 °C from code "3" and appends 10 °C.
        /// </summary>
        [XmlEnum("4")]
        [CSTB_Data_Enum("20°C, 15°C; 25°C, 10°C")]
        Vingt_Quinze_et_Vingt_Cinq_et_Dix_celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("20°C, 15°C, 25°C, 10°C, 30°C")]
        Vingt_Quinze_et_Vingt_Cinq_et_Dix_Trente_celsius,

        /// <summary>
        /// Largest choice, code "6", with all six values; the last one added is 5 °C.
        /// </summary>
        [XmlEnum("6")]
        [CSTB_Data_Enum("20°C, 15°C, 25°C, 10°C, 30°C, 5°C")]
        Vingt_Quinze_et_Vingt_Cinq_et_Dix_Trente_et_Cinq_celsius
    }
}
