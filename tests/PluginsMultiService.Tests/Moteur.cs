using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PluginsMultiService.Tests
{
    /// <summary>Runs a project through the engine stand-in as RT2012EngineApp does, in a temporary
    /// current folder (002 appends its debug files there), and returns the outputs written.</summary>
    static class Moteur
    {
        static readonly string Dossier = Path.GetDirectoryName(new Uri(typeof(Moteur).Assembly.CodeBase).LocalPath);

        public static XDocument Projet(string aFichier)
        {
            return XDocument.Load(Path.Combine(Dossier, "Projets", aFichier));
        }

        public static XDocument Calculer(XDocument aProjet, string[] aFichiersDebug = null)
        {
            string lTemp = Path.Combine(Path.GetTempPath(), "pms_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(lTemp);
            string lCourant = Environment.CurrentDirectory;
            try
            {
                Environment.CurrentDirectory = lTemp;
                string lChemin = Path.Combine(lTemp, "projet.xml");
                aProjet.Save(lChemin);
                RT2012.RT_Facade lFacade = new RT2012.RT_Facade(Path.Combine(Dossier, "Extensions"));
                lFacade.OutputPath = lTemp + Path.DirectorySeparatorChar;
                lFacade.Is_AutoWriting_XMLFile = true;
                RT2012.RT_Data_Projet lProjet = new RT2012.RT_Data_Projet();
                lProjet.Load_From_XMLFile(lChemin);
                lFacade.Run_From_Project(lProjet);
                if (aFichiersDebug != null)
                    for (int i = 0; i < aFichiersDebug.Length; i++)
                        aFichiersDebug[i] = File.Exists(aFichiersDebug[i]) ? File.ReadAllText(aFichiersDebug[i]) : null;
                return XDocument.Load(Path.Combine(lTemp, RT2012.RT_Facade.Fichier_Sorties));
            }
            finally
            {
                Environment.CurrentDirectory = lCourant;
                Directory.Delete(lTemp, true);
            }
        }

        /// <summary>The output row of one step and service of the generator of the given index.</summary>
        public static XElement Pas(XDocument aSorties, int aIndex, int aPas, string aService)
        {
            return aSorties.Root.Elements("Generateur").Single(g => (int)g.Attribute("Index") == aIndex)
                           .Elements("Pas").Single(p => (int)p.Attribute("t") == aPas && (string)p.Attribute("Service") == aService);
        }

        public static double Val(XElement e, string aNom)
        {
            return (double)e.Attribute(aNom);
        }

        /// <summary>Sets (or adds) the child element aNom of the plug-in data element.</summary>
        public static XDocument Donnee(this XDocument aProjet, string aNom, object aValeur)
        {
            XElement lDonnees = aProjet.Root.Element("Extensions").Elements().First();
            XElement e = lDonnees.Element(aNom);
            if (e == null) lDonnees.Add(new XElement(aNom, aValeur));
            else e.Value = Convert.ToString(aValeur, System.Globalization.CultureInfo.InvariantCulture);
            return aProjet;
        }

        /// <summary>Sets an attribute on every hourly demand row of one service.</summary>
        public static XDocument Besoin(this XDocument aProjet, string aService, string aNom, object aValeur, int aGenerateur = 1)
        {
            foreach (XElement b in aProjet.Root.Elements("Besoins").Where(b => (string)b.Attribute("Service") == aService && (int)b.Attribute("Generateur") == aGenerateur))
                foreach (XElement h in b.Elements("Heure"))
                    h.SetAttributeValue(aNom, aValeur);
            return aProjet;
        }

        public static Exception Erreur(XDocument aProjet)
        {
            return Assert.ThrowsAny<Exception>(() => Calculer(aProjet));
        }
    }
}
