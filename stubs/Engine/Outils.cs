// Stand-in for the calculation engine's helpers Outils_Data (matrix <-> text) and
// Outils_Prepro_Generateur (full-load performance / absorbed-power matrices of heat pumps built
// from the pivot values). Own code written from the callers: the temperature axes and pivot nodes
// are those the plug-ins' own enum titles and nominal-cell reads give; the filling of the cells
// the data leaves empty follows a plain law of the stand-in (Carnot ratio for the performance,
// linear for the absorbed power), not any regulatory default table.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace RT2012.Extensions
{
    /// <summary>
    /// Text form of matrices used in project XML: values separated by spaces (invariant culture,
    /// '.' decimal), rows separated by ';'. Example: "1 2 3;4 5 6" is a 2x3 matrix.
    /// </summary>
    public class Outils_Data
    {
        private static readonly Outils_Data s_Instance = new Outils_Data();
        public static Outils_Data InstancePartagee { get { return s_Instance; } }

        private static readonly char[] s_Separateurs = { ' ', '\t', '\r', '\n' };

        public static string ConvertDoubleArrayToString(double[] aTableau)
        {
            if (aTableau == null) return string.Empty;
            return string.Join(" ", aTableau.Select(v => v.ToString("R", CultureInfo.InvariantCulture)));
        }

        public static double[] ConvertStringToDoubleArray(string aTexte)
        {
            if (string.IsNullOrWhiteSpace(aTexte)) return new double[0];
            return aTexte.Split(new[] { ' ', ';', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                         .Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
        }

        public string ConvertDouble2DArrayToString(double[,] aMatrice)
        {
            if (aMatrice == null) return string.Empty;
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < aMatrice.GetLength(0); i++)
            {
                if (i > 0) sb.Append(';');
                for (int j = 0; j < aMatrice.GetLength(1); j++)
                {
                    if (j > 0) sb.Append(' ');
                    sb.Append(aMatrice[i, j].ToString("R", CultureInfo.InvariantCulture));
                }
            }
            return sb.ToString();
        }

        public double[,] ConvertStringToDouble2DArray(string aTexte)
        {
            if (string.IsNullOrWhiteSpace(aTexte)) return new double[0, 0];
            string[][] lignes = aTexte.Split(';').Select(l => l.Split(s_Separateurs, StringSplitOptions.RemoveEmptyEntries))
                                      .Where(l => l.Length > 0).ToArray();
            int nbColonnes = lignes.Max(l => l.Length);
            double[,] m = new double[lignes.Length, nbColonnes];
            for (int i = 0; i < lignes.Length; i++)
                for (int j = 0; j < lignes[i].Length; j++)
                    m[i, j] = double.Parse(lignes[i][j], CultureInfo.InvariantCulture);
            return m;
        }
    }

    /// <summary>
    /// Builds the full-load matrices of a heat pump, indexed [downstream, upstream] (rows follow
    /// Val_Theta_Aval, columns Val_Theta_Amont, both ascending). Performance is dimensionless,
    /// absorbed power is returned in W (inputs and pivot values are in kW).
    /// Statut_Donnee 1 = certified/measured matrices given (used as given, COR 2 = justified cell
    /// derated by 10 %); any other value = built from the pivot values. Statut_Val_Pivot 1 =
    /// declared pivot (taken at 80 %, capped by the maximum usable value), otherwise the default
    /// pivot = 80 % of the maximum usable value. Cells left at 0 are filled from the pivot node.
    /// The temperature choice codes n say that the first n temperatures of the declaration order
    /// are given: in the certified case, a non-zero cell outside them is an error.
    /// Static methods return through out; the instance forms (ref or out) are the extension
    /// methods below, so that callers may use the class, InstancePartagee or new().
    /// </summary>
    public class Outils_Prepro_Generateur
    {
        private static readonly Outils_Prepro_Generateur s_Instance = new Outils_Prepro_Generateur();
        public static Outils_Prepro_Generateur InstancePartagee { get { return s_Instance; } }

        #region Machines

        /// <summary>Axes, pivot node, declaration order of the temperatures and filling law of one kind of machine.</summary>
        internal class Machine
        {
            public double[] Aval, Amont, OrdreAval, OrdreAmont;
            public int PivotAval, PivotAmont;
            /// <summary>Cooling machine: the downstream side is the cold side.</summary>
            public bool Froid;
            /// <summary>Exponent of the Carnot ratio (1 electric compression, smaller for gas absorption).</summary>
            public double Exposant = 1.0;
            /// <summary>Relative change of the absorbed power per K on the hot and on the cold side.</summary>
            public double PenteChaud = 0.010, PenteFroid = 0.005;

            public Machine(double[] aAval, double[] aOrdreAval, int aPivotAval, double[] aAmont, double[] aOrdreAmont, int aPivotAmont)
            {
                Aval = aAval; OrdreAval = aOrdreAval; PivotAval = aPivotAval;
                Amont = aAmont; OrdreAmont = aOrdreAmont; PivotAmont = aPivotAmont;
            }
        }

        internal static class Machines
        {
            static readonly double[] AvalCh = { 23.5, 32.5, 42.5, 51, 60 }, OrdreAvalCh = { 32.5, 42.5, 51, 23.5, 60 };
            static readonly double[] AvalEcs = { 5, 15, 25, 35, 45, 55, 65 }, OrdreAvalEcs = { 45, 35, 25, 55, 15, 65, 5 };
            static readonly double[] AmontAir = { -15, -7, 2, 7, 20 }, OrdreAmontAirCh = { 7, -7, 2, 20, -15 };
            static readonly double[] AmontAirEcs = { -7, 2, 7, 20, 35 }, OrdreAmontAirEcs = { 7, 2, 20, -7, 35 };
            static readonly double[] AmontNappe = { 3.5, 8.5, 13.5, 18.5 }, OrdreAmontNappe = { 8.5, 3.5, 13.5, 18.5 };
            static readonly double[] AmontGlycol = { -6.5, -1.5, 3.5, 8.5, 13.5 }, OrdreAmontGlycol = { -1.5, 3.5, 8.5, -6.5, 13.5 };
            static readonly double[] AmontInterieur = { 5, 10, 15, 20, 25, 30 };
            static readonly double[] AmontSol = { -4, 1.5, 4, 6.5 }, OrdreAmontSol = { 4, 1.5, -4, 6.5 };
            static readonly double[] AvalGahp = { 30, 35, 45, 50, 60 };

            public static readonly Machine Pac_air_exterieur_eau_Ch = new Machine(AvalCh, OrdreAvalCh, 1, AmontAir, OrdreAmontAirCh, 3);
            public static readonly Machine Pac_eau_de_nappe_eau_Ch = new Machine(AvalCh, OrdreAvalCh, 1, AmontNappe, OrdreAmontNappe, 1);
            public static readonly Machine Pac_eau_glycolee_eau_Ch = new Machine(AvalCh, OrdreAvalCh, 1, AmontGlycol, OrdreAmontGlycol, 1);
            public static readonly Machine Pac_air_exterieur_eau_Ecs = new Machine(AvalEcs, OrdreAvalEcs, 4, AmontAirEcs, OrdreAmontAirEcs, 2);
            public static readonly Machine Pac_eau_de_nappe_eau_Ecs = new Machine(AvalEcs, OrdreAvalEcs, 4, AmontNappe, OrdreAmontNappe, 1);
            public static readonly Machine Pac_eau_glycolee_eau_Ecs = new Machine(AvalEcs, OrdreAvalEcs, 4, AmontGlycol, OrdreAmontGlycol, 1);
            public static readonly Machine Pac_air_extrait_eau_Ecs = new Machine(AvalEcs, OrdreAvalEcs, 4, AmontInterieur, new double[] { 20, 15, 25, 10, 30, 5 }, 3);
            public static readonly Machine Pac_Air_Ambiant_eau_Ecs = new Machine(AvalEcs, OrdreAvalEcs, 4, AmontInterieur, new double[] { 15, 20, 10, 25, 30, 5 }, 2);
            public static readonly Machine Pac_air_exterieur_eau_Fr = new Machine(new double[] { 4, 7, 12, 18, 23 }, new double[] { 7, 12, 18, 4, 23 }, 1,
                                                                                  new double[] { 5, 15, 25, 35, 45 }, new double[] { 35, 25, 45, 15, 5 }, 3) { Froid = true };
            public static Machine Sol_eau(bool aEcs, int aPivotAval, int aPivotAmont)
            {
                return aEcs ? new Machine(AvalEcs, OrdreAvalEcs, aPivotAval, AmontSol, OrdreAmontSol, aPivotAmont)
                            : new Machine(AvalCh, OrdreAvalCh, aPivotAval, AmontSol, OrdreAmontSol, aPivotAmont);
            }
            static Machine Gahp(bool aEcs, double[] aAmont, double[] aOrdreAmont, int aPivotAmont)
            {
                return new Machine(AvalGahp, aEcs ? new double[] { 60, 50, 45, 35, 30 } : new double[] { 45, 60, 30, 35, 50 }, aEcs ? 4 : 2,
                                   aAmont, aOrdreAmont, aPivotAmont) { Exposant = 0.3, PenteChaud = 0, PenteFroid = 0 };
            }
            public static readonly Machine Gahp_air_eau_haute_temperature_Ch = Gahp(false, AmontAir, OrdreAmontAirCh, 3);
            public static readonly Machine Gahp_air_eau_haute_temperature_Ecs = Gahp(true, AmontAir, OrdreAmontAirCh, 3);
            public static readonly Machine Gahp_eau_glycolee_eau_haute_temperature_Ch = Gahp(false, new double[] { 0, 5, 10, 15 }, new double[] { 0, 5, 10, 15 }, 0);
            public static readonly Machine Gahp_eau_glycolee_eau_haute_temperature_Ecs = Gahp(true, new double[] { 0, 5, 10, 15 }, new double[] { 0, 5, 10, 15 }, 0);
            public static readonly Machine Gahp_eau_eau_Ch = Gahp(false, new double[] { 5, 10, 15, 20 }, new double[] { 10, 5, 15, 20 }, 1);
            public static readonly Machine Gahp_eau_eau_Ecs = Gahp(true, new double[] { 5, 10, 15, 20 }, new double[] { 10, 5, 15, 20 }, 1);
        }

        #endregion

        #region Construction

        /// <summary>Carnot performance of a node (K over the lift, the lift taken at least 15 K).</summary>
        private static double Carnot(Machine m, double aAval, double aAmont)
        {
            double lUtile = aAval + 273.15;
            double lEcart = m.Froid ? aAmont - aAval : aAval - aAmont;
            return Math.Pow(lUtile / Math.Max(lEcart, 15.0), m.Exposant);
        }

        /// <summary>Absorbed power of a node relative to the pivot node.</summary>
        private static double RapportPabs(Machine m, double aAval, double aAmont)
        {
            double lChaud = m.Froid ? aAmont - m.Amont[m.PivotAmont] : aAval - m.Aval[m.PivotAval];
            double lFroid = m.Froid ? aAval - m.Aval[m.PivotAval] : aAmont - m.Amont[m.PivotAmont];
            return Math.Max(0.2, 1 + m.PenteChaud * lChaud + m.PenteFroid * lFroid);
        }

        private static void VerifierDimensions(string aNom, string aQuoi, double[,] aMatrice, Machine m)
        {
            if (aMatrice == null || aMatrice.GetLength(0) != m.Aval.Length || aMatrice.GetLength(1) != m.Amont.Length)
                throw new Exception("Générateur: " + aNom + ", la matrice " + aQuoi + " doit avoir " + m.Aval.Length + " lignes et " + m.Amont.Length + " colonnes pour cette machine.");
        }

        private static double[] Premieres(double[] aOrdre, int aChoix)
        {
            return aOrdre.Take(Math.Max(0, Math.Min(aChoix, aOrdre.Length))).ToArray();
        }

        /// <summary>Certified data: copy, pivot check, given-temperature check, COR correction.</summary>
        private static void Copier_Certifiees(Machine m, string aNom, double[,] aPabs, double[,] aPerformance, double[,] aCOR, int aChoixAval, int aChoixAmont,
                                              double[,] aMatPerf, double[,] aMatPabs)
        {
            VerifierDimensions(aNom, "des performances", aPerformance, m);
            VerifierDimensions(aNom, "des puissances absorbées", aPabs, m);
            VerifierDimensions(aNom, "des indicateurs de certification", aCOR, m);
            if (aPabs[m.PivotAval, m.PivotAmont] == 0)
                throw new Exception("Générateur: " + aNom + ", la valeur 'pivot' de la matrice des puissances absorbées à pleine charge est nulle");
            if (aPerformance[m.PivotAval, m.PivotAmont] == 0)
                throw new Exception("Générateur: " + aNom + ", la valeur 'pivot' de la matrice des performances est nulle");
            if (aChoixAval > 0 && aChoixAmont > 0)
            {
                double[] lAval = Premieres(m.OrdreAval, aChoixAval), lAmont = Premieres(m.OrdreAmont, aChoixAmont);
                if (!s_Instance.checkValeursDefauts(aPerformance, m.Aval, m.Amont, lAval, lAmont) || !s_Instance.checkValeursDefauts(aPabs, m.Aval, m.Amont, lAval, lAmont))
                    throw new Exception("Générateur: " + aNom + ", certaines valeurs des matrices en dehors des températures déclarées ne sont pas nulles");
            }
            for (int i = 0; i < m.Aval.Length; i++)
                for (int j = 0; j < m.Amont.Length; j++)
                {
                    aMatPabs[i, j] = aPabs[i, j];
                    aMatPerf[i, j] = aPerformance[i, j];
                    if (aCOR[i, j] == 2)
                        aMatPerf[i, j] = 0.9 * aMatPerf[i, j];
                    else if (aCOR[i, j] != 1 && aMatPerf[i, j] != 0)
                        throw new Exception("Générateur: " + aNom + ", les valeurs de la matrice COR sont à choisir parmi 1 et 2");
                }
        }

        /// <summary>Default data: the pivot node from the pivot values.</summary>
        private static void Pivot_Par_Defaut(Machine m, string aNom, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Perf, double aPerf_util_max,
                                             double[,] aMatPerf, double[,] aMatPabs)
        {
            if (aVal_Pabs == 0)
                throw new Exception("Générateur: " + aNom + ", la valeur 'pivot' de la puissance absorbée à pleine charge est nulle");
            aMatPabs[m.PivotAval, m.PivotAmont] = aVal_Pabs;
            if (aStatut_Val_Pivot == 1)
            {
                if (aVal_Perf == 0)
                    throw new Exception("Générateur: " + aNom + ", la valeur 'pivot' de la performance est nulle");
                aMatPerf[m.PivotAval, m.PivotAmont] = aPerf_util_max > 0 ? Math.Min(0.8 * aVal_Perf, aPerf_util_max) : 0.8 * aVal_Perf;
            }
            else
            {
                if (aPerf_util_max <= 0)
                    throw new Exception("Générateur: " + aNom + ", pas de performance maximale utilisable pour la valeur pivot par défaut");
                aMatPerf[m.PivotAval, m.PivotAmont] = 0.8 * aPerf_util_max;
            }
        }

        /// <summary>Fills the empty cells: first the pivot column from the pivot node, then each row from its pivot-column cell.</summary>
        private static void Completer(Machine m, double[,] aMatrice, Func<double, double, double> aLoi)
        {
            int pav = m.PivotAval, pam = m.PivotAmont;
            for (int i = 0; i < m.Aval.Length; i++)
                if (aMatrice[i, pam] == 0)
                    aMatrice[i, pam] = aMatrice[pav, pam] * aLoi(m.Aval[i], m.Amont[pam]) / aLoi(m.Aval[pav], m.Amont[pam]);
            for (int i = 0; i < m.Aval.Length; i++)
                for (int j = 0; j < m.Amont.Length; j++)
                    if (aMatrice[i, j] == 0)
                        aMatrice[i, j] = aMatrice[i, pam] * aLoi(m.Aval[i], m.Amont[j]) / aLoi(m.Aval[i], m.Amont[pam]);
        }

        private static void EnWatts(double[,] aMatrice)
        {
            for (int i = 0; i < aMatrice.GetLength(0); i++)
                for (int j = 0; j < aMatrice.GetLength(1); j++)
                    aMatrice[i, j] *= 1000;
        }

        internal static void Construire(Machine m, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Perf, double aPerf_util_max,
                                        double[,] aPabs, double[,] aPerformance, double[,] aCOR, int aChoixAval, int aChoixAmont,
                                        out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatPerf, out double[,] aMatPabs)
        {
            aVal_Theta_Amont = (double[])m.Amont.Clone();
            aVal_Theta_Aval = (double[])m.Aval.Clone();
            aMatPerf = new double[m.Aval.Length, m.Amont.Length];
            aMatPabs = new double[m.Aval.Length, m.Amont.Length];
            if (aStatut_Donnee == 1)
                Copier_Certifiees(m, aNom, aPabs, aPerformance, aCOR, aChoixAval, aChoixAmont, aMatPerf, aMatPabs);
            else
                Pivot_Par_Defaut(m, aNom, aStatut_Val_Pivot, aVal_Pabs, aVal_Perf, aPerf_util_max, aMatPerf, aMatPabs);
            Completer(m, aMatPerf, (av, am) => Carnot(m, av, am));
            Completer(m, aMatPabs, (av, am) => RapportPabs(m, av, am));
            EnWatts(aMatPabs);
        }

        #endregion

        #region Electric heat pumps (static form, out)

        public static void Create_Matrices_Pac_air_exterieur_eau_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_air_exterieur_eau_Ch, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_eau_de_nappe_eau_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_eau_de_nappe_eau_Ch, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_eau_glycolee_eau_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_eau_glycolee_eau_Ch, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_air_exterieur_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_air_exterieur_eau_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_eau_de_nappe_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_eau_de_nappe_eau_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_eau_glycolee_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC)
        {
            Construire(Machines.Pac_eau_glycolee_eau_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, 0, 0, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_air_extrait_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_air_extrait_eau_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_Air_Ambiant_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_Air_Ambiant_eau_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_air_exterieur_eau_Fr(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Construire(Machines.Pac_air_exterieur_eau_Fr, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, aChoix_Temp_Aval, aChoix_Temp_Amont, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }
        #endregion

        #region Ground-source heat pumps

        /// <summary>
        /// Ground-to-water heating. aChoix = { downstream index, upstream index } of the nominal
        /// node, which is also the pivot node. aPabs_Nom (W) and aPn (W) are read at that node.
        /// aDT_Ref (reference temperature difference of the ground loop) is not used here.
        /// </summary>
        public static void Create_Matrices_sol_eau_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, int[] aChoix, double[,] aPabs, out double aPabs_Nom,
                                                      int aTav, int aTam, double[,] aPerf, out double[,] aMatPerf, out double[] aValAm, out double[] aValAv,
                                                      double[,] aCOR, out double[,] aMatPabs, double aVal_Pabs, double aVal_Cop, double aDT_Ref, out double aPn)
        {
            Machine m = Machines.Sol_eau(false, aChoix[0], aChoix[1]);
            Construire(m, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, 0, aPabs, aPerf, aCOR, aTav, aTam, out aValAm, out aValAv, out aMatPerf, out aMatPabs);
            aPabs_Nom = aMatPabs[m.PivotAval, m.PivotAmont];
            aPn = aPabs_Nom * aMatPerf[m.PivotAval, m.PivotAmont];
        }

        /// <summary>
        /// Ground-to-water hot water; aJeu_Theta_Pn = { downstream index, upstream index } of the
        /// nominal (pivot) node. aNb_Pn is not used here.
        /// </summary>
        public static void Create_Matrices_sol_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, int[] aJeu_Theta_Pn, double[,] aPabs, ref double aPabs_Nom,
                                                       int aTav, int aTam, double[,] aPerf, ref double[,] aMatPerf, ref double[] aValAm, ref double[] aValAv,
                                                       double[,] aCOR, ref double[,] aMatPabs, double aVal_Pabs, double aVal_Cop, int aNb_Pn, ref double aPn_Gen)
        {
            Machine m = Machines.Sol_eau(true, aJeu_Theta_Pn[0], aJeu_Theta_Pn[1]);
            Construire(m, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, 0, aPabs, aPerf, aCOR, aTav, aTam, out aValAm, out aValAv, out aMatPerf, out aMatPabs);
            aPabs_Nom = aMatPabs[m.PivotAval, m.PivotAmont];
            aPn_Gen = aPabs_Nom * aMatPerf[m.PivotAval, m.PivotAmont];
        }

        #endregion

        #region Gas absorption heat pumps (GUE, with auxiliary power)

        private static void Construire_Gahp(Machine m, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max,
                                            int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR,
                                            ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        {
            Construire(m, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aPabs, aPerf, aCOR, aTav, aTam, out aValAm, out aValAv, out aMatPerf, out aMatPabs);
            aMatPaux = new double[m.Aval.Length, m.Amont.Length];
            if (aStatut_Donnee == 1)
            {
                VerifierDimensions(aNom, "des puissances d'auxiliaires", aPaux_pc, m);
                if (aPaux_pc[m.PivotAval, m.PivotAmont] == 0)
                    throw new Exception("Générateur: " + aNom + ", la valeur 'pivot' de la matrice des puissances d'auxiliaires à pleine charge est nulle");
                for (int i = 0; i < m.Aval.Length; i++)
                    for (int j = 0; j < m.Amont.Length; j++)
                        aMatPaux[i, j] = aCOR[i, j] == 2 ? 0.9 * aPaux_pc[i, j] : aPaux_pc[i, j];
            }
            else
            {
                // Auxiliaries by default: 3 % of the absorbed power, raised by 20 %; a declared value
                // is raised by 20 % and never below that default share.
                double lDefaut = 0.03 * aVal_Pabs;
                if (aStatut_Paux_Pivot == 1)
                {
                    if (aVal_Paux_pc == 0)
                        throw new Exception("Générateur: " + aNom + ", la valeur 'pivot' des puissances d'auxiliaires à pleine charge est nulle");
                    aMatPaux[m.PivotAval, m.PivotAmont] = Math.Max(1.2 * aVal_Paux_pc, lDefaut);
                }
                else
                    aMatPaux[m.PivotAval, m.PivotAmont] = 1.2 * lDefaut;
            }
            Completer(m, aMatPaux, (av, am) => 1.0);
            EnWatts(aMatPaux);
        }

        public static void Create_Matrices_Gahp_air_eau_haute_temperature_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max, int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR, ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        { Construire_Gahp(Machines.Gahp_air_eau_haute_temperature_Ch, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aStatut_Paux_Pivot, aVal_Paux_pc, aPabs, aPerf, aPaux_pc, aCOR, ref aValAm, ref aValAv, ref aMatPerf, ref aMatPabs, ref aMatPaux, aTav, aTam); }

        public static void Create_Matrices_Gahp_air_eau_haute_temperature_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max, int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR, ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        { Construire_Gahp(Machines.Gahp_air_eau_haute_temperature_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aStatut_Paux_Pivot, aVal_Paux_pc, aPabs, aPerf, aPaux_pc, aCOR, ref aValAm, ref aValAv, ref aMatPerf, ref aMatPabs, ref aMatPaux, aTav, aTam); }

        public static void Create_Matrices_Gahp_eau_glycolee_eau_haute_temperature_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max, int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR, ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        { Construire_Gahp(Machines.Gahp_eau_glycolee_eau_haute_temperature_Ch, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aStatut_Paux_Pivot, aVal_Paux_pc, aPabs, aPerf, aPaux_pc, aCOR, ref aValAm, ref aValAv, ref aMatPerf, ref aMatPabs, ref aMatPaux, aTav, aTam); }

        public static void Create_Matrices_Gahp_eau_glycolee_eau_haute_temperature_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max, int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR, ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        { Construire_Gahp(Machines.Gahp_eau_glycolee_eau_haute_temperature_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aStatut_Paux_Pivot, aVal_Paux_pc, aPabs, aPerf, aPaux_pc, aCOR, ref aValAm, ref aValAv, ref aMatPerf, ref aMatPabs, ref aMatPaux, aTav, aTam); }

        public static void Create_Matrices_Gahp_eau_eau_Ch(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max, int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR, ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        { Construire_Gahp(Machines.Gahp_eau_eau_Ch, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aStatut_Paux_Pivot, aVal_Paux_pc, aPabs, aPerf, aPaux_pc, aCOR, ref aValAm, ref aValAv, ref aMatPerf, ref aMatPabs, ref aMatPaux, aTav, aTam); }

        public static void Create_Matrices_Gahp_eau_eau_Ecs(string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_GUE, double aGUE_util_max, int aStatut_Paux_Pivot, double aVal_Paux_pc, double[,] aPabs, double[,] aPerf, double[,] aPaux_pc, double[,] aCOR, ref double[] aValAm, ref double[] aValAv, ref double[,] aMatPerf, ref double[,] aMatPabs, ref double[,] aMatPaux, int aTav, int aTam)
        { Construire_Gahp(Machines.Gahp_eau_eau_Ecs, aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_GUE, aGUE_util_max, aStatut_Paux_Pivot, aVal_Paux_pc, aPabs, aPerf, aPaux_pc, aCOR, ref aValAm, ref aValAv, ref aMatPerf, ref aMatPabs, ref aMatPaux, aTav, aTam); }

        #endregion

        #region Air-to-recycled-air machines: given temperatures and their check (005)

        static readonly double[] OrdreAval_Air_Recycle = { 20, 15, 25, 10, 5 }, OrdreAmont_Air_Exterieur = { 7, -7, 2, 20, -15 };
        static readonly double[] OrdreAval_Air_Recycle_Fr = { 27, 22, 32, 37 }, OrdreAmont_Air_Exterieur_Fr = { 35, 25, 45, 15, 5 };

        /// <summary>Downstream (recycled-air) temperatures given for a choice code n: the first n of 20, 15, 25, 10, 5 °C.</summary>
        public double[] extractTemps_Aval_Air_Exterieur_Air_Recycle(int aChoix) { return Premieres(OrdreAval_Air_Recycle, aChoix); }
        /// <summary>Upstream (outdoor) temperatures given for a choice code n: the first n of 7, -7, 2, 20, -15 °C.</summary>
        public double[] extractTemps_Amont_Air_Exterieur_Air_Recycle(int aChoix) { return Premieres(OrdreAmont_Air_Exterieur, aChoix); }
        /// <summary>Cooling, downstream: the first n of 27, 22, 32, 37 °C.</summary>
        public double[] extractTemps_Aval_Air_Exterieur_Air_Recycle_Fr(int aChoix) { return Premieres(OrdreAval_Air_Recycle_Fr, aChoix); }
        /// <summary>Cooling, upstream: the first n of 35, 25, 45, 15, 5 °C.</summary>
        public double[] extractTemps_Amont_Air_Exterieur_Air_Recycle_Fr(int aChoix) { return Premieres(OrdreAmont_Air_Exterieur_Fr, aChoix); }

        /// <summary>
        /// True when every cell of aMatrice lying outside the given temperatures (aTemps_Aval rows,
        /// aTemps_Amont columns, located by their value in aVal_Temp_Aval / aVal_Temp_Amont) is 0.
        /// </summary>
        public bool checkValeursDefauts(double[,] aMatrice, double[] aVal_Temp_Aval, double[] aVal_Temp_Amont, double[] aTemps_Aval, double[] aTemps_Amont)
        {
            for (int i = 0; i < aMatrice.GetLength(0); i++)
                for (int j = 0; j < aMatrice.GetLength(1); j++)
                {
                    bool lDonnee = i < aVal_Temp_Aval.Length && j < aVal_Temp_Amont.Length
                                   && aTemps_Aval.Contains(aVal_Temp_Aval[i]) && aTemps_Amont.Contains(aVal_Temp_Amont[j]);
                    if (!lDonnee && aMatrice[i, j] != 0)
                        return false;
                }
            return true;
        }

        #endregion
    }

    /// <summary>Instance forms with ref results (called through InstancePartagee or an instance).</summary>
    public static class Outils_Prepro_Generateur_Ref
    {
        public static void Create_Matrices_Pac_air_exterieur_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, ref double[] aVal_Theta_Amont, ref double[] aVal_Theta_Aval, ref double[,] aMatrice_Performances, ref double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_air_exterieur_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_eau_de_nappe_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, ref double[] aVal_Theta_Amont, ref double[] aVal_Theta_Aval, ref double[,] aMatrice_Performances, ref double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_de_nappe_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_eau_glycolee_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, ref double[] aVal_Theta_Amont, ref double[] aVal_Theta_Aval, ref double[,] aMatrice_Performances, ref double[,] aMatrice_Pabs_PC)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_glycolee_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }

        public static void Create_Matrices_Pac_air_extrait_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, ref double[] aVal_Theta_Amont, ref double[] aVal_Theta_Aval, ref double[,] aMatrice_Performances, ref double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_air_extrait_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_Air_Ambiant_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, ref double[] aVal_Theta_Amont, ref double[] aVal_Theta_Aval, ref double[,] aMatrice_Performances, ref double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_Air_Ambiant_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_air_exterieur_eau_Fr(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, ref double[] aVal_Theta_Amont, ref double[] aVal_Theta_Aval, ref double[,] aMatrice_Performances, ref double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_air_exterieur_eau_Fr(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }
    }

    /// <summary>Instance forms with out results (called through InstancePartagee or new()).</summary>
    public static class Outils_Prepro_Generateur_Out
    {
        public static void Create_Matrices_Pac_air_exterieur_eau_Ch(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_air_exterieur_eau_Ch(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_eau_de_nappe_eau_Ch(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_de_nappe_eau_Ch(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_eau_glycolee_eau_Ch(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_glycolee_eau_Ch(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_air_exterieur_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_air_exterieur_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_eau_de_nappe_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC, int aChoix_Temp_Aval, int aChoix_Temp_Amont)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_de_nappe_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC, aChoix_Temp_Aval, aChoix_Temp_Amont);
        }

        public static void Create_Matrices_Pac_eau_glycolee_eau_Ecs(this Outils_Prepro_Generateur aOutils, string aNom, int aStatut_Donnee, int aStatut_Val_Pivot, double aVal_Pabs, double aVal_Cop, double aCOP_util_max, double[,] aPabs, double[,] aPerformance, double[,] aCOR, out double[] aVal_Theta_Amont, out double[] aVal_Theta_Aval, out double[,] aMatrice_Performances, out double[,] aMatrice_Pabs_PC)
        {
            Outils_Prepro_Generateur.Create_Matrices_Pac_eau_glycolee_eau_Ecs(aNom, aStatut_Donnee, aStatut_Val_Pivot, aVal_Pabs, aVal_Cop, aCOP_util_max, aPabs, aPerformance, aCOR, out aVal_Theta_Amont, out aVal_Theta_Aval, out aMatrice_Performances, out aMatrice_Pabs_PC);
        }
    }
}
