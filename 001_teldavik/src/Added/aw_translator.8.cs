// Added: the translator's helpers that its pieces call and none defines. Most have a counterpart in the pieces under
// another name and forward to it (BuildSurfaceMesh, AppendMeshGeometry, AddMeshGeometry, InsertUniquePoint,
// ProcessConnexions, IsHiddenLineStyle, DoubleCmp, BuildMaterialNode, FormatPoint, ExportGeometry, the Export*
// element writers, ExportEnergyModel, config_get_phase_ID); the others do the one thing their name says.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using AW_ID = System.Int32;

namespace teldavik
{
    public partial class aw_translator
    {
        private static void aw_node_insert_child_if_not_null(aw_node parent, aw_node child)
        {
            if (parent != null && child != null)
                parent.add_child(child);
        }

        private string coordinate_2_string(XYZ point, bool illion) => FormatPoint(point, illion);
        private string format_location(XYZ point, bool illion) => FormatPoint(point, illion);

        private int Compare(double x, double y) => DoubleCmp(x, y);
        private int Compare(double x, double y, double tolerance) => DoubleCmp(x, y, tolerance);

        /// <summary>Index of the point in the sorted list, or the complement of its insertion index.</summary>
        private static int BinarySearch(List<XYZ> points, XYZ point, XYZCompare comparer) => points.BinarySearch(point, comparer);

        /// <summary>True when the point lies in the box spanned by A and B (within the tolerance).</summary>
        private bool PointInInterval(XYZ point, XYZ A, XYZ B, XYZCompare comparer)
        {
            return Compare(point.X, Math.Min(A.X, B.X)) >= 0 && Compare(point.X, Math.Max(A.X, B.X)) <= 0
                && Compare(point.Y, Math.Min(A.Y, B.Y)) >= 0 && Compare(point.Y, Math.Max(A.Y, B.Y)) <= 0
                && Compare(point.Z, Math.Min(A.Z, B.Z)) >= 0 && Compare(point.Z, Math.Max(A.Z, B.Z)) <= 0;
        }

        /// <summary>The plane of a polygon loop (through its first three points).</summary>
        private static Plane polyBoundaryPlane(Polyloop boundary)
        {
            IList<XYZ> points = boundary.GetPoints();
            return Plane.CreateByThreePoints(points[0], points[1], points[2]);
        }

        private void insert_unique_ordered_coordinate(ref List<XYZ> points, XYZ point, XYZCompare comparer) => InsertUniquePoint(ref points, point, comparer);

        private void merge_to_connexion(ref List<aw_connexion> connexions, ref List<XYZ> points, XYZ start, XYZ end, AW_ID element_id,
            ref string connexions_text, ref string sides_text, ref int point_count, ref int connexion_count, XYZCompare comparer)
            => ProcessConnexions(ref connexions, ref points, start, end, element_id, ref connexions_text, ref sides_text, ref point_count, ref connexion_count, comparer);

        private Mesh get_surface_mesh(EnergyAnalysisSurface surface, Polyloop boundary, IList<XYZ> projection, Options options, double area, XYZCompare comparer)
            => BuildSurfaceMesh(surface, boundary, projection, options, area, comparer);

        private void add_mesh_to_node(Transform transform, Mesh mesh, aw_node node, bool inverse) => AppendMeshGeometry(transform, mesh, node, inverse);

        private void fillAWNode_FaceMesh(Transform transform, Mesh mesh, aw_node node, bool update_bounds) => AppendMeshGeometry(transform, mesh, node, update_bounds);

        private void add_triangles_to_node(IList<XYZ> vertices, IList<uint> triangles, aw_node node, bool update_bounds) => AddMeshGeometry(vertices, triangles, node, update_bounds);

        private bool IsStyleHidden(GraphicsStyle style) => IsHiddenLineStyle(style);

        private aw_node get_construction_node(Material material, double thickness) => BuildMaterialNode(material, thickness);
        private aw_node insert_rule_element(Material material, double thickness) => BuildMaterialNode(material, thickness);

        /// <summary>The child of the node holding this value (e.g. the level node of a level name).</summary>
        private static aw_node get_node_by_id(aw_node root, string id) => root.FindNodeByValue(id);

        private void ExtractGeometryToNode(Transform transform, Element element, aw_node node, aw_node masks_node, GeometryElement geometry, string tag, AW_MASK mask, Func<string, string> assign)
            => ExportGeometry(transform, element, node, masks_node, geometry, tag, mask, assign);

        private void ExportHostElement(Transform transform, Element element, aw_node node) => ExportHostedElements(transform, element, node);
        private void ExportStructuralElement(Transform transform, Element element, aw_node node) => ExportGeometryCached(transform, element, node);
        private void ExportSite(Transform transform, Element element, aw_node node) => ExportGeometryDefault(transform, element, node);
        private void ExportCurveElement(Transform transform, Element element, aw_node node) => ExportLineGeometry(transform, element, node);
        private void handle_generic_model(Transform transform, Element element, aw_node node) => ExportGeometryDefault(transform, element, node);

        private static bool HasSubComponents(Element element)
        {
            FamilyInstance instance = element as FamilyInstance;
            return instance != null && instance.GetSubComponentIds().Count > 0;
        }

        /// <summary>Exports a family instance, then each of its sub-components, with the given writer.</summary>
        private void ExportWithSubComponents(Action<Transform, Element, aw_node, aw_node, Func<string, string>> export, Transform transform, Element element, aw_node node)
        {
            export(transform, element, node, null, null);
            FamilyInstance instance = element as FamilyInstance;
            foreach (ElementId id in instance.GetSubComponentIds())
            {
                Element sub = element.Document.GetElement(id);
                if (sub != null)
                    export(transform, sub, node, null, null);
            }
        }

        private void GetElementMaterials(Document document, Element element, ref Dictionary<ElementId, Material> materials) => get_element_materials(document, element, ref materials);

        private static IEnumerable<Document> GetLinkDocuments(Document document)
        {
            return new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>()
                .Select(link => link.GetLinkDocument()).Where(doc => doc != null).ToList();
        }

        private string GetElementTag(Element element) => BuildHierarchicalName(element);

        /// <summary>The icon of an element in the viewer's tree: its category.</summary>
        private static string GetElementIcon(Element element) => element.Category == null ? string.Empty : ((BuiltInCategory)element.Category.Id.Value).ToString();

        /// <summary>The name of the element's level (empty when it has none).</summary>
        private static string ConvertRevitElementLevelToString(Element element)
        {
            Level level = element.Document.GetElement(element.LevelId) as Level;
            return level == null ? string.Empty : level.Name;
        }

        /// <summary>The phase exported: the export view's phase.</summary>
        private ElementId get_active_3d_view(Document document) => config_get_phase_ID(document);
        private ElementId get_dealing_id_from_active_document(Document document) => config_get_phase_ID(document);

        /// <summary>The last phase of the document (elements existing or new in it are exported).</summary>
        private static ElementId getNumberOfPhases(Document document)
        {
            PhaseArray phases = document.Phases;
            return phases.Size == 0 ? ElementId.InvalidElementId : phases.get_Item(phases.Size - 1).Id;
        }

        private void dynamic_insert_all_space_data(aw_node air_root, aw_node thermal_root, aw_node rooms_tag, Stopwatch stopwatch)
            => ExportEnergyModel(air_root, thermal_root, rooms_tag, stopwatch);
    }
}
