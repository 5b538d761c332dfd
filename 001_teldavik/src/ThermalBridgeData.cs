/*
 * Turns tilde-separated thermal bridge records into vertical or horizontal segments in Revit
 * coordinates and writes their values onto thermal bridge family instances. A record of twelve
 * fields gives an id, a name, a connexion, three lists (personalized flags, psi values, cumulative
 * length fractions) and start and end points in meters. Create parses and checks a record, Update
 * deletes an existing instance chain and rebuilds it through AddThermalBridge.ApplyThermalBridge,
 * and ApplyParameters fills one instance per part index. Instances are linked through a uid
 * parameter holding another instance's UniqueId: GetWholeBridge follows these links forward and
 * GetRootBridge follows them backward. Static fields cache the per-document folder, the family
 * paths and eight psi materials per document.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Windows.Forms;
using System.ComponentModel;
using System.Xml;
using System.Collections.Generic;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

using Aw.IO;
using Aw.Info;
using Aw.Math;
using Aw.System;
using Aw.TeldaVik.Energy;


namespace teldavik
{
    public class ThermalBridgeData
    {
        /// <summary>
        /// Field count of one record: id, name, connexion, three bracketed lists and six
        /// coordinates; a record with any other count is rejected.
        /// </summary>
        private const int MaxDataLength = 12;
        private const char DataSplitChar = '~';
        private const string ThermalBridgeFamilyExtension = ".rfa";

        public static string ThermalBridgeFolder
        {
            get
            {
                // The folder is recomputed when it is empty or when its last segment differs from
                // the current document's display name, so each document gets its own subfolder; if
                // the application returns null, the previous value, possibly the empty string, is
                // kept.
                if (_thermalBridgeFolder == null || _thermalBridgeFolder.Length == 0 || Path.GetFileName(_thermalBridgeFolder) != Aw_Application._current_document.DisplayName)
                {
                    object thermalBridgeToolsFolderDirectory = TeldaVik_2025_Application.GetThermalBridgeFolderDirectory();

                    if (thermalBridgeToolsFolderDirectory != null)
                        _thermalBridgeFolder = Path.Combine(thermalBridgeToolsFolderDirectory.ToString(), Aw_Application._current_document.DisplayName);
                }

                return _thermalBridgeFolder;
            }
        }

        public static string HorizontalThermalBridgePath
        {
            get
            {
                // The cached path is rebuilt whenever the folder changes, e.g. a folder ending in
                // ProjectA gives ProjectA\Horizontal Thermal Bridge.rfa.
                if (_horizontalThermalBridgePath == null || Path.GetDirectoryName(_horizontalThermalBridgePath) != ThermalBridgeFolder)
                    _horizontalThermalBridgePath = Path.Combine(ThermalBridgeFolder, HorizontalThermalBridgeName) + ThermalBridgeFamilyExtension;

                return _horizontalThermalBridgePath;
            }
        }

        public static string VerticalThermalBridgePath
        {
            get
            {
                if (_verticalThermalBridgePath == null || Path.GetDirectoryName(_verticalThermalBridgePath) != ThermalBridgeFolder)
                    _verticalThermalBridgePath = Path.Combine(ThermalBridgeFolder, VerticalThermalBridgeName) + ThermalBridgeFamilyExtension;

                return _verticalThermalBridgePath;
            }
        }

        /// <summary>
        /// This name is compared with both family names and symbol names, and it also forms the
        /// .rfa file name, so all of these must match.
        /// </summary>
        public static string HorizontalThermalBridgeName
        {
            get
            {
                return "Horizontal Thermal Bridge";
            }
        }

        public static string VerticalThermalBridgeName
        {
            get
            {
                return "Vertical Thermal Bridge";
            }
        }

        /// <summary>
        /// Starts empty rather than null; the folder getter tests for both.
        /// </summary>
        private static string _thermalBridgeFolder = "";
        private static string _horizontalThermalBridgePath;
        private static string _verticalThermalBridgePath;

        private int _id;
        private string _name;
        private string _connexion; // La bridge est elle accroche à un mur ?
        private List<bool> _personalized; // Paramètre personalisé ?
        private List<float> _psiValues; // Coefficient Psi associé l'une partie de la bridge
        private List<double> _percentages; // Pourcentage de longeur associé à la partie de la bridge
        private bool _isVertical;
        /// <summary>
        /// The document whose entry in the static material cache GetPsiMaterial reads.
        /// </summary>
        private Document _document;
        /// <summary>
        /// Start and End are in internal units after the transform; Start always has the lower Z of
        /// the two parsed points.
        /// </summary>
        private XYZ _start;
        private XYZ _end;

        public int Id
        {
            get
            {
                return _id;
            }
        }

        public string Name
        {
            get
            {
                return _name;
            }
        }

        public string Connexion
        {
            get
            {
                return _connexion;
            }
        }

        public XYZ Start
        {
            get
            {
                return _start;
            }
        }
        
        public XYZ End
        {
            get
            {
                return _end;
            }
        }

        /// <summary>
        /// Highest part index: three psi values give parts 0 to 2, and part i reads percentages i
        /// and i+1.
        /// </summary>
        public int Subdivisions
        {
            get
            {
                return _psiValues.Count - 1;
            }
        }

        public bool IsVertical
        {
            get
            {
                return _isVertical;
            }
        }

        private ThermalBridgeData(Document document, int id, string name, string connexion, List<bool> personalized, List<float> psiValues, List<double> percentages, XYZ start, XYZ end)
        {
            _document = document;
            _id = id;
            // Exact comparison with no tolerance: the bridge is vertical only when both ends share
            // X and Y exactly.
            _isVertical = start.X == end.X && start.Y == end.Y;
            _name = name;
            _connexion = connexion;
            _personalized = personalized;
            _psiValues = psiValues;
            _percentages = percentages;
            _start = start;
            _end = _isVertical ? end : new XYZ(end.X, end.Y, start.Z); // Si horizontal, on met la fin à la hauteur du début
        }

        /// <summary>
        /// True only for family instances whose type name equals one of the two bridge names; any
        /// other element, including a non-instance, gives false.
        /// </summary>
        public static bool IsThermalBridgeInstance(Element element)
        {
            FamilyInstance instance = element as FamilyInstance;

            if (instance == null)
                return false;

            if (instance.Symbol.Name != ThermalBridgeData.HorizontalThermalBridgeName && instance.Symbol.Name != ThermalBridgeData.VerticalThermalBridgeName)
                return false;

            return true;
        }

        /// <summary>
        /// Writes the values of part index onto one instance. An index outside the psi list, or a
        /// null instance or bridge, leaves the instance unchanged. Parameters are matched by name
        /// against localized lookups, usually two names per value, so a parameter under any other
        /// name is left alone.
        /// </summary>
        public static void ApplyParameters(string uid, FamilyInstance instance, ThermalBridgeData bridge, int index, double levelOffset)
        {
            if (instance == null || bridge == null || index < 0 || index >= bridge._psiValues.Count)
                return;

            // A non-empty uid is stored in the reference parameter, linking this instance to
            // another; an empty uid leaves that parameter unchanged.
            if (uid.Length > 0)
            {
                Parameter uidParam = instance.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);

                if (uidParam != null)
                    uidParam.Set(uid);
            }

            foreach (Parameter parameter in instance.Parameters)
            {
                string parameterName = parameter.Definition.Name;

                if (parameterName == null)
                    continue;

                if (parameterName == StringLookup.Lookup("", 61560) || parameterName == StringLookup.Lookup("", 59898))
                {
                    // Hauteur totale de la bridge
                    parameter.Set(bridge.End.Z - bridge.Start.Z);
                }
                else if (parameterName == StringLookup.Lookup("", 57781) || parameterName == StringLookup.Lookup("", 59574))
                {
                    // The flag is inverted: 1 when the part is not personalized and 0 when it is.
                    parameter.Set(!bridge.IsPersonalized(index) ? 1 : 0);
                }
                else if (parameterName == StringLookup.Lookup("", 57685) || parameterName == StringLookup.Lookup("", 59441))
                {
                    parameter.Set(bridge.Name);
                }
                else if (parameterName == StringLookup.Lookup("", 60050))
                {
                    parameter.Set(bridge.Connexion);
                }
                else if (parameterName == StringLookup.Lookup("", 57823) || parameterName == StringLookup.Lookup("", 57673))
                {
                    float psi = bridge.GetPsi(index);
                    // The psi value is stored as text with float.ToString, which uses the thread's
                    // current culture rather than the application's culture info used for parsing.
                    parameter.Set(psi.ToString());
                }
                else if (parameterName == StringLookup.Lookup("", 58512) || parameterName == StringLookup.Lookup("", 61847))
                {
                    // Longueur de la partie de la bridge
                    if (parameter.IsReadOnly)
                        continue;

                    // Part length is height times the part's fraction; with a height of 3.0 and
                    // percentages 0, 0.4, 1, index 1 gives 3.0 * 0.6 = 1.8. Read-only parameters
                    // are skipped because Set cannot write them.
                    parameter.Set((bridge.End.Z - bridge.Start.Z) * (bridge._percentages[index + 1] - bridge._percentages[index]));
                }
                else if (parameterName == StringLookup.Lookup("", 63705) || parameterName == StringLookup.Lookup("", 60896))
                {
                    // Décalage de la partie de la bridge
                    if (!bridge.IsVertical)
                        continue;

                    // Offset of the part's base from the level: with a height of 3.0,
                    // percentages[1] = 0.4 and a levelOffset of 0.5, index 1 gives 1.2 - 0.5 =
                    // 0.7.
                    parameter.Set((bridge.End.Z - bridge.Start.Z) * bridge._percentages[index] - levelOffset);
                }
                else if (parameterName == StringLookup.Lookup("", 59693) || parameterName == StringLookup.Lookup("", 58262))
                {
                    // GetPsiMaterial needs a cached material list for the bridge's document, or
                    // the lookup throws.
                    parameter.Set(bridge.GetPsiMaterial(index).Id);
                }
            }
        }

        /// <summary>
        /// Parses every record and collects those that pass; records with the wrong field count,
        /// unparsable values or a too-short part are skipped silently. Returns false only for a
        /// null document or transform, so true can come with an empty list.
        /// </summary>
        public static bool Create(Document document, Transform transform, string[] data, out List<ThermalBridgeData> bridges)
        {
            string[] split = null;
            ThermalBridgeData bridge = null;

            // Assigned before the checks so the out list is never null, even on a false return.
            bridges = new List<ThermalBridgeData>();

            if (document == null || transform == null)
                return false;

            // Runs once before any record is parsed, because parsing reads
            // Aw_Application._current_culture_info.
            Aw_Application.instance.InitializeFormatProvider(document);

            for (int i = 0; i < data.Length; i++)
            {
                split = data[i].Split(DataSplitChar);

                if (split.Length != MaxDataLength)
                    continue;

                bridge = null;

                if (Create(transform, document, split, out bridge))
                    bridges.Add(bridge);
            }

            return true;
        }

        /// <summary>
        /// Single-record form: the caller has already split the record, and a wrong field count
        /// fails at once instead of being skipped.
        /// </summary>
        public static bool Create(Document document, Transform transform, string[] data, out ThermalBridgeData bridge)
        {
            bridge = null;

            if (document == null || transform == null || data.Length != MaxDataLength)
                return false;

            Aw_Application.instance.InitializeFormatProvider(document);

            return Create(transform, document, data, out bridge);
        }

        /// <summary>
        /// Reads the fields strictly in record order through the running index i, so reordering
        /// these statements would shift every field. Only FormatException is caught: an int.Parse
        /// overflow, or a list field shorter than two characters, throws out of this method.
        /// </summary>
        private static bool Create(Transform transform, Document document, string[] split, out ThermalBridgeData bridge)
        {
            ThermalBridgeData newBridge = null;
            string connexion = null;
            string name = null;
            List<bool> personalized = null;
            List<float> psi = null;
            List<double> percentage = null;
            int id = 0, i = 0;
            double xStart = 0, yStart = 0, zStart = 0, xEnd = 0, yEnd = 0, zEnd = 0;

            bridge = null;

            try
            {
                // ID
                id = int.Parse(split[i++]);
                // Name
                name = split[i++];
                // Connexion
                connexion = split[i++];
                personalized = new List<bool>();
                psi = new List<float>();
                percentage = new List<double>();
                // Personalisé / Psi / Pourcentages
                ParseDatas(personalized, split[i++]);
                ParseDatas(psi, split[i++]);
                ParseDatas(percentage, split[i++]);
                // Starts / Ends
                xStart = UnitUtils.ConvertToInternalUnits(double.Parse(split[i++], NumberStyles.Any, Aw_Application._current_culture_info), UnitTypeId.Meters);
                yStart = UnitUtils.ConvertToInternalUnits(double.Parse(split[i++], NumberStyles.Any, Aw_Application._current_culture_info), UnitTypeId.Meters);
                zStart = UnitUtils.ConvertToInternalUnits(double.Parse(split[i++], NumberStyles.Any, Aw_Application._current_culture_info), UnitTypeId.Meters);
                xEnd = UnitUtils.ConvertToInternalUnits(double.Parse(split[i++], NumberStyles.Any, Aw_Application._current_culture_info), UnitTypeId.Meters);
                yEnd = UnitUtils.ConvertToInternalUnits(double.Parse(split[i++], NumberStyles.Any, Aw_Application._current_culture_info), UnitTypeId.Meters);
                zEnd = UnitUtils.ConvertToInternalUnits(double.Parse(split[i++], NumberStyles.Any, Aw_Application._current_culture_info), UnitTypeId.Meters);
            }
            catch (FormatException)
            {
                bridge = null;

                return false;
            }

            // Création de la ligne de TB
            if (personalized.Count == 0 || psi.Count == 0 || percentage.Count == 0)
                return false;

            // The endpoints are swapped when the first point is higher, so Start is always the
            // lower point; the transform is applied to both points after the swap.
            if (zStart > zEnd)
                newBridge = new ThermalBridgeData(document, id, name, connexion, personalized, psi, percentage, transform.OfPoint(new XYZ(xEnd, yEnd, zEnd)), transform.OfPoint(new XYZ(xStart, yStart, zStart)));
            else
                newBridge = new ThermalBridgeData(document, id, name, connexion, personalized, psi, percentage, transform.OfPoint(new XYZ(xStart, yStart, zStart)), transform.OfPoint(new XYZ(xEnd, yEnd, zEnd)));

            // The bridge is handed out before the part-length check, so callers must rely on the
            // return value and not on a non-null bridge.
            bridge = newBridge;

            // Revit's shortest allowed curve length; any part at or below it makes the whole
            // record fail.
            double minimumDistance = document.Application.ShortCurveTolerance;

            // Checks every part, from the last down to the first, and stops at the first one that
            // is too short.
            for (i = newBridge.Subdivisions; i >= 0; i--)
            {
                // Si une partie est trop courte, on renvoi false
                if (newBridge.GetStart(i).DistanceTo(newBridge.GetEnd(i)) <= minimumDistance)
                    return false;
            }

            return true;
        }

        private static void ParseDatas(List<bool> l, string data)
        {
            string[] split;

            // Drops one wrapping character at each end, e.g. [1,0] becomes 1,0; only the exact
            // text 1 counts as true, and any other entry, including an empty one, becomes false.
            data = data.Substring(1, data.Length - 2);
            split = data.Split(',');

            for (int j = 0; j < split.Length; ++j)
                l.Add(split[j] == "1");
        }

        /// <summary>
        /// An empty or non-numeric entry throws FormatException, which makes Create reject the
        /// record.
        /// </summary>
        private static void ParseDatas(List<float> l, string data)
        {
            string[] split;

            data = data.Substring(1, data.Length - 2);
            split = data.Split(',');

            for (int j = 0; j < split.Length; ++j)
                l.Add(float.Parse(split[j], NumberStyles.Any, Aw_Application._current_culture_info));
        }

        /// <summary>
        /// The values are read as cumulative fractions of the bridge length; GetStart and GetEnd
        /// interpolate between the endpoints with them.
        /// </summary>
        private static void ParseDatas(List<double> l, string data)
        {
            string[] split;

            data = data.Substring(1, data.Length - 2);
            split = data.Split(',');

            for (int j = 0; j < split.Length; ++j)
                l.Add(double.Parse(split[j], NumberStyles.Any, Aw_Application._current_culture_info));
        }

        /// <summary>
        /// Linear interpolation from Start by the fraction at index; an index outside the list
        /// returns Start itself.
        /// </summary>
        public XYZ GetStart(int index)
        {
            if (index >= 0 && index < _percentages.Count)
                return _start + (_end - _start) * _percentages[index];

            return _start;
        }

        /// <summary>
        /// Equal to Start + (End - Start) * percentages[index + 1]; with Z from 0 to 10 and
        /// percentages 0, 0.4, 1, index 0 gives 10 - 10 * 0.6 = 4. A negative index returns End.
        /// </summary>
        public XYZ GetEnd(int index)
        {
            if (index >= 0 && index < _percentages.Count)
                return _end + (_start - _end) * (1 - _percentages[index + 1]);

            return _end;
        }

        /// <summary>
        /// An index outside the list falls back to the first flag; Create never builds a bridge
        /// with an empty list.
        /// </summary>
        public bool IsPersonalized(int index)
        {
            if (index >= 0 && index < _personalized.Count)
                return _personalized[index];

            return _personalized[0];
        }

        /// <summary>
        /// An index outside the list falls back to the first psi value.
        /// </summary>
        public float GetPsi(int index)
        {
            if (index >= 0 && index < _psiValues.Count)
                return _psiValues[index];

            return _psiValues[0];
        }

        /// <summary>
        /// Eight materials per document, at list positions 0 to 7, which match the buckets of
        /// GetMaterialIndexOfValue; EnsureThermalBridgeMaterials fills the list.
        /// </summary>
        private static Dictionary<Document, List<Material>> _materialsDictionarys = new Dictionary<Document, List<Material>>();

        public Material GetPsiMaterial(int index)
        {
            // An out-of-range index uses the first psi value; a document with no cache entry makes
            // the dictionary lookup throw KeyNotFoundException.
            return _materialsDictionarys[_document][GetMaterialIndexOfValue(_psiValues[index < 0 || index >= _psiValues.Count ? 0 : index])];
        }

        /// <summary>
        /// Color bands in steps of 0.1, from green for low psi to red above 0.7; the comparisons
        /// are strict, so exactly 0.7 falls in the band below red.
        /// </summary>
        private static Color GetColorOfValue(float v)
        {
            if (v > 0.7f)
                return new Color(255, 0, 0);
            else if (v > 0.6f)
                return new Color(255, 50, 0);
            else if (v > 0.5f)
                return new Color(255, 125, 0);
            else if (v > 0.4f)
                return new Color(255, 200, 0);
            else if (v > 0.3f)
                return new Color(255, 255, 0);
            else if (v > 0.2f)
                return new Color(200, 255, 50);
            else if (v > 0.1f)
                return new Color(50, 200, 50);
            else
                return new Color(50, 125, 50);
        }

        /// <summary>
        /// Uses the same thresholds as GetColorOfValue: psi 0.45 gives 4, psi 0.05 or any negative
        /// value gives 0, and anything above 0.7 gives 7.
        /// </summary>
        private static int GetMaterialIndexOfValue(float v)
        {
            if (v > 0.7f)
                return 7;
            else if (v > 0.6f)
                return 6;
            else if (v > 0.5f)
                return 5;
            else if (v > 0.4f)
                return 4;
            else if (v > 0.3f)
                return 3;
            else if (v > 0.2f)
                return 2;
            else if (v > 0.1f)
                return 1;
            return 0;
        }

        /// <summary>
        /// A cached list is reused only while all its materials are still valid; otherwise it is
        /// dropped and rebuilt. Existing materials with the fixed name and a suffix from _1 to _8
        /// are reused, missing ones are created, and all are recolored. Creating or recoloring
        /// changes the document, so an open transaction is needed.
        /// </summary>
        private static void EnsureThermalBridgeMaterials(Document document)
        {
            if (_materialsDictionarys.ContainsKey(document))
            {
                if (DoesThermalBridgeMaterialExist(document))
                    return;
                else
                    _materialsDictionarys.Remove(document);
            }

            List<Material> materials = new List<Material>();
            FilteredElementCollector col = new FilteredElementCollector(document).OfClass(typeof(Material));
            List<Material> mats = col.Cast<Material>().ToList();
            Material mat;

            for (int i = 1; i < 9; i++)
            {
                mat = mats.FirstOrDefault(m => m.Name == "xÅ" + "_" + i);

                if (mat == null)
                    mat = document.GetElement(Material.Create(document, "xÅ" + "_" + i)) as Material;

                // Material i is colored by GetColorOfValue(i * 0.1), so the colors step through
                // the same bands that GetMaterialIndexOfValue uses to choose a list position.
                mat.Color = GetColorOfValue(i * 0.1f);

                materials.Add(mat);
            }

            _materialsDictionarys.Add(document, materials);
        }

        /// <summary>
        /// False when any cached material is null or no longer valid in the document, which forces
        /// EnsureThermalBridgeMaterials to rebuild the list.
        /// </summary>
        private static bool DoesThermalBridgeMaterialExist(Document document)
        {
            foreach (Material mat in _materialsDictionarys[document])
                if (mat == null || !mat.IsValidObject)
                    return false;
            return true;
        }

        /// <summary>
        /// Finds both bridge families by name; a missing family is loaded from its .rfa file in
        /// ThermalBridgeFolder, otherwise the first symbol of the existing family is used. The
        /// horizontal family is handled first, so a load committed for it stays in place even if
        /// the vertical lookup then fails. When either symbol is still null, a dialog shows the
        /// path, name and folder and Failed is returned.
        /// </summary>
        public static Result GetThermalBridgeFamilySymbols(Document doc, out FamilySymbol verticalThermalBridge, out FamilySymbol horizontalThermalBridge, bool inTransaction)
        {
            Family horizontalBridgeFamily = (from family in (from e in new FilteredElementCollector(doc).OfClass(typeof(Family)) select e as Family) where family.Name == HorizontalThermalBridgeName select family).FirstOrDefault() as Family;
            Family verticalBridgeFamily = (from family in (from e in new FilteredElementCollector(doc).OfClass(typeof(Family)) select e as Family) where family.Name == VerticalThermalBridgeName select family).FirstOrDefault() as Family;

            verticalThermalBridge = null;
            horizontalThermalBridge = null;

            if(horizontalBridgeFamily == null)
            {
                Transaction horizontalTransaction;

                // Revit allows only one open transaction at a time, so a caller that already holds
                // one has the family loaded directly; otherwise the load gets its own committed
                // transaction.
                if(inTransaction)
                    doc.LoadFamilySymbol(ThermalBridgeData.HorizontalThermalBridgePath, HorizontalThermalBridgeName, out horizontalThermalBridge);
                else
                {
                    horizontalTransaction = TeldaVik_2025_Application.CreateTransaction(doc);
                    horizontalTransaction.Start("Import thermal bridge family");

                    doc.LoadFamilySymbol(ThermalBridgeData.HorizontalThermalBridgePath, HorizontalThermalBridgeName, out horizontalThermalBridge);

                    horizontalTransaction.Commit();
                    horizontalTransaction.Dispose();
                }
            }
            else
            {
                // Takes whichever symbol the set enumerates first; no particular symbol is picked.
                ISet<ElementId> types = horizontalBridgeFamily.GetFamilySymbolIds();

                foreach (ElementId typeId in types)
                {
                    horizontalThermalBridge = doc.GetElement(typeId) as FamilySymbol;
                    break;
                }
            }

            if (verticalBridgeFamily == null)
            {
                Transaction verticalTransaction;

                if(inTransaction)
                    doc.LoadFamilySymbol(ThermalBridgeData.VerticalThermalBridgePath, VerticalThermalBridgeName, out verticalThermalBridge);
                else
                {
                    verticalTransaction = TeldaVik_2025_Application.CreateTransaction(doc);
                    verticalTransaction.Start("Import thermal bridge family");

                    doc.LoadFamilySymbol(ThermalBridgeData.VerticalThermalBridgePath, VerticalThermalBridgeName, out verticalThermalBridge);

                    verticalTransaction.Commit();
                    verticalTransaction.Dispose();
                }
            }
            else
            {
                ISet<ElementId> types = verticalBridgeFamily.GetFamilySymbolIds();

                foreach (ElementId typeId in types)
                {
                    verticalThermalBridge = doc.GetElement(typeId) as FamilySymbol;

                    break;
                }
            }

            if (horizontalThermalBridge == null)
            {
                Aw_Application.DisplayDialog(string.Format(AwLanguage.Get(198), ThermalBridgeData.HorizontalThermalBridgePath, HorizontalThermalBridgeName, ThermalBridgeData.ThermalBridgeFolder));
                return Result.Failed;
            }

            if (verticalThermalBridge == null)
            {
                Aw_Application.DisplayDialog(string.Format(AwLanguage.Get(199), ThermalBridgeData.VerticalThermalBridgePath, VerticalThermalBridgeName, ThermalBridgeData.ThermalBridgeFolder)); 
                return Result.Failed;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Follows uid references forward from elem and collects each referenced element;
        /// selectSelf decides whether elem itself heads the list. The walk stops at a missing or
        /// empty parameter or an id that does not resolve, and the limit of 11 steps ends it even
        /// if references loop back.
        /// </summary>
        public static List<Element> GetWholeBridge(Document document, Element elem, bool selectSelf)
        {
            List<Element> whole = selectSelf ? new List<Element>() { elem } : new List<Element>();

            Parameter uidParam = null;
            Element current = elem;

            for (int remaining = 10; remaining >= 0; remaining--)
            {
                uidParam = current.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);

                if (uidParam == null || !uidParam.HasValue)
                    break;

                // The parameter holds a UniqueId string, which GetElement resolves directly.
                current = document.GetElement(uidParam.AsString());

                if (current == null)
                    break;

                whole.Add(current);
            }

            return whole;
        }

        /// <summary>
        /// Walks backward to the instance that nothing of the same type points to. Elem comes back
        /// unchanged when it is not a family instance, when the bridge symbols cannot be found (a
        /// lookup that may load families or show a dialog), or when its type is neither bridge
        /// type.
        /// </summary>
        public static Element GetRootBridge(Document document, Element elem, bool inTransaction)
        {
            FamilyInstance instance = elem as FamilyInstance;

            if (instance == null)
                return elem;

            FamilySymbol verticalThermalBridge, horizontalThermalBridge;

            if (GetThermalBridgeFamilySymbols(document, out verticalThermalBridge, out horizontalThermalBridge, inTransaction) != Result.Succeeded)
                return elem;
            
            FamilySymbol TBType = null;

            if (instance.Symbol.Id == horizontalThermalBridge.Id)
                TBType = horizontalThermalBridge;
            else if (instance.Symbol.Id == verticalThermalBridge.Id)
                TBType = verticalThermalBridge;

            if (TBType == null)
                return elem;

            Element root = elem;
            // Only instances of the same bridge type are searched, so a link from the other type
            // ends the walk.
            List<Element> instances = new FilteredElementCollector(document).WherePasses(new FamilyInstanceFilter(document, TBType.Id)).ToList();

            // Each step looks for the instance whose uid equals the current root's UniqueId and
            // moves up to it; after at most 11 steps the current element is returned.
            for (int remaining = 10; remaining >= 0; remaining--)
            {
                Element parent = instances.Where(e =>
                {
                    Parameter uidParam = e.get_Parameter(Aw_Application._guid_generic_model_reference_uid_parameter);

                    if (uidParam == null || !uidParam.HasValue)
                        return false;

                    return uidParam.AsString() == root.UniqueId;
                }).FirstOrDefault();

                if (parent == null)
                    break;

                root = parent;
            }

            return root;
        }

        /// <summary>
        /// Replaces the bridge chain starting at uniqueId with one rebuilt from a single record. An
        /// id that resolves to an element that is not a bridge instance stops at once. An id that
        /// does not resolve goes on only if the document already holds some bridge instance, and
        /// then it only adds a bridge.
        /// </summary>
        public static void Update(Document document, string uniqueId, string data, Transaction transaction = null)
        {
            if (document == null)
                return;

            Element element = document.GetElement(uniqueId);

            if (element != null)
                if (!IsThermalBridgeInstance(element))
                    return;

            FamilySymbol verticalThermalBridge = null, horizontalThermalBridge = null;
            // A non-null transaction means the caller already has one open, so any family load
            // happens inside it.
            Result result = GetThermalBridgeFamilySymbols(document, out verticalThermalBridge, out horizontalThermalBridge, transaction != null);

            if (result != Result.Succeeded)
                return;

            // Symbols must be active before instances of them can be placed; the regeneration
            // applies the activation before continuing.
            if (!verticalThermalBridge.IsActive || !horizontalThermalBridge.IsActive)
            {
                verticalThermalBridge.Activate();
                horizontalThermalBridge.Activate();
                document.Regenerate();
            }

            if (element == null && !new FilteredElementCollector(document).OfClass(typeof(FamilyInstance)).Any(x => IsThermalBridgeInstance(x)))
                return;

            ProjectPosition projectPosition = document.ActiveProjectLocation.GetProjectPosition(new XYZ(0, 0, 0));

            if (projectPosition == null)
                throw new Exception(AwLanguage.Get(92));

            // Rotates parsed points about Z by minus the project position's angle at the origin;
            // no translation is applied.
            Transform transform = Transform.CreateRotation(XYZ.BasisZ, -projectPosition.Angle);

            ThermalBridgeData bridge = null;

            // The record is parsed before anything is deleted, so a bad record leaves the existing
            // chain intact.
            if (!ThermalBridgeData.Create(document, transform, data.Split(ThermalBridgeData.DataSplitChar), out bridge))
                return;

            StringBuilder logStringIn = new StringBuilder();
            StringBuilder logStringOut = new StringBuilder();

            if (element != null)
            {
                // Deletes the element and every instance it links to forward, logging each one;
                // instances that link to this element are not removed here.
                foreach (Element allElement in GetWholeBridge(document, element, true))
                {
                    document.Delete(allElement.Id);
                    Aw_Application.LogIn(allElement);
                }
            }

            // The failure preprocessor is attached only to a caller-supplied transaction, before
            // the new instances are placed.
            if (transaction != null)
            {
                FailureHandlingOptions failureHandlingOptions = transaction.GetFailureHandlingOptions();

                failureHandlingOptions.SetFailuresPreprocessor(new FailurePreprocessor());
                transaction.SetFailureHandlingOptions(failureHandlingOptions);
            }

            AddThermalBridge.ApplyThermalBridge
            (
                document,
                verticalThermalBridge,
                horizontalThermalBridge,
                new List<ThermalBridgeData>() { bridge },
                logStringIn,
                logStringOut
            );

            // Drops the first character of each non-empty log before the message is written; empty
            // logs are skipped, since Remove(0, 1) on an empty builder would throw.
            logStringIn = logStringIn.Length <= 0 ? logStringIn : logStringIn.Remove(0, 1);
            logStringOut = logStringOut.Length <= 0 ? logStringOut : logStringOut.Remove(0, 1);

            Aw_Application.LogAWMessage("Updates thermal bridge (Log in : " + logStringIn + ". Log out : " + logStringOut + ")");
        }
    }
}
