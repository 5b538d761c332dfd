using System;
using Xunit;

namespace PluginsHotWater.Tests
{
    /// <summary>018: hot-water back-up heat pump with resistance (Index 1) and double service (Index 2), project Projets/P018.xml.</summary>
    public class AppointThermodynamiqueTests
    {
        // Hour 18: outdoor air 4.5 degC (columns 2 and 7, weight 0.5). Hot water at 50 degC: COP 3,
        // Pabs 1450 W, Paux_Ecs = 0.02 * 1400 = 28 W. Heating at 37.5 degC: COP 4.5, Pabs 2150 W, Paux 42 W.
        [Fact]
        public void Les_deux_moteurs_sur_trois_jours()
        {
            var s = Moteur.Projet("P018").Executer();
            Assert.Equal(1400 * 3.2, s.Nominal(1).Val("Pn_Gen_Ecs"), 6);
            Assert.Equal(2100 * 4.8, s.Nominal(2).Val("Pn_Gen_Ch"), 6);
            // Hot water only, on/off, half load: 1422 * 0.5 + 28 + 1422 * 0.5 * 0.25 * 0.5 / 26; by day the night resistance is off.
            var e = s.Pas(1, "Ecs", 18);
            Assert.Equal(2175, e.Val("Q_fou"), 6);
            Assert.Equal(711 + 28 + 177.75 / 26, e.Val("Q_cons"), 6);
            // Heating, half load, radiators (Dfou0 19): 2108 * 0.5 + 42 + 2108 * 0.5 * 0.25 * 0.5 / 19.
            var c = s.Pas(2, "Ch", 18);
            Assert.Equal(4837.5, c.Val("Q_fou"), 6);
            Assert.Equal(1054 + 42 + 263.5 / 19, c.Val("Q_cons"), 6);
            // Hot water in double service: no cycling loss, the heating Paux: 1408 * 0.5 + 42.
            var d = s.Pas(2, "Ecs", 18);
            Assert.Equal(704 + 42, d.Val("Q_cons"), 6);
            Assert.Equal(0.5 + 0.5, d.Val("Taux_Charge"), 9);
        }

        [Theory]
        // resistance day and night, capped at its rating: 4350 + min(500, 0.5 * (6350 - 4350))
        [InlineData("Is_Resistance_Elec=1;P_nom_Resistance_Elec=500", 6350, 4850, 1950, 2000)]
        // night-only resistance by day: the heat pump alone
        [InlineData("", 6350, 4350, 1450, 2000)]
        // "or" limit on the outdoor air: stopped, hot water only still draws Paux_Ecs
        [InlineData("Lim_Theta_Ecs=2;Theta_Min_Am_Ecs=5", 2175, 0, 28, 2175)]
        public void Regles_de_l_appoint(string aDonnees, double aQ, double aFou, double aCons, double aRest)
        {
            var h = Moteur.Projet("P018").Donnees(1, aDonnees).Besoin(1, "Ecs", 18, aQ).Executer().Pas(1, "Ecs", 18);
            Assert.Equal(aFou, h.Val("Q_fou"), 6);
            Assert.Equal(aCons, h.Val("Q_cons"), 6);
            Assert.Equal(aRest, h.Val("Qrest"), 6);
        }

        [Fact]
        public void La_resistance_de_nuit_ne_compte_plus_le_jour()
        {
            // 04:00, air at 0 degC: 4245.28 W from the pump, the resistance gives half of the rest.
            var s = Moteur.Projet("P018").Besoin(1, "Ecs", 4, 6000).Executer();
            Assert.Equal(4245.2777777777778 + 877.36111111111, s.Pas(1, "Ecs", 4).Val("Q_fou"), 6);
            Assert.Equal(1200, s.Pas(1, "Ecs", 6).Val("Q_fou"), 6);
        }

        [Theory]
        [InlineData(1, "Sys_Thermo=0", "Sys_Thermo est inconnue")]
        [InlineData(2, "Typo_Emetteur_Ch=0", "type d'emetteur")]
        public void Donnees_refusees(int aIndex, string aDonnees, string aMessage)
        {
            var e = Assert.ThrowsAny<Exception>(() => Moteur.Projet("P018").Donnees(aIndex, aDonnees).Executer());
            Assert.Contains(aMessage, e.Message);
        }
    }
}
