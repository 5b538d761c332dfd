/*
 * Abstract base for data objects that holds a numeric identifier, exposed as Index, and a name,
 * exposed as Name. Both are plain read-write properties over protected fields that subclasses can
 * also set directly.
 */
using System;
using CSTB_Data;

namespace T5_Lormevex_Gestion_Appoint_Nuit
{
    public abstract class Data_Object_Base
    {
        #region Attributs
        protected int m_Id;
        protected string m_Name;
        #endregion

        #region constructeurs / destructeur
        /// <summary>
        /// Constructeur.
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

        #region Propriétés
        public int Index
        {
            get { return m_Id; }
            set { m_Id = value; }
        }

        /// <summary>
        /// Name is the only member here that carries the CSTB_Data_Property title attribute; Index
        /// has none.
        /// </summary>
        [CSTB_Data_Property(Title = "Nom de l'objet")]
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }
        #endregion

    }
}
