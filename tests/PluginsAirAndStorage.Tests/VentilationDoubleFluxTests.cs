using System;
using System.Xml.Linq;
using Xunit;

namespace PluginsAirAndStorage.Tests
{
    /// <summary>003 double-flow ventilation unit with boost (Initialise, Calcul_Debits_PartieII) through the engine stand-in.</summary>
    public class VentilationDoubleFluxTests
    {
        const string Balise = "LorreNex";

        [Fact]
        public void Le_mode_boost_chauffage_par_surdebit_donne_soufflage_et_extraction()
        {
            XElement s = Moteur.Executer(Moteur.Projet("VMC_DoubleFlux"));

            // 0 h: 4 °C outside, 600 W heating need -> heating boost at 240 m3/h (0.08 kg/s at 1.2 kg/m3), certified eps 0.75.
            // T_extr2 = 20 + 0.8 x 40 / (1006 x 0.08) = 20.3976; T_extrait = 20.3976 - 0.75 x 16.3976 = 8.0994;
            // T_souf = 4 + 0.75 x 16.3976 + 3600 x 0.8 x 40 / (1006 x 1.2 x 240) = 16.6958.
            XElement h = s.Pas("Ventilation", 0);
            Assert.Equal(80, h.Val("C_Vent"));
            Assert.Equal(0.08, h.Val("Qm_Air_Extrait"), 9);
            Assert.Equal(8.0994, h.Val("T_Extrait"), 4);
            XElement b = h.Element("Soufflage");
            Assert.Equal(16.6958, b.Val("Temp_Souff"), 4);
            // Extra loss of the boosted flow added to the need: 1006 x (351.6 / 289.6958 x 240 / 3600) x (20 - 16.6958) = 268.95 W.
            Assert.Equal(868.95, b.Val("Qsys_ch"), 2);
            Assert.Equal(40, b.Val("C_vent_Qv"), 9);

            // 10 h: no need, no boost; 14 h: cooling by recycling, fans 30 + 50 W, extract = the outlet flow.
            Assert.Equal(0, s.Pas("Ventilation", 10).Val("C_Vent"));
            XElement f = s.Pas("Ventilation", 14);
            Assert.Equal(80, f.Val("C_Vent"));
            Assert.Equal(-0.04, f.Val("Qm_Air_Extrait"), 9);
            Assert.True(f.Element("Soufflage").Val("Qsys_fr") < -600);
        }

        [Fact]
        public void Efficacite_et_fuites_suivent_certificat_et_classe_d_etancheite()
        {
            // T_extrait at 0 h = 4 + (1 - eps) x 16.3976 for: declared min(0.8 x 0.75, 0.5) = 0.5; justified 0.9 x 0.75;
            // default: certified unit eps 0.8 x (1 - 0.4 ln(240 / 120)) = 0.57819.
            double[] lEps = { 0.5, 0.675, 0.75, 0.8 * (1 - 0.4 * Math.Log(2)) };
            for (int c = 0; c < 4; c++)
            {
                XElement s = Moteur.Executer(Moteur.Projet("VMC_DoubleFlux").Donnee(Balise, "Certificat_Efficacite_Echangeur_Ch", c));
                Assert.Equal(4 + (1 - lEps[c]) * 16.39761, s.Pas("Ventilation", 0).Val("T_Extrait"), 4);
            }
            // Recycling duct leakage by class A, B, C, default: K = 27, 9, 3, 67.5 (x 1e-6); in the cooling hour by
            // recycling the supply is 120 + 200 recycled + 3600 x 0.02 x 200 x 80^0.667 x K m3/h.
            double[] lK = { 27e-6, 9e-6, 3e-6, 67.5e-6 };
            for (int c = 0; c < 4; c++)
            {
                XElement s = Moteur.Executer(Moteur.Projet("VMC_DoubleFlux").Donnee(Balise, "Classe_Etancheite_Recyclage", c));
                Assert.Equal((320 + 3600 * 0.02 * 200 * Math.Pow(80, 0.667) * lK[c]) / 3600, s.Pas("Ventilation", 14).Element("Soufflage").Val("Qv_souf"), 9);
            }
            // Recycled air taken on the extraction side is removed from the extract flow (cooling hour).
            XElement r = Moteur.Executer(Moteur.Projet("VMC_DoubleFlux").Donnee(Balise, "Qrecycle_FR_ext", 36));
            Assert.Equal(-0.04 - 1.192 * 0.01, r.Pas("Ventilation", 14).Val("Qm_Air_Extrait"), 6);
            // No heating or cooling allowed at the outlets: no boost at all.
            XDocument p = Moteur.Projet("VMC_DoubleFlux");
            p.Root.Element("Ventilation").Element("Reprise").SetAttributeValue("Aut_Ch_Int", 0);
            p.Root.Element("Ventilation").Element("Reprise").SetAttributeValue("Aut_Fr_Int", 0);
            Assert.Equal(0, Moteur.Executer(p).Pas("Ventilation", 0).Val("C_Vent"));
        }

        [Fact]
        public void Le_recyclage_avec_deux_bouches_de_reprise_compte_le_debit_de_chacune()
        {
            // Heating by recycling too, and a second extract outlet of 60 m3/h: at 0 h (heating) and 14 h (cooling)
            // the extract is 1.2 x (120 + 60) / 3600 = 0.06 kg/s.
            XDocument p = Moteur.Projet("VMC_DoubleFlux").Donnee(Balise, "Id_mode_CH", 2).Donnee(Balise, "Qrecycle_CH", 200);
            XElement r = new XElement(p.Root.Element("Ventilation").Element("Reprise"));
            r.SetAttributeValue("Qv", 60);
            p.Root.Element("Ventilation").Element("Reprise").AddAfterSelf(r);
            XElement s = Moteur.Executer(p);
            Assert.Equal(-0.06, s.Pas("Ventilation", 0).Val("Qm_Air_Extrait"), 9);
            Assert.Equal(-0.06, s.Pas("Ventilation", 14).Val("Qm_Air_Extrait"), 9);
        }

        [Fact]
        public void Un_debit_de_boost_sous_le_debit_de_base_ou_des_bouches_sans_debit_sont_des_erreurs()
        {
            Exception e = Assert.ThrowsAny<Exception>(() => Moteur.Executer(Moteur.Projet("VMC_DoubleFlux").Donnee(Balise, "Qsouf_modeCH_dep_saisi", 100)));
            Assert.Contains("Initialise", e.Message);
            Assert.Contains("soufflé en mode de chauffage", e.Message);

            XDocument p = Moteur.Projet("VMC_DoubleFlux");
            p.Root.Element("Ventilation").Element("Soufflage").SetAttributeValue("Qv", 0);
            Assert.True(double.IsNaN(Moteur.Executer(p).Pas("Ventilation", 0).Element("Soufflage").Val("Temp_Souff")));
        }
    }
}
