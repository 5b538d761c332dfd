/*
 * Declares the coded choices read from the generator's XML input. Each member's XmlEnum string is
 * what XML serialization reads and writes, so renumbering a member changes how stored files load,
 * and CSTB_Data_Enum holds its displayed label. The calculation class branches on the compressor
 * mode, value status and temperature limit enums while converting its input data and while setting
 * full-load output.
 */
using CSTB_Data;
using System.Xml.Serialization;

namespace BRAROTO_PAC_ECS_Eauglycolee_Eau
{
    public enum E_Emetteur
    {
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("Plancher et plafond chauffant ou rafraichissant intégrés au bâti d'inertie forte")]
        Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Radiateurs, plafonds chauffants ou rafraichissant d'inertie moyenne")]
        Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne,

        [XmlEnum("3")]
        [CSTB_Data_Enum("Ventilo-convecteurs, plafonds chauffants ou rafraichissant d'inertie faible")]
        VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible,

        [XmlEnum("4")]
        [CSTB_Data_Enum("Systèmes à air")]
        systemes_a_air
    }

    /// <summary>
    /// Initialise picks the continuous or on/off part-load routine from this value, and Sans_objet
    /// reaching it throws NotSupportedException; a default Statut_Fonct_Part first forces the
    /// on/off cycle.
    /// </summary>
    public enum E_Fonctionnement_Compresseur
    {
        [XmlEnum("0")]
        Sans_objet,

        /// <summary>
        /// Continuous mode also reads LRcontmin and CCP_LRcontmin, whose handling depends on an
        /// E_Valeur_Certifie_Justifiee_Defaut status.
        /// </summary>
        [XmlEnum("1")]
        [CSTB_Data_Enum("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
        Fonctionnement_mode_continu_compresseur,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Fonctionnement en cycle marche arrêt du compresseur")]
        Fonctionnement_cycle_marche_arret_compresseur,
    }

    /// <summary>
    /// Each option's label lists the upstream temperatures it covers, so a higher option adds one
    /// more point to the set.
    /// </summary>
    public enum E_Temperatures_Amont_Eau_Glycolee_Eau_ECS
    {
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("-1.5°C")]
        Moins_Un_Point_Cinq_Celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C,  8.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("-1.5°C, 3.5°C, 8.5°C, -6.5°C, 13.5°C")]
        Moins_Un_Point_Cinq_Trois_Point_Cinq_Huit_Point_Cinq_Moins_Six_Point_Cinq_Treize_Cinq_Celsius
    }


    public enum E_Temperatures_Aval_Eau_Glycolee_Eau_ECS
    {
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("45°C")]
        Quarante_Cinq_celsius,

        [XmlEnum("2")]
        [CSTB_Data_Enum("45°C, 35°C")]
        Quarante_Cinq_et_Trente_Cinq_celsius,

        [XmlEnum("3")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C")]
        Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        [XmlEnum("4")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_celsius,

        [XmlEnum("5")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C, 15°C")]
        Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        [XmlEnum("6")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C, 15°C, 65°C")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_celsius,

        [XmlEnum("7")]
        [CSTB_Data_Enum("45°C, 35°C, 25°C, 55°C, 15°C, 65°C, 5°C")]
        Soixante_Cinq_Cinquante_Cinq_Quarante_Cinq_et_Trente_Cinq_et_vingt_Cinq_et_Quinze_et_Cinq_celsius
    }

    /// <summary>
    /// Unlike the other enums there is no Sans_objet, and certified is "0". Certified values are
    /// used as given, justified ones are corrected (LRcontmin + 0.05, CCP × 0.9, Taux × 1.1) and
    /// default ones are replaced by constants (LRcontmin 0.4, CCP 1.0, Taux 0.02).
    /// </summary>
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

    /// <summary>
    /// Only Valeur_Par_Defaut overrides the declared compressor mode; Sans_objet and
    /// Valeur_Declaree both keep it.
    /// </summary>
    public enum E_Valeur_Declaree_Defaut
    {
        [XmlEnum("0")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("Valeur déclarée")]
        Valeur_Declaree,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Valeur par défaut")]
        Valeur_Par_Defaut,
    }

    /// <summary>
    /// With Limite_sur_Tmax_ou_Tmin, full-load output drops to zero when the upstream temperature
    /// is below its minimum or the downstream one is above its maximum. Limite_sur_Tmax_et_Tmin
    /// needs both at once, and Pas_de_limite never zeroes it.
    /// </summary>
    public enum E_Lim_T
    {
        [XmlEnum("0")]
        [CSTB_Data_Enum("Pas de limite des températures de sources")]
        Pas_de_limite,

        [XmlEnum("1")]
        [CSTB_Data_Enum("Arrêt sur les limites des deux température de source simultanément")]//Tmax et Tmin
        Limite_sur_Tmax_et_Tmin,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Arrêt sur la limite de l'une ou l'autre température de source")]//Tmax ou Tmin
        Limite_sur_Tmax_ou_Tmin
    }

    public enum E_Existe_Valeur_Certifiee
    {
        [XmlEnum("0")]
        [CSTB_Data_Enum("Sans objet")]
        Sans_objet,

        [XmlEnum("1")]
        [CSTB_Data_Enum("Il existe des valeurs de performance certifiées ou mesurées")]
        Val_Perf_Certifiee_ou_Mesuree,

        [XmlEnum("2")]
        [CSTB_Data_Enum("Il n’existe aucune valeur certifiée ou mesurée")]
        Aucune_Val_Per_Certifiee_ou_Mesuree
    }
}
