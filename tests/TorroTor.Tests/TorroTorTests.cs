/*
 * Tests for the TorroTor generator engine, which check its output in two ways. One runs a whole
 * project file through RT_Facade and reads the hourly Generateur results from the output file. The
 * other builds TorroTor_Moteur with fixed outdoor and water temperatures and calls Run_Ecs on it.
 * Expected values are rebuilt by hand from the pivot COP 3 and the pivot power of 1.5 kW, taken as
 * 1500 W, scaled by the coefficients from the engine's tables. Further tests cover discovery
 * through MEF and the exceptions thrown for invalid data.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition.Hosting;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using RT2012;
using RT2012.Extensions;
using T5_YACK_TorroTor;
using Xunit;
using Statut = T5_YACK_TorroTor.TorroTor_Data.E_Valeur_Certifiee_Justifiee_Defaut_Taux;

namespace TorroTor.Tests
{
    public class TorroTorTests
    {
        /// <summary>
        /// Val&lt;T&gt; gives the engine the same input value at every step.
        /// </summary>
        class Val<T> : ISortieMoteur<T> { public T Valeur { get; set; } }

        /// <summary>
        /// Data and both inputs are set in the initializer before Initialise runs; by default the
        /// engine is built with Rdim 1, Certifiee status and Taux 0.
        /// </summary>
        static TorroTor_Moteur Moteur(double aText, double aTeau, Statut aStatut = Statut.Certifiee, double aTaux = 0, int aRdim = 1)
        {
            var m = new TorroTor_Moteur
            {
                Data = new TorroTor_Data { Rdim = aRdim, ValCOP_Pivot = 3, ValPabs_Pivot = 1.5, Statut_Taux = aStatut, Taux = aTaux },
                Theta_ext = new Val<double> { Valeur = aText },
                Teau = new Val<double> { Valeur = aTeau },
            };
            m.Initialise();
            return m;
        }

        /// <summary>The README's sample: one week, pivot COP 3 / 1.5 kW, justified auxiliary share 0.05.</summary>
        [Fact]
        public void A_week_of_hot_water_through_the_engine_matches_the_hand_calculation()
        {
            string o = Path.Combine(Path.GetTempPath(), "torrotor_" + Guid.NewGuid().ToString("N"));
            var f = new RT_Facade(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Extensions")) { OutputPath = o };
            var p = new RT_Data_Projet();
            p.Load_From_XMLFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "projet.xml"));
            f.Run_From_Project(p);
            // Single() requires exactly one Generateur element in the output file.
            XElement g = XDocument.Load(Path.Combine(o, RT_Facade.Fichier_Sorties)).Descendants("Generateur").Single();

            // Hour 7: outdoor 1 °C (between -7 and 2: weight 8/9 on 2 °C), cold water 10 °C (the 10 °C row), 2800 Wh.
            double lCop = 3 * 1.10 * (0.5 + 8.0 / 9 * (0.8 - 0.5));
            // Pabs = 1575 × (0.86 + 0.08) = 1480.5 W.
            double lPabs = 1500 * 1.05 * (0.86 + 8.0 / 9 * (0.95 - 0.86));
            // Charge = 2800 / (2.530 × 1480.5) ≈ 0.7475, and the auxiliary share justified at 0.05
            // becomes 0.05 × 1.1 × 1500 = 82.5 W.
            double lCharge = 2800 / (lCop * lPabs), lAux = 0.05 * 1.1 * 1500;
            // Hours 31 and 151 come 24 and 144 hours after hour 7, so all three are hour 7 of a
            // day and share one hand calculation.
            foreach (int t in new[] { 7, 31, 151 })
            {
                XElement h = g.Elements("Pas").Single(x => (int)x.Attribute("t") == t);
                Assert.Equal(2800, (double)h.Attribute("Q_fou"), 6);
                Assert.Equal(0, (double)h.Attribute("Qrest"), 6);
                Assert.Equal(lCharge, (double)h.Attribute("Taux_Charge"), 6);
                Assert.Equal(lAux, (double)h.Attribute("Waux_Pro"), 6);
                // Consumption is the non-auxiliary part of Pabs scaled by the load, plus the
                // auxiliary power: (1480.5 − 82.5) × 0.7475 + 82.5 ≈ 1127.5 Wh.
                Assert.Equal((lPabs - lAux) * lCharge + lAux, (double)h.Attribute("Q_cons"), 6);
                Assert.Equal((double)h.Attribute("Q_cons"), (double)h.Attribute("Cef_Electricite"), 9);
            }
            // A week gives 7 × 24 = 168 steps, and the total supplied is 16200 Wh a day.
            Assert.Equal(168, g.Elements("Pas").Count());
            Assert.Equal(7 * 16200, (double)g.Element("Total").Attribute("Q_fou"), 6);
        }

        /// <summary>Full-load output (COP x Pabs) at the table nodes and held at the edge values outside the tables.</summary>
        [Theory]
        [InlineData(7, 15, 1.0, 1.0)]
        [InlineData(-7, 2, 0.5 * 1.26, 0.86 * 1.13)]
        [InlineData(-20, -5, 0.5 * 1.26, 0.86 * 1.13)]
        [InlineData(40, 30, 1.5 * 0.78, 1.28 * 0.89)]
        [InlineData(20, 20, 1.25 * 0.90, 1.13 * 0.95)]
        public void Capacity_interpolates_the_pivot_tables_and_holds_their_edges(double aText, double aTeau, double aCoefCop, double aCoefPabs)
        {
            // The demand of 1e6 is far above the capacity, so the output is held at Rdim × COP ×
            // Pabs; the first row gives 2 × 3 × 1500 = 9000. The (−20, −5) row uses the same
            // coefficients as (−7, 2), so values outside the tables are held at the table edge.
            var m = Moteur(aText, aTeau, aRdim: 2);
            double lMax = 3 * aCoefCop * 1500 * aCoefPabs;
            Assert.Equal(2 * lMax, m.Run_Ecs(1e6, 55, 1), 6);
            // The part of the demand that is not met goes to Qrest.
            Assert.Equal(1e6 - 2 * lMax, m.Qrest, 6);
            Assert.Equal(1, m.Taux_Charge, 9);
        }

        [Theory]
        [InlineData(Statut.Defaut, 0.3, 0.02)]
        [InlineData(Statut.Justifiee, 0.03, 0.033)]
        [InlineData(Statut.Certifiee, 0.03, 0.03)]
        public void Auxiliary_share_follows_the_status_of_Taux(Statut aStatut, double aTaux, double aPart)
        {
            // With no demand, consumption is the auxiliary power alone. Defaut ignores Taux and
            // uses 0.02, Justifiee adds 10 % (0.03 × 1.1 = 0.033, or 99 W at Rdim 2), and
            // Certifiee uses Taux as given.
            var m = Moteur(7, 15, aStatut, aTaux, 2);
            m.Run_Ecs(0, 55, 1);
            Assert.Equal(aPart * 1500 * 2, m.Waux_Pro, 9);
            Assert.Equal(m.Waux_Pro, m.Q_cons, 9);
            // Pn_Gen_Ecs and Pmax are 3 × 1500 = 4500 even at Rdim 2.
            Assert.Equal(4500, m.Pn_Gen_Ecs, 9);
            Assert.Equal(4500, m.Pmax, 9);
        }

        [Fact]
        public void MEF_finds_the_engine_under_its_export_contract_with_its_data_type()
        {
            // The catalog holds only the engine's assembly, so Single() proves it exports exactly
            // one engine under this contract.
            var c = new CompositionContainer(new AssemblyCatalog(typeof(TorroTor_Moteur).Assembly));
            var e = c.GetExports<IMoteur_Generateur_Extension, IDictionary<string, object>>().Single();
            // The DataType metadata links the exported engine to its data class by full type name.
            Assert.Equal(typeof(TorroTor_Data).FullName, e.Metadata["DataType"]);
            Assert.IsType<TorroTor_Moteur>(e.Value);
            Assert.IsType<TorroTor_Data>(c.GetExportedValue<IData_Source_Ballon_Base_Extension>());
        }

        [Fact]
        public void Bad_data_is_refused()
        {
            // A status outside the enum makes Initialise throw with this message.
            Assert.Equal("Statut_Taux non valide", Assert.Throws<Exception>(() => Moteur(7, 15, (Statut)5)).Message);
            var d = new TorroTor_Data { Name = "G" };
            // These setters reject the AIR fluid and the heating function.
            Assert.Throws<Exception>(() => d.Id_Fl_Aval = E_Id_Fluide.AIR);
            Assert.Throws<Exception>(() => d.Id_Fou_Gen = RT_Types_Fonctionnements_Generateur.Chauffage);
            // The Data setter casts to TorroTor_Data, so any other ICOMETH_Data_Generateur throws
            // InvalidCastException.
            Assert.Throws<InvalidCastException>(() => new TorroTor_Moteur().Data = new Autre());
        }

        /// <summary>
        /// Autre implements the data interface but is not TorroTor_Data, which lets the test above
        /// reach that cast.
        /// </summary>
        class Autre : ICOMETH_Data_Generateur
        {
            public int Index { get; set; }
            public string Name { get; set; }
            public int Rdim { get { return 1; } }
            public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get { return RT_Types_Fonctionnements_Generateur.ECS; } }
            public E_Id_Fluide Id_Fl_Aval { get { return E_Id_Fluide.Eau; } }
        }
    }
}
