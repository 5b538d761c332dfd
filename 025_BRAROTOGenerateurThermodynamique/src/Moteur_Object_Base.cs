/*
 * Internal abstract base whose Index and Name have getters only, so only derived classes can
 * assign them, through the protected fields m_Id and m_Name.
 */
using System;

namespace BRAROTO_GenerateurThermodynamiqueGazDoubleService
{
    internal abstract class Moteur_Object_Base
    {
        protected int m_Id;
        protected string m_Name;

        public int Index
        {
            get { return m_Id; }
        }

        public string Name
        {
            get { return m_Name; }
        }

        public Moteur_Object_Base()
        { }

        ~Moteur_Object_Base()
        {
        }
    }
}
