using System;
using System.Xml.Linq;
using Xunit;

namespace PluginsAirAndStorage.Tests
{
    /// <summary>032 rooftop air-handling unit (Init, Run, Calcul_Debits_PartieII) through the engine stand-in.</summary>
    public class UniteToitureTests
    {
        const string Balise = "BRAROTO_UAT";

        [Fact]
        public void Une_heure_froide_chauffe_par_la_batterie_avec_antigel_de_l_echangeur()
        {
            XElement s = Moteur.Executer(Moteur.Projet("UAT"));

            // 0 h, -12 °C, 8000 W heating load, nominal flows 1 m3/s supplied (1.2 kg/s), 0.833 m3/s extracted;
            // fresh air at its minimum (zone flow 0.5 m3/s) below T_ENC.
            // Extract after its fan: 20 + 0.8 x 900 / 1006 = 20.7157 °C; through the exchanger (eps 0.6) the exhaust
            // would be 20.7157 - 0.6 x 32.7157 = 1.086 °C < 2 °C: fresh air is preheated by (2 - 1.086) / 0.6 = 1.523 K,
            // the exhaust is held at 2 °C. Second pass (supply density 351.6 / 288.272 = 1.21968):
            // preheat = 0.60984 kg/s x 1006 x 1.52287 = 934.3 W.
            XElement h = s.Pas("Ventilation", 0);
            Assert.Equal(2.0, h.Val("T_Extrait"), 6);
            Assert.Equal(934.29, h.Val("Q_Chaud_Antigel"), 1);
            Assert.Equal(h.Val("Q_Chaud_Antigel"), h.Val("Q_Chaud"));
            // Rejected air = extract + supply - fresh air = -1 + 1.21968 - 0.60984 kg/s.
            Assert.Equal(-0.39016, h.Val("Qm_Air_Extrait"), 5);
            // Fans 900 + 1200 W at nominal flow, exchanger 50 W.
            Assert.Equal(2150, h.Val("C_Vent"), 9);
            // Coil: supply needed at the outlet 20 + (8000 + P_ZN) / (1015.15 x 1.21968) = 21.7336 °C from 15.2595 °C.
            Assert.Equal(8015.9, h.Element("Soufflage").Val("Qsys_ch"), 0);
        }

