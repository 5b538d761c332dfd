/*
 * Defines six choices coded "0" to "5", with the same codes and labels as
 * E_Temperatures_Amont_Eau_Glycolee_Eau_Ch. It is a distinct type, so moving a value between the
 * two needs a cast.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Temperatures_Amont_Eau_Glycolee_Eau_Ecs
    {
        /// <summary>
        /// Zero value and default for an unset field. It has no label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("-1.5°C")]
        Moins_Un_Point_Cinq_Celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C,  8.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Celsius,

        /// <summary>
        /// Code "5" holds all five values, ending with 13.5°C.
        /// </summary>
        [XmlEnum("5")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C, 13.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Treize_Cinq_Celsius
    }
}
