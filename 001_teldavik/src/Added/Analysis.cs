// Added: the analysis-result calls of the commands and of AnalysisResultData made under names their classes lack.
// Most forward to the member of the same role (StartAnalysis, ApplyAnalysis, StyleAnalysis, FinishAnalysis,
// AnalysisResultData.GetResults/GetResult/AddResult/CountResults/ResetResult, SolarMapData, LightMapData,
// RoomAnalysisData, AWGenericModel, ThermalBridgeData, the dialogs' own members).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;

namespace teldavik
{
    public partial class AnalysisResultUtils
    {
        private AnalysisResultType shownType = AnalysisResultType.Unknown;

        /// <summary>Names of the solar-map results, by result type (';'-separated).</summary>
        public static string ResultNames => StringTable.SolarMapSubTypes;

        /// <summary>Result utilities of a solar map of this type for the view, its schema created.</summary>
        public static void Create(Document doc, int type, string name, string description, int id, ref AnalysisResultUtils utils, bool setVisibility, View view)
        {
            SolarMapData.GetOrCreateSchema(doc, type, name, description, id, out utils, setVisibility, view);
        }

        /// <summary>Result utilities of a room analysis for the view, its schema created.</summary>
        public static void UpdateParametersValueInDatabase(Document doc, string groupName, string name, ref AnalysisResultUtils utils, bool setVisibility, View view)
        {
            utils = new AnalysisResultUtils(doc, AnalysisResultType.RoomAnalysis, -1, view);
            utils.StartAnalysis(name, out AnalysisResultSchema schema, null, null, groupName ?? "", setVisibility);
        }

        public static void SetResultColors(string range, string colors, double multiplier, AnalysisDisplayColorSettings settings)
            => SolarMapData.ApplyGradient(range, colors, multiplier, settings);

        public static double StepCount(int level, double length, bool isMass) => SolarMapData.GetPrecision(level, length, isMass);

        /// <summary>Window frames are coloured when the last solar-map dialog asked for them.</summary>
        public static bool toShowWindowFrames() => SolarMapConfForm.LastWindowFrames;

        public void NewSchema(string name, ref AnalysisResultSchema schema, List<string> unitNames, List<double> multipliers, string description, bool setVisibility)
            => StartAnalysis(name, out schema, unitNames, multipliers, description, setVisibility);

        public int AddPointResult(Reference reference, List<UV> uvs, List<double> values) => ApplyAnalysis(reference, new List<UV>(uvs), new List<double>(values));

        /// <summary>Clears the stored results of this type (and view) before new ones are written.</summary>
        public void Reset(bool deleteResultType) => AnalysisResultData.ResetResult(this, deleteResultType);
        public void PrepareDisplay(bool deleteResultType) => AnalysisResultData.ResetResult(this, deleteResultType);

        /// <summary>True when the document holds results of this type.</summary>
        public bool IsValidCache(AnalysisResultType type) => AnalysisResultData.CountResults(this.doc, type) > 0;

        /// <summary>Finds which kind of result the view shows (its visible schema among the stored results).</summary>
        public void InitSurfaceResults()
        {
            shownType = AnalysisResultType.Unknown;
            SpatialFieldManager manager = SpatialFieldManager.GetSpatialFieldManager(this.view);
            if (manager == null)
                return;
            List<AnalysisResultData> stored = ReadEXSettings(this.doc);
            foreach (int index in manager.GetRegisteredResults())
            {
                AnalysisResultSchema schema = manager.GetResultSchema(index);
                AnalysisResultData data = schema.IsVisible ? stored.FirstOrDefault(d => d.Label == schema.Name) : null;
                if (data != null)
                {
                    shownType = data.Type;
                    return;
                }
            }
        }

        /// <summary>The kind of result shown in the view (after InitSurfaceResults).</summary>
        public AnalysisResultType Type => shownType;

        private static List<AnalysisResultData> ReadEXSettings(Document document) => AnalysisResultData.GetResults(document);

        /// <summary>Clears the stored results of this view (and of the type when asked).</summary>
        private void WriteEXSettings(bool bltPoints) => AnalysisResultData.ResetResult(this, bltPoints);

