/*
 * Turns tilde-separated text rows into opening records and makes sure the Revit document has a
 * matching family type for each one. Create splits each row and calls CreateFrom, which parses
 * twelve fields and maps the base point, size and normal through the given transform.
 * GetOpeningFamilySymbols takes those records and, for each one, reuses a type whose name matches
 * the record's derived symbol name. If none exists, it duplicates a base symbol, taken from the
 * loaded family or loaded from the file at OpeningPath, and sets its width and height.
 * ApplyParameters writes the uid values onto a placed instance, and the static folder and path are
 * computed lazily from the current document and then kept.
 */
using Autodesk.Revit.DB.Structure;
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using teldavik;
using AWLink;
using System.ComponentModel.Design;

namespace teldavik
{
    public partial class OpeningData
    {
        /// <summary>
        /// A row is used only when it splits into exactly this many fields, matching the twelve
        /// values CreateFrom reads.
        /// </summary>
        const int MIN_DATA_COUNT = 12;
        const char CE_SEPARATOR_CHARACTER = '~';
        private static string _openingFolder = "";
        const string OPENING_ENTRY_FILE_NAME = ".rfa";
        private static string _openingPath;
        const string DEFAULT_SYMBOL = "0406 x 0610mm";
        const string OPENING_SYMBOL = "Fixe";


        public static string OpeningFolder
        {
            get
            {
                // A null folder skips this branch and is returned as null. An empty folder is
                // resolved again on each read until a current document exists, and after that the
                // value is kept for every later document.
                if (_openingFolder?.Length == 0)
                {
                    Document doc = Aw_Application._current_document;
                    if (doc != null)
                    {
                        // The folder sits beside the document file and is named from the link
                        // folder prefix plus the document's identifier.
                        _openingFolder = Path.Combine(Path.GetDirectoryName(doc.PathName), Aw_Application.CE_LINK_FOLDER_NAME + doc.GetDocIdentifier());
                    }
                }
                return _openingFolder;
            }
        }

        public static string OpeningPath
        {
            get
            {
                // Cached on the first read, so it keeps whatever OpeningFolder returned at that
                // moment, even an empty folder.
                if (_openingPath == null)
                {
                    _openingPath = Path.Combine(OpeningFolder, OpeningFamilyName) + OPENING_ENTRY_FILE_NAME;
                }
                return _openingPath;
            }
        }

        public static string OpeningSymbolName { get { return "Tab_OF"; } }
        public static string OpeningFamilyName { get { return "668_Fenetre-Fixe"; } }

        private Document _document;
        private string _id;
        private string _uid;
        private string _name;
        private string _symbolName;
        private XYZ _base;
        private XYZ _size;
        private XYZ _normal;

        private static Dictionary<Document, List<Material>> _OpeningFamilySymbolsCache = new Dictionary<Document, List<Material>>();

        private OpeningData(Document document, string name, string symbolName, string id, string uId, XYZ @base, XYZ size, XYZ normal)
        {
            _document = document;
            _name = name;
            _symbolName = symbolName;
            _id = id;
            _uid = uId;
            _base = @base;
            _size = size;
            _normal = normal;
        }

        public string Id
        {
            get { return _id; }
        }

        public string Uid
        {
            get { return _uid; }
        }

        public string Name
        {
            get { return _name; }
        }

        public string SymbolName
        {
            get { return _symbolName; }
        }


        public XYZ Base
        {
            get { return _base; }
        }

        public XYZ Size
        {
            get { return _size; }
        }

        public XYZ Normal
        {
            get { return _normal; }
        }

        /// <summary>
        /// Returns false only when the document or transform is null. Rows with the wrong field
        /// count or an unparsable number are skipped silently, so true can come with an empty list.
        /// </summary>
        public static bool Create(Document document, Transform transform, string[] data, out List<OpeningData> openings)
        {
            openings = new List<OpeningData>();
            if (document == null || transform == null)
            {
                return false;
            }

            string[] values;
            OpeningData openingData = null;

            foreach (string row in data)
            {
                values = row.Split(CE_SEPARATOR_CHARACTER);
                // The count check runs first, so CreateFrom never indexes past the end of a short
                // row.
                if ((values.Length == MIN_DATA_COUNT) && 
                    (CreateFrom(transform, document, values, ref openingData)))
                {
                    openings.Add(openingData);
                }
            }
            return true;
        }

