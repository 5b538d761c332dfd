using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static PluginsMultiService.Tests.Moteur;

namespace PluginsMultiService.Tests
{
    public class PacTripleServiceTests
    {
        const double Paux = 0.02 * 2000; // default rate 2 % x heating pivot Pabs 2 kW, shared by the three services

        [Fact]
        public void Projet_PAC_triple_service_sert_ECS_chauffage_et_froid()
        {
            XDocument s = Calculer(Projet("029_PAC_Triple_Service.xml"));
            // Hour 5: 300 Wh of hot water at 55 °C, outdoor 4.5 °C: halfway between the certified
            // cells (55 °C; 2 °C) and (55 °C; 7 °C): COP 2.7 / 2.9, Pabs 1.575 / 1.6 kW.
            double lPabs = 1587.5, lPmax = 2.8 * lPabs, t = 300 / lPmax, lComp = lPabs - Paux;
            XElement e = Pas(s, 1, 5, "Ecs");
            Assert.Equal(300, Val(e, "Q_fou"), 6);
            Assert.Equal(lComp * t + Paux + lComp * 0.5 * t * (1 - t) / 26, Val(e, "Q_cons"), 6);
            Assert.Equal(Val(e, "Q_cons"), Val(e, "Cef_Electricite"), 9);
            // Hour 8: heating at the pivot (32.5 °C; 7 °C): declared COP 4 -> min(0.8 x 4, 3.5) = 3.2, Pabs 2 kW.
            XElement c = Pas(s, 1, 8, "Ch");
            double tc = 4900 / (3.2 * 2000), lCompCh = 2000 - Paux;
            Assert.Equal(4900, Val(c, "Q_fou"), 6);
            Assert.Equal(lCompCh * tc + Paux + lCompCh * 0.5 * tc * (1 - tc) / 6, Val(c, "Q_cons"), 6);
            // Cooling runs in the afternoons and its outputs are those of the cooling generator.
            XElement f = Pas(s, 1, 14, "Fr");
            Assert.Equal(1500, Val(f, "Q_fou"), 6);
            Assert.True(Val(f, "Q_cons") > 0 && Val(f, "Cef_Electricite") == Val(f, "Q_cons"));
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
            XElement Ch(int aLim) => Pas(Calculer(Projet("029_PAC_Triple_Service.xml").Donnee("Lim_Theta_Ch", aLim).Donnee("Theta_Min_Am_Ch", 10)), 1, 8, "Ch");
            // 1 = stop when both limits are passed: one is not enough, the pump runs.
            Assert.Equal(4900, Val(Ch(1), "Q_fou"), 6);
            // 2 = stop when either limit is passed: the whole demand is handed on.
            XElement c = Ch(2);
            Assert.Equal(0, Val(c, "Q_fou"));
            Assert.Equal(4900, Val(c, "Qrest"), 6);
            Assert.Equal(0.02 * 2000, Val(c, "Q_cons"), 6); // stopped, the shared auxiliaries still run
        }

        [Fact]
        public void Froid_eau_de_nappe_au_point_pivot_selon_le_statut_de_la_valeur_pivot()
        {
            // Water-source machine: cooling tables built by the plug-in from the pivot EER at (9.5 °C; 32.5 °C),
            // declared (1: min(0.8 x 3, 3.7) = 2.4) or by default (2: 0.8 x 3.7 = 2.96), Pabs 1.8 kW; 9000 Wh exceed full load.
            XElement Froid(int aStatut)
            {
                XDocument p = Projet("029_PAC_Triple_Service.xml").Donnee("Syst_thermo_TS", 2).Donnee("Statut_Donnee_Ecs", 2)
                    .Donnee("Val_Cop_Ecs", 3).Donnee("Val_Pabs_Ecs", 1.5).Donnee("Statut_Val_Pivot_Fr", aStatut)
                    .Besoin("Fr", "Q", 9000).Besoin("Fr", "Theta_aval", 9.5).Besoin("Fr", "Theta_amont", 32.5);
                return Pas(Calculer(p), 1, 14, "Fr");
            }
            XElement d = Froid(1);
            Assert.Equal(2.4 * 1800, Val(d, "Q_fou"), 6);
            Assert.Equal(9000 - 2.4 * 1800, Val(d, "Qrest"), 6);
            Assert.Equal(2.96 * 1800, Val(Froid(2), "Q_fou"), 6);
        }

        [Fact]
        public void Donnees_refusees()
        {
            Assert.Contains("Theta_Aval_ ou Theta_Amont_", Erreur(Projet("029_PAC_Triple_Service.xml").Donnee("Theta_Aval_Air_Eau_Ch", 0)).Message);
            Assert.Contains("Statut_Fonct_Part", Erreur(Projet("029_PAC_Triple_Service.xml").Donnee("Statut_Fonct_Part_Ch", 0)).Message);
        }
    }
}
