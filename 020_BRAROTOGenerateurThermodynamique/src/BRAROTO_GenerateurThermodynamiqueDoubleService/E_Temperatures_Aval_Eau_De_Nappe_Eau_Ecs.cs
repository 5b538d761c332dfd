using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// Heat-pump water source for hot water: downstream distribution temperatures. Each choice is
    /// serialized by its XmlEnum code ("0" to "7"), not by member name or position, so renaming or
    /// reordering members keeps stored files readable, but changing a code breaks them. From code
    /// "4" onward the label lists 55°C after 25°C and 65°C after 15°C, so the label text is not in
    /// ascending or descending order; code that splits a label on ", " gets the temperatures in
    /// that written order. "Sans objet" carries no label attribute.
    /// </summary>
    public enum E_Temperatures_Aval_Eau_De_Nappe_Eau_Ecs
    {
        /// <summary>
        /// Sans objet
        /// </summary>
        [XmlEnum(Name = "0")]
        Sans_objet,

        /// <summary>
        /// 45°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C")]
        [XmlEnum(Name = "1")]
        Quarante_Cinq_celsius,

        /// <summary>
        /// 45°C, 35°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C")]
        [XmlEnum(Name = "2")]
        Quarante_Cinq_et_Trente_Cinq_celsius,

        /// <summary>
        /// 45°C, 35°C, 25°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C")]
        [XmlEnum(Name = "3")]
        Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        /// <summary>
        /// 55 °C, 45°C, 35°C, 25°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C")]
        [XmlEnum(Name = "4")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        /// <summary>
        /// 55 °C, 45°C, 35°C, 25°C et 15°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C, 15°C")]
        [XmlEnum(Name = "5")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        /// <summary>
        /// 65 °C, 55 °C, 45°C, 35°C, 25°C et 15°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C, 15°C, 65°C")]
        [XmlEnum(Name = "6")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        /// <summary>
        /// 65 °C, 55 °C, 45°C, 35°C, 25°C, 15°C et 5°C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C, 15°C, 65°C, 5°C")]
        [XmlEnum(Name = "7")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_et_Cinq_celsius,
    }
}
