using System.Xml.Serialization;
using CSTB_Data;
using CSTB_Data.CSTB_Data_Ext;
using RT2012.Extensions;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.Composition;


namespace ELTAZA
{
#region Enumerations

    /// <summary>
    /// Fonctionnement moteur en marche/arret ou a vitesse variable
    /// </summary>
    public enum E_Fonctionnement_Moteur
    {
        /// <summary>
        /// XmlEnum fixes the serialized value as "0"/"1", so renaming members leaves stored files
        /// readable; changing the XmlEnum strings breaks them.
        /// </summary>
        [CSTB_Data_Enum("Cycles marche-arrêt (par défaut)")]
        [XmlEnum("0")]
        Marche_arret = 0,
        [CSTB_Data_Enum("Vitesse variable")]
        [XmlEnum("1")]
        Vitesse_variable = 1
    }

    /// <summary>
    /// Existence ou non de valeurs certifiées/mesurées
    /// </summary>
    public enum E_Existe_Valeur_Certifiee
    {
        /// <summary>
        /// Serialized through XmlEnum as "0" to "2"; these strings are part of the stored data
        /// format.
        /// </summary>
        [CSTB_Data_Enum("Sans objet")]
        [XmlEnum("0")]
        Sans_objet = 0,
        [CSTB_Data_Enum("Il existe des valeurs de performance certifiées ou mesurées")]
        [XmlEnum("1")]
        Val_Perf_Certifiee_ou_Mesuree = 1,
        [CSTB_Data_Enum("Il n’existe aucune valeur certifiée ou mesurée")]
        [XmlEnum("2")]
        Aucune_Val_Per_Certifiee_ou_Mesuree = 2
    }

    /// <summary>
    /// Statut d’ECS indirecte
    /// </summary>
    public enum E_Statut_ECS_Indirecte
    {
        /// <summary>
        /// The XmlEnum codes, not the member names, are what appear in XML.
        /// </summary>
        [CSTB_Data_Enum("Production indirecte d'ECS dont l’efficacité est déclarée par le fabricant ou non-connue")]
        [XmlEnum("0")]
        Declare_Ou_Defaut = 0,
        [CSTB_Data_Enum("Production indirecte d'ECS dont l’efficacité est certifiée ou justifiée")]
        [XmlEnum("1")]
        Certifie_Ou_Justifie = 1,        
    }

    /// <summary>
    /// Valeurs certifiées / justifiées ou valeurs par défaut
    /// </summary>
    public enum E_Valeur_Certifie_Justifiee_Defaut
    {
        /// <summary>
        /// Codes 0 to 2 are persisted; keep them stable when adding values.
        /// </summary>
        [CSTB_Data_Enum("Valeur certifiée")]
        [XmlEnum("0")]
        Valeur_Certifiee = 0,
        [CSTB_Data_Enum("Valeur justifiée")]
        [XmlEnum("1")]
        Valeur_Justifiee = 1,
        [CSTB_Data_Enum("Valeur par défaut")]
        [XmlEnum("2")]
        Valeur_Par_Defaut = 2
    }

    /// <summary>
    /// Statut d'une valeur pivot : valeur par défaut (0) ou valeur déclarée non justifiée (1).
    /// Les fichiers du générateur nomment ces deux choix de plusieurs façons : chaque nom y est
    /// déclaré avec la valeur de son choix.
    /// </summary>
    public enum RT_Valeur_Declaree_Defaut
    {
        [CSTB_Data_Enum("Valeur par défaut")]
        [XmlEnum("0")]
        Valeur_Par_Defaut = 0,
        [CSTB_Data_Enum("Valeur déclarée")]
        [XmlEnum("1")]
        Valeur_Declaree = 1,
        Statut_Valeur_Par_Defaut = Valeur_Par_Defaut,
        Statut_Valeur_Declaree = Valeur_Declaree,
        Declaree_Non_Justifiee = Valeur_Declaree,
        Donnee_Declaree = Valeur_Declaree
    }

    /// <summary>
    /// Températures aval (air recyclé) données dans la matrice de chauffage : pc = le point pivot seul.
    /// </summary>
    public enum E_Temperatures_Aval_Air_Extrait_Air_Recycle
    {
        [CSTB_Data_Enum("Point pivot")]
        [XmlEnum("1")]
        pc = 1
    }

    /// <summary>
    /// Températures amont (air extérieur) données dans la matrice de chauffage : pc = le point pivot seul.
    /// </summary>
    public enum E_Temperatures_Amont_Air_Extrait_Air_Recycle
    {
        [CSTB_Data_Enum("Point pivot")]
        [XmlEnum("1")]
        pc = 1
    }

    /// <summary>
    /// Températures aval (air recyclé) données dans la matrice de refroidissement : pc = le point pivot seul.
    /// </summary>
    public enum E_Temperatures_Aval_Air_Exterieur_Air_Recycle_Fr
    {
        [CSTB_Data_Enum("Point pivot")]
        [XmlEnum("1")]
        pc = 1
    }

    /// <summary>
    /// Températures amont (air extérieur) données dans la matrice de refroidissement : pc = le point pivot seul.
    /// </summary>
    public enum E_Temperatures_Amont_Air_Exterieur_Air_Recycle_Fr
    {
        [CSTB_Data_Enum("Point pivot")]
        [XmlEnum("1")]
        pc = 1
    }
 #endregion

}