        /// <summary>The stored result of this type, subtype and view (added when missing).</summary>
        private AnalysisResultData GetResultData(Document document, AnalysisResultType type, int subType, ElementId viewId)
        {
            string viewUID = document.GetElement(viewId).UniqueId;
            return AnalysisResultData.GetResult(document, type, subType, viewUID)
                ?? AnalysisResultData.AddResult(document, type, viewUID, string.Empty, subType,
                    this.resultSchema == null ? type.ToString() : this.resultSchema.Name,
                    this.resultSchema == null ? string.Empty : this.resultSchema.Description, null, null);
        }

        private static int ResultsCount(Document document, ElementId viewId) => AnalysisResultData.CountResults(document, document.GetElement(viewId).UniqueId);
        private static int ResultsCount(Document document, AnalysisResultType type) => AnalysisResultData.CountResults(document, type);

        private static AnalysisResultData UpdateExistingAnalysisResults(Document document, AnalysisResultType type, ElementId viewId, string referenceUID,
            int subType, string analysisType, string description, List<UV> uvs, List<double> values)
            => AnalysisResultData.AddResult(document, type, document.GetElement(viewId).UniqueId, referenceUID, subType, analysisType, description, uvs, values);

        private static DirectShape CreateDirectShape(Document doc, AWGenericModelType type, ElementId referenceId, CurveLoop loop, XYZ normal, int transparency, Color color)
            => AWGenericModel.Create(doc, type, doc.GetElement(referenceId).UniqueId, loop, normal, transparency, color);
    }

    public partial class AnalysisResultData
    {
        /// <summary>Name of the result's schema (its analysis display style).</summary>
        public string Label => m_analysisType;
        public int SubTypeId => m_subType;
        public string ViewGuid => m_view;
        public AnalysisResultType resultType => m_type;

        public AnalysisDisplayColorSettings ColorSettings
        {
            set => SetColors(this, value);
        }

        public object Content
        {
            set => AddContent(this, value);
        }
    }

    public partial class AnalysisResultXml
    {
        /// <summary>True when a face the result refers to was deleted from the model.</summary>
        public bool ReferenceDeleted { get; set; }
    }

    /// <summary>Conversions between AnalysisResultData and its XML form.</summary>
    public static class GenericOperation
    {
        /// <summary>Whether the result is shown in its view (stored as the XML's active flag).</summary>
        public static bool GetSelfAssemblyVersion(AnalysisResultData data) => data.IsActive();

        public static AnalysisResultXml AnalysisResultToXml(bool active, string view, int type, int subType, string name, string description,
            string colorData, object[] content, List<AnalysisResultUV> uvs)
            => AnalysisResultXml.Create(active, view, type, subType, name, description, colorData, content, uvs);

        /// <summary>The extra data as texts (the XML reader parses them back).</summary>
        public static object[] TypeOfContentsToXml(List<object> contents) => contents.Select(c => (object)Convert.ToString(c, System.Globalization.CultureInfo.InvariantCulture)).ToArray();

        public static AnalysisResultType ConvertTypeToNewVersion(AnalysisResultType type, int value) => type.FromInt(value);

        public static void CleanUpAnalysisResultUtil(AnalysisResultUtils utils) => utils?.FinishAnalysis();
    }

    /// <summary>Helpers of AnalysisResultData over AnalysisResultUtils.</summary>
    public static class uHelper
    {
        public static AnalysisDisplayStyle GetDisplayStyle(Document document, string name) => AnalysisResultUtils.GetAnalysisDisplayStyle(document, name);
        public static string GetExceptionDetails(Exception e) => e.ToString();

        /// <summary>Folder of the model's analysis results, next to the model: its AW folder.</summary>
        public static string GetResultPath(Document document) => Aw_Application.GetTitle(document);

        public static AnalysisResultType GetResultType(AnalysisResultUtils utils) => utils.ResultType;
        public static int GetTypeId(AnalysisResultUtils utils) => utils.SubType;
        public static Document GetAnalysisResultUtilsDocument(AnalysisResultUtils utils) => utils.Document;
        public static View GetAnalysisResultUtilsView(AnalysisResultUtils utils) => utils.ActiveView;
        public static string GetViewUID(View view) => view.UniqueId;
        public static AnalysisResultUtils GetAnalysisResultUtils(Document document, AnalysisResultType type, int subType, View view) => new AnalysisResultUtils(document, type, subType, view);
        public static void ClearAnalysisResults(AnalysisResultUtils utils, string name, string view) => utils.SetDisplayAnalysis(name, false);
        public static int AddElementInModel(AnalysisResultUtils utils, AnalysisResultUV uv) => utils.ApplyAnalysis(uv);