        [Fact]
        public void Antigel_economiseur_et_volets_selon_les_donnees()
        {
            XElement s = Moteur.Executer(Moteur.Projet("UAT"));
            // 22 h, -4 °C: the exhaust 20.7157 - 0.6 x 24.7157 = 5.886 °C stays above 2 °C: no preheat.
            Assert.Equal(0, s.Pas("Ventilation", 22).Val("Q_Chaud_Antigel"));
            Assert.Equal(5.8863, s.Pas("Ventilation", 22).Val("T_Extrait"), 4);

            // 15 h, 15 °C = T_ENF, below the 20 °C indoor: standard regulation keeps the minimum fresh air,
            // optimised regulation takes all fresh air (nothing recycled, rejected = extract).
            // Rejected = extract + supply - fresh air = -1 + rho (1 - 0.5) with the standard minimum.
            XElement n = s.Pas("Ventilation", 15);
            Assert.Equal(-1 + 0.5 * n.Element("Soufflage").Val("Rho_Souff"), n.Val("Qm_Air_Extrait"), 9);
            XElement o = Moteur.Executer(Moteur.Projet("UAT").Donnee(Balise, "Type_regul_AN", 1));
            Assert.Equal(-1, o.Pas("Ventilation", 15).Val("Qm_Air_Extrait"), 9);

            // Night cooling all year on a mild night (+20 K, 12 °C at 23 h): the exchanger is bypassed (exhaust =
            // extract after its fan, 20.7157 °C) and the supply is all fresh air (rejected = extract).
            XDocument p = Moteur.Projet("UAT").Donnee(Balise, "Is_Raf_noc", 2);
            p.Donnee(Balise, "Param_Rafnoc_Ete", "22 6 19 18 2 5").Donnee(Balise, "Param_Rafnoc_MiSaison", "22 6 19 18 2 5");
            foreach (XElement c in p.Root.Element("Climat").Elements()) c.SetAttributeValue("Text", (double)c.Attribute("Text") + 20);
            XElement r = Moteur.Executer(p).Pas("Ventilation", 23);
            Assert.Equal(20.7157, r.Val("T_Extrait"), 4);
            Assert.Equal(-1, r.Val("Qm_Air_Extrait"), 9);

            // Two extract outlets at 20 °C: the extract is at 20 °C (mean, not sum), 2 kg/s after its fan
            // 20 + 0.8 x 900 / (1006 x 2) = 20.3579 °C, exhaust 20.3579 - 0.6 x 24.3579 = 5.7431 °C at 22 h.
            p = Moteur.Projet("UAT");
            p.Root.Element("Ventilation").Element("Reprise").AddAfterSelf(new XElement(p.Root.Element("Ventilation").Element("Reprise")));
            XElement x = Moteur.Executer(p).Pas("Ventilation", 22);
            Assert.Equal(5.7431, x.Val("T_Extrait"), 4);
            // Each outlet extracts its own 3000 m3/h, not the running total of the outlets before it.
            foreach (XElement b in x.Elements("Reprise")) Assert.Equal(-3000 / 3600.0, b.Val("Qv_rep"), 9);

            // Two supply outlets: each supplies its own 1 m3/s and takes half of the fans' energy.
            p = Moteur.Projet("UAT");
            p.Root.Element("Ventilation").Element("Soufflage").AddAfterSelf(new XElement(p.Root.Element("Ventilation").Element("Soufflage")));
            x = Moteur.Executer(p).Pas("Ventilation", 22);
            foreach (XElement b in x.Elements("Soufflage"))
            {
                Assert.Equal(1, b.Val("Qv_souf"), 9);
                Assert.Equal(x.Val("C_Vent") / 2, b.Val("C_vent_Qv"), 9);
            }

            // Detailed counter-flow exchanger, UA 600 W/K, at 22 h: fresh air 0.5 x 1.22315 = 0.61157 kg/s (615.24 W/K),
            // rejected 1 - 0.61157 = 0.38843 kg/s (390.76 W/K): C = 0.63512, NUT = 600 / 390.76 = 1.53549,
            // eps = (1 - e^(-NUT (1 - C))) / (1 - C e^(-NUT (1 - C))) = 0.67305, x C on the fresh-air side = 0.42747;
            // exhaust 20.7157 - 0.42747 x 24.7157 = 10.1505 °C. Parallel flows (supply 1.22697 kg/m3): C = 0.63003,
            // NUT = 1.54308, eps = (1 - e^(-NUT (1 + C))) / (1 + C) x C = 0.35527, exhaust 11.9350 °C.
            p = Moteur.Projet("UAT").Donnee(Balise, "Type_Echangeur", 1).Donnee(Balise, "UA", 600).Donnee(Balise, "Type_Echangeur_Detaille", 1);
            Assert.Equal(10.1505, Moteur.Executer(p).Pas("Ventilation", 22).Val("T_Extrait"), 4);
            p.Donnee(Balise, "Type_Echangeur_Detaille", 2);
            Assert.Equal(11.9350, Moteur.Executer(p).Pas("Ventilation", 22).Val("T_Extrait"), 4);

            // Two dampers: no exchanger, no rejected air.
            XElement d = Moteur.Executer(Moteur.Projet("UAT").Donnee(Balise, "Id_Type_UT_DF", 0));
            Assert.Equal(-99, d.Pas("Ventilation", 0).Val("T_Extrait"));
            Assert.Equal(0, d.Pas("Ventilation", 0).Val("Qm_Air_Extrait"));
        }

        [Fact]
        public void Rafraichissement_nocturne_incoherent_ou_bouches_de_deux_groupes_refuses()
        {
            XDocument p = Moteur.Projet("UAT").Donnee(Balise, "Is_Raf_noc", 1).Donnee(Balise, "Param_Rafnoc_Ete", "12 6 26 22 2 12");
            Exception e = Assert.ThrowsAny<Exception>(() => Moteur.Executer(p));
            Assert.Contains("début de période de rafraichissement nocturne", e.Message);

            p = Moteur.Projet("UAT");
            p.Root.Element("Ventilation").Element("Soufflage").SetAttributeValue("Groupe", 2);
            e = Assert.ThrowsAny<Exception>(() => Moteur.Executer(p));
            Assert.Contains("qu’un groupe", e.Message);
        }
    }
}
