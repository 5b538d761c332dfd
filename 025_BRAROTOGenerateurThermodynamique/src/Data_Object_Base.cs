/*
 * Abstract base for data objects: Index and Name are read/write wrappers over the protected fields
 * m_Id and m_Name, which derived classes may also set directly; only Name carries a
 * CSTB_Data_Property title.
 */
using System;
using CSTB_Data;
using System.Xml.Serialization;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    public abstract class Data_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        public Data_Object_Base()
        { }

        ~Data_Object_Base()
        {
        }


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
    }
}
