/*
 * Base class for internal engine objects: keeps an index and a name in protected fields exposed
 * through get-only properties. Only derived classes can assign them, unlike Data_Object_Base,
 * whose properties also have setters.
 */
namespace BRAROTO_GenerateurThermodynamiqueDoubleService
{
    internal abstract class Moteur_Object_Base
    {

        #region Fields

        protected int m_Id;
        protected string m_Name;

        #endregion

        #region Properties

        /// <summary>
        /// The object's index
        /// </summary>
        public int Index
        {
            get { return m_Id; }
        }

        /// <summary>
        /// The object's name
        /// </summary>
        public string Name
        {
            get { return m_Name; }
        }

        #endregion

        public Moteur_Object_Base()
        {
        }

        ~Moteur_Object_Base()
        {
        }

    }
   
}
