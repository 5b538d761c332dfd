/*
 * Holds six choices, each a list of temperatures that grows by one value per member. XmlSerializer
 * writes and reads each member as the digit string in its XmlEnum, and every member but the first
 * carries its list as a label.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public enum E_Temperatures_Aval_Eau_Eau_Ch
    {
        /// <summary>
        /// Implicit numeric value 0, matching its XML string; it is the only member without a
        /// label.
        /// </summary>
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
        [XmlEnum("5"), CSTB_Data.CSTB_Data_Enum("45°C, 60°C, 30°C, 35°C, 50°C")]
        Quarante_cinq_celsius_Soixante_celsius_Trente_celsius_Trente_cinq_celsius_Cinquante_celsius
    }
}
