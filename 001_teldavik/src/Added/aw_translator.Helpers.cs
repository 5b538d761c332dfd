// Added: the translator's helpers that its pieces call and none defines; each does the one thing its name says.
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

        /// <summary>Index of the point in the sorted list, or the complement of its insertion index.</summary>
        private static int BinarySearch(List<XYZ> points, XYZ point, XYZCompare comparer) => points.BinarySearch(point, comparer);

        /// <summary>True when the point lies in the box spanned by A and B (within the tolerance).</summary>
        private bool PointInInterval(XYZ point, XYZ A, XYZ B, XYZCompare comparer)
        {
            return DoubleCmp(point.X, Math.Min(A.X, B.X)) >= 0 && DoubleCmp(point.X, Math.Max(A.X, B.X)) <= 0
                && DoubleCmp(point.Y, Math.Min(A.Y, B.Y)) >= 0 && DoubleCmp(point.Y, Math.Max(A.Y, B.Y)) <= 0
                && DoubleCmp(point.Z, Math.Min(A.Z, B.Z)) >= 0 && DoubleCmp(point.Z, Math.Max(A.Z, B.Z)) <= 0;
        }

        /// <summary>The plane of a polygon loop (through its first three points).</summary>
        private static Plane polyBoundaryPlane(Polyloop boundary)
        {
            IList<XYZ> points = boundary.GetPoints();
            return Plane.CreateByThreePoints(points[0], points[1], points[2]);
        }

        /// <summary>The child of the node holding this value (e.g. the level node of a level name).</summary>
        private static aw_node get_node_by_id(aw_node root, string id) => root.FindNodeByValue(id);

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

        private static IEnumerable<Document> GetLinkDocuments(Document document)
        {
            return new FilteredElementCollector(document).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>()
                .Select(link => link.GetLinkDocument()).Where(doc => doc != null).ToList();
        }

        /// <summary>The icon of an element in the viewer's tree: its category.</summary>
        private static string GetElementIcon(Element element) => element.Category == null ? string.Empty : ((BuiltInCategory)element.Category.Id.Value).ToString();

        /// <summary>The name of the element's level (empty when it has none).</summary>
        private static string ConvertRevitElementLevelToString(Element element)
        {
            Level level = element.Document.GetElement(element.LevelId) as Level;
            return level == null ? string.Empty : level.Name;
        }

        /// <summary>The last phase of the document (elements existing or new in it are exported).</summary>
        private static ElementId getNumberOfPhases(Document document)
        {
            PhaseArray phases = document.Phases;
            return phases.Size == 0 ? ElementId.InvalidElementId : phases.get_Item(phases.Size - 1).Id;
        }
    }
}
