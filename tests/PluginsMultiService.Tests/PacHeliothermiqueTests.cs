using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static Moteur;

namespace PluginsMultiService.Tests
{
    public class PacHeliothermiqueTests
    {
        /// <summary>Bilinear value between two upstream columns of one downstream row.</summary>
        static double Entre(double a, double b, double c) { return (1 - c) * a + c * b; }

        [Fact]
        public void Projet_PAC_heliothermique_chauffe_l_ECS_puis_le_chauffage()
        {
            XElement s = Moteur.Executer(Projet("024_PAC_Heliothermique"));
            // Hour 12: outdoor 7 °C, daytime (Hs > 0.01: no sky term), 450 W/m2 on the collector:
            // Te_eq = 7 + 0.02 x 450 = 16 °C, between the 7 and 20 °C columns.
            double c = (16 - 7) / 13.0;
            // Hot water at 55 °C, certified pivot COP 2.8 / 1.2 kW at (45 °C, 7 °C): row 55 °C COP x0.8, Pabs x0.9; column 20 °C COP x1.25, Pabs x1.13.
            double hp = Entre(2.8 * 0.8, 2.8 * 1.25 * 0.8, c), Rs = Entre(1200 * 0.9, 1200 * 1.13 * 0.9, c), Pmax = Rs * hp;
            double Paux = 2000 * 0.02; // heating pivot Pabs 2 kW x default rate 2 %
            double t = 600 / Pmax;     // on/off (LRcontmin 1), IdEcs_Seul 1: auxiliaries whole hour
            double lCons = (Rs - Paux) * t + Paux + (Rs - Paux) * 0.5 * t * (1 - t) / 26;
            XElement e = s.Pas(1, "Ecs", 12);
            Assert.Equal(600, e.Val("Q_fou"), 6);
            Assert.Equal(lCons, e.Val("Q_cons"), 6);
            Assert.Equal(lCons, e.Val("Cef_Electricite"), 6);
            Assert.Equal(t, e.Val("Taux_Charge"), 9);
            // Heating at 45 °C gets the power share the hot water left: 1 - t.
            XElement h = s.Pas(1, "Ch", 12);
            double ca = (45 - 42.5) / 8.5;
            double hpc = Entre(Entre(3.2 * 0.8, 3.2 * 1.25 * 0.8, c), Entre(3.2 * 0.64, 3.2 * 1.25 * 0.64, c), ca);
            double Rsc = Entre(Entre(2000 * 0.9, 2000 * 1.13 * 0.9, c), Entre(2000 * 0.8235, 2000 * 1.13 * 0.8235, c), ca);
            double tc = Math.Min(2800, Rsc * hpc * (1 - t)) / (Rsc * hpc);
            Assert.Equal(tc * Rsc * hpc, h.Val("Q_fou"), 6);
            Assert.Equal((Rsc - Paux) * tc + (1 - t) * Paux + (Rsc - Paux) * 0.5 * tc * (1 - tc) / 19, h.Val("Q_cons"), 6);
        }
    }
}

namespace PluginsMultiService.Tests
{
    public class PacHeliothermiqueRegles
    {
        static double Entre(double a, double b, double c) { return (1 - c) * a + c * b; }
        const double Paux = 40;

        [Fact]
        public void Nuit_rayonnement_du_ciel_et_horloge()
        {
            XElement s = Moteur.Executer(Projet("024_PAC_Heliothermique"));
            // Hour 6, night (Hs 0): outdoor -1 °C, sky -13 °C, collector tilted 30°:
            // Te_eq = -1 + 0.02 x 5.5 x (-12) x cos 30° = -2.143 °C.
            double lTe = -1 + 0.02 * 5.5 * -12 * Math.Cos(Math.PI / 6), c = (lTe + 7) / 9, ca = (45 - 42.5) / 8.5;
            // Hot water is outside the 10 h - 21 h clock: not produced, the need is handed on, auxiliaries drawn.
            XElement e = s.Pas(1, "Ecs", 6);
            Assert.Equal(0, e.Val("Q_fou"));
            Assert.Equal(1500, e.Val("Qrest"), 6);
            Assert.Equal(Paux, e.Val("Q_cons"), 6);
            // Heating at 45 °C between the -7 and 2 °C columns; 4400 Wh exceeds full load, the rest is handed on.
            double hp = Entre(Entre(3.2 * 0.5 * 0.8, 3.2 * 0.8 * 0.8, c), Entre(3.2 * 0.5 * 0.64, 3.2 * 0.8 * 0.64, c), ca);
            double Rs = Entre(Entre(2000 * 0.86 * 0.9, 2000 * 0.95 * 0.9, c), Entre(2000 * 0.86 * 0.8235, 2000 * 0.95 * 0.8235, c), ca);
            XElement h = s.Pas(1, "Ch", 6);
            Assert.Equal(Rs * hp, h.Val("Q_fou"), 6);
            Assert.Equal(4400 - Rs * hp, h.Val("Qrest"), 6);
            Assert.Equal(Rs, h.Val("Q_cons"), 6); // full load: (Rs - Paux) + Paux, no cycling
            // Clock 2 (10 h - 18 h): hot water is still produced at 18 h, not at 19 h.
            XElement s2 = Moteur.Executer(Projet("024_PAC_Heliothermique").Donnee("Type_horloge", 1));
            Assert.True(s2.Pas(1, "Ecs", 18).Val("Q_fou") > 0);
            Assert.Equal(0, s2.Pas(1, "Ecs", 19).Val("Q_fou"));
        }

