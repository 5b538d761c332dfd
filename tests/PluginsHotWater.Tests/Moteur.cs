using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using RT2012;

namespace PluginsHotWater.Tests
{
    /// <summary>Runs a project through the engine stand-in as RT2012EngineApp does, with the plug-ins of the output Extensions folder.</summary>
    static class Moteur
    {
        static string Dossier { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        /// <summary>A hand-made project of Projets/, to be changed by the test before running.</summary>
        public static XDocument Projet(string aNom)
        {
            return XDocument.Load(Path.Combine(Dossier, "Projets", aNom + ".xml"));
        }

        /// <summary>Runs the project; returns the outputs (RT_Sorties root).</summary>
        public static XElement Executer(this XDocument aProjet)
        {
            string lDossier = Path.Combine(Path.GetTempPath(), "HW_" + Guid.NewGuid().ToString("N"));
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

        /// <summary>Sets one data value of the plug-in element of the given Index.</summary>
        public static XDocument Donnee(this XDocument aProjet, int aIndex, string aNom, object aValeur)
        {
            XElement e = aProjet.Root.Element("Extensions").Elements().First(x => (int)x.Element("Index") == aIndex);
            e.SetElementValue(aNom, Convert.ToString(aValeur, CultureInfo.InvariantCulture));
            return aProjet;
        }

        /// <summary>Applies "Name=value;Name=value" data changes to the plug-in element of the given Index.</summary>
        public static XDocument Donnees(this XDocument aProjet, int aIndex, string aChangements)
        {
            foreach (string c in aChangements.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                aProjet.Donnee(aIndex, c.Split('=')[0], c.Split('=')[1]);
            return aProjet;
        }

        /// <summary>Sets the demand of step t (Q in Wh) on a generator's service.</summary>
        public static XDocument Besoin(this XDocument aProjet, int aIndex, string aService, int t, double aQ)
        {
            aProjet.Root.Elements("Besoins").First(b => (int)b.Attribute("Generateur") == aIndex && (string)b.Attribute("Service") == aService)
                   .Elements("Heure").ElementAt(t).SetAttributeValue("Q", aQ.ToString(CultureInfo.InvariantCulture));
            return aProjet;
        }

        /// <summary>Sets an attribute of the climate row of step t.</summary>
        public static XDocument Climat(this XDocument aProjet, int t, string aNom, double aValeur)
        {
            aProjet.Root.Element("Climat").Elements("Heure").ElementAt(t).SetAttributeValue(aNom, aValeur.ToString(CultureInfo.InvariantCulture));
            return aProjet;
        }

        static XElement Generateur(XElement aSorties, int aIndex)
        {
            return aSorties.Elements("Generateur").First(g => (int)g.Attribute("Index") == aIndex);
        }

        /// <summary>The output row of step t of a generator's service.</summary>
        public static XElement Pas(this XElement aSorties, int aIndex, string aService, int t)
        {
            return Generateur(aSorties, aIndex).Elements("Pas").First(p => (int)p.Attribute("t") == t && (string)p.Attribute("Service") == aService);
        }

        public static XElement Nominal(this XElement aSorties, int aIndex)
        {
            return Generateur(aSorties, aIndex).Element("Nominal");
        }

        public static double Val(this XElement e, string aNom)
        {
            return double.Parse(e.Attribute(aNom).Value, CultureInfo.InvariantCulture);
        }
    }
}
