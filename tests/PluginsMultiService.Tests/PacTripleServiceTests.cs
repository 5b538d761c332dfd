using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static Moteur;

namespace PluginsMultiService.Tests
{
    public class PacTripleServiceTests
    {
        const double Paux = 0.02 * 2000; // default rate 2 % x heating pivot Pabs 2 kW, shared by the three services

        [Fact]
        public void Projet_PAC_triple_service_sert_ECS_chauffage_et_froid()
        {
            XElement s = Moteur.Executer(Projet("029_PAC_Triple_Service"));
            // Hour 5: 300 Wh of hot water at 55 °C, outdoor 4.5 °C: halfway between the certified
            // cells (55 °C; 2 °C) and (55 °C; 7 °C): COP 2.7 / 2.9, Pabs 1.575 / 1.6 kW.
            double lPabs = 1587.5, lPmax = 2.8 * lPabs, t = 300 / lPmax, lComp = lPabs - Paux;
            XElement e = s.Pas(1, "Ecs", 5);
            Assert.Equal(300, e.Val("Q_fou"), 6);
            Assert.Equal(lComp * t + Paux + lComp * 0.5 * t * (1 - t) / 26, e.Val("Q_cons"), 6);
            Assert.Equal(e.Val("Q_cons"), e.Val("Cef_Electricite"), 9);
            // Hour 8: heating at the pivot (32.5 °C; 7 °C): declared COP 4 -> min(0.8 x 4, 3.5) = 3.2, Pabs 2 kW.
            XElement c = s.Pas(1, "Ch", 8);
            double tc = 4900 / (3.2 * 2000), lCompCh = 2000 - Paux;
            Assert.Equal(4900, c.Val("Q_fou"), 6);
            Assert.Equal(lCompCh * tc + Paux + lCompCh * 0.5 * tc * (1 - tc) / 6, c.Val("Q_cons"), 6);
            // Cooling runs in the afternoons and its outputs are those of the cooling generator.
            XElement f = s.Pas(1, "Fr", 14);
            Assert.Equal(1500, f.Val("Q_fou"), 6);
            Assert.True(f.Val("Q_cons") > 0 && f.Val("Cef_Electricite") == f.Val("Q_cons"));
            // Heat rejected: the cold delivered plus the consumption, less the cooling share (1 - R_fonctecs) of the auxiliaries.
            Assert.Equal(1500 + f.Val("Q_cons") - (1 - f.Val("R_fonctecs")) * Paux, f.Val("Phi_Rejet"), 6);
        }
    }
}

namespace PluginsMultiService.Tests
{
    public class PacTripleServiceRegles
    {
        [Fact]
        public void Limites_de_temperature_et_ou_en_chauffage()
        {
            // Hour 8: outdoor 7 °C below a 10 °C minimum, 32.5 °C under the 60 °C maximum.
            XElement Ch(int aLim) => Moteur.Executer(Projet("029_PAC_Triple_Service").Donnee("Lim_Theta_Ch", aLim).Donnee("Theta_Min_Am_Ch", 10)).Pas(1, "Ch", 8);
            // 1 = stop when both limits are passed: one is not enough, the pump runs.
            Assert.Equal(4900, Ch(1).Val("Q_fou"), 6);
            // 2 = stop when either limit is passed: the whole demand is handed on.
            XElement c = Ch(2);
            Assert.Equal(0, c.Val("Q_fou"));
            Assert.Equal(4900, c.Val("Qrest"), 6);
            Assert.Equal(0.02 * 2000, c.Val("Q_cons"), 6); // stopped, the shared auxiliaries still run
        }

        [Fact]
        public void Froid_eau_de_nappe_au_point_pivot_selon_le_statut_de_la_valeur_pivot()
        {
            // Water-source machine: cooling tables built by the plug-in from the pivot EER at (9.5 °C; 32.5 °C),
            // declared (1: min(0.8 x 3, 3.7) = 2.4) or by default (2: 0.8 x 3.7 = 2.96), Pabs 1.8 kW; 9000 Wh exceed full load.
            XElement Froid(int aStatut)
            {
                XDocument p = Projet("029_PAC_Triple_Service").Donnee("Syst_thermo_TS", 2).Donnee("Statut_Donnee_Ecs", 2)
                    .Donnee("Val_Cop_Ecs", 3).Donnee("Val_Pabs_Ecs", 1.5).Donnee("Statut_Val_Pivot_Fr", aStatut)
                    .Besoin("Fr", "Q", 9000).Besoin("Fr", "Theta_aval", 9.5).Besoin("Fr", "Theta_amont", 32.5);
                return p.Executer().Pas(1, "Fr", 14);
            }
            XElement d = Froid(1);
            Assert.Equal(2.4 * 1800, d.Val("Q_fou"), 6);
            Assert.Equal(9000 - 2.4 * 1800, d.Val("Qrest"), 6);
            Assert.Equal(2.96 * 1800, Froid(2).Val("Q_fou"), 6);
        }

        [Fact]
        public void Donnees_refusees()
        {
            Assert.Contains("Theta_Aval_ ou Theta_Amont_", Erreur(Projet("029_PAC_Triple_Service").Donnee("Theta_Aval_Air_Eau_Ch", 0)).Message);
            Assert.Contains("Statut_Fonct_Part", Erreur(Projet("029_PAC_Triple_Service").Donnee("Statut_Fonct_Part_Ch", 0)).Message);
        }
    }
}
