using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// CH : températures de distribution à l'aval   (pour générateur Air eau)
    /// </summary>
    public enum E_Temperatures_Aval_Air_Eau_Ch
    {
        /// <summary>
        /// Sans objet
        /// </summary>
        [XmlEnum(Name = "0")]
        Sans_objet,

        /// <summary>
        /// 32,5 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("32.5°C")]
        [XmlEnum(Name = "1")]
        Trente_deux_et_demi_celsius,

        /// <summary>
        /// 32,5 °C et 42,5 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("32.5°C, 42.5°C")]
        [XmlEnum(Name = "2")]
        Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius,

        /// <summary>
        /// 32,5 °C, 42,5 °C et51 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("32.5°C, 42.5°C, 51°C")]
        [XmlEnum(Name = "3")]
        Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius_Cinquante_un_et_demi_celsius,

        /// <summary>
        /// 23,5 °C, 32.5°C, 42,5 °C et 51 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("23.5°C, 32.5°C, 42.5°C, 51°C")]
        [XmlEnum(Name = "4")]
        Vingt_trois_et_demi_celsius_Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius_Cinquante_un_et_demi_celsius,

        /// <summary>
        /// 23,5 °C, 32.5°C, 42,5 °C, 51 °C et 60°C
        /// </summary>
        [CSTB_Data_EnumAttribute("23.5°C, 32.5°C, 42.5°C, 51°C, 60°C")]
        [XmlEnum(Name = "5")]
        Vingt_trois_et_demi_celsius_Trente_deux_et_demi_celsius_Quarante_deux_et_demi_celsius_Cinquante_un_et_demi_celsius_Soixante_celsius,
    }
}
