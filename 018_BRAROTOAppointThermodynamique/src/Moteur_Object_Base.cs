namespace BRAROTO_Appoint_Thermodynamique
{
    /// <summary>
    /// Class de base pour les moteurs de l'appoint (admission, emission, distribution,...)
    /// </summary>
    abstract internal class Moteur_Object_Base
    {
        #region variables privées

        // Id
        protected int m_Id;

        // Nom de l'objet
        protected string m_Name;

        #endregion

        #region propriétés

        /// <summary>
        /// Index
        /// </summary>
        public int Index
        {
            // Read-only from outside; only derived engine classes can assign m_Id, and it is 0 if
            // they never do.
            get { return m_Id; }
        }

        /// <summary>
        /// Nom de l'objet
        /// </summary>
        public string Name
        {
            // Null until a derived class assigns m_Name, since no setter or constructor sets it.
            get { return m_Name; }
        }

        #endregion

        #region constructeurs

        /// <summary>
        /// Constructeur par défaut
        /// </summary>
        public Moteur_Object_Base()
        {
        }

        /// <summary>
        /// Destructeur
        /// </summary>
        ~Moteur_Object_Base()
        {
        }
        #endregion
    }
}
