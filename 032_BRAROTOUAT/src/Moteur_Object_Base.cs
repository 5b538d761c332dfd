/*
 * Abstract base for engine-side objects: Name and Index have only getters, so only derived classes
 * can set them, by writing the protected fields m_Name and m_Id.
 */
using System;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_UAT
{
    public abstract class Moteur_Object_Base
    {
        protected Int32 m_Id;

        protected String m_Name;

        #region Accesseurs
        public Int32 Index
        {
            get { return m_Id; }
        }

        public String Name
        {
            get { return m_Name; }
        }

        #endregion


        #region Constructeurs

        public Moteur_Object_Base()
        {

        }

        ~Moteur_Object_Base()
        {

        }

        #endregion


    }
}
