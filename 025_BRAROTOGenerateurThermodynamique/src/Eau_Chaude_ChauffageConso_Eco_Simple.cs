using System.Xml.Serialization;


namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Existe_Valeur_Certifiee
    {
        /// <remarks/>
        [XmlEnum("0")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Sans objet")]
        sans_objet,
        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Il existe des valeurs de performance certifiées ou mesurées")]
        Val_Perf_Certifiee_ou_Mesuree,
        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Il n’existe aucune valeur certifiée ou mesurée")]
        Aucune_Val_Per_Certifiee_ou_Mesuree,
    }

    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Oui_Non
    {
        /// <remarks/>
        [XmlEnum("0")]
        Non,
        /// <remarks/>
        [XmlEnum("1")]
        Oui,
    }
    /// <remarks/>
    [System.SerializableAttribute()]    
    public enum E_Emetteur
    {

        /// <remarks/>
        [XmlEnum("0")]
        Sans_objet,
        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Plancher et plafond chauffant ou rafraichissant intégrés au bâti d'inertie forte")]
        Plancher_et_plafond_chauffant_ou_rafraichissant_integres_au_bati_inertie_forte,
        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Radiateurs, plafonds chauffants ou rafraichissant d'inertie moyenne")]
        Radiateurs_et_plafonds_chauffants_ou_rafraichissant_d_inertie_moyenne,
        /// <remarks/>
        [XmlEnum("3")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Ventilo-convecteurs, plafonds chauffants ou rafraichissant d'inertie faible")]
        VCV_plafonds_chauffants_ou_rafraichissant_d_inertie_faible,
        /// <remarks/>
        [XmlEnum("4")]
        [CSTB_Data.CSTB_Data_EnumAttribute("Systèmes à air")]
        systemes_a_air,

    }

    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Temperatures_Aval_Air_Eau_Haute_Temperature_Ch
    {

        /// <remarks/>
        [XmlEnum("0")]
        Sans_objet,

        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C")]
        Soixante_celsius,

        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C, 50°C")]
        Soixante_celsius_Cinquante_celsius,

        /// <remarks/>
        [XmlEnum("3")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C, 50°C, 45°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius,

        /// <remarks/>
        [XmlEnum("4")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C, 50°C, 45°C, 35°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius,

        /// <remarks/>
        [XmlEnum("5")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C ,50°C, 45°C, 35°C, 30°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius_Trente_celsius,

    }
    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Temperatures_Amont_Air_Eau_Haute_Temperature
    {

        /// <remarks/>
        [XmlEnum("0")]
        Sans_objet,

        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("7°C")]
        Sept_celsius,

        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-7°C, 7°C")]
        Moins_Sept_celsius_Sept_celsius,

        /// <remarks/>
        [XmlEnum("3")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-7°C, 2°C, 7°C")]
        Moins_Sept_celsius_Deux_celsius_Sept_celsius,

        /// <remarks/>
        [XmlEnum("4")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-7°C, 2°C; 7°C, 20°C")]
        Moins_Sept_celsius_Deux_celsius_Sept_celsius_Vingt_celsius,

        /// <remarks/>
        [XmlEnum("5")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-15°C, -7°C, 2°C, 7°C, 20°C")]
        Moins_Quinze_celsius_Moins_Sept_celsius_Deux_celsius_Sept_celsius_Vingt_celsius,

    }

    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Temperatures_Aval_Air_Eau_Haute_Temperature_Ecs
    {

        /// <remarks/>
        [XmlEnum("0")]
        Sans_objet,

        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C")]
        Soixante_celsius,

        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C, 50°C")]
        Soixante_celsius_Cinquante_celsius,

        /// <remarks/>
        [XmlEnum("3")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C, 50°C, 45°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius,

        /// <remarks/>
        [XmlEnum("4")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C, 50°C, 45°C, 35°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius,

        /// <remarks/>
        [XmlEnum("5")]
        [CSTB_Data.CSTB_Data_EnumAttribute("60°C ,50°C, 45°C, 35°C, 30°C")]
        Soixante_celsius_Cinquante_celsius_Quarante_cinq_celsius_Trente_cinq_celsius_Trente_celsius,

    }

    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Temperatures_Amont_Eau_Eau
    {

        /// <remarks/>
        [XmlEnum("0")]
        Sans_objet,

        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("7.5°C")]
        Sept_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("7.5°C, 2.5°C")]
        Sept_et_demi_celsius_Deux_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("3")]
        [CSTB_Data.CSTB_Data_EnumAttribute("7.5°C, 2.5°C, 12.5°C")]
        Sept_et_demi_celsius_Deux_et_demi_celsius_Douze_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("4")]
        [CSTB_Data.CSTB_Data_EnumAttribute("7.5°C, 2.5°C, 12.5°C, 17.5°C")]
        Sept_et_demi_celsius_Deux_et_demi_celsius_Douze_et_demi_celsius_Dix_Spet_et_demi_celsius,

    }

    /// <remarks/>
    [System.SerializableAttribute()]
    public enum E_Temperatures_Amont_Eau_Glycolee_Eau_Haute_Temperature
    {

        /// <remarks/>
        [XmlEnum("0")]
        Sans_objet,

        /// <remarks/>
        [XmlEnum("1")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-2.5°C")]
        Moins_Deux_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("2")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-2.5°C, 2.5°C")]
        Moins_Deux_et_demi_celsius_Deux_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("3")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-2.5°C, 2.5°C, 7.5°C")]
        Moins_Deux_et_demi_celsius_Deux_et_demi_celsius_Sept_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("4")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-2.5°C, 2.5°C, 7.5°C, 12.5°C")]
        Moins_Deux_et_demi_celsius_Deux_et_demi_celsius_Sept_et_demi_celsius_Douze_et_demi_celsius,

        /// <remarks/>
        [XmlEnum("5")]
        [CSTB_Data.CSTB_Data_EnumAttribute("-2.5°C, 2.5°C, 7.5°C, 12.5°C, 17.5°C")]
        Moins_Deux_et_demi_celsius_Deux_et_demi_celsius_Sept_et_demi_celsius_Douze_et_demi_celsius_Dix_Spet_et_demi_celsius,

    }

/// <remarks/>
[System.SerializableAttribute()]
public enum E_Fonctionnement_Bruleur
{

    /// <remarks/>
    [XmlEnum("0")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Sans objet")]
    Sans_objet,

    /// <remarks/>
    [XmlEnum("1")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement en mode continu du brûleur ou en cycles marche arrêt")]
    Fonctionnement_mode_continu_bruleur_ou_cycles_marche_arret,

    /// <remarks/>
    [XmlEnum("2")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement en cycles marche arrêt du brûleur")]
    Fonctionnement_cycles_marche_arret_bruleur,

}
/// <remarks/>
[System.SerializableAttribute()]
public enum E_Fonctionnement_Compresseur
{

    /// <remarks/>
    [XmlEnum("0")]
    Sans_objet,

    /// <remarks/>
    [XmlEnum("1")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
    Fonctionnement_mode_continu_compresseur,

    /// <remarks/>
    [XmlEnum("2")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement en cycle marche arrêt du compresseur")]
    Fonctionnement_cycle_marche_arret_compresseur,

}

/// <remarks/>
[System.SerializableAttribute()]
public enum E_Systeme_Thermodynamique_Gaz_Double_Service {

    /// <remarks/>
    [XmlEnum("0")]
    Sans_objet,

    /// <remarks/>
    [XmlEnum("1")]
    [CSTB_Data.CSTB_Data_EnumAttribute("gahp air / eau haute température")]
    gahp_air_eau_haute_temperature,

    /// <remarks/>
    [XmlEnum("2")]
    [CSTB_Data.CSTB_Data_EnumAttribute("gahp eau glycolee / eau haute température")]
    Gahp_eau_glycolee_eau_haute_temperature,

    /// <remarks/>
    [XmlEnum("3")]
    [CSTB_Data.CSTB_Data_EnumAttribute("gahp eau / eau ")]
    Gahp_eau_eau,

}
/// <remarks/>
[System.SerializableAttribute()]
public enum E_Lim_T
{

    /// <remarks/>
    [XmlEnum("0")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Pas de limite des températures de sources")]
    Pas_de_limite,

    /// <remarks/>
    [XmlEnum("1")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Arrêt sur les limites des deux température de source simultanément")]
    Limite_sur_Tmax_et_Tmin,

    /// <remarks/>
    [XmlEnum("2")]
    [CSTB_Data.CSTB_Data_EnumAttribute("Arrêt sur la limite de l'une ou l'autre température de source")]
    Limite_sur_Tmax_ou_Tmin,

}

}
