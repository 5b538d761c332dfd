using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using RT2012;

namespace PluginsAirAndStorage.Tests
{
    /// <summary>Runs a project through the engine stand-in the way RT2012EngineApp does, with the plug-ins of the output Extensions folder.</summary>
    static class Moteur
    {
        public static string Dossier { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        /// <summary>A sample project of Projets/, to be changed by the test before running.</summary>
        public static XDocument Projet(string aNom)
        {
            return XDocument.Load(Path.Combine(Dossier, "Projets", aNom + ".xml"));
        }

        /// <summary>Runs the project and returns the outputs (RT_Sorties root).</summary>
        public static XElement Executer(XDocument aProjet)
        {
            string lDossier = Path.Combine(Path.GetTempPath(), "PAS_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(lDossier);
            try
            {
                string lFichier = Path.Combine(lDossier, "projet.xml");
                aProjet.Save(lFichier);
                RT_Facade lFacade = new RT_Facade(Path.Combine(Dossier, "Extensions"));
                lFacade.OutputPath = lDossier + Path.DirectorySeparatorChar;
                RT_Data_Projet lProjet = new RT_Data_Projet();
                lProjet.Load_From_XMLFile(lFichier);
                lFacade.Run_From_Project(lProjet);
                return XDocument.Load(Path.Combine(lDossier, RT_Facade.Fichier_Sorties)).Root;
            }
            finally { Directory.Delete(lDossier, true); }
        }

        /// <summary>Sets a data element of the plug-in element aBalise.</summary>
        public static XDocument Donnee(this XDocument aProjet, string aBalise, string aNom, object aValeur)
        {
            XElement e = aProjet.Root.Element("Extensions").Element(aBalise);
            e.SetElementValue(aNom, Convert.ToString(aValeur, CultureInfo.InvariantCulture));
            return aProjet;
        }

        /// <summary>The output row of step t of the element of the given kind (Generateur, Ventilation ...).</summary>
        public static XElement Pas(this XElement aSorties, string aGenre, int t)
        {
            return aSorties.Element(aGenre).Elements("Pas").First(p => (int)p.Attribute("t") == t);
        }

        public static double Val(this XElement e, string aNom)
        {
            return double.Parse(e.Attribute(aNom).Value, CultureInfo.InvariantCulture);
        }
    }
}
