/*
 * Three choices stored in XML as "0" to "2"; the first, Sans_objet, has no label, while the other
 * two do.
 */
using CSTB_Data;
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public enum E_Valeur_Declaree_Defaut
    {
        [XmlEnum("0")]
        Sans_objet,
        [XmlEnum("1"), CSTB_Data_Enum("Valeur déclarée")]
        Valeur_Declaree,
        [XmlEnum("2"), CSTB_Data_Enum("Valeur par défaut")]
        Valeur_Par_Defaut,
    }
}
