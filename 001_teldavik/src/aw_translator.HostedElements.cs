/*
 * Turns Revit elements into aw_node trees for export. Mesh vertices and triangles are appended to
 * a node's own arrays, and straight lines become child nodes carrying start and end points.
 * Hosted, family and panel elements first get a grouping node with LAYER, CATEGORY, FAMILY_NAME,
 * LEVEL and TYPE parameters, and their geometry is exported under it. Coordinates are scaled by
 * 0.3048, from Revit's internal feet to metres, before a transform is applied. Curtain walls and
 * roofs with curtain grids are exported panel by panel and mullion by mullion, and family
 * instances recurse into nested window sub-components.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;

namespace teldavik
{
    public partial class aw_translator
    {
        /// <summary>
        /// Appends one mesh to the node's vertex and triangle arrays, so several meshes can build
        /// up in one node. Triangle indices in the input are local to this mesh and are shifted
        /// past the vertices already stored in the node. When update_bounds is set, the shared
        /// Bounds array is widened to hold every transformed vertex.
        /// </summary>
        private void AddMeshGeometry
        (
            IList<XYZ> vertices,
            IList<uint> triangles,
            aw_node node,
            bool update_bounds
        )
        {
            // aw_verts may not have been init yet, so we must do this.
            if ( node._vertices == null )
            {
                node._vertices = new aw_array<XYZ>(4096);
            }

            // Vertex count in index vertices list.
            uint vertex_count = node._vertices._size;

            int i;

            for ( i = 0; i < vertices.Count; ++ i )
            {
                XYZ temp_xyz = vertices[i];
                // Scales from feet to metres before transforming, so the translation in
                // ExportTransform is read in metres.
                temp_xyz *= 0.3048;

                // Uses the class-wide ExportTransform rather than a per-call transform, so every
                // mesh added here shares one placement.
                XYZ transformed_xyz = Utilities.Matrix.Transform(ExportTransform, temp_xyz);

                node._vertices.push(transformed_xyz);

                // Bounds is only ever widened here. It must be seeded by the caller beforehand, or
                // the first vertex cannot set it.
                if ( update_bounds )
                {
                    // Bounds layout is [0] min Y, [1] min X, [2] min Z, [3] max Y, [4] max X, [5]
                    // max Z. Y comes before X, matching the Y,X,Z order that FormatPoint writes.
                    if ( Bounds[0] > transformed_xyz.Y )
                    {
                        Bounds[0] = transformed_xyz.Y;
                    }
                    if ( Bounds[3] < transformed_xyz.Y )
                    {
                        Bounds[3] = transformed_xyz.Y;
                    }
                    if ( Bounds[1] > transformed_xyz.X )
                    {
                        Bounds[1] = transformed_xyz.X;
                    }
                    if ( Bounds[4] < transformed_xyz.X )
                    {
                        Bounds[4] = transformed_xyz.X;
                    }
                    if ( Bounds[2] > transformed_xyz.Z )
                    {
                        Bounds[2] = transformed_xyz.Z;
                    }
                    if ( Bounds[5] < transformed_xyz.Z )
                    {
                        Bounds[5] = transformed_xyz.Z;
                    }
                }
            }

            // Created lazily, like the vertex array, so the first mesh on a node allocates it.
            if ( node._triangles == null )
            {
                node._triangles = new aw_array<uint>(4096);
            }

            // vertex_count was read before this mesh's vertices were pushed. If the node already
            // held 10 vertices, input triangle (0,1,2) is stored as (10,11,12). Integer division
            // means a trailing partial triangle is dropped: 7 indices give 2 triangles.
            for ( i = 0; i < triangles.Count / 3; ++ i)
            {
                node._triangles.push((uint)triangles[3 * i] + vertex_count);
                node._triangles.push((uint)triangles[3 * i + 1] + vertex_count);
                node._triangles.push((uint)triangles[3 * i + 2] + vertex_count);
            }
        }

        /// <summary>
        /// Exports only the straight Line objects found directly in the element's geometry, each as
        /// a separate child node of the given node. Other geometry objects are ignored, and nothing
        /// is added when the element has no geometry.
        /// </summary>
        private void ExportLineGeometry
        (
            Transform transform,
            Element element,
            aw_node node
        )
        {
            Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
            if (geo_element == null)
            {
                return;
            }

            foreach (GeometryObject obj in geo_element)
            {
                // Curves other than Line, as well as solids and nested instances, are skipped
                // without any output.
                if (obj is Line)
                {
                    Autodesk.Revit.DB.Line line = obj as Autodesk.Revit.DB.Line;

                    // Each endpoint is scaled to metres first and then moved by the transform
                    // passed in, not by ExportTransform.
                    XYZ start = Utilities.Matrix.Transform(transform, line.GetEndPoint(0).Multiply(0.3048));
                    XYZ end = Utilities.Matrix.Transform(transform, line.GetEndPoint(1).Multiply(0.3048));

                    aw_node line_node = new aw_node();
                    {
                        // Line nodes go on the TAG layer, unlike the BIM layer used for the
                        // grouping nodes elsewhere in this class.
                        aw_parameter layer = new aw_parameter();
                        layer.SetName("LAYER");
                        layer._value = "TAG";
                        line_node.add_parameter(layer);
                    }
                    {
                        aw_parameter p1 = new aw_parameter();
                        p1.SetName("Start");
                        p1._value = FormatPoint(start);
                        line_node.add_parameter(p1);
                    }
                    {
                        aw_parameter p2 = new aw_parameter();
                        p2.SetName("End");
                        p2._value = FormatPoint(end);
                        line_node.add_parameter(p2);
                    }

                    // A new child is added for every line, so two lines with the same endpoints
                    // produce two nodes.
                    node.add_child(line_node);
                }
            }
        }

        /// <summary>
        /// Writes the point as Y,X,Z, swapping X and Y, the same axis order used by the Bounds
        /// array.
        /// </summary>
        private string FormatPoint(XYZ xyz)
        {
            return "" + DoubleOp.ToStringWithDecimals(xyz.Y) + "," + DoubleOp.ToStringWithDecimals(xyz.X) + "," + DoubleOp.ToStringWithDecimals(xyz.Z);
        }

        /// <summary>
        /// Writes the three values in the order given, without the axis swap of the XYZ overload.
        /// </summary>
        private string FormatPoint(double x, double y, double z)
        {
            return "" + DoubleOp.ToStringWithDecimals(x) + "," + DoubleOp.ToStringWithDecimals(y) + "," + DoubleOp.ToStringWithDecimals(z);
        }

        /// <summary>
        /// Chooses one of three export paths. A curtain wall, or a footprint roof with at least one
        /// curtain grid, gets a single grouping node under my_node, and its panels and mullions are
        /// exported under that node. Any other element, including a roof without grids, has its own
        /// geometry exported with my_node serving as both root and group.
        /// </summary>
        private void ExportHostedElements
        (
            Transform transform,
            Element element,
            aw_node my_node
        )
        {
            // A curtain wall is exported panel by panel and mullion by mullion.
            Autodesk.Revit.DB.Wall wall = element as Autodesk.Revit.DB.Wall;
            // This branch returns at its end, so the wall's own geometry is never exported in
            // addition to its panels and mullions.
            if (wall != null && wall.WallType.Kind == WallKind.Curtain)
            {
                string family_name = "";
                string type_name = "";
                // The family and type names are read before the loops below, because those loops
                // overwrite the element variable with panels and mullions.
                FamilyInstance fi = element as FamilyInstance;
                {
                    if (fi != null)
                    {
                        family_name = Utilities.ElementHelper.GetFamilyName(Utilities.Family.GetFamily(fi));
                        type_name = Utilities.ElementHelper.GetName(Utilities.Family.GetFamily(fi));
                    }
                    else
                    {
                        family_name = Utilities.ElementHelper.GetFamilyName(element);
                        type_name = Utilities.ElementHelper.GetName(element);
                    }
                }

                // One grouping node per wall. Its parameters describe the wall itself, not its
                // individual panels.
                aw_node node_level = new aw_node();
                {
                    aw_parameter level_param = new aw_parameter();
                    level_param.SetName("LAYER");
                    level_param._value = "BIM";
                    node_level.add_parameter(level_param);
                }
                {
                    aw_parameter category_param = new aw_parameter();
                    category_param.SetName("CATEGORY");
                    category_param._value = Utilities.NameGet.GetCategoryName(element);
                    node_level.add_parameter(category_param);
                }
                {
                    aw_parameter family_param = new aw_parameter();
                    family_param.SetName("FAMILY_NAME");
                    family_param._value = family_name;
                    node_level.add_parameter(family_param);
                }
                {
                    aw_parameter level_name_param = new aw_parameter();
                    level_name_param.SetName("LEVEL");
                    level_name_param._value = ConvertRevitElementLevelToString(element);
                    node_level.add_parameter(level_name_param);
                }
                {
                    aw_parameter type_param = new aw_parameter();
                    type_param.SetName("TYPE");
                    type_param._value = type_name;
                    node_level.add_parameter(type_param);
                }

                // The grouping node is attached before any geometry is exported, so it comes ahead
                // of the geometry nodes in my_node's children.
                my_node.add_child(node_level);

                string element_name = type_name;

                // Panels are exported first and mullions second. An id that resolves to null is
                // skipped.
                foreach (ElementId ele_id in wall.CurtainGrid.GetPanelIds())
                {
                    element = RevitDocument.GetElement(ele_id);
                    if (element != null)
                    {
                        Autodesk.Revit.DB.Panel panel = element as Autodesk.Revit.DB.Panel;
                        // For a Panel with a valid host id, the host element is exported in place
                        // of the panel. If that host cannot be found, the panel is skipped
                        // entirely.
                        ElementId host_id = panel != null ? panel.GetHostId() : ElementId.InvalidElementId;
                        if (host_id != ElementId.InvalidElementId)
                        {
                            element = RevitDocument.GetElement(host_id);
                            if (element == null)
                            {
                                continue;
                            }
                        }
                        Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                        if (geo_element != null)
                        {
                            // Each part is named after the wall type plus the part's own name:
                            // with type "Storefront" and a panel named "Glazed", the name is
                            // "Storefront.Glazed".
                            element_name = type_name + "." + Utilities.ElementHelper.GetName(element);
                            ExportGeometry(transform, element, my_node, node_level, geo_element, element_name, AW_MASK.Bim, null);
                        }
                    }
                }

                // Mullions take no host lookup; their own geometry is exported directly.
                foreach (ElementId ele_id in wall.CurtainGrid.GetMullionIds())
                {
                    element = RevitDocument.GetElement(ele_id);
                    if (element != null)
                    {
                        Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                        if (geo_element != null)
                        {
                            element_name = type_name + "." + Utilities.ElementHelper.GetName(element);
                            ExportGeometry(transform, element, my_node, node_level, geo_element, element_name, AW_MASK.Bim, null);
                        }
                    }
                }

                // Returning here keeps the element from also going through the roof check and the
                // fallback below.
                return;
            }

            // A roof with curtain grids is exported panel by panel and mullion by mullion.
            Autodesk.Revit.DB.FootPrintRoof building_footprint_roof = element as Autodesk.Revit.DB.FootPrintRoof;
            if (building_footprint_roof != null)
            {
                // Both conditions must hold. A roof with a null or empty grid collection falls
                // through to the plain export at the end of this method.
                if (building_footprint_roof.CurtainGrids != null)
                {
                    if (building_footprint_roof.CurtainGrids.Size > 0)
                    {
                        string family_name = "";
                        string type_name = "";
                        FamilyInstance fi = element as FamilyInstance;
                        {
                            if (fi != null)
                            {
                                family_name = Utilities.ElementHelper.GetFamilyName(Utilities.Family.GetFamily(fi));
                                type_name = Utilities.ElementHelper.GetName(Utilities.Family.GetFamily(fi));
                            }
                            else
                            {
                                family_name = Utilities.ElementHelper.GetFamilyName(element);
                                type_name = Utilities.ElementHelper.GetName(element);
                            }
                        }

                        // Only one grouping node is made for the whole roof, even when the roof
                        // has several curtain grids.
                        aw_node node_level = new aw_node();
                        {
                            aw_parameter level_param = new aw_parameter();
                            level_param.SetName("LAYER");
                            level_param._value = "BIM";
                            node_level.add_parameter(level_param);
                        }
                        {
                            aw_parameter category_param = new aw_parameter();
                            category_param.SetName("CATEGORY");
                            category_param._value = Utilities.NameGet.GetCategoryName(element);
                            node_level.add_parameter(category_param);
                        }
                        {
                            aw_parameter family_param = new aw_parameter();
                            family_param.SetName("FAMILY_NAME");
                            family_param._value = family_name;
                            node_level.add_parameter(family_param);
                        }
                        {
                            aw_parameter level_name_param = new aw_parameter();
                            level_name_param.SetName("LEVEL");
                            level_name_param._value = ConvertRevitElementLevelToString(element);
                            node_level.add_parameter(level_name_param);
                        }
                        {
                            aw_parameter type_param = new aw_parameter();
                            type_param.SetName("TYPE");
                            type_param._value = type_name;
                            node_level.add_parameter(type_param);
                        }

                        my_node.add_child(node_level);

                        string element_name = type_name;

                        // Every grid adds its panels and then its mullions under the same grouping
                        // node, so the output alternates panels and mullions grid by grid.
                        foreach (CurtainGrid curtain_grid in building_footprint_roof.CurtainGrids)
                        {
                            foreach (ElementId panel_id in curtain_grid.GetPanelIds())
                            {
                                element = RevitDocument.GetElement(panel_id);
                                if (element != null)
                                {
                                    Autodesk.Revit.DB.Panel panel = element as Autodesk.Revit.DB.Panel;
                                    ElementId host_id = panel != null ? panel.GetHostId() : ElementId.InvalidElementId;
                                    if (host_id != ElementId.InvalidElementId)
                                    {
                                        element = RevitDocument.GetElement(host_id);
                                        if (element == null)
                                        {
                                            continue;
                                        }
                                    }
                                    Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                                    if (geo_element != null)
                                    {
                                        element_name = type_name + "." + Utilities.ElementHelper.GetName(element);
                                        ExportGeometry(transform, element, my_node, node_level, geo_element, element_name, AW_MASK.Bim, null);
                                    }
                                }
                            }

                            foreach (ElementId mullion_id in curtain_grid.GetMullionIds())
                            {
                                element = RevitDocument.GetElement(mullion_id);
                                if (element != null)
                                {
                                    Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                                    if (geo_element != null)
                                    {
                                        element_name = type_name + "." + Utilities.ElementHelper.GetName(element);
                                        ExportGeometry(transform, element, my_node, node_level, geo_element, element_name, AW_MASK.Bim, null);
                                    }
                                }
                            }
                        }

                        // Ends the roof path once every grid has been exported.
                        return;
                    }
                }
            }

            // Otherwise, export the element's own geometry.
            {
                // Fallback path: my_node is passed as both root and group, and the element's own
                // name is used as the export name.
                Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                if (geo_element != null)
                {
                    ExportGeometry(transform, element, my_node, my_node, geo_element, Utilities.ElementHelper.GetName(element), AW_MASK.Bim, null);
                }
            }
        }

        /// <summary>
        /// Exports a family instance, or any element, under a new type node. That node is attached
        /// to node_level when one is given and to node otherwise. When shared windows are not
        /// exported separately, window sub-components are exported by recursing with the new type
        /// node as their node_level. A window nested in a window is therefore reached only through
        /// its parent.
        /// </summary>
        private void ExportFamilyInstance
        (
            Transform transform,
            Element element,
            aw_node node,
            aw_node node_level = null,
            Func<string, string> add_tag = null
        )
        {
            Autodesk.Revit.DB.FamilyInstance family_instance = element as FamilyInstance;
            if (family_instance != null)
            {
                // With the setting off, a window nested inside a window is skipped when reached on
                // its own (node_level is null). The recursive call below passes a node_level, so
                // the same instance is still exported once, under its parent.
                if (ExportSettings.IsSharedWindowExported() != true)
                {
                    // Nested windows are exported together with the family that holds them.
                    Autodesk.Revit.DB.FamilyInstance super_component = family_instance.SuperComponent as FamilyInstance;
                    if (super_component != null)
                    {
                        if (node_level == null && super_component.Category.Id.Value == (long)BuiltInCategory.OST_Windows)
                        {
                            return;
                        }
                    }
                }

                Autodesk.Revit.DB.Wall hosted_wall = Utilities.Family.GetFamily(family_instance) as Autodesk.Revit.DB.Wall;
                // Instances hosted on a curtain wall produce nothing here; the curtain wall path
                // exports them as panels.
                if (hosted_wall != null && hosted_wall.WallType.Kind == WallKind.Curtain)
                {
                    return;
                }
            }

            // The type and family names come from the element itself, not from the family lookup
            // used elsewhere in this class.
            string type_name = Utilities.Parameters.GetTypeName(element);
            string family_name = Utilities.ElementHelper.GetFamilyName(element);

            aw_node node_type = new aw_node();
            {
                aw_parameter id_param = new aw_parameter();
                id_param.SetName("LAYER");
                id_param._value = "BIM";
                node_type.add_parameter(id_param);
            }
            {
                aw_parameter id_param = new aw_parameter();
                id_param.SetName("CATEGORY");
                id_param._value = Utilities.NameGet.GetCategoryName(element);
                node_type.add_parameter(id_param);
            }
            {
                aw_parameter id_param = new aw_parameter();
                id_param.SetName("FAMILY_NAME");
                id_param._value = family_name;
                node_type.add_parameter(id_param);
            }
            {
                aw_parameter id_param = new aw_parameter();
                id_param.SetName("LEVEL");
                id_param._value = ConvertRevitElementLevelToString(element);
                node_type.add_parameter(id_param);
            }
            {
                aw_parameter id_param = new aw_parameter();
                id_param.SetName("TYPE");
                id_param._value = type_name;
                node_type.add_parameter(id_param);
            }

            // A nested call places its type node under the parent's type node, while the top-level
            // call places it under the root node.
            if (node_level == null)
            {
                node.add_child(node_type);
            }
            else
            {
                node_level.add_child(node_type);
            }

            {
                Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                if (geo_element != null)
                {
                    // The root node is passed unchanged while node_type is the group, and add_tag
                    // is forwarded to ExportGeometry.
                    ExportGeometry(transform, element, node, node_type, geo_element, type_name, AW_MASK.Bim, add_tag);
                }
            }

            // The sub-component pass runs only when shared windows are not exported separately,
            // the case in which nested windows were skipped above.
            if (ExportSettings.IsSharedWindowExported() != true && family_instance != null)
            {
                ICollection<ElementId> sub_component_ids = family_instance.GetSubComponentIds();
                if (sub_component_ids != null)
                {
                    foreach (ElementId sub_id in sub_component_ids)
                    {
                        Element sub_element = RevitDocument.GetElement(sub_id);
                        // Only sub-components in the Windows category are followed; any other
                        // nested family is left out of this pass.
                        if (sub_element.Category.Id.Value != (long)BuiltInCategory.OST_Windows)
                        {
                            continue;
                        }

                        // Recursion depth follows the nesting of windows within windows, each
                        // level hanging under the type node of the level above.
                        ExportFamilyInstance(transform, sub_element, node, node_type, add_tag);
                    }
                }
            }
        }

        /// <summary>
        /// Exports a panel under a grouping node keyed by its family name and reused across panels.
        /// A Panel whose host's "Material Type" names a material with colour 0 is instead exported
        /// plainly through ExportGeometryDefault, with no grouping node.
        /// </summary>
        private void ExportPanel
        (
            Transform transform,
            Element element,
            aw_node node
        )
        {
            Autodesk.Revit.DB.Panel panel = element as Autodesk.Revit.DB.Panel;
            if (panel != null)
            {
                // GetHost is called twice. The parameter check only runs when it returns a host.
                if (Utilities.Family.GetHost(panel) != null)
                {
                    IList<Autodesk.Revit.DB.Parameter> params2 = Utilities.Family.GetHost(panel).GetOrderedParameters();
                    {
                        // The parameter is matched by its display name "Material Type", and the
                        // first match wins.
                        Autodesk.Revit.DB.Parameter parameter = params2.Where(x => x.Definition.Name == "Material Type").FirstOrDefault();
                        if (parameter != null)
                        {
                            ElementId thick_type_param = Utilities.Parameters.GetValueAsElementId(parameter);
                            if (thick_type_param != null)
                            {
                                Autodesk.Revit.DB.Material thick_type = element.Document.GetElement(thick_type_param) as Autodesk.Revit.DB.Material;
                                if (thick_type != null)
                                {
                                    // Only a colour of exactly 0 takes the plain path. Any other
                                    // colour, or a missing material or parameter, continues to the
                                    // grouped export.
                                    if (Utilities.MaterialGet.GetColor(thick_type) == 0)
                                    {
                                        ExportGeometryDefault(transform, element, node);
                                        return;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // For a family instance, the names come from the result of Utilities.Family.GetFamily;
            // other elements supply their own names.
            FamilyInstance family = element as FamilyInstance;

            {
                string family_name = "";
                string type_name_value = "";
                if (family != null)
                {
                    family_name = Utilities.ElementHelper.GetFamilyName(Utilities.Family.GetFamily(family));
                    type_name_value = Utilities.ElementHelper.GetName(Utilities.Family.GetFamily(family));
                }
                else
                {
                    family_name = Utilities.ElementHelper.GetFamilyName(element);
                    type_name_value = Utilities.ElementHelper.GetName(element);
                }

                // An existing child of node matching the family name is reused, so panels of one
                // family share one grouping node. Its LEVEL and TYPE values come from the first
                // panel that created it.
                aw_node node_level = node.FindNodeByValue(family_name);
                if (node_level == null)
                {
                    node_level = new aw_node();
                    {
                        aw_parameter level_param = new aw_parameter();
                        level_param.SetName("LAYER");
                        level_param._value = "BIM";
                        node_level.add_parameter(level_param);
                    }
                    {
                        aw_parameter category_param = new aw_parameter();
                        category_param.SetName("CATEGORY");
                        category_param._value = Utilities.NameGet.GetCategoryName(element);
                        node_level.add_parameter(category_param);
                    }
                    {
                        aw_parameter family_param = new aw_parameter();
                        family_param.SetName("FAMILY_NAME");
                        family_param._value = family_name;
                        node_level.add_parameter(family_param);
                    }
                    {
                        aw_parameter level_name_param = new aw_parameter();
                        level_name_param.SetName("LEVEL");
                        level_name_param._value = ConvertRevitElementLevelToString(element);
                        node_level.add_parameter(level_name_param);
                    }
                    {
                        aw_parameter type_param = new aw_parameter();
                        type_param.SetName("TYPE");
                        type_param._value = type_name_value;
                        node_level.add_parameter(type_param);
                    }

                    // The new grouping node is attached only when it was just created; a reused
                    // node is already in place.
                    node.add_child(node_level);
                }

                Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
                if (geo_element != null)
                {
                    // The export name is the type name plus the element's name, for example
                    // "Glass.Panel 3".
                    type_name_value = type_name_value + "." + Utilities.ElementHelper.GetName(element);
                    ExportGeometry(transform, element, node, node_level, geo_element, type_name_value, AW_MASK.Bim, null);
                }
            }
        }

        /// <summary>
        /// Exports the element's own geometry with the node as both root and group, and with
        /// AW_MASK.None.
        /// </summary>
        private void ExportGeometryDefault
        (
            Transform transform,
            Element element,
            aw_node node
        )
        {
            Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
            if (geo_element != null)
            {
                ExportGeometry(transform, element, node, node, geo_element, Utilities.ElementHelper.GetName(element), AW_MASK.None, null);
            }
        }

        /// <summary>
        /// Same as ExportGeometryDefault apart from the mask, which here is AW_MASK.Bim_Revit_Id.
        /// </summary>
        private void ExportGeometryCached
        (
            Transform transform,
            Element element,
            aw_node node
        )
        {
            Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
            if (geo_element != null)
            {
                ExportGeometry(transform, element, node, node, geo_element, Utilities.ElementHelper.GetName(element), AW_MASK.Bim_Revit_Id, null);
            }
        }

        /// <summary>
        /// Same as ExportGeometryDefault apart from the mask, which here is AW_MASK.Save_Revit_Id.
        /// </summary>
        private void ExportGeometryWithRevitId
        (
            Transform transform,
            Element element,
            aw_node node
        )
        {
            Autodesk.Revit.DB.GeometryElement geo_element = Utilities.GeometryHelper.getGeometryElementFromElement(element, GeometryOptions);
            if (geo_element != null)
            {
                ExportGeometry(transform, element, node, node, geo_element, Utilities.ElementHelper.GetName(element), AW_MASK.Save_Revit_Id, null);
            }
        }
    }
}
