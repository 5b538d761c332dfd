/*
 * Runs the engine runner programs and MonoTools in this process, then checks their console output
 * and the XML and error files they leave. Run swaps in a captured console, a one-newline input and
 * a chosen working directory, and restores all three afterwards. Project writes small three-hour
 * projects, and Heures counts the hourly steps in an output file. The three types above are MEF
 * exports from this assembly; one test copies it into an Extensions folder so a runner discovers
 * them.
 */
using System;
using System.ComponentModel.Composition;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using System.Xml.Serialization;
using RT2012.Extensions;
using Xunit;


namespace EngineRunners.Tests
{
    /// <summary>Data class no engine names.</summary>
    [Export(typeof(IData_Source_Ballon_Base_Extension)), XmlRoot("Donnees_Sans_Moteur")]
    public class Donnees_Sans_Moteur { public int Index { get; set; } }

    /// <summary>Data class whose engine takes other data in its Data property.</summary>
    [Export(typeof(IData_Source_Ballon_Base_Extension)), XmlRoot("Donnees_Refusees")]
    public class Donnees_Refusees { public int Index { get; set; } }

    /// <summary>
    /// The metadata ties this engine to Donnees_Refusees, yet its Data property is typed
    /// RunnerTests, so the runner must report that it refuses that data.
    /// </summary>
    [Export(typeof(IMoteur_Generateur_Extension)), ExportMetadata("DataType", "EngineRunners.Tests.Donnees_Refusees")]
    public class Moteur_Autres_Donnees { public RunnerTests Data { get; set; } }

    public class RunnerTests
    {
        /// <summary>
        /// The runner executables, MonoTools and the projet.xml sample are all looked up here.
        /// </summary>
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string Sample = Path.Combine(Bin, "projet.xml");

