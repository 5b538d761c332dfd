/*
 * Runs the console program's entry point in-process through reflection and checks both what it
 * prints and the result XML it writes. Its input is a copy of the sample projet.xml, edited by
 * plain text replacement. Main swaps Console.Out for a StringWriter around the call so the printed
 * text can be returned. Input writes each edited copy to the temp folder under the given name.
 * Value reads a Valeur attribute. Tests run one at a time because of the assembly attribute below.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Xunit;

// The engine keeps its state in shared globals and VB file numbers: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ProgramTests
{
    static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;

    // Runs RTExEngineApp's Main as `mono RTExEngineApp.exe args` would, and returns what it prints.
    static string Main(params string[] args)
    {
        // Main is a non-public static method, so it is reached by reflection; the args array is
        // wrapped in an object[] because Invoke takes the whole parameter list as one array.
        MethodInfo main = Assembly.Load("RTExEngineApp").GetType("RTExEngineApp.Program")
            .GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
        // The previous writer is kept so the finally block restores it even when Main throws; an
        // exception from Main then reaches the test wrapped in a TargetInvocationException.
        TextWriter console = Console.Out;
        var output = new StringWriter();
        Console.SetOut(output);
        try { main.Invoke(null, new object[] { args }); }
        finally { Console.SetOut(console); }
        return output.ToString();
    }

    static string Input(string name, params string[] replacements)
    {
        string text = File.ReadAllText(Path.Combine(Dir, "projet.xml"));
        // Replacements must come in pairs (old text, new text); each pair replaces every
        // occurrence in the whole file, in the order given.
        for (int i = 0; i < replacements.Length; i += 2)
            text = text.Replace(replacements[i], replacements[i + 1]);
        // The copy goes to the shared temp folder under a fixed name, so a later call with the
        // same name overwrites the earlier copy.
        string path = Path.Combine(Path.GetTempPath(), name + ".xml");
        File.WriteAllText(path, text);
        return path;
    }

    /// <summary>
    /// The invariant culture keeps the decimal point independent of the machine's locale; a missing
    /// Valeur attribute throws.
    /// </summary>
    static double Value(XElement e) => double.Parse(e.Attribute("Valeur").Value, System.Globalization.CultureInfo.InvariantCulture);

    [Fact]
    public void TwoArguments_PrintProgressAndWriteResultsOfTwoProjects()
    {
        // The sample (house, gas boiler) and a second project: offices heated by direct electricity.
        string house = Input("maison");
        // Each fragment must match the sample text exactly, or the copy is left unchanged and the
        // second project would be the same as the first.
        string offices = Input("bureaux", "<Usage>1</Usage>", "<Usage>3</Usage>",
            "<Type_Generateur>203</Type_Generateur><Energie_ch>2</Energie_ch>", "<Type_Generateur>101</Type_Generateur><Energie_ch>1</Energie_ch>");
        string outHouse = Path.Combine(Path.GetTempPath(), "sortie_maison.xml");
        string outOffices = Path.Combine(Path.GetTempPath(), "sortie_bureaux.xml");

        string printed = Main(house, outHouse);
        Main(offices, outOffices);

        // Exactly 101 progress lines, 0 to 100 in order, are expected; only the first run's output
        // is checked this way.
        Assert.Equal(Enumerable.Range(0, 101).Select(i => "Progress : " + i),
            printed.Split('\n').Where(l => l.StartsWith("Progress")));
        Assert.Contains("07- Alerte", printed);

        XElement b = XDocument.Load(outHouse).Root.Element("Batiment");
        XElement ep = b.Element("Energie_primaire");
        Assert.True(Value(ep.Element("Cep")) > 0);
        Assert.True(Value(ep.Element("Chauffage").Element("Gaz")) > 0);
        Assert.Equal(0, Value(ep.Element("Chauffage").Element("Electrique")));
        Assert.True(Value(b.Element("Energie_finale").Element("ECS")) > 0);
        // Ubat by hand: (110·0.5 + 60·0.3·0.9 + 9·2.5 + 40·0.5) / (110 + 60 + 9) = 113.7 / 179
        Assert.Equal(0.635, Value(b.Element("Deperdition").Element("Ubat")));
        Assert.NotNull(b.Element("Confort_ete").Element("Zone").Element("Groupe").Attribute("Tic"));

        XElement o = XDocument.Load(outOffices).Root.Element("Batiment").Element("Energie_primaire");
        Assert.True(Value(o.Element("Chauffage").Element("Electrique")) > 0);
        Assert.Equal(0, Value(o.Element("Chauffage").Element("Gaz")));
    }

    [Fact]
    public void OneArgument_WritesResultToTempFolder()
    {
        // With a single argument the result goes to a fixed file name in the temp folder; deleting
        // it first makes sure the load below reads this run's output and not an older file.
        string result = Path.Combine(Path.GetTempPath(), "Sorties_VELLATRO.xml");
        File.Delete(result);
        Main(Input("maison"));
        Assert.NotNull(XDocument.Load(result).Root.Element("Batiment"));
    }

    [Fact]
    public void BadCalls_PrintTheirMessage()
    {
        // Bad calls print their error instead of throwing, so the trimmed console text is
        // compared.
        Assert.Equal("Exception : No parameters found !", Main().Trim());
        Assert.Equal("Exception : File nowhere.xml not found on disk !", Main("nowhere.xml").Trim());
        // Renaming the GENERATION tags removes that section from the project, which the program
        // reports as error 17.
        string noGeneration = Input("sans_generation", "<GENERATION>", "<AUTRE>", "</GENERATION>", "</AUTRE>");
        Assert.Contains("17- Erreur - GENERATION", Main(noGeneration, Path.Combine(Path.GetTempPath(), "sortie_17.xml")));
    }
}
