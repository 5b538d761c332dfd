/*
 * Declares the coded choices for heat-pump input data: how source temperature limits stop the
 * machine, whether certified or measured performance values exist, the compressor operating mode,
 * the source technology, and which sets of upstream temperatures are given for heating, hot water
 * and cooling. Each member has an XmlEnum attribute, so XML serialization writes and reads the
 * digit string rather than the member name. Each member also carries a French label through
 * CSTB_Data_EnumAttribute.
 */
using System.Xml.Serialization;
using CSTB_Data;

namespace T5_LORMEVEX_PAC_TS
{
    /// <summary>
    /// Its numeric values 0, 1 and 2 match GenPac_Ecs.EnumLimTheta. Mode 1 stops the machine only
    /// when both source limits are crossed at once, and mode 2 stops it when either limit is
    /// crossed.
    /// </summary>
    public enum E_Lim_Theta
    {
        /// <summary>
        /// XmlEnum("0") makes the XML value "0" rather than "Pas_de_limite".
        /// </summary>
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Pas de limite des températures de sources")]
        Pas_de_limite = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("Arrêt sur les limites des deux températures de source simultanément")]
        Limite_Thetamax_et_Thetamin = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Arrêt sur la limite de l'une ou l'autre température de source")]
        Limite_Thetamax_ou_Thetamin = 2
    }

    /// <summary>
    /// No member has the value 0, so default(E_Existe_Valeur_Certifiee_Mesuree) is not a named
    /// member.
    /// </summary>
    public enum E_Existe_Valeur_Certifiee_Mesuree
    {
        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("Il existe des valeurs de performance certifiées ou mesurées")]
        Val_Perf_Certifiee_ou_Mesuree = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Il n’existe aucune valeur certifiée ou mesurée")]
        Aucune_Val_Perf_Certifiee_ou_Mesuree = 2
    }

    /// <summary>
    /// The values 1 and 2 match GenPac_Ecs.EnumFoncCompr. The label of value 1 covers both
    /// continuous running and on/off cycling.
    /// </summary>
    public enum E_Fonctionnement_Compresseur
    {
        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
        Fonctionnement_mode_continu_compresseur = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("Fonctionnement en cycle marche arrêt du compresseur")]
        Fonctionnement_cycle_marche_arret_compresseur = 2
    }

    /// <summary>
    /// The three technologies follow the same order as the Air_Eau, Eau_nappe_Eau and
    /// Eau_glycolee_Eau cases that the generator classes switch on.
    /// </summary>
    public enum E_Techno_PAC_TS
    {
        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("PAC TS Air extérieur/Eau")]
        PAC_TS_Air_exterieur_Eau = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("PAC TS Eau de nappe/Eau")]
        PAC_TS_Eau_nappe_Eau = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("PAC TS Eau glycolée/Eau")]
        PAC_TS_Eau_glycolee_Eau = 3
    }

    /// <summary>
    /// Each level adds one more upstream temperature point to the set, and 0 means the set does not
    /// apply. For example, level 3 lists -7, 2 and 7 °C.
    /// </summary>
    public enum E_Temperatures_Amont_Air_Eau_Ch
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("7°C")]
        Sept_celsius = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("-7°C, 7°C")]
        Moins_Sept_et_Sept_celsius = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("-7°C, 2°C, 7°C")]
        Moins_Sept_et_Deux_et_Sept_celsius = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("-7°C, 2°C, 7°C, 20°C")]
        Moins_Sept_et_Deux_et_Sept_et_Vingt_celsius = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("-15°C, -7°C, 2°C, 7°C, 20°C")]
        Moins_Quinze_et_Moins_Sept_et_Deux_et_Sept_et_Vingt_celsius = 5
    }

    /// <summary>
    /// The member names list the points in a different order from the labels. The labels give them
    /// in ascending order.
    /// </summary>
    public enum E_Temperatures_Amont_Air_Eau_Ecs
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("7°C")]
        Sept_celcius = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("2°C, 7°C")]
        Sept_et_Deux_celsius = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("2°C, 7°C, 20°C")]
        Sept_et_Deux_et_Vingt_celsius = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("-7°C, 2°C, 7°C, 20°C")]
        Sept_et_Deux_et_Vingt_et_Moins_Sept_celsius = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("-7°C, 2°C, 7°C, 20°C, 35°C")]
        Sept_et_Deux_et_Vingt_et_Moins_Sept_et_Trente_Cinq_celsius = 5
    }

    /// <summary>
    /// Upstream air temperature sets for cooling run from one point (35 °C) at level 1 to five
    /// points (5 to 45 °C) at level 5.
    /// </summary>
    public enum E_Temperatures_Amont_Air_Eau_Fr
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("35°C")]
        Trente_cinq_celsius = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("25°C, 35°C")]
        Trente_cinq_et_Vingt_cinq_celcius = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("15°C, 25°C, 35°C")]
        Trente_cinq_et_Quinze_et_Vingt_cinq_celsius = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("5°C, 15°C, 25°C, 35°C")]
        Trente_cinq_et_Quinze_et_Vingt_cinq_et_Cinq_celsius = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("5°C, 15°C, 25°C, 35°C, 45°C")]
        Trente_cinq_et_Quarante_cinq_et_Vingt_cinq_et_Quinze_et_Cinq_Celsius = 5
    }

    /// <summary>
    /// Water-to-water cooling sets use half-degree points, one more per level, from 32.5 °C alone
    /// up to five points at level 5.
    /// </summary>
    public enum E_Temperatures_Amont_Eau_Eau_Fr
    {
        [XmlEnum("0")]
        [CSTB_Data_EnumAttribute("Sans objet")]
        Sans_objet = 0,

        [XmlEnum("1")]
        [CSTB_Data_EnumAttribute("32.5°C")]
        Trente_deux_et_demi_celsius = 1,

        [XmlEnum("2")]
        [CSTB_Data_EnumAttribute("22.5°C, 32.5°C")]
        Vingt_deux_et_demi_et_Trente_deux_et_demi_celsius = 2,

        [XmlEnum("3")]
        [CSTB_Data_EnumAttribute("12.5°C, 22.5°C, 32.5°C")]
        Douze_et_demi_et_Vingt_deux_et_demi_et_Trente_deux_et_demi_celsius = 3,

        [XmlEnum("4")]
        [CSTB_Data_EnumAttribute("2.5°C, 12.5°C, 22.5°C, 32.5°")]
        Deux_et_demi_et_Douze_et_demi_et_Vingt_deux_et_demi_et_Trente_deux_et_demi_celsius = 4,

        [XmlEnum("5")]
        [CSTB_Data_EnumAttribute("2.5°C, 12.5°C, 22.5°C, 32.5, 42.5°C")]
        Deux_et_demi_et_Douze_et_demi_et_Vingt_deux_et_demi_et_Trente_deux_et_demi_et_Quarante_deux_et_demi_celsius = 5
    }
}
