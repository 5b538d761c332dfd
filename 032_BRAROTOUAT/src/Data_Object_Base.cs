/*
 * Abstract base that gives data objects a writable name and integer index, both exposed through
 * public setters so they can be read and assigned from outside.
 */
using System;
using System.Xml.Serialization;
using CSTB_Data;


namespace BRAROTO_UAT
{
    public abstract class Data_Object_Base
    {
        protected Int32 m_Id;

        protected String m_Name;

        #region Constructeur

        public Data_Object_Base()
        {

        }

        ~Data_Object_Base()
        {

        }

        #endregion

        #region Données

        [CSTB_Data_Property(Title = "Nom de l'objet")]
        public String Name
        {
            get { return m_Name; }
            set
            {
                m_Name = value;
            }
        }

        /// <summary>
        /// Index reads and writes m_Id, so a derived class writing m_Id directly changes Index too.
        /// </summary>
        public Int32 Index
        {
            get { return m_Id; }
            set
            {
                m_Id = value;            
            }
        }

        #endregion

    }


}
