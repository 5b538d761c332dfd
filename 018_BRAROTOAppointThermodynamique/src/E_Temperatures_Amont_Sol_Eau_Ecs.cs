/*
 * Same codes and labels as E_Temperatures_Amont_Sol_Eau_Ch, but as a separate enum type. Values
 * are "0" to "4".
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Sol_Eau_Ecs
    {
        /// <summary>
        /// Zero value, so an unset field holds Sans_objet. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("4°C")]
        Quatre_celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("1.5°C, 4°C")]
        Un_Et_Demi_Qautre_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("-4°C, 1.5°C, 4°C")]
        Moins_Quatre_Un_Et_Demi_Quatre_celsius,

        /// <summary>
        /// Code "4" appends 6.5°C, giving four values.
        /// </summary>
        [XmlEnum("4")]
        [CSTB_Data_Enum("-4°C, 1.5°C, 4°C, 6.5°C")]
        Moins_Quatre_Un_Et_Demi_Quatre_Six_Et_Demi_celsius
    }
}
