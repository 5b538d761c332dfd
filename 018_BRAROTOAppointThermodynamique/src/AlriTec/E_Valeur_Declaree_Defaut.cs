/*
 * Classifies a value as declared or default, written to XML as the strings "0", "1" and "2".
 */
using System.Xml.Serialization;
using CSTB_Data;
namespace AlriTec
{
    public enum E_Valeur_Declaree_Defaut
    {
        /// <summary>
        /// Unlike the other members, this one has no CSTB_Data_Enum label.
        /// </summary>
        [XmlEnum("0")]
        Sans_objet = 0,
        [CSTB_Data_Enum("Valeur déclarée")]
        [XmlEnum("1")]
        Valeur_Declaree = 1,
        [XmlEnum("2")]
        [CSTB_Data_Enum("Valeur par défaut")]
        Valeur_Par_Defaut = 2
    }
}
