/*
 * Identifies skylight windows in a Revit document and reads or resets their parameters. IsSkylight
 * accepts only Windows-category family instances whose type carries a "DESI-FENETRE_BAIE"
 * parameter equal to 1. CloseSkylights uses IsSkylight to walk the document's windows and zero
 * every nonzero "NIVEAU_BAIE" parameter inside one transaction. The other static helpers read text
 * from a family type or map a name to a fixed label, and subclasses may override the virtual logo
 * and manufacturer hooks.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using RvtFilteredElementCollector = Autodesk.Revit.DB.FilteredElementCollector;

namespace teldavik
{
    public abstract partial class Skylight
    {
        /// <summary>
        /// Holds the folder path once it has been computed; it stays null when the assembly
        /// location is null, so the next access tries again.
        /// </summary>
        private static string cachedSkylightFolder;

        public virtual string GetLogo()
        {
            return string.Empty;
        }

        public virtual void ApplyManufacturerDetails(FamilySymbol symbol, aw_node node, aw_node clone)
        {
        }

        public static string SkylightFolder
        {
            get
            {
                if (string.IsNullOrEmpty(cachedSkylightFolder))
                {
                    var p = System.Reflection.Assembly.GetExecutingAssembly().Location;
                    if (p != null)
                    {
                        // Resolves to the "Revit\BAIE" subfolder beside the executing assembly, so
                        // an assembly in folder D gives D\Revit\BAIE.
                        cachedSkylightFolder = Path.Combine(Path.GetDirectoryName(p), "Revit", "BAIE");
                    }
                }

                return cachedSkylightFolder;
            }
        }

        public static bool IsSkylight(Element element)
        {
            if (element == null)
                return false;
            if (element.Category.Id.Value != (long)BuiltInCategory.OST_Windows)
                return false;
            var fi = element as FamilyInstance;
            if (fi == null)
                return false;

            // Only the first parameter named "DESI-FENETRE_BAIE" decides; a value other than 1, or
            // no such parameter, means the element is not a skylight.
            foreach (Parameter p in fi.Symbol.Parameters)
            {
                if (p != null)
                {
                    if (p.Definition.Name.Equals("DESI-FENETRE_BAIE"))
                    {
                        return p.AsInteger() == 1;
                    }
                }
            }

            return false;
        }

        public static void CloseSkylights(Document document)
        {
            RvtFilteredElementCollector collector = new RvtFilteredElementCollector(document).OfCategory(BuiltInCategory.OST_Windows);
            // The transaction is started only when the first parameter needs changing, so a
            // document with no nonzero value opens and commits nothing.
            Transaction t = null;
            try
            {
                foreach (var fh in collector)
                {
                    if (!IsSkylight(fh))
                        continue;
                    var fi = fh as FamilyInstance;
                    if (fi == null)
                        continue;
                    foreach (Parameter p in fi.Parameters)
                    {
                        if (p != null)
                        {
                            if (p.Definition.Name.Equals("NIVEAU_BAIE") && p.AsDouble() != 0)
                            {
                                if (t == null)
                                {
                                    t = new Transaction(document, "clos données baie");
                                    t.Start();
                                }

                                p.Set(0.0);
                            }
                        }
                    }
                }

                if (t != null)
                {
                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine("Update RefDocument:" + ex.Message);
                Trace.TraceError("CloseSkylights: {0}", ex.Message);
                // On any exception the open transaction is rolled back, discarding every value
                // already reset; the error is logged and not rethrown.
                t?.RollBack();
            }
        }

        public static string GetManufacturer(FamilySymbol symbol)
        {
            if (symbol == null)
                return string.Empty;
            // Reads a built-in parameter by its numeric id and returns an empty string when the
            // type lacks it.
            var p = symbol.get_Parameter((BuiltInParameter)(-1010108));
            if (p == null)
                return string.Empty;
            return p.AsString();
        }

        public static string GetRemplissageType(FamilySymbol symbol)
        {
            if (symbol == null)
                return string.Empty;
            foreach (Parameter p in symbol.Parameters)
            {
                if (p != null)
                {
                    // The name match is exact and case-sensitive, and the first matching parameter
                    // wins.
                    if (p.Definition.Name.Equals("TYPE MENUISERIE"))
                    {
                        return p.AsString();
                    }
                }
            }

            return string.Empty;
        }

        public static string GetTypeCostiere(string skylightName)
        {
            // ".FLIGIT.1" is tested before ".FLIGIT.2", so a name containing ".FLIGIT.10" also
            // maps to "POU VERTICAL"; a name with neither falls through to "EPI AVEC AURELLE".
            if (skylightName.Contains(".FLIGIT.1"))
            {
                return "POU VERTICAL";
            }

            if (skylightName.Contains(".FLIGIT.2"))
            {
                return "PENTE";
            }

            return "EPI AVEC AURELLE";
        }
    }
}
