/*
 * Abstract base for engine objects that holds an identifier and a name. Outside code can only read
 * them, so subclasses must set m_Id and m_Name directly.
 */
using System;

namespace T5_Lormevex_Gestion_Appoint_Nuit
{
    abstract class Moteur_Object_Base
    {
        #region Attributs
        protected int m_Id;
        protected string m_Name;

        #endregion

        #region Propriétés
        /// <summary>
        /// Read-only counterpart of Data_Object_Base.Index; nothing here copies the data object's
        /// values into these fields.
        /// </summary>
        public int Index
        {
            get { return m_Id; }
        }

        public string Name
        {
            get { return m_Name; }
        } 
        #endregion

        #region constructeurs / destructeur
        /// <summary>
        /// Constructeur.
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
