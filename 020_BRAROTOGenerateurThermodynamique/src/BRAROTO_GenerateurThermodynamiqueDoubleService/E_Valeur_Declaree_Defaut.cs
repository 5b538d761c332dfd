using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// Declared or default value. Code "0" means not applicable and has no display label.
    /// </summary>
    public enum E_Valeur_Declaree_Defaut
    {
        /// <summary>
        /// Sans objet
        /// </summary>
        [XmlEnum(Name = "0")]
        Sans_objet,

        /// <summary>
        /// Valeur déclarée
        /// </summary>
        [XmlEnum(Name = "1")]
        [CSTB_Data_EnumAttribute("Valeur déclarée")]
        Valeur_Declaree,

        /// <summary>
        /// Valeur par défaut
        /// </summary>
        [XmlEnum(Name = "2")]
        [CSTB_Data_EnumAttribute("Valeur par défaut")]
        Valeur_Par_Defaut,
    }
}
