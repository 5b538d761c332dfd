/*
 * Holds six choices of temperature lists that start at 60°C and add one lower value per member.
 * XmlSerializer uses the XmlEnum digit strings, which match the numeric values 0 to 5.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public enum E_Temperatures_Aval_Eau_Eau_Ecs
    {
        /// <summary>
        /// Only member without a label; the explicit 0 anchors the automatic numbering 1 to 5 of
        /// the members after it.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet = 0,
        [XmlEnum("1"), CSTB_Data.CSTB_Data_Enum("60°C")]
        Soixante_celsius,
        [XmlEnum("2"), CSTB_Data.CSTB_Data_Enum("60°C, 50°C")]
        Soixante_celsius_Cinquante_celsius,
        [XmlEnum("3"), CSTB_Data.CSTB_Data_Enum("60°C, 50°C, 45°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius,
        [XmlEnum("4"), CSTB_Data.CSTB_Data_Enum("60°C, 50°C, 45°C, 35°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius,
        [XmlEnum("5"), CSTB_Data.CSTB_Data_Enum("60°C ,50°C, 45°C, 35°C, 30°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius_Trente_celsius
    }
}
