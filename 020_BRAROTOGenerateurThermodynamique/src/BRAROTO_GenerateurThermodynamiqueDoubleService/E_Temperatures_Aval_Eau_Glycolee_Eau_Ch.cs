using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// CH : températures de distribution à l'aval   (pour générateur Eau glycolée eau)
    /// </summary>
    public enum E_Temperatures_Aval_Eau_Glycolee_Eau_Ch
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
        TrentDeux_Point_Cinq_celsius,

        /// <summary>
        /// 32,5 °C et 42,5 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("32.5°C et 42.5°C")]
        [XmlEnum(Name = "2")]
        TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_celsius,

        /// <summary>
        /// 32,5 °C, 42,5 °C et51 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("32.5°C, 42.5°C, 51°C")]
        [XmlEnum(Name = "3")]
        TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_Cinquante_Un_celsius,

        /// <summary>
        ///  23,5 °C, 32,5 °C, 42,5 °C et 51 °C
        /// </summary>
        [CSTB_Data_EnumAttribute("23.5°C, 32.5°C, 42.5°C, 51°C")]
        [XmlEnum(Name = "4")]
        VingtTrois_Point_Cinq_TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_Cinquante_Un_celsius,

        /// <summary>
        ///  23,5 °C, 32.5°C, 42,5 °C, 51 °C et 60°C
        /// </summary>
        [CSTB_Data_EnumAttribute("23.5°C, 32.5°C, 42.5°C, 51°C, 60°C")]
        [XmlEnum(Name = "5")]
        VingtTrois_Point_Cinq_TrentDeux_Point_Cinq_Quarante_Deux_Point_Cinq_Cinquante_Un_Soixante_celsius,
    }
}
