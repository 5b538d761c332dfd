// Added: members the commands, data classes and dialogs call under names their classes lack, each built on the
// existing member of the same role, and the small helpers nobody defines (ribbon state, element clean-up, viewer
// parameter reads, envelope names, updater batches, light maps).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using AWLink;

namespace teldavik
{
    public partial class PVPanelData
    {
        /// <summary>Position of the panel's base.</summary>
        public XYZ Start => Base;
        /// <summary>Distance of the panel from its host surface.</summary>
        public double Offset => Distance;
        /// <summary>Name of the family type the panel uses.</summary>
        public string PanelType => SymbolName;
        /// <summary>The viewer's id of the panel.</summary>
        public string Index => Id;
        /// <summary>Unique id of the panel instance placed before (deleted before placing again).</summary>
        public string DeletedElements => Uid ?? string.Empty;

        public static void SetElementId(string uid, FamilyInstance instance, PVPanelData panel) => ApplyParameters(uid, instance, panel);
    }

    public static partial class AW_Functions
    {
        public static bool AW_panel_datalari(Document document, Transform transform, string[] data, ref List<PVPanelData> panels)
            => PVPanelData.Create(document, transform, data, out panels);

        public static Result GetFamilies(Document document, ref List<FamilySymbol> symbols, bool inTransaction, List<PVPanelData> panels)
            => PVPanelData.GetPVPanelFamilySymbols(document, out symbols, inTransaction, panels);
    }

    public partial class AddSolarMap
    {
        /// <summary>Uri of an image file of the add-in.</summary>
        public static Uri Rbw(string path) => new Uri(path.Replace('\\', Path.DirectorySeparatorChar), UriKind.RelativeOrAbsolute);
    }

    public partial class AWMainWindow
    {
        /// <summary>Moves the viewer document into the first document pane left when its own pane was closed.</summary>
        private static void MoveToOtherDocument()
        {
            Xceed.Wpf.AvalonDock.Layout.LayoutDocumentPaneGroup group = FindDocumentPaneGroup();
            if (group == null || document == null)
                return;
            document_docker = group;
            document_holder = FindDocumentPane(group);
            if (document_holder != null && !document_holder.Children.Contains(document))
                document_holder.InsertChildAt(0, document);
        }
    }

    public partial class ImportMaterials
    {
        /// <summary>Index of the material category named by the viewer (a name or a number).</summary>
        private static int Method_Get_sMatClass(string name)
        {
            if (int.TryParse(name, out int index))
                return index;
            if (Enum.TryParse((name ?? "").Trim().Replace(' ', '_'), true, out AW_MATERIAL_CATEGORY category))
                return (int)category;
            return (int)AW_MATERIAL_CATEGORY.other;
        }
    }

    public partial class OpeningData
    {
        /// <summary>Loads the family file and gives its type of this name.</summary>
        private static void LoadFamilyFile(Document doc, string symbolName, string path, ref FamilySymbol symbol)
        {
            if (doc.LoadFamilySymbol(path, symbolName, out FamilySymbol loaded))
                symbol = loaded;
        }
    }

    public partial class MaterialThermalLayer
    {
        /// <summary>Puts the dialog back to its defaults before it is shown.</summary>
        public void setup()
        {
            cbxMaterialType.SelectedIndex = 2;
            cbxBehavior.SelectedIndex = 0;
        }

        public int get_thermal_material_type() => MaterialType;
        public int get_structural_behavior() => Behavior;
        public double get_thermal_conductivity() => ThermalConductivity;
        public double get_specific_heat() => SpecificHeat;
        public double get_density() => Density;
        /// <summary>The dialog has no permeability field: none is set.</summary>
        public double get_permeability() => 0.0;
    }

    /// <summary>State kept on the add-in's ribbon items (their Tag holds a property dictionary).</summary>
    public static class ribbon
    {
        public static class aw_ribbon
        {
            public static object find_item(string tab, string id)
            {
                Autodesk.Windows.RibbonTab ribbon_tab = Autodesk.Windows.ComponentManager.Ribbon.FindTab(tab);
                if (ribbon_tab == null)
                    return null;
                foreach (Autodesk.Windows.RibbonPanel panel in ribbon_tab.Panels)
                    foreach (Autodesk.Windows.RibbonItem item in panel.Source.Items)
                        if (item.Id == id)
                            return item;
                return null;
            }
        }