        [Fact]
        public void Chauffe_eau_seul_et_limite_en_chauffage()
        {
            // CET: hot water only, monthly clock 10 h - 18 h in January, auxiliaries 2 % of the 1.2 kW pivot.
            XDocument p = Projet("024_PAC_Heliothermique").Donnee("Type_Systeme", 0);
            p.Root.Elements("Besoins").Where(b => (string)b.Attribute("Service") == "Ch").Remove(); // a CET does no heating
            XElement s = p.Executer();
            double c = 9 / 13.0, hp = Entre(2.8 * 0.8, 2.8 * 1.25 * 0.8, c), Rs = Entre(1200 * 0.9, 1200 * 1.13 * 0.9, c), t = 600 / (Rs * hp);
            XElement e = s.Pas(1, "Ecs", 12);
            Assert.Equal(600, e.Val("Q_fou"), 6);
            Assert.Equal(Rs * t + 24 + Rs * 0.5 * t * (1 - t) / 26, e.Val("Q_cons"), 6);
            Assert.Equal(Rs * hp, e.Val("Pmax"), 6); // the full-load output, not the 600 W given
            e = s.Pas(1, "Ecs", 19); // 19 h: after the clock
            Assert.Equal(0, e.Val("Q_fou"));
            Assert.Equal(0, e.Val("Qrest"));
            // "Or" limit with a 20 °C upstream minimum: heating stops, only auxiliaries remain.
            XElement h = Moteur.Executer(Projet("024_PAC_Heliothermique").Donnee("Lim_Theta_Ch", 2).Donnee("Theta_Min_Am_Ch", 20)).Pas(1, "Ch", 12);
            Assert.Equal(0, h.Val("Q_fou"));
            Assert.Equal(2800, h.Val("Qrest"), 6);
        }

        [Fact]
        public void Stockage_tampon_charge_le_jour()
        {
            XElement s = Moteur.Executer(Projet("024_PAC_Heliothermique").Donnee("Ind_Stockage", 1).Donnee("Vtot", 300).Donnee("Pcircu_PAC_ball", 60));
            // Hour 12: the heat pump serves the 2800 Wh demand and charges the 300 L buffer on top.
            XElement h = s.Pas(1, "Ch", 12);
            Assert.True(h.Val("Q_fou") > 2800);
            Assert.Equal(0, h.Val("Qrest"));
            // Primary circulator: its power times the summed load ratios; counted with the compressor.
            Assert.Equal(60 * h.Val("Taux_Charge"), h.Val("Waux_Pro"), 6);
            Assert.Equal(h.Val("Q_cons") + h.Val("Waux_Pro"), h.Val("Cef_Electricite"), 6);
        }

        [Fact]
        public void Matrices_declarees_au_seul_point_pivot_completees_comme_par_defaut()
        {
            // Only the (32.5 °C; 7 °C) point declared (COP 3.2, Pabs 2 kW, certified): the other cells are
            // filled with the same laws as the default tables built from the same pivot.
            string Mat(string aPivot) => string.Join(";", Enumerable.Range(0, 5).Select(i => string.Join(" ", Enumerable.Range(0, 7).Select(j => i == 1 && j == 3 ? aPivot : "0"))));
            XDocument p = Projet("024_PAC_Heliothermique").Donnee("Statut_Donnee_Ch", 1).Donnee("Theta_Amont_Ch", 1).Donnee("Theta_Aval_Ch", 1)
                .Donnee("Performance_Ch", Mat("3.2")).Donnee("Pabs_Ch", Mat("2")).Donnee("COR_Ch", Mat("1"));
            XElement d = p.Executer().Pas(1, "Ch", 6), r = Moteur.Executer(Projet("024_PAC_Heliothermique")).Pas(1, "Ch", 6);
            Assert.Equal(r.Val("Q_fou"), d.Val("Q_fou"), 6);
            Assert.Equal(r.Val("Q_cons"), d.Val("Q_cons"), 6);
        }

        [Fact]
        public void Donnees_refusees()
        {
            Assert.Contains("Val_Pabs_Ch", Erreur(Projet("024_PAC_Heliothermique").Donnee("Val_Pabs_Ch", 0)).Message);
            string lZeros = string.Join(";", Enumerable.Repeat("0 0 0 0 0 0 0", 5));
            XDocument p = Projet("024_PAC_Heliothermique").Donnee("Statut_Donnee_Ch", 1)
                .Donnee("Performance_Ch", lZeros).Donnee("Pabs_Ch", lZeros).Donnee("COR_Ch", lZeros);
            Assert.Contains("Theta_Amont_Ch ou Theta_Aval_Ch", Erreur(p).Message);
        }
    }
}
