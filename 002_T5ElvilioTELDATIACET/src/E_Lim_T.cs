namespace T5_Elvilio_TELDATIA_CET
{
    /// <summary>
    /// Ce type d'énumération spécifie le mode d'arrêt du compresseur selon limites des températures de sources.
    /// </summary>
    public enum E_Lim_T
    {
        /// <summary>
        /// Pas de limite des températures de sources
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Pas de limite des températures de sources")]
        [System.Xml.Serialization.XmlEnum("0")]
        Pas_de_limite,

        /// <summary>
        /// Arrêt sur les limites des deux températures de source simultanément
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Arrêt sur les limites des deux températures de source simultanément")]
        [System.Xml.Serialization.XmlEnum("1")]
        Limite_sur_Tmax_et_Tmin,

        /// <summary>
        /// Arrêt sur la limite de l'une ou l'autre température de source
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Arrêt sur la limite de l'une ou l'autre température de source")]
        [System.Xml.Serialization.XmlEnum("2")]
        Limite_sur_Tmax_ou_Tmin,
    }
}
