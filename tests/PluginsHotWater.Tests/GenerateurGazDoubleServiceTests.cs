using System;
using System.Linq;
using Xunit;

namespace PluginsHotWater.Tests
{
    /// <summary>025: double-service gas absorption heat pump (GUE and auxiliary tables), project Projets/P025.xml.</summary>
    public class GenerateurGazDoubleServiceTests
    {
        // Hour 18: outdoor air 4.5 degC (columns 2 and 7). Heating at 40 degC (rows 35 and 45): GUE
        // 1.575, gas 31500 W, auxiliaries 500 W at full load. Hot water at 55 degC: GUE 1.375, gas 28500 W.
        [Fact]
        public void Chauffage_et_eau_chaude_au_gaz_sur_trois_jours()
        {
            var s = Moteur.Projet("P025").Executer();
            Assert.Equal(32000 * 1.56, s.Nominal(1).Val("Pn_Gen_Ch"), 6);
            // Half load, burner on/off, Dfou0 19, Deq 0.5, losses 400 W at 20 degC ambient, efficiency 0.8:
            // 15750 + 31500 * 0.5 / 76 + 400 / 0.8 * 0.5; auxiliaries 100 + (500 - 100) * 0.5.
            var c = s.Pas(1, "Ch", 18);
            Assert.Equal(24806.25, c.Val("Q_fou"), 6);
            Assert.Equal(15750 + 15750.0 / 76 + 250, c.Val("Q_cons"), 6);
            Assert.Equal(c.Val("Q_cons"), c.Val("Cef_Gaz"), 6);
            Assert.Equal(300, c.Val("Cef_Auxiliaires"), 6);
            // Hot water, half load: gas 19593.75 / 1.375; auxiliaries 0.5 * 400 + 0.5 * Paux0.
            var e = s.Pas(1, "Ecs", 18);
            Assert.Equal(14250, e.Val("Cef_Gaz"), 6);
            Assert.Equal(250, e.Val("Waux_Pro"), 6);
            Assert.Equal(100, s.Pas(1, "Ecs", 0).Val("Waux_Pro"), 6);
        }

        [Theory]
        // above full load: no cycling loss, full auxiliaries
        [InlineData("", 60000, 1, 49612.5, 31500, 500)]
        // half the power available
        [InlineData("", 24806.25, 0.5, 24806.25, 15750, 250)]
        // "or" limit: stopped, only the standby auxiliaries
        [InlineData("Lim_Theta_Ch=2;Theta_Min_Am_Ch=5", 24806.25, 1, 0, 0, 100)]
        // continuous burner, certified LRcontmin 0.3 and CCP 0.95: CCP at half load 1 - 0.05 * 0.5 / 0.7
        [InlineData("Statut_Bruleur_Ch=1;Fonctionnement_Bruleur_Ch=1;LRcontmin_Ch=0.3;CCP_LRcontmin_Ch=0.95", 24806.25, 1, 24806.25, 16333.333333333336, 500)]
        public void Regles_du_chauffage(string aDonnees, double aQ, double aRat, double aFou, double aCons, double aAux)
        {
            var p = Moteur.Projet("P025").Donnees(1, aDonnees).Besoin(1, "Ch", 18, aQ);
            p.Root.Element("Besoins").Elements("Heure").ElementAt(18).SetAttributeValue("Rat", aRat);
            var h = p.Executer().Pas(1, "Ch", 18);
            Assert.Equal(aFou, h.Val("Q_fou"), 6);
            Assert.Equal(aCons, h.Val("Q_cons"), 6);
            Assert.Equal(aAux, h.Val("Waux_Pro"), 6);
        }

        [Theory]
        [InlineData("Sys_Thermo_ds=0", "Sys_Thermo_ds est inconnue")]
        [InlineData("Typo_Emetteur_Ch=0", "type d'emetteur")]
        [InlineData("Statut_Autres_Donnees_Ch=2;Statut_Echangeur=0", "Statut_Echangeur")]
        public void Donnees_refusees(string aDonnees, string aMessage)
        {
            var e = Assert.ThrowsAny<Exception>(() => Moteur.Projet("P025").Donnees(1, aDonnees).Executer());
            Assert.Contains(aMessage, e.Message);
        }
    }
}
