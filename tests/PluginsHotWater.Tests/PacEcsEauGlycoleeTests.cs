using System;
using Xunit;

namespace PluginsHotWater.Tests
{
    /// <summary>016: brine-to-water hot-water heat pump (Run_Ecs), project Projets/P016.xml.</summary>
    public class PacEcsEauGlycoleeTests
    {
        // Hour 7: brine 1 degC (columns -1.5 and 3.5, weight 0.5), water 50 degC (rows 45 and 55,
        // weight 0.5): COP 2.8, Pabs 1950 W, so 5460 W at full load; Paux = 0.02 * Pabs[45, -1.5] = 38 W.
        [Fact]
        public void Trois_jours_de_puisage_donnent_les_sorties_de_la_pompe()
        {
            var s = Moteur.Projet("P016").Executer();
            Assert.Equal(1900 * 2.9, s.Nominal(1).Val("Pn_Gen_Ecs"), 6);
            var h = s.Pas(1, "Ecs", 7);
            // 2730 Wh is half load, on/off cycling: (1950 - 38) * 0.5 + 38 + 1912 * 0.5 * 0.25 * 0.5 / 26.
            Assert.Equal(2730, h.Val("Q_fou"), 6);
            Assert.Equal(956 + 38 + 239.0 / 26, h.Val("Q_cons"), 6);
            Assert.Equal(h.Val("Q_cons"), h.Val("Cef_Electricite"), 6);
            Assert.Equal(0.5, h.Val("Taux_Charge"), 9);
            Assert.Equal(956 + 239.0 / 26 - 2730, h.Val("Phi_Rejet"), 6);
            Assert.Equal(38, s.Pas(1, "Ecs", 0).Val("Q_cons"), 6);
            Assert.Equal(47490, s.Element("Generateur").Element("Total").Val("Q_fou"), 6);
        }

        [Theory]
        // above full load: the pump gives 5460 W, the rest is carried over
        [InlineData("", 8000, 5460, 1950, 2540)]
        // "or" limit: brine below its minimum stops the pump, the auxiliaries still draw
        [InlineData("Lim_Theta=2;Theta_Min_Am=2", 2730, 0, 38, 2730)]
        // "and" limit: one limit alone does not stop it
        [InlineData("Lim_Theta=1;Theta_Min_Am=2", 2730, 2730, 1003.1923076923077, 0)]
        // continuous compressor (default LRcontmin 0.4, CCP 1), above and below LRcontmin
        [InlineData("Statut_Fonct_Part=1;Fonctionnement_Compresseur=1", 2730, 2730, 970.131406044678, 0)]
        [InlineData("Statut_Fonct_Part=1;Fonctionnement_Compresseur=1", 1092, 1092, 412.5673076923076, 0)]
        // part-load left at its default: on/off cycling whatever the compressor declared
        [InlineData("Statut_Fonct_Part=2;Fonctionnement_Compresseur=1", 2730, 2730, 1003.1923076923077, 0)]
        public void Regles_de_charge_et_de_limites(string aDonnees, double aQ, double aFou, double aCons, double aRest)
        {
            var h = Moteur.Projet("P016").Donnees(1, aDonnees).Besoin(1, "Ecs", 7, aQ).Executer().Pas(1, "Ecs", 7);
            Assert.Equal(aFou, h.Val("Q_fou"), 6);
            Assert.Equal(aCons, h.Val("Q_cons"), 6);
            Assert.Equal(aRest, h.Val("Qrest"), 6);
        }

        [Theory]
        // the "or" limit stops the pump: nothing given, ratio 0
        [InlineData("Lim_Theta=2;Theta_Min_Am=2", 0)]
        // two pumps share 2730 Wh: each at a quarter of its 5460 W
        [InlineData("Rdim=2", 0.25)]
        public void Taux_de_fonctionnement_ECS(string aDonnees, double aTaux)
        {
            Assert.Equal(aTaux, Moteur.Projet("P016").Donnees(1, aDonnees).Executer().Pas(1, "Ecs", 7).Val("R_fonctecs"), 9);
        }

        [Fact]
        public void Temperature_de_source_hors_table_tenue_au_bord()
        {
            // Brine at -10 degC, below the first column (-6.5): the column is held, COP (2.8 + 2.5) / 2.
            var p = Moteur.Projet("P016").Besoin(1, "Ecs", 7, 8000);
            p.Root.Element("Besoins").SetAttributeValue("Theta_amont", "-10");
            Assert.Equal(1950 * 2.65, p.Executer().Pas(1, "Ecs", 7).Val("Q_fou"), 6);
        }

        [Fact]
        public void Compresseur_sans_objet_refuse()
        {
            var e = Assert.ThrowsAny<Exception>(() => Moteur.Projet("P016").Donnees(1, "Statut_Fonct_Part=1;Fonctionnement_Compresseur=0").Executer());
            Assert.Contains("fonctionnement du compresseur", e.Message);
        }
    }
}
