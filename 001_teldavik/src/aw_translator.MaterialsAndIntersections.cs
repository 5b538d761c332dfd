/*
 * Converts Revit materials into "Material" aw_node records carrying category, thermal and
 * thickness values, and provides the geometry helpers that split a wall outline into shared
 * connexion segments. BuildMaterialNode calls WriteMaterialCategory, which reads or infers a
 * category and may store it back on the material; CategoryToLabel then gives the default label.
 * ProcessConnexions takes the point list, which InsertUniquePoint keeps sorted and unique by the
 * comparer. It keeps the points lying between a wall's start and end, and for each consecutive
 * pair either reuses a matching connexion from the shared list or appends a new one numbered by
 * the running counter cpt. DoubleCmp supplies the tolerance comparison used throughout.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using AW_ID = System.Int32;
using RvtApp = Autodesk.Revit.ApplicationServices.Application;
using RvtDoc = Autodesk.Revit.DB.Document;
using RvtElmt = Autodesk.Revit.DB.Element;

namespace teldavik {
    public partial class aw_translator {

        /// <summary>
        /// Maps each category to its French display label; a value outside the listed cases falls
        /// through the switch and returns the empty initial string.
        /// </summary>
        private string CategoryToLabel(AW_MATERIAL_CATEGORY aw_mat_category) {
            string res = "";
            switch (aw_mat_category) {      // nom de catégorie de matériaux
                case AW_MATERIAL_CATEGORY.concrete:
                    res = "Béton"; ;
                    break;
                case AW_MATERIAL_CATEGORY.insulating_concrete:
                    res = "Béton isolant";
                    break;
                case AW_MATERIAL_CATEGORY.brick:
                    res = "Brique";
                    break;
                case AW_MATERIAL_CATEGORY.insulating_brick:
                    res = "Brique isolante";
                    break;
                case AW_MATERIAL_CATEGORY.interjoist:
                    res = "Entrevous";
                    break;
                case AW_MATERIAL_CATEGORY.insulating_interjoist:
                    res = "Entrevous isolant";
                    break;
                case AW_MATERIAL_CATEGORY.wood:
                    res = "Bois";
                    break;
                case AW_MATERIAL_CATEGORY.light_structure:
                    res = "Structure légère";
                    break;
                case AW_MATERIAL_CATEGORY.insulator:
                    res = "Isolant";
                    break;
                case AW_MATERIAL_CATEGORY.other:
                    res = "Autre";
                    break;
            }
            return res;
        }

        /// <summary>
        /// On entry category -1 means unknown. A writable category parameter on the material
        /// supplies the value first. Only when the category is still -1 is it inferred from the
        /// material name, by exact, case-sensitive comparison against pairs of names. Names that
        /// match nothing become 9.
        /// </summary>
        private void WriteMaterialCategory(Autodesk.Revit.DB.Material material,
                ref int category, ref aw_node syreroMaterial) {

            // try to get material category from material parameters
            var param = Aw_Application.getMaterialParameter(material, Aw_Application._guid_material_category_parameter);
            if (param != null) {
                if (!param.IsReadOnly) {
                    // A read-only parameter is skipped here, so category stays -1 and the
                    // name-based inference below runs.
                    category = param.AsInteger();
                }
            }
            if (category == -1) {
                string name = material.Name;

                if (name == "beton" || name == "béton") {
                    category = 0;
                }
                else if (name == "beton_leger" || name == "béton_leger") {
                    category = 1;
                }
                else if (name == StringLookup.Lookup("", 57713) || name == StringLookup.Lookup("", 58551)) {
                    category = 2;
                }
                else if (name == StringLookup.Lookup("", 58562) || name == StringLookup.Lookup("", 62956)) {
                    category = 3;
                }
                else if (name == StringLookup.Lookup("", 58304) || name == StringLookup.Lookup("", 59513)) {
                    category = 4;
                }
                else if (name == StringLookup.Lookup("", 57606) || name == StringLookup.Lookup("", 59918)) {
                    category = 5;
                }
                else if (name == StringLookup.Lookup("", 62237)
                    || name == StringLookup.Lookup("", 58828)
                    || name == StringLookup.Lookup("", 62142)
                    || name == StringLookup.Lookup("", 62281)) {
                    category = 6;
                }
                else if (name == StringLookup.Lookup("", 60802) || name == StringLookup.Lookup("", 57879)) {
                    category = 7;
                }
                else if (name == StringLookup.Lookup("", 63404) || name == StringLookup.Lookup("", 62589)) {
                    category = 8;
                }
                else {
                    category = 9;
                }
                // The inferred value is stored back on the material parameter when the document is
                // editable, so later calls read it from the parameter instead of the name.
                syreroMaterial.set_parameter("Category", category.ToString());

                if (param != null && !material.Document.IsReadOnly) {
                    param.Set(category);
                }
            } else {
                // A category taken from the parameter is written unchanged, with no range check.
                syreroMaterial.set_parameter("Category", category.ToString());
            }
        }

        /// <summary>
        /// Returns a bare "Material" node when revitMaterial is null. Otherwise the category is
        /// resolved first, because it sets the default insulation flag and label. Material
        /// parameters then override the flag, label, homogeneity and thickness. The thermal asset,
        /// when present, replaces the default conductivity 2.3, density 1000 and heat capacity
        /// 2530.
        /// </summary>
        private aw_node BuildMaterialNode(Autodesk.Revit.DB.Material revitMaterial, double thickness) {
            int category = -1;
            int homogeneous = 1;
            int rt12_insulation = 0;
            double thermal_conductivity = 2.3, tvolumic_mass = 1000, thermal_capacity = 2530;
            aw_node syreroMaterial = new aw_node("Material");
            if (revitMaterial != null) {
                syreroMaterial.set_parameter(StringLookup.Lookup("", 58842), revitMaterial.Name);
                syreroMaterial.set_parameter(StringLookup.Lookup("", 61558), revitMaterial.UniqueId);
                syreroMaterial.set_parameter(StringLookup.Lookup("", 58948), revitMaterial.Id.ToString());
                WriteMaterialCategory(revitMaterial, ref category, ref syreroMaterial);
                // The category only seeds the insulation flag; the parameter read below can still
                // override it either way.
                if (category == (int)AW_MATERIAL_CATEGORY.insulator) {
                    rt12_insulation = 1;
                }
   
                string material_category_name = CategoryToLabel((AW_MATERIAL_CATEGORY)category);

                // material parameters override the category name, homogeneity and thickness
                var param = Aw_Application.getMaterialParameter(revitMaterial,
                    Aw_Application._guid_is_rt12_insulation_material_parameter);
                if (param != null) {
                    if (!param.IsReadOnly) {
                        rt12_insulation = param.AsInteger();
                    }
                }
                param = Aw_Application.getMaterialParameter(revitMaterial,
                    Aw_Application._guid_texture_material_parameter);
                if (param != null) {
                    if (!param.IsReadOnly) {
                        // A null string from the parameter keeps the label derived from the
                        // category.
                        material_category_name = param.AsString() ?? material_category_name;
                    }
                }
                param = Aw_Application.getMaterialParameter(revitMaterial,
                    Aw_Application._guid_homogeneous_material_parameter);
                if (param != null) {
                    if (!param.IsReadOnly) {
                        homogeneous = param.AsInteger();
                    }
                }

                param = Aw_Application.getMaterialParameter(revitMaterial,
                    Aw_Application._guid_thickness_material_parameter);
                if (param != null) {
                    if (!param.IsReadOnly) {
                        // This override is made before unit conversion, so the factor below
                        // applies equally to the argument and to the parameter value.
                        thickness = param.AsDouble();
                    }   
                }

                // get thickness
                thickness = thickness * Aw_Application.thickness_length_unit_factor();

                // get values from thermal asset
                Autodesk.Revit.DB.ElementId thermalassetid = revitMaterial.ThermalAssetId;
                if (thermalassetid != Autodesk.Revit.DB.ElementId.InvalidElementId) {
                    var propertySetElement = revitMaterial.Document.GetElement(thermalassetid)
                        as Autodesk.Revit.DB.PropertySetElement;
                    if (propertySetElement != null) {
                        Autodesk.Revit.DB.ThermalAsset thermalAsset = propertySetElement.GetThermalAsset();
                        thermal_conductivity = Aw_Application.conductivity_unit_factor() * thermalAsset.ThermalConductivity;
                        thermal_capacity = Aw_Application.specific_heat_unit_factor() * thermalAsset.SpecificHeat;
                        tvolumic_mass = Aw_Application.masse_volumic_unit_factor() * thermalAsset.Density;
                    }   
                } else {
                    // Reached when the material has no thermal asset; the default thermal values
                    // above are then written.
                    isConfigured = true;
                }

                syreroMaterial.set_parameter("Homogeneous", homogeneous.ToString());

                if (homogeneous == 1) {     // homogene
                    syreroMaterial.set_parameter("ThermalConductivity", thermal_conductivity.ToString());
                }
                else {
                    // Non-homogeneous layers are described by resistance instead of conductivity,
                    // e.g. thickness 0.2 and conductivity 0.04 give 0.2 / 0.04 = 5.
                    syreroMaterial.set_parameter("ThermalResistance", (thickness / thermal_conductivity).ToString());
                }

                syreroMaterial.set_parameter("Thickness", thickness.ToString());
                syreroMaterial.set_parameter("ThermalCapacity", thermal_capacity.ToString());
                syreroMaterial.set_parameter("TVolumicMass", tvolumic_mass.ToString());
                syreroMaterial.set_parameter(StringLookup.Lookup("", 60921), material_category_name);
                syreroMaterial.set_parameter(StringLookup.Lookup("", 59459), rt12_insulation.ToString());
            }

            return syreroMaterial;
        }

        /// <summary>
        /// A point counts as at an endpoint only when the comparer calls it equal and it also lies
        /// within distanceTolerance. Otherwise it is inside when the two distances add up to the
        /// segment length within Tolerance. For example, with segment (0,0,0)-(10,0,0), point
        /// (4,0,0) gives 4 + 6 = 10 and is inside. Point (4,3,0) gives 5 + 6.708 = 11.708 and is
        /// outside.
        /// </summary>
        private PNT_INTER_RESULT ClassifyIntersectionPoint(Autodesk.Revit.DB.XYZ pntToCheck_, 
                Autodesk.Revit.DB.XYZ segPntStart_, Autodesk.Revit.DB.XYZ segPntEnd_,
                XYZCompare cmp) {
            double dist1 = segPntStart_.DistanceTo(pntToCheck_);
            double dist2 = segPntEnd_.DistanceTo(pntToCheck_);

            if (cmp.Compare(segPntStart_, pntToCheck_) == 0) {
                if (dist1 < distanceTolerance) {
                    return PNT_INTER_RESULT.point_at_start;
                }
            }

            if (cmp.Compare(segPntEnd_, pntToCheck_) == 0) {
                if (dist2 < distanceTolerance) {
                    return PNT_INTER_RESULT.point_at_end;
                }
            }

            if (Math.Abs(segPntStart_.DistanceTo(segPntEnd_) - dist1 - dist2) < Tolerance) {     // "intérieur"
                return PNT_INTER_RESULT.point_inside;
            }
            return PNT_INTER_RESULT.point_outside;
        }

        /// <summary>
        /// Returns true when both endpoints match within distanceTolerance. all_equal is set only
        /// when they match in reverse order, i.e. the stored segment runs the opposite way.
        /// </summary>
        private bool SegmentsIntersect(Autodesk.Revit.DB.XYZ out_pnt1, Autodesk.Revit.DB.XYZ out_pnt2,
                Autodesk.Revit.DB.XYZ search_pt1, Autodesk.Revit.DB.XYZ search_pt2, out bool all_equal) {
            all_equal = false;

            if (out_pnt1.DistanceTo(search_pt1) < distanceTolerance
                && out_pnt2.DistanceTo(search_pt2) < distanceTolerance) {
                return true;
            }

            if (out_pnt1.DistanceTo(search_pt2) < distanceTolerance
                && out_pnt2.DistanceTo(search_pt1) < distanceTolerance) {
                all_equal = true;
                return true;
            }

            return false;
        }

        private int FindIntersectingConnexion(ref List<aw_connexion> connexions_, Autodesk.Revit.DB.XYZ pt1_, 
                Autodesk.Revit.DB.XYZ pt2_, out bool all_equal_) {
            int iConnexion = -1;
            all_equal_ = false;
            foreach (var connexion in connexions_) {
                iConnexion++;
                // all_equal_ is overwritten on every call, so after a miss it is false and after a
                // hit it holds that match's orientation.
                if (SegmentsIntersect(pt1_, pt2_, connexion._pntStart, connexion._pntEnd, out all_equal_)) {
                    return iConnexion;
                }
            }
            return -1;
        }

        // --- Build the connections list of the wall ---
        void ProcessConnexions(ref List<aw_connexion> connexions_1, 
                ref List<Autodesk.Revit.DB.XYZ> points_1_, Autodesk.Revit.DB.XYZ startPnt, 
                Autodesk.Revit.DB.XYZ endPnt, AW_ID wallID_, ref string editor_core_text1_, 
                ref string editor_core_text2_, ref int cptPnt, ref int cpt, 
                XYZCompare cmp) {
            bool relWillFlip;
            int ipt, iConnexion;
            aw_connexion connexion;
            List<AW_ID> walls;
            List<Autodesk.Revit.DB.XYZ> vpointsA;

            // The result runs from startPnt toward endPnt, so each consecutive pair below is one
            // segment of the wall in its own direction.
            vpointsA = FilterPointsInBox(ref points_1_, startPnt, endPnt, cmp);
            if (vpointsA.Count()==0) {
                return;
            }

            // With a single point in range the loop does not run and no connexion is added.
            for (ipt = 0; ipt < vpointsA.Count() - 1; ipt++) {
                iConnexion = FindIntersectingConnexion(ref connexions_1, // look for already existing connexion  
                    vpointsA.ElementAt(ipt), vpointsA.ElementAt(ipt+1), out relWillFlip);

                if (iConnexion >= 0) {    // ----- existing connexion
                    connexion = connexions_1.ElementAt(iConnexion);
                    connexion._walls.Add(wallID_);
                    editor_core_text1_ = String.Concat(editor_core_text1_, connexion._ID.ToString(), " "); // connexion to existing point
                    // A reversed match gives "Opposite"; the token is appended with no separator
                    // after it.
                    editor_core_text2_ += (relWillFlip ? "Opposite" : "Same"); // relWillFlip
                    cptPnt++;
                } else {    // ------------------------ new connexion
                    // cpt is pre-incremented, so connexion IDs continue from the caller's counter,
                    // e.g. starting from 0 the first new connexion gets ID 1.
                    cpt++;
                    walls = new List<AW_ID>();
                    walls.Add(wallID_);
                    editor_core_text1_ = String.Concat(editor_core_text1_, cpt.ToString(), " ");
                    editor_core_text2_ += "Same";   // a new, shared connexion is on the same orientation
                    cptPnt++;
                    connexions_1.Add(new aw_connexion(cpt, walls, vpointsA.ElementAt(ipt), vpointsA.ElementAt(ipt + 1)));
                }
            }
        }

        /// <summary>
        /// Returns 0 when x and y differ by less than tol, -1 when x is smaller by at least tol,
        /// and 1 otherwise. With tol 0.01: (1.0, 1.005) gives 0, (1.0, 1.02) gives -1, and (1.02,
        /// 1.0) gives 1 because 1.02 &lt; 1.01 is false.
        /// </summary>
        public int DoubleCmp(double x, double y, double tol) {
            if (x < y) {
                if (y < x+ tol) return 0;
                return -1;
            }
            return (x < y + tol) ? 0 : 1;
        }
        public int DoubleCmp(double x, double y) {
            return DoubleCmp(x, y, Tolerance);
        }

        // --- ---
        void InsertUniquePoint(ref List<Autodesk.Revit.DB.XYZ> points_, Autodesk.Revit.DB.XYZ pnt_, XYZCompare cmp) {
            // points_ must already be sorted by cmp. A negative result is the complement of the
            // insertion index, which keeps the list sorted. Points that cmp judges equal to an
            // existing one are not added.
            int index = points_.BinarySearch(pnt_, cmp);
            if (index < 0) {
                points_.Insert(~index, pnt_);
            }
        }

    }
}
