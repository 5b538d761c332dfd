/*
 * Defines six choices serialized as "0" to "5". From code "1" on, each label lists as many
 * temperatures as its code number, in ascending order.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Air_Eau_Ch
    {
        /// <summary>
        /// Zero-valued, hence what an unset field holds. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("7°C")]
        Sept_celsius,

        /// <summary>
        /// The list grows by one value per code. "2" adds -7°C before 7°C, and "5" puts -15°C ahead
        /// of the rest.
        /// </summary>
        [XmlEnum("2")]
        [CSTB_Data_Enum("-7°C, 7°C")]
        Moins_Sept_celsius_Sept_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("-7°C, 2°C, 7°C")]
        Moins_Sept_celsius_Deux_celsius_Sept_celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("-7°C, 2°C; 7°C, 20°C")]
        Moins_Sept_celsius_Deux_celsius_Sept_celsius_Vingt_celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("-15°C, -7°C, 2°C, 7°C, 20°C")]
        Moins_Quinze_celsius_Moins_Sept_celsius_Deux_celsius_Sept_celsius_Vingt_celsius
    }
}
