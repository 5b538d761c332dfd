using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// ECS : température de distribution à l'aval   (pour générateur Air eau))
    /// </summary>
    public enum E_Temperatures_Aval_Air_Eau_Ecs
    {
        /// <summary>
        /// Sans objet
        /// </summary>
        [XmlEnum(Name = "0")]
        Sans_objet,

        /// <summary>
        /// 45 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C")]
        [XmlEnum(Name = "1")]
        Quarante_Cinq_celsius,

        /// <summary>
        /// 45 °C, 35 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C")]
        [XmlEnum(Name = "2")]
        Quarante_Cinq_et_Trente_Cinq_celsius,

        /// <summary>
        /// 45 °C, 35 °C et 25 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C")]
        [XmlEnum(Name = "3")]
        Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        /// <summary>
        /// 55 °C, 45 °C, 35 °C et 25 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C")]
        [XmlEnum(Name = "4")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        /// <summary>
        /// 55 °C, 45°C, 35 °C, 25 °C et 15 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C, 15°C")]
        [XmlEnum(Name = "5")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        /// <summary>
        /// 65 °C, 55 °C, 45°C, 35 °C, 25 °C et 15 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C, 15°C, 65°C")]
        [XmlEnum(Name = "6")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        /// <summary>
        /// 65 °C, 55 °C, 45°C, 35 °C, 25 °C, 15 °C et 5 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("45°C, 35°C, 25°C, 55°C, 15°C, 65°C, 5°C")]
        [XmlEnum(Name = "7")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_et_Cinq_celsius,
    }
}
