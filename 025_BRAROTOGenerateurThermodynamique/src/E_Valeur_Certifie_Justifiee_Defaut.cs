/*
 * Three choices, each with a label, written to and read from XML by XmlSerializer as "0", "1" or
 * "2"; these strings match the members' implicit numeric values.
 */
using CSTB_Data;
using System.ComponentModel.Composition;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public enum E_Valeur_Certifie_Justifiee_Defaut
    {
        [XmlEnum("0")]
        [CSTB_Data_Enum("Valeur certifiée")]
        Valeur_Certifiee,
        [XmlEnum("1")]
        [CSTB_Data_Enum("Valeur justifiée")]
        Valeur_Justifiee,
        [XmlEnum("2")]
        [CSTB_Data_Enum("Valeur par défaut")]
        Valeur_Par_Defaut,
    }
}
