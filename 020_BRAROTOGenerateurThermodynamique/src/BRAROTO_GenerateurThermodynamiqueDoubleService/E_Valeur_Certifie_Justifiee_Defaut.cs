/*
 * Lists how a value was obtained (certified, justified or by default). XML serialization writes
 * the codes "0" to "2" instead of the member names, and each member also carries a text label.
 */
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    /// <summary>
    /// Unlike the other enums, there is no Sans_objet member, so zero is Valeur_Certifiee. A field
    /// of this type left unset therefore reads and serializes as a certified value with code "0".
    /// </summary>
    public enum E_Valeur_Certifie_Justifiee_Defaut
    {
        /// <summary>
        /// Valeur certifiée
        /// </summary>
        [CSTB_Data_EnumAttribute("Valeur certifiée")]

        [XmlEnum(Name = "0")]
        Valeur_Certifiee,

        /// <summary>
        /// Valeur justifiée
        /// </summary>
        [XmlEnum(Name = "1")]
        [CSTB_Data_EnumAttribute("Valeur justifiée")]
        Valeur_Justifiee,

        /// <summary>
        /// Valeur par défaut
        /// </summary>
        [CSTB_Data_EnumAttribute("Valeur par défaut")]
        [XmlEnum(Name = "2")]
        Valeur_Par_Defaut,
    }
}
