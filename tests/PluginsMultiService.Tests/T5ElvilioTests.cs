using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static Moteur;

namespace PluginsMultiService.Tests
{
    public class T5ElvilioTests
    {
        [Fact]
        public void Projet_CET_donne_eau_chaude_et_besoin_restant_de_chauffage()
        {
            string[] lDebug = { "Sortie_base_ecs.txt", "Sortie_base_ch.txt", "Sortie_chauffe.txt" };
            XElement s = Moteur.Executer(Projet("002_Elvilio_CET"), lDebug);
            // Hour 6: 1500 Wh at 55 °C, upstream 30 °C = return of the previous hour's heating (35 - 5).
            XElement e = s.Pas(1, "Ecs", 6);
            // Pivot COP 3 / Pabs 1 kW at (45 °C, 25 °C); row 55 °C: COP x0.8, Pabs x0.9; column 30 °C: COP x1.1, Pabs x1.05.
            double lCop = 3 * 0.8 * 1.1, lPabs = 1 * 0.9 * 1.05, lPfou = lCop * lPabs, lLR = 1.5 / lPfou;
            double lPaux = 0.02 * 1, lPcomp = lPabs - lPaux; // on/off: LRcontmin = CCP = 1, cycling loss Deq 0.5 / Dfou0 26
            double lPabsLR = lPcomp * lLR + lPaux + lPcomp * 0.5 * lLR * (1 - lLR) / 26;
            Assert.Equal(1500, e.Val("Q_fou"), 6);
            Assert.Equal(lPabsLR * 1000, e.Val("Q_cons"), 6);
            Assert.Equal(lPabsLR * 1000, e.Val("Cef_Electricite"), 6);
            Assert.Equal((lPabsLR - 1.5) * 1000, e.Val("Phi_Rejet"), 6);
            Assert.Equal(lLR, e.Val("Taux_Charge"), 9);
            // Heating is not produced; the heat taken from the loop adds to the heating demand.
            XElement c = s.Pas(1, "Ch", 6);
            Assert.Equal(0, c.Val("Q_fou"));
            Assert.Equal(4500 - (lPabsLR - 1.5) * 1000, c.Val("Qrest"), 6);
            // The debug text files grow by one row per hour (plus the header row).
            Assert.Equal(1 + 72, lDebug[0].Split('\n').Count(l => l.Length > 0));
            Assert.Equal(1 + 72, lDebug[2].Split('\n').Count(l => l.Length > 0));
        }
    }
}

namespace PluginsMultiService.Tests
{
    public class T5ElvilioRegles
    {
        // Hour 6 of the sample: 55 °C, upstream 30 °C (previous hour's heating return): COP 2.64, Pabs 0.945 kW, Paux 0.02 kW.
        const double Cop = 2.64, Pabs = 0.945, Paux = 0.02;

        [Fact]
        public void Charge_partielle_limites_et_besoin_restant()
        {
            // Demand above full load: the unit runs at full load and the rest is handed on in Wh.
            XElement e = Moteur.Executer(Projet("002_Elvilio_CET").Besoin("Ecs", "Q", 5000)).Pas(1, "Ecs", 6);
            Assert.Equal(Cop * Pabs * 1000, e.Val("Q_fou"), 6);
            Assert.Equal(5000 - Cop * Pabs * 1000, e.Val("Qrest"), 6);
            Assert.Equal(1, e.Val("Taux_Charge"), 9);
            // Continuous compressor with default values (LRcontmin 0.4, CCP 1) above LRcontmin.
            e = Moteur.Executer(Projet("002_Elvilio_CET").Donnee("Fonctionnement_Compresseur", 1)).Pas(1, "Ecs", 6);
            double lLR = 1.5 / (Cop * Pabs), lPcomp = Pabs - Paux, lCopNet = Cop * Pabs / lPcomp;
            double lCcpNet = 0.4 * lPcomp / (0.4 * Pabs - Paux);
            double lCop = lCopNet * (1 + (lCcpNet - 1) * (1 - lLR) / 0.6);
            Assert.Equal((1.5 / lCop + Paux) * 1000, e.Val("Q_cons"), 6);
            // Default compressor mode (0) runs in on/off cycles like mode 2.
            e = Moteur.Executer(Projet("002_Elvilio_CET").Donnee("Fonctionnement_Compresseur", 0)).Pas(1, "Ecs", 6);
            Assert.Equal((lPcomp * lLR + Paux + lPcomp * 0.5 * lLR * (1 - lLR) / 26) * 1000, e.Val("Q_cons"), 6);
            // "Or" limit: 55 °C above the 50 °C maximum stops the pump; it still draws its standby power.
            e = Moteur.Executer(Projet("002_Elvilio_CET").Donnee("Lim_Theta_Ecs", 2).Donnee("Theta_Max_Av_Ecs", 50)).Pas(1, "Ecs", 6);
            Assert.Equal(0, e.Val("Q_fou"));
            Assert.Equal(Paux * 1000, e.Val("Q_cons"), 6);
            // "And" limit: only the downstream limit is passed, the pump runs.
            e = Moteur.Executer(Projet("002_Elvilio_CET").Donnee("Lim_Theta_Ecs", 1).Donnee("Theta_Max_Av_Ecs", 50)).Pas(1, "Ecs", 6);
            Assert.Equal(1500, e.Val("Q_fou"), 6);
        }

        [Fact]
        public void Pleine_charge_a_l_amont_le_plus_chaud()
        {
            // No emitter drop: upstream 35 °C, the last column: COP x1.2, Pabs rises on to x1.1.
            XElement e = Moteur.Executer(Projet("002_Elvilio_CET").Donnee("Delta_Theta_Em_Dim_Ch", 0).Besoin("Ecs", "Q", 5000)).Pas(1, "Ecs", 6);
            Assert.Equal(3 * 0.8 * 1.2 * 0.9 * 1.1 * 1000, e.Val("Q_fou"), 6);
        }

        [Fact]
        public void Donnees_refusees()
        {
            Assert.Contains("ne peut être nulle", Erreur(Projet("002_Elvilio_CET").Donnee("Val_Pabs_Ecs", 0)).Message);
            Assert.Contains("LRcontmin ne peut être nulle", Erreur(Projet("002_Elvilio_CET").Donnee("Fonctionnement_Compresseur", 1).Donnee("Statut_Fonctionnement_Continu", 0)).Message);
        }
    }
}
