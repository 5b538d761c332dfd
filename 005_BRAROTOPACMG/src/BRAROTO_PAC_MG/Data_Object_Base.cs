/*
 * Abstract base for data objects that holds an integer index and a name, both readable and
 * writable from outside; only the name is tagged with a CSTB_Data property title.
 */
using System;
using RT2012.Extensions;
using CSTB_Data;

namespace BRAROTO_PAC_MG
{
    public abstract class Data_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        #region Constructeur/Destructeur
        public Data_Object_Base() { }
        ~Data_Object_Base() { }

        #endregion

        #region Accesseurs
        /// <summary>
        /// Index is backed by m_Id, so the two names refer to one value.
        /// </summary>
        public int Index
        {
            get { return m_Id; }
            set { m_Id = value; }
        }

        [CSTB_Data_Property(Title = "Nom de l'objet")]
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }
        #endregion

    }
}
