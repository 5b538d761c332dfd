using CSTB_Data;
using System.ComponentModel.Composition;
using System.Xml.Serialization;


#region Declarations Types Données

namespace BRAROTO_UAT
{
    /// <summary>
    /// Each member maps to a fixed XML code through XmlEnum, so reordering or renaming members
    /// leaves stored files readable, but changing a code string breaks reading existing files.
    /// </summary>
    public enum E_Type_Regulation
    {
        /// <summary>
        /// regulation standard
        /// </summary>
        [XmlEnum("0")]
        [CSTB_Data_Enum("Régulation standard")] // Nom d'affichage dans RT 2012
        Regulation_standard,
        /// <summary>
        /// regulation optimisee
        /// </summary>
        [XmlEnum("1")]
        [CSTB_Data_Enum("Régulation optimisée")] // Nom d'affichage dans RT 2012
        Regulation_optimisee
    }
    /// <summary>
    /// Codes "0" and "1" are what the XML holds; an unlisted code fails deserialization rather than
    /// falling back to a default.
    /// </summary>
    public enum E_Type_Regulation_Debit
    {
        /// <summary>
        /// Debit constant
        /// </summary>
        [XmlEnum("0")]
        [CSTB_Data_Enum("Débit constant non-regulé en fonction de la charge thermique")] // Nom d'affichage dans RT 2012
        Debit_Constant,
        /// <summary>
        /// Debit variable
        /// </summary>
        [XmlEnum("1")]
        [CSTB_Data_Enum("Débit variable en fonction de la charge thermique")] // Nom d'affichage dans RT 2012
        Debit_Variable
    }
    /// <summary>
    /// Codes run from "0" to "2" in damper-count order, two to four.
    /// </summary>
    public enum E_Type_UT_DF
    {
        /// <summary>
        /// deux volets
        /// </summary>
        [XmlEnum("0")]
        [CSTB_Data_Enum("Deux volets")] // Nom d'affichage dans RT 2012
        Deux_Volets,
        /// <summary>
        /// trois volets
        /// </summary>
        [XmlEnum("1")]
        [CSTB_Data_Enum("Trois volets")] // Nom d'affichage dans RT 2012
        Trois_Volets,
        /// <summary>
        /// quatre volets
        /// </summary>
        [XmlEnum("2")]
        [CSTB_Data_Enum("Quatre volets")] // Nom d'affichage dans RT 2012
        Quatre_Volets
    }
}    
#endregion
