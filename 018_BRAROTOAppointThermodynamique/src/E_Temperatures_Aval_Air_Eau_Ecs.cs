/*
 * Defines eight choices serialized as "0" to "7". Each labelled member repeats the list of the
 * previous code and appends one temperature, so code n lists n values.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Aval_Air_Eau_Ecs
    {
        /// <summary>
        /// Zero value, which an unset field also holds. It carries no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("45°C")]
        Quarante_Cinq_celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("45°C, 35°C")]
        Quarante_Cinq_et_Trente_Cinq_celsius,

        /// <summary>
        /// Traced example: code "3" lists 45, 35 and 25 °C; code "4" then appends 55°C, so the
        /// order is not sorted.
        /// </summary>
        [XmlEnum("3")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C")]
        Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C, 15°C")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        [XmlEnum("6")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C, 15°C, 65°C")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        /// <summary>
        /// Code "7" holds all seven values, the last one added being 5°C.
        /// </summary>
        [XmlEnum("7")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C, 15°C, 65°C, 5°C")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_et_Cinq_celsius
    }
}