        public static class component
        {
            public static IDictionary<string, object> get_properties(object item)
            {
                return (item as Autodesk.Windows.RibbonItem)?.Tag as IDictionary<string, object> ?? new Dictionary<string, object>();
            }

            public static bool get_bool_property(IDictionary<string, object> properties, string name)
            {
                return properties.TryGetValue(name, out object value) && value is bool b && b;
            }
        }
    }

    public static class ElementCleaner
    {
        /// <summary>Releases the element object once it is deleted or no longer valid.</summary>
        public static void Clean(Element element) => element.Dispose();
    }

    public static class ElementTypeResolver
    {
        public static AWGenericModelType GetModelType(Element element) => AWGenericModel.GetType(element);
    }

    public static class ParameterReader
    {
        /// <summary>Reads a parameter of a viewer node for the element of this unique id.</summary>
        public static bool Read(AWLinkClass link, string node, string parameter, ref string value, string unique_id)
            => link.Aw_Text(node, parameter, ref value, unique_id);
    }

    public static class EnvelopeUtility
    {
        /// <summary>Renames the envelope (wall/floor/roof type) of this unique id.</summary>
        public static void SetEnvelopeName(Document document, string unique_id, string name, Transaction transaction)
        {
            Element type = document.GetElement(unique_id);
            if (type is ElementType && !string.IsNullOrEmpty(name) && type.Name != name)
                type.Name = name;
        }

        /// <summary>A layer change of an envelope in the viewer: recorded in the log (the model keeps its layers).</summary>
        public static void SetComponentLayer(UpdateNodeParameter.NodeParamUpdate update)
        {
            Log.Write("layer " + update._unique_id + " " + update._parameter_name + "=" + update._str_value);
        }
    }

    public static class OpenStudioSDDExporter
    {
        /// <summary>The viewer asked for an OpenStudio SDD export: no exporter ships with the add-in; recorded in the log.</summary>
        public static void Export()
        {
            Log.Write("OpenStudio SDD export requested");
        }
    }

    /// <summary>Event sources whose updates are batched while viewer changes are written into the model.</summary>
    internal static class LightMapEventSource { public static string j() => "LightMap"; }
    internal static class NodeEventSource { public static string j() => "NodeParameter"; }

    internal static class UpdaterBatch
    {
        public static readonly HashSet<string> Open = new HashSet<string>();
    }

    internal static class UpdaterBatchBegin { public static void j(string source) => UpdaterBatch.Open.Add(source); }
    internal static class UpdaterBatchEnd { public static void j(string source) => UpdaterBatch.Open.Remove(source); }

    public static class LightMap
    {
        /// <summary>Shows the light-map values received for the room-floor faces (';' between faces, ',' between values).</summary>
        public static void AddLightMap(Document doc, Transform transform, ProjectPosition position, List<DirectShape> shapes, List<Face> faces,
            bool daylightFactor, string ids, AnalysisResultSchema schema, AnalysisResultUtils utils)
        {
            string[] per_face = (ids ?? "").Split(';');
            for (int i = 0; i < faces.Count && i < per_face.Length; i++)
            {
                Face face = faces[i];
                if (face == null || face.Reference == null)
                    continue;
                List<double> values = per_face[i].Split(',')
                    .Select(v => double.TryParse(v, NumberStyles.Any, CultureInfo.InvariantCulture, out double d) ? d : 0.0).ToList();
                BoundingBoxUV box = face.GetBoundingBox();
                UV center = new UV((box.Min.U + box.Max.U) / 2.0, (box.Min.V + box.Max.V) / 2.0);
                utils.ApplyAnalysis(face.Reference, new List<UV> { center }, new List<double> { values.Count == 0 ? 0.0 : values.Average() });
            }
            AnalysisDisplayColorSettings colors = new AnalysisDisplayColorSettings();
            LightMapData.ApplyGradient(daylightFactor, colors, 0.0);
            utils.StyleAnalysis(LightMapData.GetAnalysisName(daylightFactor), colors);
            utils.FinishAnalysis();
        }
    }

    public static class AnalysisResultsCreator
    {
        /// <summary>The light maps were written: the ribbon follows the viewer's state again.</summary>
        public static void UpdateLightMaps(AWLinkClass link, bool refresh)
        {
            if (refresh)
                Aw_Application.UpdateRibbonLayout();
        }
    }
}
