namespace T5_Elvilio_TELDATIA_CET
{
    /// <summary>
    /// Ce type d'énumération donne l'origine du choix du type de composant utilisé parmi valeur certifiée, valeur justifiée, valeur déclarée ou par défaut.
    /// </summary>
    public enum E_Valeur_Certifiee_Justifiee_Declaree_Defaut
    {
        /// <summary>
        /// Valeur certifiée
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Valeur certifiée")]
        [System.Xml.Serialization.XmlEnum("0")]
        Valeur_Certifiee = 0,

        /// <summary>
        /// Valeur justifiée
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Valeur justifiée")]
        [System.Xml.Serialization.XmlEnum("1")]
        Valeur_Justifiee = 1,

        /// <summary>
        /// Valeur déclarée
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Valeur déclarée")]
        [System.Xml.Serialization.XmlEnum("2")]
        Valeur_Declaree = 2,

        /// <summary>
        /// Valeur par défaut
        /// </summary>
        [CSTB_Data.CSTB_Data_EnumAttribute("Valeur par défaut")]
        [System.Xml.Serialization.XmlEnum("3")]
        Valeur_Par_Defaut = 3,
    }
}
