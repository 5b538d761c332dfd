// Stand-in for the calculation engine's enumerations (namespace RT2012.Extensions and
// RT2012.Extensions.Enums). The plug-ins name the same meaning under different spellings; every
// spelling used is declared here and names of one meaning share one value, so that comparisons
// between them hold (e.g. Ecs == Fonctionnement_ECS_seule). Enums the data objects carry are
// written in project XML as their number ("0", "1", ...), like the plug-ins' own enums.
using System.Xml.Serialization;

namespace RT2012.Extensions
{
    /// <summary>Energy carriers (key of RT_Consommations_Energies).</summary>
    public enum RT_Types_Energies
    {
        Gaz = 2,
        // Electricity: 4 (029's generated name EnumEnergie_4 gives the number).
        Electricite = 4,
        Elec = Electricite,
        Electricité = Electricite,
        Electrique = Electricite,
        T_ELECTRICITE = Electricite,
        EC = Electricite,
        Electricite_Reference = Electricite,
        EnumEnergie_4 = Electricite,
        Q_Cef = Electricite,
        // Auxiliary electricity counted apart.
        Auxiliaires = 10,
        auxiliairesCollectifs = Auxiliaires,
    }

    /// <summary>Function of a generator (the titles of the data give 3 = hot water only, 4 = heating and hot water).</summary>
    public enum RT_Types_Fonctionnements_Generateur
    {
        Chauffage = 1,
        Froid = 2,
        PAC = Froid,
        ECS = 3,
        Ecs = ECS,
        ecs = ECS,
        Fonctionnement_ECS_seule = ECS,
        Production_ECS_Seule = ECS,
        Chauffage_et_ECS = 4,
        Chauffage_ECS = Chauffage_et_ECS,
        EcsetCh = Chauffage_et_ECS,
        Fonctionnement_chauffage_ECS = Chauffage_et_ECS,
        Production_Chauffage_Ecs = Chauffage_et_ECS,
        Production_ECS_et_Chauffage = Chauffage_et_ECS,
        ecs_chauffage = Chauffage_et_ECS,
        doubleservice = Chauffage_et_ECS,
        Chauffage_Refroidissement = 5,
        ChFr = Chauffage_Refroidissement,
        Production_Chauffage_Froid_ECS = 6,
        Multiple = Production_Chauffage_Froid_ECS,
        EnumFonctionnement_6 = Production_Chauffage_Froid_ECS,
        ECS_OR_HP_DEDUCTION = 7,
        Intermittent = 8,
        Dynamique = 9,
        Production_Runtime = 10,
    }

    /// <summary>Downstream fluid (titles: "Eau(1)").</summary>
    public enum E_Id_Fluide
    {
        Eau = 1,
        EAU = Eau,
        Fl_Eau = Eau,
        EnumIdFluide_1 = Eau,
        Eau_Pour_Ecs = Eau,
        AIR = 2,
        AirExterieur = AIR,
    }

    /// <summary>Upstream fluid (titles: "Eau (1)", "Air(2)").</summary>
    public enum RT_Id_Fl_Amont
    {
        NON_CONCERNE = 0,
        Sans_Distinction = NON_CONCERNE,
        Eau = 1,
        EAU = Eau,
        Fl_Eau = Eau,
        Eau_Amont = Eau,
        Air = 2,
        AIR = Air,
        Fl_Air = Air,
        Id_Fluide_Air = Air,
        Air_exterieur = Air,
        Sol = 3,
        Fl_Eau_Glycole = 4,
        EAU_GLYCOLEE_LIGNE_EAU_OU_HP_REC = Fl_Eau_Glycole,
        AirExtrait = 5,
    }

    /// <summary>Fluid of an upstream source (008 maps these to 1/2/3).</summary>
    public enum RT_Type_Fluide { [XmlEnum("1")] EAU = 1, [XmlEnum("2")] AIR = 2, [XmlEnum("3")] SOLAIRE_THERMIQUE = 3 }

    public enum RT_Types_Source_Amont_Air { [XmlEnum("1")] EXTERIEUR = 1, [XmlEnum("2")] EXTRAIT = 2 }

    public enum RT_Source_Amont_Eau { [XmlEnum("1")] RESEAU = 1, [XmlEnum("2")] NAPPE = 2 }

    public enum RT_Oui_Non { [XmlEnum("0")] NON = 0, [XmlEnum("1")] OUI = 1 }

    /// <summary>Night over-ventilation: 0 none, 1 summer only, 2 all year.</summary>
    public enum RT_Type_Rafnoc { [XmlEnum("0")] Pas_de_Rafnoc = 0, [XmlEnum("1")] Ete = 1, [XmlEnum("2")] Toute_Annee = 2 }