        /// <summary>
        /// Field order is name, id, uid, base xyz, size width/height/depth, normal xyz. Only a
        /// FormatException is caught and turned into false; openingData is left unchanged in that
        /// case.
        /// </summary>
        private static bool CreateFrom(Transform transform, Document document, string[] values, ref OpeningData openingData)
        {
            try
            {
                int idx = 0;
                string name = values[idx++]; // 0
                string id = values[idx++];
                string uid = values[idx++];
                // Only the base coordinates are converted from millimetres to internal units here.
                // Size and normal stay as parsed.
                double bx = UnitUtils.ConvertToInternalUnits(double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Millimeters);
                double by = UnitUtils.ConvertToInternalUnits(double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Millimeters);
                double bz = UnitUtils.ConvertToInternalUnits(double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture), UnitTypeId.Millimeters);
                double sw = double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture);
                double sh = double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture);
                double sd = double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture);
                // Each dimension is multiplied by 100 and truncated. For example, 1.2, 2.1 and 0.3
                // give the DEFAULT_SYMBOL text followed by " 120x210x30mm". The name uses the
                // untransformed size values.
                string symbolName = $"{DEFAULT_SYMBOL} {(int)(sw * 100)}x{(int)(sh * 100)}x{(int)(sd * 100)}mm";
                double nx = double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture);
                double ny = double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture);
                double nz = double.Parse(values[idx++], NumberStyles.Any, CultureInfo.InvariantCulture);

                // The base is transformed as a point, while size and normal are transformed as
                // vectors, so the transform's translation affects only the base.
                openingData = new OpeningData(
                    document, 
                    name, symbolName, id, uid, 
                    transform.OfPoint(new XYZ(bx, by, bz)), 
                    transform.OfVector(new XYZ(sw, sh, sd)), 
                    transform.OfVector(new XYZ(nx, ny, nz))
                );
                return true;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        /// <summary>
        /// Does nothing when the instance or record is null. A non-empty uid goes into the
        /// parameter looked up by the name held in Aw_Application, and every parameter named
        /// aw_reference_uid receives the record's own Uid.
        /// </summary>
        public static void ApplyParameters(string uid, FamilyInstance instance, OpeningData openingData)
        {
            if (instance == null || openingData == null)
            {
                return;
            }
            var parameters = instance.Parameters;
            Parameter parameter;
            if (uid.Length > 0) {
               parameter = instance.LookupParameter(Aw_Application._guid_generic_model_reference_uid_parameter);
               if (parameter != null) {
                  parameter.Set(uid);
               }
            }
            
            foreach (Parameter parameter1 in parameters)
            {
                if (String.Equals(parameter1.Definition.Name, "aw_reference_uid"))
                {
                    parameter1.Set(openingData.Uid);
                }
            }
        }

        /// <summary>
        /// The caller passes inTransaction as true when it already has an open transaction.
        /// Otherwise this method opens short transactions of its own for loading and for editing
        /// types.
        /// </summary>
        public static Result GetOpeningFamilySymbols(Document doc, out List<FamilySymbol> openings, bool inTransaction, List<OpeningData> openingsData)
        {
            openings = new List<FamilySymbol>();

            // find a opening as a loaded family
            Family openingFamily = new FilteredElementCollector(doc).
                OfClass(typeof(Family)).
                FirstOrDefault(e => Equals(e.Name, OpeningFamilyName)) as Family;
            FamilySymbol openingSymbol = null;

            foreach (OpeningData data in openingsData)
            {
                // The type search covers every FamilySymbol in the document, not just the opening
                // family, and matches only on the exact type name.
                FamilySymbol openingTypeSymbol = (FamilySymbol) new FilteredElementCollector(doc).
                    OfClass(typeof(FamilySymbol)).
                    FirstOrDefault(e => Equals(e.Name, data.SymbolName));

                if (openingTypeSymbol != null)
                {
                    // Only reused types are checked for duplicates. A newly created type is always
                    // appended.
                    if (!openings.Contains(openingTypeSymbol))
                    {
                        openings.Add(openingTypeSymbol);
                    }
                    continue;
                }

                // openingFamily is looked up once before the loop, so when it was missing, every
                // record that needs a new type goes through the file load again.
                if (openingFamily == null)
                {
                    if (inTransaction)
                    {
                        LoadFamilyFile(doc, OpeningSymbolName, OpeningPath, ref openingSymbol);
                    }
                    else
                    {
                        using (Transaction loadTransaction = new Transaction(doc))
                        {
                            loadTransaction.Start("Load Opening");
                            LoadFamilyFile(doc, OpeningSymbolName, OpeningPath, ref openingSymbol);
                            loadTransaction.Commit();
                        }
                    }
                }
                else
                {
                    // The first symbol of the loaded family serves as the template for
                    // duplication.
                    var symbols = openingFamily.GetFamilySymbolIds();
                    foreach (var symbol1 in symbols)
                    {
                        openingSymbol = (doc.GetElement(symbol1) as FamilySymbol);
                        break;
                    }
                }

                FamilySymbol newopeningtypeSymbol;
                // When the caller already holds a transaction, transaction is null; the using
                // block accepts null and the null-conditional calls skip Start and Commit.
                using (Transaction transaction = inTransaction ? null : new Transaction(doc))
                {
                    transaction?.Start("Set Opening Symbol parameters");

                    // Duplicate creates a new type named after the record's symbol name, copying
                    // the template symbol's values.
                    newopeningtypeSymbol = openingSymbol.Duplicate(data.SymbolName) as FamilySymbol;

                    // Width is set only when the parameter exists. Height is set without a check.
                    // Both treat the size components as millimetres, so an X of 1200 becomes about
                    // 3.94 feet.
                    Parameter parameters = newopeningtypeSymbol.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM);
                    if (parameters != null)
                    {
                        parameters.Set(UnitUtils.ConvertToInternalUnits(data.Size.X, UnitTypeId.Millimeters));
                    }
                    newopeningtypeSymbol.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM).Set(UnitUtils.ConvertToInternalUnits(data.Size.Y, UnitTypeId.Millimeters));
                    transaction?.Commit();
                }
                openings.Add(newopeningtypeSymbol);
            }

            // An empty result, including the case of an empty openingsData list, shows a message
            // box and reports failure.
            if (openings.Count == 0)
            {
                System.Windows.Forms.MessageBox.Show("Unable to download " + OpeningFamilyName + OpeningSymbolName);
                return Result.Failed;
            }

            return Result.Succeeded;
        }
    }
}
