/*
 * Abstract base holding a protected id and name behind read-only properties, so only derived
 * classes can assign them.
 */
using System;

namespace LorreNex
{
    public abstract class Moteur_Object_Base
    {
        #region Champs prives de la classe

        protected int m_Id;
        protected string m_Name;

        #endregion

        #region Proprietes publiques

        /// <summary>
        /// Returns m_Id, which stays 0 until a derived class assigns it.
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

        #region Constructeur/Destructeur

        public Moteur_Object_Base()
        {
        }

        ~Moteur_Object_Base()
        {
        }

        #endregion

    }
}
