using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static Moteur;

namespace PluginsMultiService.Tests
{
    public class PacMoteurGazTests
    {
        // Heating pivot (20 °C indoor, 7 °C outdoor): GUE min(0.8 x 1.5, 1.4) = 1.2, gas 10 kW, auxiliaries max(1.2 x 0.5, 0.03 x 10) = 0.6 kW;
        // outdoor 2 °C column: GUE x0.8, gas x1.15, auxiliaries x0.65. At 4.5 °C outdoor both columns weigh 0.5.
        const double GUE = 0.5 * 0.96 + 0.5 * 1.2, Pgaz = 0.5 * 11500 + 0.5 * 10000, Paux_pc = 0.5 * 390 + 0.5 * 600 + 0.06 * 10000;

        static double Gaz(double aQ) // on/off engine: LRcontmin = CCP = 1, Dfou0 2 h, Deq 0.5
        {
            double lLR = aQ / (Pgaz * GUE);
            return Pgaz * lLR + Pgaz * 0.5 * lLR * (1 - lLR) / 2;
        }

        [Fact]
        public void Projet_PAC_gaz_chauffe_refroidit_et_recupere_pour_l_ECS()
        {
            XElement s = Moteur.Executer(Projet("005_PAC_Moteur_Gaz"));
            // Hour 10, outdoor 4.5 °C: 6000 Wh of heating on the engine without hot water.
            XElement c = s.Pas(1, "Ch", 10);
            Assert.Equal(6000, c.Val("Q_fou"), 6);
            Assert.Equal(Gaz(6000), c.Val("Q_cons"), 6);
            Assert.Equal(6000 / (Pgaz * GUE), c.Val("Taux_Charge"), 9);
            // Main energy, gas, and auxiliaries (0.12 kW standby rising to full-load auxiliaries with the load).
            Assert.Equal(Gaz(6000), c.Val("Cef_Gaz"), 6);
            Assert.Equal(Math.Min(Paux_pc, 120 + (Paux_pc - 120) * 6000 / (Pgaz * GUE)), c.Val("Cef_Auxiliaires"), 6);
            // The engine with hot water: 3600 Wh of heating, then hot water from 0.5 x 0.12 (pivot 0.8 x 0.15) of its gas.
            XElement c2 = s.Pas(2, "Ch", 10);
            double lPaux = Math.Min(Paux_pc, 120 + (Paux_pc - 120) * 3600 / (Pgaz * GUE));
            Assert.Equal(Gaz(3600), c2.Val("Cef_Gaz"), 6);
            Assert.Equal(lPaux, c2.Val("Cef_Auxiliaires"), 6);
            XElement e2 = s.Pas(2, "Ecs", 10);
            Assert.Equal(Gaz(3600) * 0.06, e2.Val("Retour"), 6);
            Assert.Equal(50, e2.Val("Cef_Auxiliaires"));
            // The hour's auxiliary total keeps the heating auxiliaries and adds the hot-water pump.
            Assert.Equal(lPaux + 50, e2.Val("Waux_Pro"), 6);
            Assert.True(s.Pas(1, "Fr", 13).Val("Q_fou") == 3500);
        }
    }
}

namespace PluginsMultiService.Tests
{
    public class PacMoteurGazRegles
    {
        [Fact]
        public void Froid_a_vitesse_variable_au_dessus_et_en_dessous_de_LRcontmin()
        {
            XElement s = Moteur.Executer(Projet("005_PAC_Moteur_Gaz"));
            // Cooling pivot (27 °C; 35 °C): EER min(0.8 x 1.2, 1.4) = 0.96, gas 8 kW; 25 °C column x1.1 for both.
            // Condenser air at 30 °C weighs both columns 0.5.
            double lEer = 0.5 * 0.96 * 1.1 + 0.5 * 0.96, lGaz = 0.5 * 8800 + 0.5 * 8000, lPfou = lEer * lGaz;
            // Hour 13, 3500 Wh: load 0.41 >= LRcontmin 0.4 (default), CCP 1: gas = Q / EER.
            Assert.Equal(3500 / lEer, s.Pas(1, "Fr", 13).Val("Q_cons"), 6);
            // Hour 10, 1500 Wh: below LRcontmin the engine cycles around its 40 % point (Dfou0 2 h, Deq 0.5).
            double lMin = lPfou * 0.4 / lEer, x = 1500 / lPfou / 0.4;
            Assert.Equal(lMin * x + lMin * 0.5 * x * (1 - x) / 2, s.Pas(1, "Fr", 10).Val("Q_cons"), 6);
            // Hour 0, no cooling need: no gas, and the efficiency is 0, not 0/0.
            Assert.Equal(0, s.Pas(1, "Fr", 0).Val("Eta_eff"));
        }

        [Fact]
        public void ECS_recuperee_limitee_par_la_temperature_du_ballon()
        {
            // 55 °C gives the whole recovered heat; 65 °C half of it ((75 - 65) / (75 - 55)); above 70 °C nothing.
            double Recup(double aTheta) => Moteur.Executer(Projet("005_PAC_Moteur_Gaz").Besoin("Ecs", "Theta_aval", aTheta, 2)).Pas(2, "Ecs", 10).Val("Retour");
            double lPlein = Recup(55);
            Assert.True(lPlein > 0);
            Assert.Equal(lPlein / 2, Recup(65), 6);
            Assert.Equal(0, Recup(71));
        }

        [Fact]
        public void ECS_recuperee_en_froid_a_la_plus_basse_temperature_amont()
        {
            // The engine with hot water cools instead of heating (27 °C; condenser air 5 °C, the first upstream column):
            // default cooling efficiency 0.8 x 0.5 = 0.4 copied into every cell, so hot water gets 0.4 of the gas.
            XDocument p = Projet("005_PAC_Moteur_Gaz");
            p.Root.Elements("Besoins").Single(b => (string)b.Attribute("Generateur") == "2" && (string)b.Attribute("Service") == "Ch").SetAttributeValue("Service", "Fr");
            XElement s = Moteur.Executer(p.Besoin("Fr", "Theta_aval", 27, 2).Besoin("Fr", "Theta_amont", 5, 2));
            double lGaz = s.Pas(2, "Fr", 10).Val("Q_cons");
            Assert.True(lGaz > 0);
            Assert.Equal(0.4 * lGaz, s.Pas(2, "Ecs", 10).Val("Retour"), 6);
        }

        [Fact]
        public void Donnees_refusees()
        {
            XDocument p = Projet("005_PAC_Moteur_Gaz");
            p.Root.Element("Extensions").Element("BRAROTO_PAC_MG").Element("Val_Pabs_pivot_Ch").Value = "0";
            Assert.Contains("puissances absorbées à pleine charge est nulle", Erreur(p).Message);
            p = Projet("005_PAC_Moteur_Gaz");
            p.Root.Element("Extensions").Element("BRAROTO_PAC_MG_Avec_ECS").Element("Eff_ECS_pivot_ch").Value = "0";
            Assert.Contains("Eff_ECS est nulle", Erreur(p).Message);
        }
    }
}
