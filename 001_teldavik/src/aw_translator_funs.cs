/*
 * Turns Revit elements into export data: it decides which elements to export, builds their name
 * keys, picks material and layer labels, and appends their mesh geometry to an aw_node.
 * IsExportable is the gate, and it reads the export view from ExportSettings only when a 3D view
 * export is active. The name builders join category, family and type names with a separator and
 * first replace that separator inside each part. GetLayerName and GetPanelMaterial map a category,
 * or a graphics style's category, to fixed labels or looked-up labels. AppendMeshGeometry adds
 * vertices and triangles to a node and, when asked, widens the shared Bounds array.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Lighting;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using System;
using System.Linq;

namespace teldavik
{
    public partial class aw_translator
    {
        /// <summary>
        /// Returns false at the first test an element fails, in this order: view visibility,
        /// category, category visibility in the view, view ownership, design option, geometry,
        /// phase. View and phase tests run only for elements whose Document equals the given
        /// document, so elements from other documents skip them.
        /// </summary>
        bool IsExportable(Document document, Element element)
        {
            // With no 3D view export, view stays null, and every view-based test below is skipped.
            var view = ExportSettings.Is3DViewExport() ? ExportSettings.getExportView() : null;
            if (view != null)
            {
                if (element.Document.Equals(document))
                {
                    if (element.IsHidden(view))
                    {
                        return false;
                    }
                    if (!view.IsWorksetVisible(element.WorksetId))
                    {
                        return false;
                    }
                    foreach (var filterId in view.GetFilters())
                    {
                        // Only enabled filters that hide what they match can remove the element,
                        // so disabled filters and visible filters are skipped.
                        if (!view.GetIsFilterEnabled(filterId) || view.GetFilterVisibility(filterId))
                        {
                            continue;
                        }
                        // The filter element can be either a parameter filter or a selection
                        // filter, so it is cast to both types and each one is tested.
                        var phaseFilter = document.GetElement(filterId);
                        var pf = phaseFilter as ParameterFilterElement;
                        var ff = phaseFilter as SelectionFilterElement;
                        if (pf != null)
                        {
                            var categories = pf.GetCategories();
                            if (categories != null)
                            {
                                if (element.Category != null)
                                {
                                    // The element can be hidden by this filter only if its
                                    // category is listed. With a null category list, or a null
                                    // element category, this test is skipped.
                                    if (!categories.Contains(element.Category.Id))
                                    {
                                        continue;
                                    }
                                }
                            }
                            var filter = pf.GetElementFilter();
                            if (filter != null)
                            {
                                if (!filter.PassesFilter(element))
                                {
                                    continue;
                                }
                            }
                            // Reached only when the category matched, or was not tested, and the
                            // rule filter passed or was absent: the filter hides this element.
                            return false;
                        }
                        if (ff != null)
                        {
                            if (ff.GetElementIds().Contains(element.Id))
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            // A null category or the INVALID built-in category excludes the element; later steps
            // rely on Category being non-null.
            if (element.Category == null || element.Category.BuiltInCategory == BuiltInCategory.INVALID)
            {
                return false;
            }
            // Any exception from the category visibility queries is treated as "not exportable"
            // rather than being passed up.
            try
            {
                if (view != null)
                {
                    if (element.Category.get_AllowsVisibilityControl(view))
                    {
                        if (!element.Category.get_Visible(view))
                        {
                            return false;
                        }
                    }
                }
            } 
            catch(Exception) 
            {
                return false;
            }
            // InvalidElementId has the value -1, so any element owned by a view, such as
            // view-specific detail items, is excluded.
            if (element.OwnerViewId.Value != -1L)
            {
                return false;
            }
            var designOption = element.DesignOption;
            if (designOption != null)
            {
                // Elements in a non-primary design option are skipped; elements with no design
                // option pass.
                if (!designOption.IsPrimary)
                {
                    return false;
                }
            }
            if (element.get_Geometry(GeometryOptions) == null)
            {
                return false;
            }
            if (element.Document.Equals(document))
            {
                // Only Existing and New phase statuses pass. Every other status returns false, and
                // so does any status not listed.
                var status = element.GetPhaseStatus(getNumberOfPhases(element.Document));
                switch(status)
                {
                    case ElementOnPhaseStatus.Existing: break;
                    case ElementOnPhaseStatus.New: break;
                    default: return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Builds "Category#Name", or "Category#Family#Type" for family instances. Any '#' inside a
        /// part is first replaced by the looked-up string, so the '#' separators are not confused
        /// with text inside the names.
        /// </summary>
        string BuildFamilyTypeName(Element element)
        {
            string escaped = StringLookup.Lookup("", 58229);
            var instance = element as FamilyInstance;
            if (instance == null)
            {
                return element.Category.Name.Replace("#", escaped) + "#" + 
                       element.Name.Replace("#", escaped);
            }
            else
            {
                return instance.Category.Name.Replace("#", escaped) + "#" + 
                                instance.Symbol.Family.Name.Replace("#", escaped) + "#" +
                                instance.Name.Replace("#", escaped);
            }
        }
        /// <summary>
        /// Builds a ": "-separated path from the topmost family instance down to this one. For
        /// example, type T2 of family F2 nested in type T1 of family F1, in category Doors: the
        /// label starts as ": F2: T2", then ": F1: T1: F2: T2", and ends as "Doors: F1: T1: F2:
        /// T2".
        /// </summary>
        string BuildHierarchicalName(Element element)
        {
            string escaped = StringLookup.Lookup("", 63413);
            var instance = element as FamilyInstance;
            if (instance == null)
            {
                return element.Category.Name.Replace(": ", escaped) + ": " + 
                       element.Name.Replace(": ", escaped);
            }
            else
            {
                string label = ": " + instance.Symbol.Family.Name.Replace(": ", escaped) + ": " +
                               instance.Name.Replace(": ", escaped);
                var parent = instance.SuperComponent;
                var category = instance.Category;
                // The walk climbs SuperComponent links and stops at a null parent or at a parent
                // that is not a FamilyInstance. category keeps the last family instance reached,
                // so the prefix uses the outermost instance's category.
                while (parent != null)
                {
                    var parentInstance = parent as FamilyInstance;
                    if (parentInstance == null)
                    {
                        break;
                    }
                    string prefix = ": " + parentInstance.Symbol.Family.Name.Replace(": ", escaped) + ": " +
                                    parentInstance.Name.Replace(": ", escaped);
                    label = label.Insert(0, prefix);
                    category = parentInstance.Category;
                    parent = parentInstance.SuperComponent;
                }
                return label.Insert(0, category.Name.Replace(": ", escaped));
            }
        }
        /// <summary>
        /// Joins the names with ": " and does no escaping, so a ": " inside a name makes the key
        /// ambiguous.
        /// </summary>
        string BuildFamilyAndTypeKey(Element element)
        {
            var instance = element as FamilyInstance;
            if (instance == null)
            {
                return element.Category.Name + ": " + element.Name;
            }
            else
            {
                return instance.Symbol.Family.Name + ": " + instance.Name;
            }
        }
        /// <summary>
        /// Same parts as BuildFamilyAndTypeKey, but joined with a looked-up separator instead of ":
        /// ".
        /// </summary>
        string BuildTypeKey(Element element)
        {
            string separator = StringLookup.Lookup("", 62383);
            var instance = element as FamilyInstance;
            if (instance == null)
            {
                return element.Category.Name + separator + element.Name;
            }
            else
            {
                return instance.Symbol.Family.Name + separator + instance.Name;
            }
        }
        /// <summary>
        /// Maps the element's built-in category to a label; Category must be non-null. Categories
        /// that are not listed, and roofs without curtain grids, reach the final literal.
        /// </summary>
        string GetPanelMaterial(Element element)
        {
            BuiltInCategory category = (BuiltInCategory)element.Category.Id.Value;
            switch (category)
            {
                case BuiltInCategory.OST_CurtainWallPanels:
                case BuiltInCategory.OST_CurtainWallMullions:
                case BuiltInCategory.OST_Walls:
                    {
                        // The cast is tried for all three categories. Only an actual Panel with a
                        // PanelType can return "Цвет", which it does when the type parameter named
                        // "Микет" refers to a Material whose Transparency is above zero.
                        var grid = element as Panel;
                        if (grid != null && grid.PanelType != null)
                        {
                            var parameters = grid.PanelType.GetOrderedParameters();
                            var filter = parameters.Where(
                                         x => x.Definition.Name == "Микет")
                                                    .FirstOrDefault();
                            if (filter != null)
                            {
                                var material_id = filter.AsElementId();
                                if (material_id != null)
                                {
                                    var material = element.Document.GetElement(material_id) as Material;
                                    if (material != null)
                                    {
                                        if (material.Transparency > 0)
                                        {
                                            return "Цвет";
                                        }
                                    }
                                }
                            }
                        }
                        return StringLookup.Lookup("", 58285);
                    }
                // Only a FootPrintRoof with at least one curtain grid gets the curtain-panel
                // label. Other roofs break out of the switch to the default literal.
                case BuiltInCategory.OST_Roofs:
                    {
                        var footprint = element as FootPrintRoof;
                        if (footprint != null)
                        {
                            if (footprint.CurtainGrids != null)
                            {
                                if (footprint.CurtainGrids.Size > 0)
                                {
                                    return StringLookup.Lookup("", 58285);
                                }
                            }
                        }
                    }
                    break;
                case BuiltInCategory.OST_Doors:
                    return StringLookup.Lookup("", 61217);
                case BuiltInCategory.OST_Windows:
                    return "Цвет";
            }
            return "ПЗ/ОС/Прозрачные";
        }
        /// <summary>
        /// Chooses the layer from the category id of a graphics style or of an element. isFrame
        /// sends most unlisted categories, and curtain panel categories, to "EL Content".
        /// </summary>
        string GetLayerName(Element element, bool isFrame, Func<string, string> convert)
        {
            BuiltInCategory category = BuiltInCategory.INVALID;
            var style = element as GraphicsStyle;
            if (style != null)
            {
                category = (BuiltInCategory)style.GraphicsStyleCategory.Id.Value;
            }
            else if (element.Category != null)
            {
                category = (BuiltInCategory)element.Category.Id.Value;
            }
            else
            {
                // With no category there is nothing to switch on, so only isFrame decides the
                // result.
                return isFrame ? "EL Content" : "Другие";
            }
            // Ids are compared as long values, so raw negative ids can sit beside named
            // BuiltInCategory constants in the same case lists.
            switch((long)category)
            {
                case (long)BuiltInCategory.OST_CurtainWallMullions:
                case -2000029:
                case -2000028:
                case -2000018:
                case -2000017:
                    return StringLookup.Lookup("", 59176);
                case -2001260:
                case -2000127:
                case -2000126:
                    return StringLookup.Lookup("", 60629);
                case (long)BuiltInCategory.OST_StructuralColumns:
                case -2001323:
                case -2001321:
                case (long)BuiltInCategory.OST_StructuralFraming:
                case (long)BuiltInCategory.OST_StructuralFoundation:
                case -2000997:
                case -2000897:
                case -2000181:
                case (long)BuiltInCategory.OST_Stairs:
                case (long)BuiltInCategory.OST_Columns:
                case (long)BuiltInCategory.OST_Ceilings:
                case (long)BuiltInCategory.OST_Roofs:
                case (long)BuiltInCategory.OST_Floors:
                case -2000020:
                case -2000019:
                case (long)BuiltInCategory.OST_Walls:
                    return StringLookup.Lookup("", 59688);
                case (long)BuiltInCategory.OST_CurtainWallPanels:
                case -2000025:
                case -2000024:
                    return isFrame ? "EL Content" : StringLookup.Lookup("", 63390);
                case -2000031:
                case -2000030:
                case -2000016:
                case -2000015:
                    return "EL Content";
            }
            // Every category not listed in the switch ends up here; for frames the answer does not
            // depend on the style name.
            if (isFrame)
            {
                return "EL Content";
            }
            // Only graphics styles are matched by category name and passed to convert. An element
            // whose category is not listed returns "Другие" without calling convert.
            if (style != null)
            {
                string name = style.GraphicsStyleCategory.Name;
                if (name == StringLookup.Lookup("", 61712))
                {
                    return StringLookup.Lookup("", 59176);
                }
                if (name == StringLookup.Lookup("", 57536))
                {
                    return StringLookup.Lookup("", 59688);
                }
                if (name == StringLookup.Lookup("", 63068))
                {
                    return StringLookup.Lookup("", 63390);
                }
                if (name == StringLookup.Lookup("", 58004))
                {
                    return "EL Content";
                }
                if (name == StringLookup.Lookup("", 57595))
                {
                    return StringLookup.Lookup("", 59688);
                }
                // convert is the fallback for style names not matched above; if it is null, the
                // result is "Другие".
                if (convert != null)
                {
                    return convert(name);
                }
            }
            return "Другие";
        }
        /// <summary>
        /// True when the style's category id is -2001121, or, during a 3D view export, when that
        /// category is not visible in the export view.
        /// </summary>
        bool IsHiddenLineStyle(GraphicsStyle style)
        {
            long category = style.GraphicsStyleCategory.Id.Value;
            bool flag = false;
            if (ExportSettings.Is3DViewExport())
            {
                if (style.GraphicsStyleCategory != null)
                {
                    flag = !style.GraphicsStyleCategory.get_Visible(ExportSettings.getExportView());
                }
            }
            return category == -2001121L || flag;
        }
        /// <summary>
        /// Always resolves against RevitDocument, whatever document the id came from.
        /// </summary>
        Element GetElement(ElementId elementId)
        {
            return RevitDocument.GetElement(elementId);
        }
        /// <summary>
        /// Appends the mesh to node after scaling each vertex by 0.3048 (Revit's internal feet to
        /// meters) and then applying tr. Null meshes and meshes with null Vertices add nothing.
        /// </summary>
        void AppendMeshGeometry(Transform tr, Mesh mesh, aw_node node, bool inverse)
        {
            if (null == mesh)
            {
                return;
            }
            if (mesh.Vertices == null)
            {
                return;
            }
            if (node._vertices == null)
            {
                node._vertices = new aw_array<XYZ>(4096);
            }
            // The existing vertex count becomes the offset for this mesh's triangle indices. For
            // example, with 10 vertices already stored, mesh triangle (0,1,2) is stored as
            // (10,11,12).
            uint vid = node._vertices._size;
            var vertices = mesh.Vertices;
            int n = vertices.Count;
            for (int i = 0; i < n; ++i)
            {
                XYZ v = vertices[i].Multiply(0.3048);
                XYZ p = tr.OfPoint(v);
                node._vertices.push(p);
                // Bounds holds minimums at 0..2 and maximums at 3..5, in Y, X, Z order. It is
                // widened only when inverse is true.
                if (inverse)
                {
                    if (Bounds[0] > p.Y) Bounds[0] = p.Y;
                    if (Bounds[3] < p.Y) Bounds[3] = p.Y;

                    if (Bounds[1] > p.X) Bounds[1] = p.X;
                    if (Bounds[4] < p.X) Bounds[4] = p.X;

                    if (Bounds[2] > p.Z) Bounds[2] = p.Z;
                    if (Bounds[5] < p.Z) Bounds[5] = p.Z;
                }
            }
            // The triangle array is created lazily with the same 4096 starting capacity. Each
            // triangle adds three offset indices, so the array length stays a multiple of three
            // when it starts that way.
            if (node._triangles == null)
            {
                node._triangles = new aw_array<uint>(4096);
            }
            for (int i = 0; i < mesh.NumTriangles; ++i)
            {
                node._triangles.push(mesh.get_Triangle(i).get_Index(0) + vid);
                node._triangles.push(mesh.get_Triangle(i).get_Index(1) + vid);
                node._triangles.push(mesh.get_Triangle(i).get_Index(2) + vid);
            }
        }
    }
}
