/*
 * Defines three choices, coded "0" to "2" in XML in declaration order, each with a French label.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Valeur_Certifie_Justifiee_Defaut
    {
        /// <summary>
        /// Zero value, so a field never set reads as Valeur_Certifiee.
        /// </summary>
        [CSTB_Data_Enum("Valeur certifiée")]
        [XmlEnum("0")]
        Valeur_Certifiee,

        [CSTB_Data_Enum("Valeur justifiée")]
        [XmlEnum("1")]
        Valeur_Justifiee,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Valeur par défaut")]
        Valeur_Par_Defaut
    }
}
