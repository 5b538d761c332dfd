// Stands in for the CAD host's add-in loader: reads an add-in manifest (.addin, the host's plain XML listing of an
// add-in's assembly and application class) and creates the application object the host then starts.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.Revit.UI;

namespace CadHost
{
    public class AddinManifest
    {
        /// <summary>Full path of the add-in's assembly (a relative path in the manifest is taken from the manifest's folder).</summary>
        public string AssemblyPath { get; private set; }
        public string FullClassName { get; private set; }
        public Guid AddInId { get; private set; }

        /// <summary>The application add-ins a manifest lists (AddIn elements of Type "Application").</summary>
        public static IList<AddinManifest> Read(string path)
        {
            var dir = Path.GetDirectoryName(Path.GetFullPath(path));
            return XDocument.Load(path).Root.Elements("AddIn")
                .Where(a => (string)a.Attribute("Type") == "Application")
                .Select(a => new AddinManifest
                {
                    AssemblyPath = Path.Combine(dir, ((string)a.Element("Assembly")).Replace('\\', Path.DirectorySeparatorChar)),
                    FullClassName = (string)a.Element("FullClassName"),
                    AddInId = new Guid((string)a.Element("AddInId")),
                })
                .ToList();
        }

        /// <summary>The external commands a manifest lists (AddIn elements of Type "Command", the host's external tools):
        /// class name → availability class (null: none named).</summary>
        public static IDictionary<string, string> ReadCommands(string path)
            => XDocument.Load(path).Root.Elements("AddIn").Where(a => (string)a.Attribute("Type") == "Command")
                .ToDictionary(a => (string)a.Element("FullClassName"), a => (string)a.Element("AvailabilityClassName"));

        public Assembly LoadAssembly() => Assembly.LoadFrom(AssemblyPath);

        /// <summary>Loads the assembly and creates the application class, as the host does before calling OnStartup.</summary>
        public IExternalApplication CreateApplication()
        {
            var type = LoadAssembly().GetType(FullClassName, true);
            return (IExternalApplication)Activator.CreateInstance(type);
        }
    }
}
