/*
 * Defines six choices with XML codes "0" to "5". Each labelled member keeps the previous member's
 * list and appends one temperature.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Air_Eau_Ecs
    {
		/// <summary>
		/// Aucune is the zero value and thus the default, and it carries no label.
		/// </summary>
		[XmlEnum("0")]
        Aucune,

        [XmlEnum("1")]
        [CSTB_Data_Enum("7°C")]
        Sept_celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("7°C, 2°C")]
        Sept_Deux_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("7°C, 2°C, 20°C")]
        Sept_Deux_Vigt_Celsius,

        /// <summary>
        /// Code "4" lists four values in this order: 7, 2, 20 and -7 °C.
        /// </summary>
        [XmlEnum("4")]
        [CSTB_Data_Enum("7°C, 2°C; 20°C, -7°C")]
        Sept_Deux_Vingt_MoinsSept_Celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("7°C, 2°C, 20°C, -7°C, 35°C")]
        Sept_Deux_Vingt_MoinsSept_TrenteCinq_Celsius
    }
}
