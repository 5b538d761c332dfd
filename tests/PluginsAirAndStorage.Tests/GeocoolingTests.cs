using System;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace PluginsAirAndStorage.Tests
{
    /// <summary>030 geocooling exchanger (Run_Fr) through the engine stand-in.</summary>
    public class GeocoolingTests
    {
        const string Balise = "T5_AFPG_Gen_Echangeur_Geocooling";

        [Fact]
        public void Trois_jours_de_froid_donnent_la_puissance_de_l_echangeur_NUT()
        {
            XElement s = Moteur.Executer(Moteur.Projet("Geocooling"));

            // Nominal (Initialise, 10 °C source / 20 °C return, equal nominal flows 1 and 1.5 m3/h):
            // NTU = 800 / (0.27944 x 4190 x 1) = 0.68325, r = 2/3, eps = (1 - e^-0.22775) / (1 - 2/3 e^-0.22775) = 0.43417
            // -> Pn = 1170.87 x 10 x 0.43417 = 5083.6 W.
            Assert.Equal(5083.58, s.Element("Generateur").Element("Nominal").Val("Pn_Gen_Fr"), 1);

            // Day 2, 12 h: 5000 Wh at 12 °C, source 8 °C. Returns: 12 + 2.5 = 14.5 and 8 - 2 = 6 °C.
            // qv = 5000 / (1170.87 x 5) = 0.85406 m3/h, NTU = 800 / (1170.87 x 0.85406) = 0.8, r = 0.56938,
            // eps = (1 - e^-0.3445) / (1 - 0.56938 e^-0.3445) = 0.48851, Pmax = 1170.87 x 0.85406 x 0.48851 x 8.5 = 4152.4 W.
            XElement h = s.Pas("Generateur", 36);
            Assert.Equal(4152.37, h.Val("Pmax"), 1);
            Assert.Equal(4152.37, h.Val("Q_fou"), 1);
            Assert.Equal(847.63, h.Val("Qrest"), 1);
            Assert.Equal(1, h.Val("Taux_Charge"), 6);
            // Pump: 120 W x 0.85406 / 1 = 102.49 W, counted as electricity.
            Assert.Equal(102.49, h.Val("Waux_Pro"), 2);
            Assert.Equal(102.49, h.Val("Cef_Electricite"), 2);

            // 16 h: the loop is at 19 °C, its return 17 °C is above the 16 °C limit: all the demand is left.
            XElement c = s.Pas("Generateur", 40);
            Assert.Equal(0, c.Val("Q_fou"));
            Assert.Equal(8000, c.Val("Qrest"));
            Assert.Equal(0, c.Val("Waux_Pro"));
        }

        [Fact]
        public void En_alterne_l_echangeur_ne_tourne_que_s_il_couvre_tout_le_besoin()
        {
            XElement b = Moteur.Executer(Moteur.Projet("Geocooling"));
            XElement a = Moteur.Executer(Moteur.Projet("Geocooling").Donnee(Balise, "Type_Association", 1));

            // 10 h, 3000 Wh < Pmax 3473 W: both modes run, part load 3000 / 3473.25.
            foreach (XElement s in new[] { b, a })
            {
                XElement h = s.Pas("Generateur", 10);
                Assert.Equal(3000, h.Val("Q_fou"), 6);
                Assert.Equal(0.86375, h.Val("Taux_Charge"), 1e-4);
                Assert.Equal(61.49, h.Val("Waux_Pro"), 2);
            }
            // 12 h, 5000 Wh > Pmax 4152 W: base + complement gives Pmax, alternation stops and leaves it all.
            Assert.Equal(4152.37, b.Pas("Generateur", 12).Val("Q_fou"), 1);
            XElement o = a.Pas("Generateur", 12);
            Assert.Equal(0, o.Val("Q_fou"));
            Assert.Equal(5000, o.Val("Qrest"));
            Assert.Equal(0, o.Val("Cef_Electricite"));
            // No demand: off, nothing consumed.
            Assert.Equal(0, b.Pas("Generateur", 3).Val("Waux_Pro"));
        }

        [Fact]
        public void Un_type_d_association_hors_0_1_est_refuse()
        {
            Exception e = Assert.ThrowsAny<Exception>(() => Moteur.Executer(Moteur.Projet("Geocooling").Donnee(Balise, "Type_Association", 2)));
            Assert.Contains(Balise, e.Message);
        }
    }
}
