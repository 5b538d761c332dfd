/*
 * Abstract base that keeps an integer id and a name in protected fields. It exposes both as
 * read-write properties, and Name carries a CSTB_Data_Property title for display.
 */
using System;
using CSTB_Data;

namespace LorreNex
{
    public abstract class Data_Object_Base
    {
        #region Champs prives

        protected int m_Id;
        protected string m_Name;

        #endregion

        #region Constructeur/Destructeur

        public Data_Object_Base()
        {
        }
        ~Data_Object_Base()
        {
        }

        #endregion

        #region Proprietes publiques

        /// <summary>
        // Nom de l'objet
        /// </summary>
        [CSTB_Data_Property(Title = "Nom de l'objet")]
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }

        /// <summary>
        // Indice de l'objet
        /// </summary>
        public int Index
        {
            // Index is backed by m_Id; there is no separate index field, so Index and m_Id always
            // hold the same value.
            get { return m_Id; }
            set { m_Id = value; }
        }

        #endregion
    }
}
