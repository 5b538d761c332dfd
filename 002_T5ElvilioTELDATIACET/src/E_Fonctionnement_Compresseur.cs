namespace T5_Elvilio_TELDATIA_CET
{
    /// <summary>
    /// Ce type d'énumération spécifie le fonctionnement du compresseur.
    /// </summary>
    public enum E_Fonctionnement_Compresseur
    {
        /// <summary>
        /// Fonctionnement par défaut du compresseur
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement par défaut du compresseur")]
        [System.Xml.Serialization.XmlEnum("0")]
        Valeur_Par_Defaut,

        /// <summary>
        /// Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement en mode continu du compresseur ou en cycle marche arrêt du compresseur")]
        [System.Xml.Serialization.XmlEnum("1")]
        Fonctionnement_mode_continu_compresseur,

        /// <summary>
        /// Fonctionnement en cycle marche arrêt du compresseur
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Fonctionnement en cycle marche arrêt du compresseur")]
        [System.Xml.Serialization.XmlEnum("2")]
        Fonctionnement_cycle_marche_arret_compresseur,
    }
}