    public enum RT_Type_Ven_Meca { [XmlEnum("1")] SF_HY = 1, [XmlEnum("2")] BRAROTO_UAT = 2 }

    public enum RT_Type_Echangeur_Ventilation { [XmlEnum("0")] SIMPLIFIE = 0, [XmlEnum("1")] Double_Flux = 1 }

    public enum RT_Type_Echangeur_Detaille { [XmlEnum("0")] Aucun = 0, [XmlEnum("1")] CONTRE_COURANT = 1, [XmlEnum("2")] COURANTS_PARALLELES = 2 }

    public enum RT_Certificat_Efficacite_Echangeur { [XmlEnum("0")] NON = 0, [XmlEnum("1")] OUI = 1, [XmlEnum("2")] OUI_EN_COURS = 2, [XmlEnum("3")] MPCEE = 3, [XmlEnum("4")] CoolPac = 4 }

    public enum RT_Gestion_Thermostat_Ballon { [XmlEnum("0")] RT_Th_Standard = 0, [XmlEnum("1")] RT_Th_Etendu = 1 }

    public enum RT_Gestion_Thermostat_Ballon_Extension { [XmlEnum("0")] RT_Th_Standard = 0, [XmlEnum("1")] RT_Th_Etendu = 1 }

    /// <summary>Climate values the engine pushes into the plug-ins (see RT_SortieClimatAttribute).</summary>
    public enum RT_Types_SortiesClimat
    {
        // outdoor air temperature, °C
        Text = 1,
        TEMP_EXT = Text,
        TEMP_EXT_INST = Text,
        Temperature = Text,
        Theta_ext = Text,
        Te = Text,
        // base (design) outdoor temperature, °C
        TEMP_EXT_BASE = 2,
        // cold-water temperature, °C
        Teau = 3,
        TEMP_CW = Teau,
        TEMP_EAU = Teau,
        // outdoor air density, kg/m3
        Masse_volumique = 4,
        RHO_EXT = Masse_volumique,
        // outdoor specific humidity, kg/kg
        Humidite_Specifique = 5,
        Wext = Humidite_Specifique,
        HUMID_EXT = Humidite_Specifique,
        // Hs (solar height term, tested against 0.01 by 024)
        Hs = 6,
        // sky temperature, °C
        Te_ciel = 7,
    }

    /// <summary>Calendar values the engine pushes into the plug-ins (see RT_SortieCalendrierAttribute).</summary>
    public enum RT_Types_SortiesCalendrier
    {
        // legal hour 0..23
        HL = 1,
        HEURE_LEGALE = HL,
        Heure_legal = HL,
        Heure_legale = HL,
        Heure_Legal = HL,
        // month (RT_Mois, January = 1)
        Mois = 2,
        MOIS = Mois,
        NUM_MOIS = Mois,
        NumMois = Mois,
        // day of month 1..31
        Jour_du_mois = 3,
        NUM_JOUR = Jour_du_mois,
        NumJour = Jour_du_mois,
        Jour_Mois = Jour_du_mois,
        // day of week (RT_Jour, Monday = 1)
        Jour_de_la_semaine = 4,
        NumJour_sem = Jour_de_la_semaine,
        Jour_Semaine = Jour_de_la_semaine,
        // time-step index 0..n-1
        Pastemps = 5,
        NUM_PAS_TEMPS = Pastemps,
        Temps_du_pas_de_temps = Pastemps,
        T_Simul = Pastemps,
        SIMUL = Pastemps,
        // winter-time hour 0..23 (the stand-in's calendar has no summer time: same as the legal hour)
        Heure_Hiver = 6,
    }

    /// <summary>Month; 024 indexes 13-element arrays with it, so January = 1.</summary>
    public enum RT_Mois { Janvier = 1, Fevrier, Mars, Avril, Mai, Juin, Juillet, Aout, Septembre, Octobre, Novembre, Decembre }

    /// <summary>Day of the week, Monday = 1.</summary>
    public enum RT_Jour { Lundi = 1, Mardi, Mercredi, Jeudi, Vendredi, Samedi, Dimanche }
}

namespace RT2012.Extensions.Enums
{
    using System.Xml.Serialization;

    /// <summary>Management of the secondary heating loop temperature (002).</summary>
    public enum RT_Gest_2nd_Ch { [XmlEnum("0")] Constant = 0, [XmlEnum("1")] Variable = 1, [XmlEnum("2")] Variable_apres_mesure = 2 }
}
