using System;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    /// <summary>
    /// Class de base pour les objets de donnée (admission, emission, distribution,...)
    /// </summary>
    abstract public class Data_Object_Base
    {
        #region variables privées

        // Id
        protected int m_Id;

        // Nom de l'objet
        protected string m_Name;

        #endregion

        #region constructeurs

        /// <summary>
        /// Constructeur par défaut
        /// </summary>
        public Data_Object_Base()
        {
        }

        /// <summary>
        /// Destructeur
        /// </summary>
        ~Data_Object_Base()
        {
        }
        #endregion

        #region propriétés

        /// <summary>
        /// Index
        /// </summary>
        public int Index
        {
            // No range or uniqueness check is made here; any int is stored, and it stays 0 until
            // set.
            get { return m_Id; }
            set { m_Id = value; }
        }


        /// <summary>
        /// Nom de l'objet
        /// </summary>
        [CSTB_Data_Property(Title = "Nom de l'objet")]
        public string Name
        {
            // Returns null until a name is assigned; the CSTB_Data_Property title above is the
            // label under which this value is shown.
            get { return m_Name; }
            // Null or empty names are stored as given, with no trimming or validation.
            set { m_Name = value; }
        }

        #endregion
    }
}
