/*
 * Holds six choices, each a temperature list that starts at 60°C and adds one lower value per
 * member. XmlSerializer maps each member to the digit string in its XmlEnum, and each member after
 * the first carries its list as a label.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public enum E_Temperatures_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ecs
    {
        [XmlEnum("0")]
        Sans_objet,
        [XmlEnum("1"), CSTB_Data.CSTB_Data_Enum("60°C")]
        Soixante_celsius,
        [XmlEnum("2"), CSTB_Data.CSTB_Data_Enum("60°C, 50°C")]
        Soixante_celsius_Cinquante_celsius,
        [XmlEnum("3"), CSTB_Data.CSTB_Data_Enum("60°C, 50°C, 45°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius,
        [XmlEnum("4"), CSTB_Data.CSTB_Data_Enum("60°C, 50°C, 45°C, 35°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius,
        /// <summary>
        /// Last member, whose label lists all five temperatures in falling order, from 60°C down to
        /// 30°C.
        /// </summary>
        [XmlEnum("5"), CSTB_Data.CSTB_Data_Enum("60°C ,50°C, 45°C, 35°C, 30°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius_Trente_celsius
    }
}
