/*
 * Abstract internal base for engine objects exposing index and name read-only; only derived
 * classes can set them through the protected fields.
 */
using System;

namespace BRAROTO_PAC_MG
{
    abstract class Moteur_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        #region Accesseurs
        /// <summary>
        /// No setters here, unlike Data_Object_Base.
        /// </summary>
        public int Index { get { return m_Id; } }
        public string Name { get { return m_Name; } }
        #endregion

        #region Constructeur/Destructeur
        public Moteur_Object_Base() { }

        ~Moteur_Object_Base() { }

        #endregion

    }
}
