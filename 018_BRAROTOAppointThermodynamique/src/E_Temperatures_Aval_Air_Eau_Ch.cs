/*
 * Defines six choices serialized as "0" to "5". The label of code n lists n temperatures, and each
 * member keeps the previous list and adds one value.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Aval_Air_Eau_Ch
    {
        /// <summary>
        /// Zero value, so also the default of an unset field. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("32.5°C")]
        Trente_deux_et_demi_celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("32.5°C, 42.5°C")]
        Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("32.5°C, 42.5°C, 51°C")]
        Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius_Cinquante_un_et_demi_celsius,

        /// <summary>
        /// Code "4" prepends 23.5°C to the three values of code "3". The member names are not a
        /// reliable reading of the labels, so go by the label strings.
        /// </summary>
        [XmlEnum("4")]
        [CSTB_Data_Enum("23.5°C, 32.5°C, 42.5°C, 51°C")]
        Vingt_trois_et_demi_celsius_Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius_Cinquante_un_et_demi_celsius,

        /// <summary>
        /// Code "5" adds 60°C, for five values in ascending order.
        /// </summary>
        [XmlEnum("5")]
        [CSTB_Data_Enum("23.5°C, 32.5°C, 42.5°C, 51°C, 60°C")]
        Vingt_trois_et_demi_celsius_Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius_Cinquante_un_et_demi_celsius_Soixante_celsius
    }
}