        static string Temp()
        {
            // The trailing separator lets the tests build file paths by plain concatenation, as in
            // o + "RT_Sorties.xml".
            string d = Path.Combine(Path.GetTempPath(), "engrun_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(d);
            return d;
        }

        /// <summary>Runs a runner's Main in this process from aCwd and returns what it printed.</summary>
        static string Run(string aExe, string aCwd, params string[] aArgs)
        {
            var lOut = Console.Out; var lIn = Console.In;
            var w = new StringWriter();
            string lDir = Environment.CurrentDirectory;
            try
            {
                // A single newline as input lets a runner that waits for a key press, as
                // MaestroMode does, read it and return instead of blocking.
                Console.SetOut(w); Console.SetIn(new StringReader("\n"));
                // The working directory matters: the extension test runs from its own folder so
                // the runner finds the Extensions folder there.
                Environment.CurrentDirectory = aCwd;
                // EntryPoint is invoked with the arguments as one string array, the same shape
                // Main receives from a command line.
                Assembly.LoadFrom(Path.Combine(Bin, aExe)).EntryPoint.Invoke(null, new object[] { aArgs });
            }
            finally { Console.SetOut(lOut); Console.SetIn(lIn); Environment.CurrentDirectory = lDir; }
            return w.ToString();
        }

        /// <summary>
        /// The project lasts three hours and has one climate hour. aExtensions goes inside
        /// Extensions, and aBesoins, the needs per generator, follows it.
        /// </summary>
        static string Project(string aDir, string aExtensions, string aBesoins = "")
        {
            string p = Path.Combine(aDir, "p.xml");
            File.WriteAllText(p, "<RT_Projet Duree=\"3\"><Climat><Heure Text=\"7\" Teau=\"10\"/></Climat><Extensions>" + aExtensions
                                 + "</Extensions>" + aBesoins + "</RT_Projet>");
            return p;
        }

        /// <summary>
        /// string.Format fills {0} with the Statut_Taux value; the tests pass 2.
        /// </summary>
        const string TorroTor = "<T5_YACK_TorroTor><Index>1</Index><Rdim>1</Rdim><ValCOP_Pivot>3</ValCOP_Pivot><ValPabs_Pivot>1.5</ValPabs_Pivot><Statut_Taux>{0}</Statut_Taux></T5_YACK_TorroTor>";
        /// <summary>
        /// A hot-water need of 1000 for generator Index 1, the TorroTor above.
        /// </summary>
        const string Ecs = "<Besoins Generateur=\"1\" Service=\"Ecs\"><Heure Q=\"1000\"/></Besoins>";

        /// <summary>
        /// Single() throws unless the outputs hold exactly one Generateur, so each count also
        /// checks that.
        /// </summary>
        static int Heures(string aSorties) { return XDocument.Load(aSorties).Descendants("Generateur").Single().Elements("Pas").Count(); }

        [Fact]
        public void RT2012EngineApp_runs_a_project_and_writes_outputs_and_inputs()
        {
            string o = Temp();
            string lOut = Run("RT2012EngineApp.exe", Bin, Sample, o);
            // The sample yields 168 hourly steps, and the final progress line is expected to read
            // (167,168).
            Assert.Contains("Progress : 100% (167,168)", lOut);
            Assert.Contains("Calcul terminé", lOut);
            Assert.Equal(168, Heures(o + "RT_Sorties.xml"));
            Assert.True(File.Exists(o + "RT_Entrees.xml"));
            // A successful run leaves no error file.
            Assert.False(File.Exists(o + "RT2012_computation_error.txt"));

            // A third argument names the error file; the outputs still go to the given folder.
            string o3 = Temp();
            Run("RT2012EngineApp.exe", Bin, Sample, o3, o3 + "err.txt");
            Assert.Equal(168, Heures(o3 + "RT_Sorties.xml"));
        }

        [Fact]
        public void RT2012EngineApp_reports_a_missing_project_file()
        {
            Assert.Contains("File absent.xml not found on disk", Run("RT2012EngineApp.exe", Bin, "absent.xml"));
        }

        [Fact]
        public void RE2020EngineApp_runs_a_project_and_its_errors_go_to_the_given_file()
        {
            string o = Temp();
            Run("RE2020EngineApp.exe", Bin, Project(o, string.Format(TorroTor, 2), Ecs), o);
            // The project's Duree of 3 gives three steps.
            Assert.Equal(3, Heures(o + "RT_Sorties.xml"));
            // Unlike RT2012EngineApp, this runner writes no copy of the input XML.
            Assert.False(File.Exists(o + "RT_Entrees.xml"));

            string lErreur = o + "err.txt";
            Run("RE2020EngineApp.exe", Bin, Project(o, "<Inconnu/>"), o, lErreur);
            // The error file receives the engine's message naming the unknown element.
            Assert.Contains("<Inconnu>", File.ReadAllText(lErreur));

            // With the error file named, the outputs still go to the given folder.
            string o3 = Temp();
            Run("RE2020EngineApp.exe", Bin, Project(o3, string.Format(TorroTor, 2), Ecs), o3, lErreur);
            Assert.Equal(3, Heures(o3 + "RT_Sorties.xml"));
        }

        [Fact]
        public void RE2020Console_runs_with_options_and_by_default_the_projet_beside_it()
        {
            string o = Temp();
            string lOut = Run("RE2020Console.exe", o, "-project=" + Sample, "-writeData", "true", "-outputFolder=" + o);
            Assert.Contains("Calculation done !", lOut);
            Assert.Equal(168, Heures(Path.Combine(o, "RT_Sorties.xml")));

            Assert.True(File.Exists(Path.Combine(o, "RT_Entrees.xml")));

            // -writeData false: no input/output XML copy, and the results go beside the program.
            File.Delete(Path.Combine(Bin, "RT_Sorties.xml"));
            File.Delete(Path.Combine(Bin, "RT_Entrees.xml"));
            Run("RE2020Console.exe", o, "-project=" + Sample, "-writeData", "false", "-outputFolder=" + o);
            Assert.True(File.Exists(Path.Combine(Bin, "RT_Sorties.xml")));
            Assert.False(File.Exists(Path.Combine(Bin, "RT_Entrees.xml")));

            File.Delete(Path.Combine(Bin, "RT_Sorties.xml"));
            // With no arguments the runner uses the projet.xml beside it and writes its results
            // there.
            Assert.Contains("Calculation done !", Run("RE2020Console.exe", o));
            Assert.True(File.Exists(Path.Combine(Bin, "RT_Sorties.xml")));
        }

        [Fact]
        public void RE2020Console_shows_an_error_only_in_maestromode()
        {
            string o = Temp();
            string p = Project(o, "<Inconnu/>");
            // Without MaestroMode, a failing project prints neither an error nor the done message.
            string lSilencieux = Run("RE2020Console.exe", o, "-project=" + p, "-outputFolder=" + o);
            Assert.DoesNotContain("Error :", lSilencieux);
            Assert.DoesNotContain("Calculation done !", lSilencieux);
            string lMaestro = Run("RE2020Console.exe", o, "MaestroMode", "-project=" + p, "-outputFolder=" + o);
            Assert.Contains("Error : L'élément <Inconnu>", lMaestro);
            Assert.Contains("Press any key to exit", lMaestro);
        }

        /// <summary>Projects the engine can't run: the runner writes the engine's plain message into its error file, an old one removed first.</summary>
        [Theory]
        [InlineData("<Inconnu/>", "", "ne correspond à aucune extension")]
        [InlineData(TorroTor, "<Besoins Generateur=\"9\" Service=\"Ecs\"><Heure Q=\"1\"/></Besoins>", "aucune extension de type Generateur d'Index 9")]
        [InlineData(TorroTor, "<Besoins Generateur=\"1\" Service=\"Ch\"><Heure Q=\"1\"/></Besoins>", "n'a pas de Run_Ch")]
        [InlineData("<T5_YACK_TorroTor><Statut_Taux>x</Statut_Taux></T5_YACK_TorroTor>", "", "Données <T5_YACK_TorroTor> illisibles")]
        [InlineData("<T5_YACK_TorroTor><Index>1</Index></T5_YACK_TorroTor><T5_YACK_TorroTor><Index>1</Index></T5_YACK_TorroTor>", "", "ont l'Index 1")]
        [InlineData("", "", "aucune donnée d'extension")]
        public void RT2012EngineApp_writes_the_engine_errors_to_its_error_file(string aExtensions, string aBesoins, string aMessage)
        {
            string o = Temp();
            // The file is seeded so the final assertion can tell a freshly written file from this
            // one.
            File.WriteAllText(o + "RT2012_computation_error.txt", "ancienne erreur");
            // string.Format replaces {0} with 2 where the data has it and leaves the other strings
            // unchanged.
            Run("RT2012EngineApp.exe", Bin, Project(o, string.Format(aExtensions, 2), aBesoins), o);
            string lErreur = File.ReadAllText(o + "RT2012_computation_error.txt");
            Assert.Contains(aMessage, lErreur);
            Assert.DoesNotContain("ancienne erreur", lErreur);
        }

        [Fact]
        public void RT2012EngineApp_reports_data_no_engine_names_or_takes()
        {
            string o = Temp();
            Directory.CreateDirectory(o + "Extensions");
            // Copying this test assembly into Extensions under the working folder makes its
            // exports visible to the runner.
            File.Copy(typeof(RunnerTests).Assembly.Location, o + "Extensions/EngineRunners.Tests.dll");
            Run("RT2012EngineApp.exe", o, Project(o, "<Donnees_Sans_Moteur/>"), o);
            Assert.Contains("Aucun moteur d'extension n'a pour DataType \"EngineRunners.Tests.Donnees_Sans_Moteur\"", File.ReadAllText(o + "RT2012_computation_error.txt"));
            Run("RT2012EngineApp.exe", o, Project(o, "<Donnees_Refusees/>"), o);
            Assert.Contains("Le moteur EngineRunners.Tests.Moteur_Autres_Donnees refuse les données <Donnees_Refusees>", File.ReadAllText(o + "RT2012_computation_error.txt"));
        }

        static object Tableau(string aMethode, int j, int i, Array v)
        {
            Type t = Assembly.Load("MonoTools").GetType("MonoTools.MonoTools");
            try { return t.GetMethod(aMethode).Invoke(null, new object[] { j, i, v }); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        [Fact]
        public void MonoTools_turns_row_major_vectors_into_2D_arrays()
        {
            // The data is row-major, so element [r, c] of a 2-by-3 array is v[r * 3 + c]. That
            // makes [1, 2] equal v[5] = 5 and [1, 0] equal v[3] = 3.
            var d = (double[,])Tableau("GetDoubleArray", 2, 3, new double[] { 0, 1, 2, 3, 4, 5 });
            Assert.Equal(5.0, d[1, 2]);
            Assert.Equal(3.0, d[1, 0]);
            // With 3 rows of 2, [1, 1] is v[3] = 3 and [2, 0] is v[4] = 4.
            var n = (int[,])Tableau("GetIntArray", 3, 2, new[] { 0, 1, 2, 3, 4, 5 });
            Assert.Equal(3, n[1, 1]);
            Assert.Equal(4, n[2, 0]);
            // A 2-by-2 array needs four values, so reading the fourth from three throws.
            Assert.Throws<IndexOutOfRangeException>(() => Tableau("GetIntArray", 2, 2, new[] { 1, 2, 3 }));
        }
    }
}
