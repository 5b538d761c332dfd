/*
 * Base class for data objects: keeps an integer index and a name in protected fields that
 * subclasses may set directly, exposing both through read/write properties. Only Name carries the
 * CSTB_Data_Property attribute.
 */
using System;

namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    public abstract class Data_Object_Base
    {

        #region Fields

        protected int m_Id;
        protected string m_Name;

        #endregion

        public Data_Object_Base()
        {
        }

        ~Data_Object_Base()
        {
        }

        #region Properties

        /// <summary>
        /// The object's index
        /// </summary>
        public int Index
        {
            get { return m_Id; }
            set { m_Id = value; }
        }

        /// <summary>
        /// The object's name
        /// </summary>
        [CSTB_Data.CSTB_Data_Property(Title = "Nom de l'objet")]
        public string Name
        {
            get { return m_Name; }
            set { m_Name = value; }
        }

        #endregion // Proprierties
    }
}
