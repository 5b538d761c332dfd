/*
 * Holds six choices, each a temperature list that starts at 45°C and grows by one value per
 * member. XmlSerializer maps each member to the digit string in its XmlEnum, and each member after
 * the first carries its list as a label.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public enum E_Temperatures_Aval_Eau_Glycolee_Eau_Haute_Temperature_Ch
    {
        [XmlEnum("0")]
        Sans_objet,
        [XmlEnum("1"), CSTB_Data.CSTB_Data_Enum("45°C")]
        Quarante_cinq_celsius,
        [XmlEnum("2"), CSTB_Data.CSTB_Data_Enum("45°C, 60°C")]
        Quarante_cinq_celsius_Soixante_celsius,
        [XmlEnum("3"), CSTB_Data.CSTB_Data_Enum("45°C, 60°C, 30°C")]
        Quarante_cinq_celsius_Soixante_celsius_Trente_celsius,
        [XmlEnum("4"), CSTB_Data.CSTB_Data_Enum("45°C, 60°C, 30°C, 35°C")]
        Quarante_cinq_celsius_Soixante_celsius_Trente_celsius_Trente_cinq_celsius,
        /// <summary>
        /// Last member, whose label lists all five temperatures: 45, 60, 30, 35 and 50°C.
        /// </summary>
        [XmlEnum("5"), CSTB_Data.CSTB_Data_Enum("45°C, 60°C, 30°C, 35°C, 50°C")]
        Quarante_cinq_celsius_Soixante_celsius_Trente_celsius_Trente_cinq_celsius_Cinquante_celsius
    }
}
