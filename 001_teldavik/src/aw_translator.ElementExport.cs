/*
 * Turns a Revit element's geometry into aw_node trees. ExportElement adds a bbox node, then
 * ExportGeometry walks solids, faces, instances and meshes recursively. ExportFace and ExportMesh
 * pick a material, and ExportMeshByMaterial finds or creates element and material nodes before
 * appending triangles through AppendMeshGeometry. The shared Bounds array is reset before each
 * element and read afterwards to place the bbox node at the element's bottom centre. XYZCompare
 * gives a tolerant Y-then-X-then-Z point ordering, and get_element_materials collects the layer
 * materials of compound-structured hosts.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;

using AWLink;



namespace teldavik
{
    public partial class aw_translator
    {
        // Class to sort 3D points
        private static double Tolerance = 0.001;		// Tolerance
        /// <summary>
        /// Orders points by Y, then X, then Z, treating coordinates within Tolerance (0.001) as
        /// equal; nulls sort first. For example, (5,1,0) precedes (0,2,0) because their Y values
        /// differ, and (1.0005,2,0) compares equal to (1,2,0).
        /// </summary>
        public class XYZCompare : IComparer<XYZ>
        {
            public int Compare(XYZ pntA, XYZ pntB)
            {
                if (pntA == null && pntB == null) return 0;
                if (pntA == null) return -1;
                if (pntB == null) return 1;
        		// The less Y value first
        		if (Math.Abs(pntA.Y - pntB.Y) < aw_translator.Tolerance)
        		{
        			// The less X value
        			if (Math.Abs(pntA.X - pntB.X) < aw_translator.Tolerance)
        			{
        				// The less Z value
        				if (Math.Abs(pntA.Z - pntB.Z) < aw_translator.Tolerance)
            				return 0;
        				else
        					return pntA.Z > pntB.Z ? 1 : -1;
       				}
       				else 
       					return pntA.X > pntB.X ? 1 : -1;
   				}
       			else 
       				return pntA.Y > pntB.Y ? 1 : -1;
            }
        }

        public enum PNT_INTER_RESULT : int
        {
            point_outside = 0,
            point_at_start = 1,
            point_at_end = 2,
            point_inside = 3,
        }

        // Get Point from XYZ
        private string FormatPoint(XYZ pnt, Boolean illion = true)
        {
            // When illion is true, each coordinate is rounded to aw_api.global_precision digits;
            // either way the output order is Y, X, Z rather than X, Y, Z, joined by ", ".
            if (illion)
            {
                return string.Concat(new string[] {
                    Math.Round(pnt.Y, AWLink.aw_api.global_precision).ToString(), ", ",
                    Math.Round(pnt.X, AWLink.aw_api.global_precision).ToString(), ", ",
                    Math.Round(pnt.Z, AWLink.aw_api.global_precision).ToString() });
            }
            else
            {
                return string.Concat(new string[] {
                    pnt.Y.ToString(), ", ",
                    pnt.X.ToString(), ", ",
                    pnt.Z.ToString() });
            }
        }

        // Extracts the geometry of an element and stores it in an AWNode
        private void ExportElement(Transform t, Element e, aw_node aw_elem)
        {
            double a, b, c;
            string s = "";

            // Get Geometry object from element
            GeometryElement ge = e.get_Geometry(this.GeometryOptions);
            // With no geometry, no bbox node is added to aw_elem.
            if (ge == null)
                return;

            // AWNode for bounding box
            aw_node aw_bbox = AWLink.aw_api.AWIANode("bbox");
            AWLink.aw_api.AWSetVariable(aw_bbox, "unique_id", e.UniqueId);
            // Icon
            AWLink.aw_api.AWSetVariable(aw_bbox, "icon", GetElementIcon(e));
            AWLink.aw_api.AWINode_Add(aw_elem, aw_bbox);

            // Reset bounding box
            Bounds[0] = 1e+8;
            // Bounds holds the minimum X, Y, Z in slots 0 to 2 and the maximum in slots 3 to 5;
            // the ±1e+8 sentinels let the first recorded point replace them. If nothing is
            // recorded, a and b below come out 0 and c stays 1e+8.
            Bounds[1] = 1e+8;
            Bounds[2] = 1e+8;
            Bounds[3] = -1e+8;
            Bounds[4] = -1e+8;
            Bounds[5] = -1e+8;

            // Update_BBox is forwarded to AppendMeshGeometry's update flag in
            // ExportMeshByMaterial, and the hierarchical name becomes the root tag that graphics
            // styles extend.
            ExportGeometry(t, e, aw_elem, aw_bbox, ge, BuildHierarchicalName(e), AW_MASK.Update_BBox, null);

            // Bottom center of the bounding box
            a = 0.5 * (Bounds[0] + Bounds[3]);
            // The anchor is the centre of the X and Y extents at the lowest Z. Bounds
            // (0,0,0)-(4,2,3) give a=2, b=1, c=0, written with invariant formatting as
            // "2&thinsp;1&thinsp;0".
            b = 0.5 * (Bounds[1] + Bounds[4]);
            c = Bounds[2];
            s = s + string.Format(CultureInfo.InvariantCulture, "{0}", a) + "&thinsp;";
            s = s + string.Format(CultureInfo.InvariantCulture, "{0}", b) + "&thinsp;";
            s = s + string.Format(CultureInfo.InvariantCulture, "{0}", c);
            AWLink.aw_api.AWSetVariable(aw_bbox, "min_pt", s);
            // min_pt and max_pt receive the same point, so the bbox node records one anchor rather
            // than an extent.
            AWLink.aw_api.AWSetVariable(aw_bbox, "max_pt", s);
            AWLink.aw_api.AWSetVariable(aw_bbox, "bx", "1");
            AWLink.aw_api.AWSetVariable(aw_bbox, "by", "2");
            AWLink.aw_api.AWSetVariable(aw_bbox, "bz", "0");
            AWLink.aw_api.AWSetVariable(aw_bbox, "cx", "0");
            AWLink.aw_api.AWSetVariable(aw_bbox, "cy", "3");
        }

        // Extracts the geometry of an element and stores it in an AWNode
        private void ExportGeometry(Transform transform,
                                            Element elem, aw_node aw_node, aw_node aw_masks_node,
                                            GeometryElement ge,
                                            string tag,
                                            AW_MASK Mask,
                                            Func<string, string> AssignPlatfFunc = null)
        {
            // Get Geometry objects
            foreach (GeometryObject aw_geo in ge)
            {
                // Each object starts from the caller's element and tag. A graphics style that is
                // not a hidden-line style appends ";StyleName", with semicolons in the name turned
                // into commas so the name adds no extra ';' separators, and it makes the style
                // element the one named in later nodes. Objects with a hidden-line style are
                // dropped together with all their content.
                Element e = elem;
                string final_tag = tag;
                Element style_elem = GetElement(aw_geo.GraphicsStyleId);
                GraphicsStyle style = style_elem as GraphicsStyle;
                if (style != null)
                {
                    if (IsHiddenLineStyle(style)) continue;
                    final_tag = string.Concat(final_tag, ";", style.Name.Replace(";", ","));
                    e = style_elem;
                }

                // Fill with solid
                Solid s = aw_geo as Solid;
                if (s != null)
                {
                    foreach (Face f in s.Faces)
                        ExportFace(transform, e, aw_node, aw_masks_node, f, final_tag, Mask, AssignPlatfFunc);
                    continue;
                }

                // Fill with face
                Face fc = aw_geo as Face;
                if (fc != null)
                {
                    ExportFace(transform, e, aw_node, aw_masks_node, fc, final_tag, Mask, AssignPlatfFunc);
                }
                else
                {
                    GeometryInstance gi = aw_geo as GeometryInstance;
                    // Fill with instance
                    if (gi != null)
                    {
                        // Instance geometry is walked recursively with the same transform, current
                        // element and extended tag, so nested styles accumulate, e.g.
                        // "Wall;Glass;Frame".
                        GeometryElement gea = aw_velement.get_instance_geometryelement(gi);
                        if (gea != null)
                        {
                            ExportGeometry(transform, e, aw_node, aw_masks_node, gea, final_tag, Mask, AssignPlatfFunc);
                        }
                    }
                    else
                    {
                        // Fill with mesh
                        Mesh mesh = aw_geo as Mesh;
                        // Objects that are none of solid, face, instance or mesh, such as curves,
                        // are ignored.
                        if (mesh != null)
                            ExportMesh(transform, e, aw_node, aw_masks_node, mesh, final_tag, Mask, AssignPlatfFunc);
                    }
                }
            }
        }

        // Extracts the geometry (face) of an element and stores it in an AWNode
        private void ExportFace(Transform t, Element elem, aw_node aw_node, aw_node aw_masks_node,
                                                Face aw_face,
                                                string tag,
                                                AW_MASK Mask,
                                                Func<string, string> AssignPlatfFunc)
        {
            Material aw_mater=null;
                    // Material precedence: the face's own material unless its id value is -1, then
                    // the category material of the currentElement field (not elem), then
                    // defaultMaterial. The face is triangulated and exported as a mesh.
                    if (-1 != aw_face.MaterialElementId.Value)
                        aw_mater = GetElement(aw_face.MaterialElementId) as Material;
                    if (aw_mater == null)
                    {
                        if (currentElement.Category != null)
                        {
                            if (currentElement.Category.Material != null)
                                aw_mater = currentElement.Category.Material;
                        }
                    }
                    if (aw_mater == null)
                        aw_mater = defaultMaterial;

                    ExportMeshByMaterial(t, elem, aw_face.Triangulate(),
                        aw_mater, aw_node, aw_masks_node, tag,
                        Mask, AssignPlatfFunc);
        }

        // Extracts the geometry (mesh) of an element and stores it in an AWNode
        private void ExportMesh(Transform t, Element elem, aw_node aw_node, aw_node aw_masks_node,
                                                Mesh aw_face,
                                                string tag,
                                                AW_MASK Mask,
                                                Func<string, string> AssignPlatfFunc)
        {
            // Meshes fall back directly to defaultMaterial and skip the category material that
            // faces use.
            Material aw_mater = GetElement(aw_face.MaterialElementId) as Material;
                    if (aw_mater == null)
                        aw_mater = defaultMaterial;

                    ExportMeshByMaterial(t, elem, aw_face,
                        aw_mater, aw_node, aw_masks_node, tag,
                        Mask, AssignPlatfFunc);
        }

        private void ExportMeshByMaterial(Transform t, Element elem, Mesh mesh, Material mater,
                                                        aw_node aw_node, aw_node aw_masks_node,
                                                        string tag,
                                                        AW_MASK Mask,
                                                        Func<string, string> AssignPlatfFunc)
        {
            // same_mat is true only for a material whose Transparency is above 0; it is passed to
            // CreateElementNode as its transparency flag.
            Boolean same_mat = (mater != null) && (mater.Transparency) > 0;

            aw_node aw_mask = null;
            aw_node m = null;
            // Without a masks node, each call creates a fresh element node and material node and
            // adds the material node under both, so nothing is reused between calls.
            if (aw_masks_node == null)
            {
                m = CreateMaterialNode(mater);
                aw_mask = CreateElementNode(elem, Mask, same_mat, AssignPlatfFunc);
                AWLink.aw_api.AWINode_Add(aw_mask, m);
                AWLink.aw_api.AWINode_Add(aw_node, m);
            }
            else
            {
                // With a masks node, an existing child matching "material", the element name and
                // the material name is reused, so later faces of the same element and material
                // append into one node; a new node is created only when none matches.
                if ((aw_mask = aw_api.AWINode_Child_Search(aw_masks_node, "material", elem.Name, mater.Name)) == null)
                {
                    aw_mask = CreateElementNode(elem, Mask, same_mat, AssignPlatfFunc);
                    // Material nodes under aw_node are looked up by material name, so elements
                    // with the same material share one node.
                    if ((m = aw_api.AWINode_Child_Search(aw_node, mater.Name)) == null)
                    {
                        m = CreateMaterialNode(mater);
                        AWLink.aw_api.AWINode_Add(aw_node, m);
                    }
                    // The indexer is the tag, element name, "material" and material name, ending
                    // in ';', with commas in both names turned into spaces: tag "Wall;Finish",
                    // element "A" and material "Oak, Red" give "Wall;Finish,A,material,Oak  Red;".
                    string indx = string.Concat(new string[] { tag, ",", elem.Name.Replace(",", " "), ",material,", mater.Name.Replace(",", " "), ";" });
                    aw_api.AWSetVariable(aw_mask, "indexer", indx);

                    // Walls, floors, ceilings and roofs, the layered host types, are flagged with
                    // hasthickness "true".
                    if ((elem is Wall) || (elem is Floor) || (elem is Ceiling) || (elem is RoofBase))
                        aw_api.AWSetVariable(aw_mask, "hasthickness", "true");

                    aw_api.AWSetVariable(aw_mask, "material", m);

                    if ((Mask & AW_MASK.Save_Revit_Id) != 0)
                    {
                        aw_api.AWSetVariable(aw_mask, "element_id", elem.UniqueId);
                    }
                    AWLink.aw_api.AWINode_Add(aw_masks_node, aw_mask);
                }
            }
            // Fill with geometry
            AppendMeshGeometry(t, mesh, aw_mask,
                (Mask & AW_MASK.Update_BBox) != 0);
        }

        // Create the AWNode of an element
        private aw_node CreateElementNode(Element elem, AW_MASK Mask, Boolean transp, Func<string, string> AssignPlatfFunc)
        {
            aw_node aw_elem = AWLink.aw_api.AWIANode("element");
            // revit_id holds the element's Name.
            AWLink.aw_api.AWSetVariable(aw_elem, "revit_id", elem.Name);

            // With the Bim bit clear, att is the fixed platform_id "bim" attribute; with it set,
            // att comes from aw_velement.get_platform using the transparency flag and the optional
            // AssignPlatfFunc.
            if ((Mask & AW_MASK.Bim) == 0)
                AWLink.aw_api.AWSetVariable(aw_elem, "att",
                    "<att k=\"platform_id\" v=\"bim\" />");
            else
            {
                string att = aw_velement.get_platform(this, elem, transp, AssignPlatfFunc);
                AWLink.aw_api.AWSetVariable(aw_elem, "att", att);
            }
            return aw_elem;
        }

        // Read Material and create AWNode
        private aw_node CreateMaterialNode(Material aw_mater)
        {
            aw_node aw_mater_json = AWLink.aw_api.AWIANode("material");
            AWLink.aw_api.AWSetVariable(aw_mater_json, "name", aw_mater.Name);
            // Color
            string c_value = "";
            // Each channel is scaled from 0–255 to 0–1 and formatted invariantly, so RGB (255, 51,
            // 0) gives "1, 0.2, 0"; an invalid colour leaves v empty.
            if ((aw_mater.Color.IsValid))
            {
                c_value = c_value + string.Format(CultureInfo.InvariantCulture, "{0}", aw_mater.Color.Red / 255d);
                c_value = c_value + ", ";
                c_value = c_value + string.Format(CultureInfo.InvariantCulture, "{0}", aw_mater.Color.Green / 255d);
                c_value = c_value + ", ";
                c_value = c_value + string.Format(CultureInfo.InvariantCulture, "{0}", aw_mater.Color.Blue / 255d);
                c_value = c_value + "";
            }
            else
                c_value = "";         // No color value defined in material
            AWLink.aw_api.AWSetVariable(aw_mater_json, "v", c_value);
            return aw_mater_json;
        }

        /// <summary>
        /// Adds the layer materials of walls, floors, ceilings and roofs to the caller's
        /// dictionary, which must not be null. Other elements, and hosts without a compound
        /// structure, leave it unchanged. A ceiling's type must be looked up through the document.
        /// </summary>
        public static void get_element_materials(Document document, 
                                                Element element, 
                                                ref Dictionary<ElementId, Material>  materials_list
                                               )
        {
            Wall aw_wall = element as Wall;
            Ceiling aw_ceiling = element as Ceiling;
            Floor aw_floor = element as Floor;
            RoofBase aw_roofbase = element as RoofBase;
            CompoundStructure aw_cs;
            aw_cs = null;
            if (aw_wall != null) aw_cs = aw_wall.WallType.GetCompoundStructure();
            if (aw_floor != null) aw_cs = aw_floor.FloorType.GetCompoundStructure();
            if (aw_ceiling != null)
            {
                CeilingType  aw_ceil = document.GetElement(aw_ceiling.GetTypeId()) as CeilingType;
                if (aw_ceil != null) aw_cs = aw_ceil.GetCompoundStructure();
            }
            if (aw_roofbase != null) aw_cs = aw_roofbase.RoofType.GetCompoundStructure();
            if (aw_cs == null) return;
            // Layers are read in reverse order. A layer whose material id is 0 or below uses the
            // category material, and a material is added only once per id, so existing entries are
            // kept.
            IList<CompoundStructureLayer> cs_aw_layers = aw_cs.GetLayers().Reverse<CompoundStructureLayer>().ToArray();
            foreach (CompoundStructureLayer cs_aw_layer in cs_aw_layers)
            {
                ElementId materialId = cs_aw_layer.MaterialId;
                Material aw_mater = null;
                if (materialId.Value <= 0)
                {
                    if (element.Category != null)
                    {
                        aw_mater = element.Category.Material;
                        if (aw_mater != null)
                            materialId = aw_mater.Id;
                    }
                }
                else
                    aw_mater = document.GetElement(materialId) as Material;
                if (aw_mater != null && materialId.Value > 0 && !materials_list.ContainsKey(materialId))
                    materials_list.Add(materialId, aw_mater);
            }
        }
    }
}
