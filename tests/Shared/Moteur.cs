// Test helper linked into the engine plug-in test projects (PluginsHotWater, PluginsMultiService,
// PluginsAirAndStorage): runs a project through the engine stand-in as RT2012EngineApp does, with
// the plug-ins of the output Extensions folder, and reads its outputs.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using RT2012;
using Xunit;

// A run changes the current folder (002 appends its debug files there): one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

static partial class Moteur
{
    static string Dossier { get { return AppDomain.CurrentDomain.BaseDirectory; } }

    /// <summary>A hand-made project of Projets/, to be changed by the test before running.</summary>
    public static XDocument Projet(string aNom)
    {
        return XDocument.Load(Path.Combine(Dossier, "Projets", aNom + ".xml"));
    }

    /// <summary>Runs the project in a temporary current folder and returns the outputs (RT_Sorties root);
    /// aFichiersDebug: files the plug-ins write there, each name replaced by the file's text (null when absent).</summary>
    public static XElement Executer(this XDocument aProjet, string[] aFichiersDebug = null)
    {
        string lTemp = Path.Combine(Path.GetTempPath(), "moteur_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(lTemp);
        string lCourant = Environment.CurrentDirectory;
        try
        {
            Environment.CurrentDirectory = lTemp;
            string lChemin = Path.Combine(lTemp, "projet.xml");
            aProjet.Save(lChemin);
            RT_Facade lFacade = new RT_Facade(Path.Combine(Dossier, "Extensions"));
            lFacade.OutputPath = lTemp + Path.DirectorySeparatorChar;
            lFacade.Is_AutoWriting_XMLFile = true;
            RT_Data_Projet lProjet = new RT_Data_Projet();
            lProjet.Load_From_XMLFile(lChemin);
            lFacade.Run_From_Project(lProjet);
            if (aFichiersDebug != null)
                for (int i = 0; i < aFichiersDebug.Length; i++)
                    aFichiersDebug[i] = File.Exists(aFichiersDebug[i]) ? File.ReadAllText(aFichiersDebug[i]) : null;
            return XDocument.Load(Path.Combine(lTemp, RT_Facade.Fichier_Sorties)).Root;
        }
        finally
        {
            Environment.CurrentDirectory = lCourant;
            Directory.Delete(lTemp, true);
        }
    }

    static XElement Generateur(XElement aSorties, int aIndex)
    {
        return aSorties.Elements("Generateur").Single(g => (int)g.Attribute("Index") == aIndex);
    }

    /// <summary>The output row of step t of a generator's service.</summary>
    public static XElement Pas(this XElement aSorties, int aIndex, string aService, int t)
    {
        return Generateur(aSorties, aIndex).Elements("Pas").Single(p => (int)p.Attribute("t") == t && (string)p.Attribute("Service") == aService);
    }

    public static double Val(this XElement e, string aNom)
    {
        return (double)e.Attribute(aNom);
    }
}
