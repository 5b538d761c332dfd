using System.Xml.Serialization;
using CSTB_Data;

namespace T5_LORMEVEX_PAC_TS
{
    // Choix des formulaires de données, lus par les propriétés de T5_LORMEVEX_PAC_TS_Data et
    // convertis par leur valeur entière vers les énumérations internes des générateurs.

    /// <summary>
    /// Jeu de températures aval en chauffage : chaque code ajoute une température.
    /// </summary>
    public enum E_Temperatures_Aval_Ch
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("32.5°C")]
        Trente_deux_et_demi_celsius = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("32.5°C, 42.5°C")]
        Trente_deux_et_demi_et_Quarante_deux_et_demi_celsius = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("32.5°C, 42.5°C, 51°C")]
        Trente_deux_et_demi_et_Quarante_deux_et_demi_et_Cinquante_un_celsius = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("23.5°C, 32.5°C, 42.5°C, 51°C")]
        Vingt_trois_et_demi_et_Trente_deux_et_demi_et_Quarante_deux_et_demi_et_Cinquante_un_celsius = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("23.5°C, 32.5°C, 42.5°C, 51°C, 60°C")]
        Vingt_trois_et_demi_et_Trente_deux_et_demi_et_Quarante_deux_et_demi_et_Cinquante_un_et_Soixante_celsius = 5
    }

    /// <summary>
    /// Jeu de températures aval en refroidissement (ordre de GenPacBaseChFr.ExtraireTemps_Aval).
    /// </summary>
    public enum E_Temperatures_Aval_Fr
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("9.5°C")]
        Neuf_et_demi_celsius = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("9.5°C, 20.5°C")]
        Neuf_et_demi_et_Vingt_et_demi_celsius = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("9.5°C, 15°C, 20.5°C")]
        Neuf_et_demi_et_Vingt_et_demi_et_Quinze_celsius = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("9.5°C, 15°C, 20.5°C, 26°C")]
        Neuf_et_demi_et_Vingt_et_demi_et_Quinze_et_Vingt_six_celsius = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("4°C, 9.5°C, 15°C, 20.5°C, 26°C")]
        Neuf_et_demi_et_Vingt_et_demi_et_Quinze_et_Vingt_six_et_Quatre_celsius = 5
    }

    /// <summary>
    /// Nombre de températures aval renseignées en ECS.
    /// </summary>
    public enum E_Temperatures_Aval_Ecs
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("1 température")]
        Une_temperature = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("2 températures")]
        Deux_temperatures = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("3 températures")]
        Trois_temperatures = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("4 températures")]
        Quatre_temperatures = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("5 températures")]
        Cinq_temperatures = 5,

        [XmlEnum("6")]
        [CSTB_Data_EnumAttribute("6 températures")]
        Six_temperatures = 6,

        [XmlEnum("7")]
        [CSTB_Data_EnumAttribute("7 températures")]
        Sept_temperatures = 7
    }

    /// <summary>
    /// Nombre de températures amont renseignées pour la PAC Eau de nappe/Eau (chauffage et ECS).
    /// Le choix est partagé avec les autres technologies, dont l'indice peut aller jusqu'à 5.
    /// </summary>
    public enum E_Temperatures_Amont_Eau_nappe_Eau_Ch_Ecs
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("1 température")]
        Une_temperature = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("2 températures")]
        Deux_temperatures = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("3 températures")]
        Trois_temperatures = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("4 températures")]
        Quatre_temperatures = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("Indice 5 (autre technologie)")]
        Indice_autre_technologie = 5
    }

    /// <summary>
    /// Nombre de températures amont renseignées pour la PAC Eau glycolée/Eau (chauffage et ECS).
    /// </summary>
    public enum E_Temperatures_Amont_Eau_glycolee_Eau_Ch_Ecs
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("1 température")]
        Une_temperature = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("2 températures")]
        Deux_temperatures = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("3 températures")]
        Trois_temperatures = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("4 températures")]
        Quatre_temperatures = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("5 températures")]
        Cinq_temperatures = 5
    }

    /// <summary>
    /// Statut d'une valeur : déclarée (1) ou par défaut (2).
    /// </summary>
    public enum E_Valeur_Declaree_Defaut
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("Valeur déclarée")]
        Valeur_Declaree = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Valeur par défaut")]
        Valeur_Par_Defaut = 2
    }

    /// <summary>
    /// Statut d'une valeur : certifiée (0), justifiée (1) ou par défaut (2).
    /// </summary>
    public enum E_Valeur_Certifie_Justifiee_Defaut
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Valeur certifiée")]
        Valeur_Certifiee = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("Valeur justifiée")]
        Valeur_Justifiee = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Valeur par défaut")]
        Valeur_Par_Defaut = 2
    }

    /// <summary>
    /// Typologie du système d'émission (1 à 4, de l'inertie forte à l'inertie très légère).
    /// </summary>
    public enum E_Type_Emetteur
    {
        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("Plancher et plafond chauffant ou rafraichissant intégrés au bâti d'inertie forte")]
        Plancher_et_plafond_chauffant_ou_rafraichissants_integres_au_bati_inertie_forte = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Radiateurs, plafonds chauffants ou rafraichissants d'inertie moyenne")]
        Radiateurs_et_plafonds_chauffants_ou_rafraichissants_inertie_moyenne = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("Ventilo-convecteurs, plafonds chauffants ou rafraichissants d'inertie faible")]
        VCV_et_plafonds_chauffants_ou_rafraichissants_inertie_faible = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("Systèmes à air")]
        Systemes_a_air = 4
    }
}
