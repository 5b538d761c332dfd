// Stand-in for the calculation engine: reflection helpers the engine uses to reach plug-in members
// by name (the plug-ins do not all declare the interfaces their members belong to), and the
// ISortieMoteur objects it hands to them.
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using RT2012.Extensions;

namespace RT2012
{
    internal static class Acces
    {
        const BindingFlags Public = BindingFlags.Instance | BindingFlags.Public;
        const BindingFlags Tout = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly;

        /// <summary>A public instance method, else an explicit interface implementation of that name.</summary>
        public static MethodInfo Methode(Type t, string aNom, int aNbParametres)
        {
            MethodInfo m = t.GetMethods(Public).FirstOrDefault(x => x.Name == aNom && x.GetParameters().Length == aNbParametres);
            if (m != null) return m;
            for (Type c = t; c != null; c = c.BaseType)
            {
                m = c.GetMethods(Tout).FirstOrDefault(x => x.Name.EndsWith("." + aNom) && x.GetParameters().Length == aNbParametres);
                if (m != null) return m;
            }
            return null;
        }

        /// <summary>A public instance property (the most derived one), else an explicit implementation.</summary>
        public static PropertyInfo Propriete(Type t, string aNom)
        {
            for (Type c = t; c != null; c = c.BaseType)
            {
                PropertyInfo p = c.GetProperties(Tout).FirstOrDefault(x => x.Name == aNom && x.GetIndexParameters().Length == 0
                                                                           && (x.GetGetMethod() != null || x.GetSetMethod() != null));
                if (p != null) return p;
            }
            for (Type c = t; c != null; c = c.BaseType)
            {
                PropertyInfo p = c.GetProperties(Tout).FirstOrDefault(x => x.Name.EndsWith("." + aNom) && x.GetIndexParameters().Length == 0);
                if (p != null) return p;
            }
            return null;
        }

        public static object Appeler(object o, MethodInfo m, params object[] aArgs)
        {
            try { return m.Invoke(o, aArgs); }
            catch (TargetInvocationException e) { ExceptionDispatchInfo.Capture(e.InnerException).Throw(); throw; }
        }

        public static object Lire(object o, PropertyInfo p)
        {
            MethodInfo g = p == null ? null : p.GetGetMethod(true);
            if (g == null) return null;
            return Appeler(o, g);
        }

        public static void Ecrire(object o, PropertyInfo p, object aValeur)
        {
            MethodInfo s = p == null ? null : p.GetSetMethod(true);
            if (s == null) return;
            Appeler(o, s, aValeur);
        }

        /// <summary>The value of a numeric or boolean property as a double, or null when absent.</summary>
        public static double? LireReel(object o, string aNom)
        {
            PropertyInfo p = Propriete(o.GetType(), aNom);
            if (p == null || p.GetGetMethod(true) == null) return null;
            object v = Lire(o, p);
            if (v is double) return (double)v;
            if (v is int) return (int)v;
            if (v is float) return (float)v;
            if (v is bool) return (bool)v ? 1 : 0;
            if (v is Enum) return Convert.ToInt32(v);
            return null;
        }

        public static void EcrireSiPresent(object o, string aNom, object aValeur)
        {
            PropertyInfo p = Propriete(o.GetType(), aNom);
            if (p != null && p.GetSetMethod(true) != null && p.PropertyType.IsInstanceOfType(aValeur))
                Ecrire(o, p, aValeur);
        }
    }

    /// <summary>An engine output a plug-in reads: the current value of one climate or calendar series.</summary>
    internal class Sortie<T> : ISortieMoteur<T>
    {
        private readonly Func<double> m_Source;
        public Sortie(Func<double> aSource) { m_Source = aSource; }

        public T Valeur
        {
            get
            {
                double v = m_Source();
                Type t = typeof(T);
                if (t == typeof(double)) return (T)(object)v;
                if (t == typeof(int)) return (T)(object)(int)Math.Round(v);
                if (t.IsEnum) return (T)Enum.ToObject(t, (int)Math.Round(v));
                return (T)Convert.ChangeType(v, t);
            }
        }
    }
}
