using System;
using System.Xml.Linq;
using Xunit;

namespace PluginsAirAndStorage.Tests
{
    /// <summary>008 upstream source on the exhaust air of a ventilation unit (Init_OnNewHour, Calcul_Puissance_Fournie_Maximale) through the engine stand-in.</summary>
    public class SourceAmontTests
    {
        [Fact]
        public void La_source_amont_reprend_l_air_extrait_de_la_ventilation_liee()
        {
            XElement s = Moteur.Executer(Moteur.Projet("VMC_DoubleFlux"));

            // At each new hour the source reads the unit as the previous hour left it: at 1 h,
            // Pvent_Gaine = -Qm_Air_Extrait(0 h) = -0.08 kg/s, Pvent_Tour = mean indoor 20 °C, Ppompes_Tour = W_Int 0.007.
            XElement h = s.Pas("Source_Amont", 1);
            Assert.Equal(-s.Pas("Ventilation", 0).Val("Qm_Air_Extrait"), h.Val("Pvent_Gaine"), 12);
            Assert.Equal(-0.08, h.Val("Pvent_Gaine"), 9);
            Assert.Equal(20, h.Val("Pvent_Tour"), 9);
            Assert.Equal(0.007, h.Val("Ppompes_Tour"), 12);
            // Upstream temperature 0 and a maximum power of 1e6 W whatever the generator asks.
            Assert.Equal(0, h.Val("Theta_Amont_Gnr"));
            Assert.Equal(1e6, h.Val("P_fournie_max"));
            // 15 h follows a cooling hour by recycling: the extract flow read is that of 14 h.
            Assert.Equal(-s.Pas("Ventilation", 14).Val("Qm_Air_Extrait"), s.Pas("Source_Amont", 15).Val("Pvent_Gaine"), 12);
        }

        [Fact]
        public void Une_source_sans_ventilation_liee_ou_sans_bouche_d_extraction_echoue()
        {
            XDocument p = Moteur.Projet("VMC_DoubleFlux");
            p.Root.Element("Source_Amont").Attribute("Ventilation").Remove();
            Exception e = Assert.ThrowsAny<Exception>(() => Moteur.Executer(p));
            Assert.Contains("Init_OnNewHour", e.Message);
            Assert.IsType<NullReferenceException>(e.InnerException);

            p = Moteur.Projet("VMC_DoubleFlux");
            p.Root.Element("Ventilation").Element("Reprise").Remove();
            e = Assert.ThrowsAny<Exception>(() => Moteur.Executer(p));
            Assert.IsType<ArgumentOutOfRangeException>(e.InnerException);
        }
    }
}
