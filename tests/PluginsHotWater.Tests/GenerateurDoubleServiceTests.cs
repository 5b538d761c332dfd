using System;
using System.Linq;
using Xunit;

namespace PluginsHotWater.Tests
{
    /// <summary>020: double-service electric heat pump LorleFen (Run_Ch then Run_Ecs), project Projets/P020.xml.</summary>
    public class GenerateurDoubleServiceTests
    {
        // Hour 18: outdoor air 4.5 degC. Heating at 37.5 degC: COP 4.5, Pabs 2150 W (9675 W at full
        // load), Paux = 0.02 * 2100 = 42 W, also handed to hot water. Hot water at 50 degC: COP 3, Pabs 1450 W.
        [Fact]
        public void Chauffage_et_eau_chaude_sur_trois_jours()
        {
            var s = Moteur.Projet("P020").Executer();
            Assert.Equal("LorleFen.LorleFen", (string)s.Element("Generateur").Attribute("Moteur"));
            Assert.Equal(2100 * 4.8, s.Nominal(1).Val("Pn_Gen_Ch"), 6);
            Assert.Equal(1400 * 3.2, s.Nominal(1).Val("Pn_Gen_Ecs"), 6);
            var c = s.Pas(1, "Ch", 18);
            Assert.Equal(4837.5, c.Val("Q_fou"), 6);
            Assert.Equal(1054 + 42 + 263.5 / 19, c.Val("Q_cons"), 6);
            var e = s.Pas(1, "Ecs", 18);
            Assert.Equal(2175, e.Val("Q_fou"), 6);
            Assert.Equal(704 + 42, e.Val("Q_cons"), 6);
            Assert.Equal(1.0, e.Val("Taux_Charge"), 9);
            Assert.Equal(42, s.Pas(1, "Ecs", 0).Val("Q_cons"), 6);
        }

        [Theory]
        // above full load
        [InlineData("", 12000, 1, 9675, 2150, 2325)]
        // half the power available: Pabs and Paux halved
        [InlineData("", 4837.5, 0.5, 4837.5, 1075, 0)]
        // "or" limit: stopped, the auxiliaries draw
        [InlineData("Lim_Theta_Ch=2;Theta_Min_Am_Ch=5", 4837.5, 1, 0, 42, 4837.5)]
        // continuous compressor, default LRcontmin 0.4 and CCP 1
        [InlineData("Statut_Fonct_Part_Ch=1;Fonctionnement_Compresseur_Ch=1", 4837.5, 1, 4837.5, 1069.6185935637666, 0)]
        public void Regles_du_chauffage(string aDonnees, double aQ, double aRat, double aFou, double aCons, double aRest)
        {
            var p = Moteur.Projet("P020").Donnees(1, aDonnees).Besoin(1, "Ch", 18, aQ);
            p.Root.Element("Besoins").Elements("Heure").ElementAt(18).SetAttributeValue("Rat", aRat);
            var h = p.Executer().Pas(1, "Ch", 18);
            Assert.Equal(aFou, h.Val("Q_fou"), 6);
            Assert.Equal(aCons, h.Val("Q_cons"), 6);
            Assert.Equal(aRest, h.Val("Qrest"), 6);
        }

        [Theory]
        [InlineData("Sys_Thermo_ds=0", "Sys_Thermo_ds est inconnue")]
        [InlineData("Typo_Emetteur_Ch=0", "type d'emetteur")]
        public void Donnees_refusees(string aDonnees, string aMessage)
        {
            var e = Assert.ThrowsAny<Exception>(() => Moteur.Projet("P020").Donnees(1, aDonnees).Executer());
            Assert.Contains(aMessage, e.Message);
        }
    }
}
