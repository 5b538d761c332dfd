/*
 * Declares four enumerations whose members each carry a French label through CSTB_Data_Enum and a
 * digit string through XmlEnum. With XmlSerializer, each member is written and read as that digit,
 * which equals its integer value, rather than as its member name.
 */
using System.ComponentModel.Composition;
using CSTB_Data;
using System.Xml.Serialization;

namespace BRAROTO_VMCDF_2Fonctions
{
    /// <summary>
    /// Values start at 1, so an unset field holds 0, which matches no member and has no XML code;
    /// it must be assigned before serializing.
    /// </summary>
    public enum E_Type_Fonct
    {
        [CSTB_Data_Enum("Chauffage seul")]
        [XmlEnum("1")]
        Chauffage_seul = 1,
        [CSTB_Data_Enum("Chauffage et refroidissement")]
        [XmlEnum("2")]
        Chauffage_Refroidissement = 2,
    }

    /// <summary>
    /// Like E_Type_Fonct, this has no member for 0, so an unset field has no XML code.
    /// </summary>
    public enum E_Type_Mode_Boost
    {
        [CSTB_Data_Enum("Pas de recyclage d’air")]
        [XmlEnum("1")]
        Pas_de_recyclage_air = 1,
        [CSTB_Data_Enum("Recyclage d'air interieur")]
        [XmlEnum("2")]
        Recyclage_air_interieur = 2,
    }

    /// <summary>
    /// Numbering starts at 0, so an unset field reads as Efficacite_Echangeur_Declaree and
    /// serializes as "0".
    /// </summary>
    public enum E_Certificat_Efficacite_Echangeur
    {
        [XmlEnum("0")]
        [CSTB_Data_Enum("Efficacité de l'échangeur declarée par le fabricant")]
        Efficacite_Echangeur_Declaree = 0,
        [XmlEnum("1")]
        [CSTB_Data_Enum("Efficacité de l'échangeur justifiée par un essai effectué par un laboratoire indépendant et accrédité sur la base d’une norme ou d’un projet de norme européenne ou ISO")]
        Efficacite_Echangeur_Justifiee = 1,
        [XmlEnum("2")]
        [CSTB_Data_Enum("Efficacité de l'échangeur issue d'une certification")]
        Efficacite_Echangeur_Certifiee = 2,
        [XmlEnum("3")]
        [CSTB_Data_Enum("Efficacité de l'échangeur par defaut")]
        Efficacite_Par_Defaut = 3,
    }

    /// <summary>
    /// An unset field reads as Classe_A, not Defaut, because Defaut is 3.
    /// </summary>
    public enum E_Classe_Etancheite
    {
        [XmlEnum("0")]
        [CSTB_Data_Enum("Classe A")]
        Classe_A = 0,
        [XmlEnum("1")]
        [CSTB_Data_Enum("Classe B")]
        Classe_B = 1,
        [XmlEnum("2")]
        [CSTB_Data_Enum("Classe C")]
        Classe_C = 2,
        [XmlEnum("3")]
        [CSTB_Data_Enum("Défaut")]
        Defaut = 3,
    }
}
