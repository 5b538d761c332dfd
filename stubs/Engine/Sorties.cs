// Stand-in for the calculation engine's output-injection types and energy table
// (namespace RT2012.Extensions).
using System;
using System.Collections.Generic;

namespace RT2012.Extensions
{
    /// <summary>A value the engine updates at each time step; the plug-ins read Valeur.</summary>
    public interface ISortieMoteur<T>
    {
        T Valeur { get; }
    }

    /// <summary>Marks an ISortieMoteur&lt;double&gt; property the engine feeds with a climate value.</summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class RT_SortieClimatAttribute : Attribute
    {
        public RT_SortieClimatAttribute(RT_Types_SortiesClimat aType) { Type = aType; }
        public RT_Types_SortiesClimat Type { get; private set; }
    }

    /// <summary>Marks an ISortieMoteur property the engine feeds with a calendar value.</summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class RT_SortieCalendrierAttribute : Attribute
    {
        public RT_SortieCalendrierAttribute(RT_Types_SortiesCalendrier aType) { Type = aType; }
        public RT_Types_SortiesCalendrier Type { get; private set; }
    }

    /// <summary>Consumption of one service per energy carrier, for one call or one hour (Wh).</summary>
    public class RT_Consommations_Energies
    {
        private readonly Dictionary<RT_Types_Energies, double> m_Valeurs = new Dictionary<RT_Types_Energies, double>();

        public double this[RT_Types_Energies aEnergie]
        {
            get { double v; return m_Valeurs.TryGetValue(aEnergie, out v) ? v : 0.0; }
            set { m_Valeurs[aEnergie] = value; }
        }

        public void Clear() { m_Valeurs.Clear(); }

        /// <summary>The carriers written so far (read by the engine when it writes the outputs).</summary>
        public IEnumerable<KeyValuePair<RT_Types_Energies, double>> Valeurs { get { return m_Valeurs; } }
    }

    /// <summary>Maximum power an upstream source can supply (implemented by 008, called by the engine).</summary>
    public delegate double D_Calcul_Puissance_Fournie_Maximale(double aRatioCop, RT_Types_Fonctionnements_Generateur aId_Fou_Gen = 0);
}
