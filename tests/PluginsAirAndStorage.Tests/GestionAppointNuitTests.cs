using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace PluginsAirAndStorage.Tests
{
    /// <summary>031 night back-up management of a hot-water tank (Calcul_de_f_p, Zone_Recoit_Chaleur) through the engine stand-in.</summary>
    public class GestionAppointNuitTests
    {
        const string Balise = "T5_Lormevex_Gestion_Appoint_Nuit";

        static double[] Theta(XElement s, int t)
        {
            return s.Pas("Gestion_Ballon", t).Attribute("Theta_z").Value.Split(' ').Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
        }

        static string Appoint(XElement s, int t) { return s.Pas("Gestion_Ballon", t).Attribute("Appoint").Value; }

        [Fact]
        public void L_appoint_de_nuit_part_quand_la_PAC_n_atteint_pas_la_consigne_avant_5h()
        {
            XElement s = Moteur.Executer(Moteur.Projet("GestionAppointNuit"));

            // Day 2, 1 h (step 25): from the zone temperatures at the end of 0 h and 23 h,
            // Q_requis = 1.163 x 50 x sum(55 - theta) = 9940 Wh, P_PAC = 1.163 x 50 x sum(theta_0h - theta_23h) = 540 W,
            // 4 h left -> 2160 Wh < 9940: the back-up heats every zone.
            double[] h1 = Theta(s, 24), h2 = Theta(s, 23);
            double lRequis = 1.163 * 50 * h1.Sum(t => 55 - t), lPac = 1.163 * 50 * (h1.Sum() - h2.Sum());
            Assert.Equal(9940, lRequis, 0.5);
            Assert.Equal(540, lPac, 0.5);
            Assert.Equal("1 1 1 1", Appoint(s, 25));
            Assert.Equal(3000, s.Pas("Gestion_Ballon", 25).Val("Q_appoint"));
            // Latched on at 2 h and 3 h; at 4 h the tank is at set-point, so it stays off until 6 h.
            Assert.Equal("1 1 1 1", Appoint(s, 27));
            Assert.Equal("0 0 0 0", Appoint(s, 28));
            // Never outside 1-4 h, even with the tank cold (0 h and the evening).
            Assert.Equal("0 0 0 0", Appoint(s, 24));
            Assert.Equal("0 0 0 0", Appoint(s, 44));
            // The back-up repeats on the third night after the 6 h reset.
            Assert.Equal("1 1 1 1", Appoint(s, 49));
        }

        [Fact]
        public void Thermostat_et_puissance_de_base_decident_de_la_base_et_de_l_appoint()
        {
            // Standard thermostat: the base may heat only at 0-4 h (f_p), so not during the 7 h draw-off.
            XElement s = Moteur.Executer(Moteur.Projet("GestionAppointNuit"));
            Assert.Equal(1, s.Pas("Gestion_Ballon", 4).Val("f_p"));
            Assert.Equal(0, s.Pas("Gestion_Ballon", 5).Val("f_p"));
            Assert.Equal("0 0 0 0", s.Pas("Gestion_Ballon", 31).Attribute("Base").Value);

            // Extended thermostat: f_p = 1 at every hour and the base heats on the draw-off.
            XElement e = Moteur.Executer(Moteur.Projet("GestionAppointNuit").Donnee(Balise, "Type_gestion_base", 1));
            Assert.Equal(1, e.Pas("Gestion_Ballon", 33).Val("f_p"));
            Assert.Equal("1 1 1 1", e.Pas("Gestion_Ballon", 31).Attribute("Base").Value);

            // A heat pump strong enough to reach set-point by 5 h: no back-up at night.
            XDocument p = Moteur.Projet("GestionAppointNuit");
            p.Root.Element("Ballon").SetAttributeValue("P_base", 3000);
            XElement f = Moteur.Executer(p);
            Assert.All(f.Element("Gestion_Ballon").Elements("Pas"), x => Assert.Equal("0 0 0 0", x.Attribute("Appoint").Value));

            // A draw-off during the night window starts the back-up at once.
            p = Moteur.Projet("GestionAppointNuit");
            p.Root.Element("Ballon").Elements("Heure").ElementAt(2).SetAttributeValue("Soutirage", 10);
            p.Root.Element("Ballon").SetAttributeValue("P_base", 3000);
            Assert.Equal("1 1 1 1", Appoint(Moteur.Executer(p), 26));
        }
    }
}