        public static void SetColors(AnalysisResultUtils utils, string name, AnalysisDisplayColorSettings settings, bool description, double rounding, bool overwrite)
            => utils.StyleAnalysis(name, settings, description, rounding, overwrite);

        public static void FinalizeResultUtils(AnalysisResultUtils utils, string name, bool referenceDeleted) => utils.FinishAnalysis();
    }

    /// <summary>Result utilities and schemas set up when stored results are read back.</summary>
    public static class uSolarMap
    {
        public static void SetupSolarMapData(Document document, int subType, string analysisType, string description, int id, ref AnalysisResultUtils utils, bool setVisibility, View view)
            => AnalysisResultUtils.Create(document, subType, analysisType, description, id, ref utils, setVisibility, view);

        public static void SetupLightMapData(Document document, bool daylightFactor, ref AnalysisResultUtils utils, bool setVisibility, View view)
            => LightMapData.GetOrCreateSchema(document, daylightFactor, out utils, setVisibility, view);

        public static void SetupAreaAnalysisData(Document document, int subType, string analysisType, ref AnalysisResultUtils utils, bool setVisibility, View view)
            => RoomAnalysisData.GetOrCreateSchema(document, subType, analysisType, out utils, setVisibility, view);
    }

    public static class App_Utils
    {
        /// <summary>Light-map result utilities: subtype 1 for daylight factor, 0 for light level.</summary>
        public static AnalysisResultUtils CreateAnalysisUtils(Document document, AnalysisResultType type, bool daylightFactor, View view)
            => new AnalysisResultUtils(document, type, daylightFactor ? 1 : 0, view);
    }

    public static class GeometryUtils
    {
        public static void CreateModelShapes(Document doc, List<XYZ> contours, List<Face> faces, List<DirectShape> shapes, List<SpatialElement> rooms)
            => AnalysisResultUtils.CreateDirectShapes(doc, contours, faces, shapes, rooms);

        public static void CreateAnalysisDisplayStyle(AnalysisDisplayColorSettings settings, RoomAnalysisType type, Dictionary<string, Color> colors, Dictionary<Reference, RoomAnalysisData> rooms)
            => RoomAnalysisData.ApplyGradient(settings, type, colors, rooms);
    }

    public partial class RoomAnalysisData
    {
        private string _name;

        public string Name => _name ?? _uid;
        public void SetName(string name) => _name = name;
        public List<UV> Points => _uvs;
        public List<double> ResultValue => _values;
    }

    public partial class RoomAnalysisConfigForm
    {
        public Guid GetSelectedRoomAnalysisAWGuid() => AnalysisTypeGuid;
        public RoomAnalysisType GetSelectedRoomAnalysisType() => AnalysisType;
        public string GetSelectedVolume() => AnalysisTypeValue;
        public string GetSelectedRoomGroupName() => AnalysisTypeValue;
        public bool get3DMapping() => ComputeSelection;
    }

    public partial class SolarMapConfForm
    {
        /// <summary>The window-frame choice of the last dialog shown.</summary>
        public static bool LastWindowFrames;

        public bool windowFrames => LastWindowFrames = IsWindowsFrameChecked();
    }

    public static class ThermalBridgeUtility
    {
        public static bool ReadThermalBridges(Document doc, Transform transform, string[] data, out List<ThermalBridgeData> bridges)
            => ThermalBridgeData.Create(doc, transform, data, out bridges);

        public static Autodesk.Revit.UI.Result LoadThermalBridges(Document doc, ref FamilySymbol vertical, ref FamilySymbol horizontal, bool inTransaction)
            => ThermalBridgeData.GetThermalBridgeFamilySymbols(doc, out vertical, out horizontal, inTransaction);

        public static void ChangeSlabElevation(string uid, FamilyInstance instance, ThermalBridgeData bridge, int index, double elevation)
            => ThermalBridgeData.ApplyParameters(uid, instance, bridge, index, elevation);
    }
}
