namespace T5_LORMEVEX_PAC_TS
{
    /// <summary>
    /// Base des objets de données : identifiant et nom du composant.
    /// </summary>
    public abstract class Data_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        [CSTB_Data.CSTB_Data_Property(Title = "Identifiant unique d'un composant")]
        public int Index
        {
            get { return m_Id; }
            set { m_Id = value; }
        }

        [CSTB_Data.CSTB_Data_Property(Title = "Nom du composant")]
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }
    }
}
