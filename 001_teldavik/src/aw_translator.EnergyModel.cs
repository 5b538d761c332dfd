/*
 * Rebuilds Revit's energy analytical model and exports it as aw_node trees. A first transaction
 * turns on volume computation when needed. A second, with a FailurePreprocessor, switches the
 * energy data settings, deletes and recreates the main EnergyAnalysisDetailModel, then restores
 * the saved settings. A third walks the analytical spaces twice: once to number them, then to
 * write level and space nodes under air_root and surface, construction and material nodes under
 * thermal_root, while ProcessConnexions gathers shared edges that become connection nodes under
 * rooms_tag. Shading surfaces follow. An exception shows a dialog and rolls back the open
 * transaction.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;

namespace teldavik
{
    public partial class aw_translator
    {
        /// <summary>
        /// Read from each energy surface to get its area in internal units, which is converted to
        /// square meters before export; a surface lacking it gets area 0 on the paths that read it.
        /// </summary>
        private const BuiltInParameter surfaceAreaParameter = (BuiltInParameter)(-1114247);

        private void ExportEnergyModel(aw_node air_root, aw_node thermal_root, aw_node rooms_tag, Stopwatch sw)
        {
            // Preliminary check for analytical model:
            AreaVolumeSettings areaVolumeSettings = AreaVolumeSettings.GetAreaVolumeSettings(RevitDocument);

            // When volume computation is off, it is switched on in a separate transaction first. A
            // failure hides the progress bar, shows the error, rolls back and abandons the whole
            // export.
            if (!areaVolumeSettings.ComputeVolumes)
            {
                Transaction transactionAreas = new Transaction(RevitDocument, "Compute analytical model");
                transactionAreas.Start();
                try
                {
                    areaVolumeSettings.ComputeVolumes = true;
                    transactionAreas.Commit();
                }
                catch (Exception e1)
                {
                    // Hide progress bar if required
                    if (Aw_Application._global_progress_bar != null)
                        if (!Aw_Application._global_progress_bar.IsDisposed)
                        {
                            Aw_Application._global_progress_bar.Hide();
                            Aw_Application._global_progress_bar.Style = System.Windows.Forms.ProgressBarStyle.Blocks;
                        }

                    // The dialog shows the full exception text, and the rollback that follows
                    // leaves ComputeVolumes off.
                    TaskDialog.Show("Error", e1.ToString());
                    transactionAreas.RollBack();
                    return;
                }
            }

            // 1 - Compute the energy analytical model
            Transaction setEnergyModelTransaction = new Transaction(RevitDocument, "Setting Energy Model IsPerimeter to true");
            // The FailurePreprocessor handles failures raised inside this transaction, which
            // covers the settings changes and the deletion and recreation of the model.
            FailureHandlingOptions failOptions = setEnergyModelTransaction.GetFailureHandlingOptions();
            failOptions.SetFailuresPreprocessor(new FailurePreprocessor());
            setEnergyModelTransaction.SetFailureHandlingOptions(failOptions);
            setEnergyModelTransaction.Start();

            EnergyAnalysisDetailModel energyAnalysisDetailModel = null;
            // These hold the values read from EnergyDataSettings so they can be put back after the
            // model is created; they stay unused when the document has no settings.
            gbXMLExportComplexity gbxml_complexity = gbXMLExportComplexity.Simple;
            gbXMLExportBuildingEnvelope gbxml_envelop = gbXMLExportBuildingEnvelope.UseFunctionParameter;
            ElementId elem_id_phase = ElementId.InvalidElementId;
            EnergyDataSettings eds = EnergyDataSettings.GetFromDocument(RevitDocument);

            try
            {
                // Complexity, envelope and phase are saved for restoring below, while AnalysisType
                // is overwritten without a saved copy, so RoomsOrSpaces remains after the export.
                if (eds != null)
                {
                    // Set EnergyDataSettings:
                    gbxml_complexity = eds.ExportComplexity;
                    eds.ExportComplexity = gbXMLExportComplexity.Complex;
                    gbxml_envelop = eds.gbXMLBuildingEnvelope;
                    eds.gbXMLBuildingEnvelope = gbXMLExportBuildingEnvelope.IdentifyInteriorElements;
                    elem_id_phase = eds.ProjectPhase;
                    eds.AnalysisType = AnalysisMode.RoomsOrSpaces;
                    eds.ProjectPhase = config_get_phase_ID(RevitDocument);
                }

                // Get energy analytical model
                EnergyAnalysisDetailModelOptions energyAnalysisDetailModelOptions = new EnergyAnalysisDetailModelOptions();
                energyAnalysisDetailModelOptions.Tier = EnergyAnalysisDetailModelTier.Final;
                energyAnalysisDetailModelOptions.EnergyModelType = EnergyModelType.SpatialElement;
                energyAnalysisDetailModelOptions.ExportMullions = true;
                energyAnalysisDetailModel = EnergyAnalysisDetailModel.GetMainEnergyAnalysisDetailModel(RevitDocument);

                // Remove the previous analytical model
                if (energyAnalysisDetailModel != null)
                {
                    // The delete happens in the same transaction, so a rollback on failure brings
                    // the previous model back.
                    RevitDocument.Delete(energyAnalysisDetailModel.Id);
                }

                // The bar switches to marquee and _intercept_progress is raised only around
                // Create, then the bar returns to blocks.
                Aw_Application._global_progress_bar.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
                Aw_Application._intercept_progress = true;
                energyAnalysisDetailModel = EnergyAnalysisDetailModel.Create(RevitDocument, energyAnalysisDetailModelOptions);
                Aw_Application._intercept_progress = false;

                Aw_Application._global_progress_bar.Refresh();
                Aw_Application._global_progress_bar.Style = System.Windows.Forms.ProgressBarStyle.Blocks;

                // Restoring before Commit means the model is built with the temporary values while
                // the document keeps its original complexity, envelope and phase.
                if (eds != null)
                {
                    // Restore EnergyDataSettings
                    eds.ExportComplexity = gbxml_complexity;
                    eds.gbXMLBuildingEnvelope = gbxml_envelop;
                    eds.ProjectPhase = elem_id_phase;
                }

                // The bar is shown and repainted before Commit and hidden right after, whatever
                // the outcome.
                Aw_Application._global_progress_bar.Show();
                Aw_Application._global_progress_bar.Update();
                TransactionStatus transactionStatus = setEnergyModelTransaction.Commit();

                Aw_Application._global_progress_bar.Invalidate();
                Aw_Application._global_progress_bar.Hide();
                // A commit that does not end Committed, or a missing model, ends the export
                // silently with the bar already hidden.
                if (transactionStatus != TransactionStatus.Committed || energyAnalysisDetailModel == null)
                {
                    return;
                }
            }
            catch (Exception e1)
            {
                // Hide progress bar if required
                if (Aw_Application._global_progress_bar != null)
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                    {
                        Aw_Application._global_progress_bar.Hide();
                        Aw_Application._global_progress_bar.Style = System.Windows.Forms.ProgressBarStyle.Blocks;
                    }

                TaskDialog.Show("Error", e1.ToString());
                // The rollback undoes the settings changes and the delete, restoring the earlier
                // model.
                setEnergyModelTransaction.RollBack();
                return;
            }

            // 2 - Compute analytical spaces:
            Transaction analyticalModel = new Transaction(RevitDocument, "Get analytical model");
            // This transaction stays open for the whole export below; it is committed at the end
            // or rolled back by the final catch.
            analyticalModel.Start();

            IList<EnergyAnalysisSpace> spaceAnalysisList = energyAnalysisDetailModel.GetAnalyticalSpaces();
            // An empty space list only shows a message. The export continues, writing no space,
            // surface or connection nodes, but shading surfaces are still written.
            if (spaceAnalysisList.Count == 0)
            {
                TaskDialog.Show("Error", "At least one tagged room required");
            }

            try
            {
                // 3 - Integer indexes for Revit spaces:
                Dictionary<int, long> dict_idx_to_long = new Dictionary<int, long>();
                // dict_idx_to_long maps a space index to its Revit element id value;
                // dict_idx_to_spc and dict_idx_to_node map a surface index to its energy surface
                // id and its node; dict_spc_to_idx maps an analytical space id to the index that
                // space will get.
                Dictionary<int, long> dict_idx_to_spc = new Dictionary<int, long>();
                Dictionary<int, aw_node> dict_idx_to_node = new Dictionary<int, aw_node>();
                Dictionary<long, int> dict_spc_to_idx = new Dictionary<long, int>();
                // dict_air_walls records surfaces already exported, so a surface shared by two
                // spaces is written once, and dict_perimeter_walls does the same per straight
                // curtain wall. The two construction dictionaries reuse material nodes by material
                // id and construction nodes by type id.
                Dictionary<long, Element> dict_air_walls = new Dictionary<long, Element>();
                Dictionary<long, Element> dict_perimeter_walls = new Dictionary<long, Element>();
                Dictionary<ElementId, aw_node> dict_idx_to_construction = new Dictionary<ElementId, aw_node>();
                Dictionary<ElementId, aw_node> dict_interior_constructions = new Dictionary<ElementId, aw_node>();
                // ProcessConnexions shares connexions across all surfaces, together with the
                // points list built below.
                List<aw_connexion> connexions = new List<aw_connexion>();

                // Set once any newly seen material lacks a value for the material category
                // parameter, and never reset; it triggers materialConfig at the end.
                bool bln_find_material_parameter = false;
                // Spaces are numbered from 2 (pre-increment from 1) and surfaces from 0
                // (pre-increment from -1); adjacency later accepts only space indices above 1.
                int nxt_idx_element = 1;
                int idx_element = -1;
                // idx_warning is threaded through every ProcessConnexions call by reference.
                int idx_warning = -1;
                // This first pass applies the same filters as the export pass (non-zero area and
                // volume, a Room or Space, a level) in the same order, so dict_spc_to_idx already
                // holds the index each space will receive. A surface can therefore name a
                // neighbour exported later. Spaces A, B (zero area) and C give A=2 and C=3.
                foreach (EnergyAnalysisSpace sa in spaceAnalysisList)
                {
                    // Spaces with zero area or zero volume stay unnumbered and are also skipped by
                    // the export pass.
                    if ((sa.Area != 0) && (sa.AnalyticalVolume != 0))
                    {
                        SpatialElement sElement = RevitDocument.GetElement(sa.CADObjectUniqueId) as SpatialElement;
                        Room room = sElement as Room;
                        Space space = sElement as Space;
                        if (room != null)
                        {
                            if (room.Level != null)
                            {
                                nxt_idx_element++;
                                // Keyed by the analytical space id, which is what surfaces report
                                // as their adjacent space.
                                dict_spc_to_idx[sa.Id.Value] = nxt_idx_element;
                                continue;
                            }
                        }
                        if (space != null)
                        {
                            if (space.Level != null)
                            {
                                nxt_idx_element++;
                                dict_spc_to_idx[sa.Id.Value] = nxt_idx_element;
                            }
                        }
                    }
                }

                // Reset so that the second pass hands out the same numbers as the first.
                nxt_idx_element = 1;
                List<Element> surfaces = new List<Element>();
                ElementClassFilter filter = new ElementClassFilter(typeof(EnergyAnalysisSurface));
                // Every EnergyAnalysisSurface in the document is collected once, then scanned for
                // the point list, for each space and for shading.
                surfaces.AddRange(new FilteredElementCollector(RevitDocument).WherePasses(filter).ToElements());
                List<XYZ> points = new List<XYZ>();
                XYZCompare comparator = new XYZCompare();

                foreach (Element surface in surfaces)
                {
                    // Each polyloop vertex, mapped to export coordinates, goes through
                    // InsertUniquePoint with XYZCompare to build the point list that
                    // ProcessConnexions receives.
                    foreach (XYZ t in (surface as EnergyAnalysisSurface).GetPolyloop().GetPoints())
                    {
                        InsertUniquePoint(ref points, ExportTransform.OfPoint(t), comparator);
                    }
                }

                // The step total is the surface count; the space loop advances it once per newly
                // exported surface and the shading loop once per surface.
                if (Aw_Application._global_progress_bar != null)
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                        Aw_Application._global_progress_bar.start_step("Analyzing model", surfaces.Count());

                foreach (EnergyAnalysisSpace sa in spaceAnalysisList)
                {
                    if ((sa.Area != 0) && (sa.AnalyticalVolume != 0))
                    {
                        SpatialElement sElement = RevitDocument.GetElement(sa.CADObjectUniqueId) as SpatialElement;
                        Room room = sElement as Room;
                        Space space = sElement as Space;
                        if (room == null && space == null)
                            continue;
                        // sElement is non-null here because a Room or Space matched; a spatial
                        // element without a level is skipped, as in the first pass.
                        if (sElement.Level == null)
                            continue;

                        string str_tags = "";
                        double spaceArea = UnitUtils.ConvertFromInternalUnits(sElement.Area, UnitTypeId.SquareMeters);
                        double spaceVolume = 0;
                        if (room != null)
                        {
                            spaceVolume = UnitUtils.ConvertFromInternalUnits(room.Volume, UnitTypeId.CubicMeters);
                        }
                        else
                        {
                            spaceVolume = UnitUtils.ConvertFromInternalUnits(space.Volume, UnitTypeId.CubicMeters);
                        }

                        // Level node
                        aw_node nodeAdmin = get_node_by_id(air_root, sElement.Level.Name);
                        // One level node exists per level name under air_root; it is found with
                        // get_node_by_id or created on first use.
                        if (nodeAdmin == null)
                        {
                            // The same lookup key labels the name parameter on level, space,
                            // surface and construction nodes.
                            nodeAdmin = new aw_node(StringLookup.Lookup("", 63167));
                            nodeAdmin.add_parameter(StringLookup.Lookup("", 59447), sElement.Level.Name);
                            air_root.add_child(nodeAdmin);
                        }

                        // Space node
                        aw_node nodeRoomObj = new aw_node(StringLookup.Lookup("", 58981));
                        // The pre-increment repeats the index this space got in the first pass,
                        // and the value stays as this space's index for all its surfaces below.
                        nxt_idx_element++;
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 58923), nxt_idx_element.ToString());
                        dict_idx_to_long[nxt_idx_element] = sElement.Id.Value;
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 59447), sElement.Name);
                        // Area and volume are converted to square and cubic meters; volume comes
                        // from the Room or Space property.
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 62456), spaceArea.ToString());
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 62394), spaceVolume.ToString());
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 59867), sElement.LevelId.ToString());
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 63124), sElement.UniqueId);
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 59297), sElement.Id.ToString());
                        nodeAdmin.add_child(nodeRoomObj);

                        SpatialElementBoundaryOptions spatialElementBoundaryOptions = new SpatialElementBoundaryOptions();
                        // Boundaries are taken at wall centres without free faces, and a new
                        // calculator is made for each space.
                        spatialElementBoundaryOptions.SpatialElementBoundaryLocation = SpatialElementBoundaryLocation.Center;
                        spatialElementBoundaryOptions.StoreFreeBoundaryFaces = false;

                        SpatialElementGeometryCalculator calculator = new SpatialElementGeometryCalculator(RevitDocument, spatialElementBoundaryOptions);
                        // Any failure while computing the box, including a null geometry, is
                        // swallowed, and only the four box parameters are left out.
                        try
                        {
                            // Get bounding box:
                            BoundingBoxXYZ boundingBox = calculator.CalculateSpatialElementGeometry(sElement).GetGeometry().GetBoundingBox();

                            if (boundingBox != null)
                            {
                                Transform boundingTransform = boundingBox.Transform;
                                List<XYZ> boxPoints = new List<XYZ>();
                                // Four corners (min, +X, max and the opposite corner) are mapped
                                // by the box transform and then ExportTransform. The loop keeps
                                // per-axis minimums in the max* variables and maximums in the min*
                                // ones, so p_min is the smallest corner and p_size the extent. A
                                // box (0,0,0)-(4,3,2) with identity transforms gives p_min (0,0,0)
                                // and p_size (4,3,2).
                                boxPoints.Add(ExportTransform.OfPoint(boundingTransform.OfPoint(boundingBox.Min)));
                                boxPoints.Add(ExportTransform.OfPoint(boundingTransform.OfPoint(new XYZ(boundingBox.Max.X, boundingBox.Min.Y, boundingBox.Min.Z))));
                                boxPoints.Add(ExportTransform.OfPoint(boundingTransform.OfPoint(boundingBox.Max)));
                                boxPoints.Add(ExportTransform.OfPoint(boundingTransform.OfPoint(new XYZ(boundingBox.Min.X, boundingBox.Max.Y, boundingBox.Max.Z))));

                                double maxX = double.MaxValue;
                                double maxY = double.MaxValue;
                                double maxZ = double.MaxValue;
                                double minX = double.MinValue;
                                double minY = double.MinValue;
                                double minZ = double.MinValue;

                                foreach (XYZ c in boxPoints)
                                {
                                    if (maxX > c.X) maxX = c.X;
                                    if (maxY > c.Y) maxY = c.Y;
                                    if (maxZ > c.Z) maxZ = c.Z;
                                    if (minX < c.X) minX = c.X;
                                    if (minY < c.Y) minY = c.Y;
                                    if (minZ < c.Z) minZ = c.Z;
                                }
                                XYZ p_min = new XYZ(maxX, maxY, maxZ);
                                XYZ p_size = new XYZ(minX, minY, minZ) - p_min;
                                // local_origin and local_extent use only the box transform, taking
                                // the per-axis minimum and the absolute difference, so a transform
                                // that flips X still yields a positive extent.
                                XYZ local_min = boundingTransform.OfPoint(boundingBox.Min);
                                XYZ local_max = boundingTransform.OfPoint(boundingBox.Max);
                                XYZ local_diagonal = local_max - local_min;
                                XYZ local_origin = new XYZ(Math.Min(local_min.X, local_max.X), Math.Min(local_min.Y, local_max.Y), Math.Min(local_min.Z, local_max.Z));
                                XYZ local_extent = new XYZ(Math.Abs(local_diagonal.X), Math.Abs(local_diagonal.Y), Math.Abs(local_diagonal.Z));

                                nodeRoomObj.add_parameter(StringLookup.Lookup("", 61553), FormatPoint(p_min, true));
                                nodeRoomObj.add_parameter(StringLookup.Lookup("", 58022), FormatPoint(p_size, true));
                                nodeRoomObj.add_parameter(StringLookup.Lookup("", 57926), FormatPoint(local_origin, true));
                                nodeRoomObj.add_parameter(StringLookup.Lookup("", 61473), FormatPoint(local_extent, true));
                            }
                        }
                        catch (Exception)
                        {
                            // Could not calculate box, not important!
                        }

                        // The list is new, so the fill below runs for every space. A surface joins
                        // when this space is its analytical or adjacent space, and the continue
                        // keeps a surface matching both from being added twice.
                        List<EnergyAnalysisSurface> relevant_perimeters = new List<EnergyAnalysisSurface>();
                        if (relevant_perimeters.Count() == 0)
                        {
                            foreach (Element surface in surfaces)
                            {
                                EnergyAnalysisSurface eas = surface as EnergyAnalysisSurface;
                                if (eas != null)
                                {
                                    EnergyAnalysisSpace surfaceSpace = eas.GetAnalyticalSpace();
                                    EnergyAnalysisSpace surfaceAdjacentSpace = eas.GetAdjacentAnalyticalSpace();
                                    if (surfaceSpace != null)
                                    {
                                        if (surfaceSpace.Id == sa.Id)
                                        {
                                            relevant_perimeters.Add(eas);
                                            continue;
                                        }
                                    }
                                    if (surfaceAdjacentSpace != null)
                                    {
                                        if (surfaceAdjacentSpace.Id == sa.Id)
                                        {
                                            relevant_perimeters.Add(eas);
                                        }
                                    }
                                }
                            }
                        }

                        foreach (EnergyAnalysisSurface ear in relevant_perimeters)
                        {
                            // When the host element is missing and the surface comes from a link,
                            // group 1 of a looked-up regex over OriginatingElementDescription is
                            // parsed as an int id and fetched from the linked document. A failed
                            // match or parse leaves r null, and the surface is then exported as a
                            // hostless surface.
                            Element r = RevitDocument.GetElement(ear.CADObjectUniqueId);
                            if (r == null && ear.CADLinkUniqueId.Length > 0)
                            {
                                // Element from a linked model:
                                RevitLinkInstance linkInstance = RevitDocument.GetElement(ear.CADLinkUniqueId) as RevitLinkInstance;
                                if (linkInstance != null)
                                {
                                    Match match = Regex.Match(ear.OriginatingElementDescription, StringLookup.Lookup("", 60185));
                                    if (match.Groups.Count > 1)
                                    {
                                        int linkedId = 0;
                                        if (int.TryParse(match.Groups[1].ToString(), out linkedId))
                                        {
                                            r = linkInstance.GetLinkDocument().GetElement(new ElementId((long)linkedId));
                                        }
                                    }
                                }
                            }

                            // A surface seen with an earlier space is not written again; its index
                            // is recovered by scanning dict_idx_to_spc for the surface id and
                            // appended to this space's tag list.
                            bool already_exported = dict_air_walls.ContainsKey(ear.Id.Value);
                            if (already_exported)
                            {
                                KeyValuePair<int, long> exportedPair = dict_idx_to_spc.FirstOrDefault(kv => kv.Value == ear.Id.Value);
                                int exported_idx = exportedPair.Key;
                                if (str_tags == "")
                                    str_tags = exported_idx.ToString();
                                else
                                    str_tags += "," + exported_idx.ToString();
                            }
                            else
                            {
                                if (Aw_Application._global_progress_bar != null)
                                    if (!Aw_Application._global_progress_bar.IsDisposed)
                                        Aw_Application._global_progress_bar.increment_step();
                            }

                            Wall wall_rel = r as Wall;
                            if (r != null)
                            {
                                if (!already_exported)
                                {
                                    // Element bounds are in model coordinates. An element whose
                                    // location curve is an Arc counts as curved and takes the
                                    // triangle path below.
                                    XYZ elem_min = r.get_BoundingBox(null).Min;
                                    XYZ elem_max = r.get_BoundingBox(null).Max;
                                    LocationCurve locationCurve = r.Location as LocationCurve;
                                    bool isCurvedWall = false;
                                    if (locationCurve != null)
                                    {
                                        if (locationCurve.Curve as Arc != null)
                                        {
                                            isCurvedWall = true;
                                        }
                                    }

                                    // A straight curtain wall is exported once: further surfaces
                                    // of the same wall skip to the next surface without being
                                    // recorded or tagged. Curved curtain walls are not
                                    // deduplicated.
                                    if (wall_rel != null && wall_rel.WallType.Kind == WallKind.Curtain)
                                    {
                                        if (!isCurvedWall)
                                        {
                                            if (dict_perimeter_walls.ContainsKey(wall_rel.Id.Value))
                                                continue;
                                            dict_perimeter_walls.Add(wall_rel.Id.Value, r);
                                        }
                                    }
                                    // Marked before the export work so that the surface's other
                                    // space reuses its index.
                                    dict_air_walls.Add(ear.Id.Value, ear);

                                    Ceiling ceiling = r as Ceiling;
                                    Floor floor = r as Floor;
                                    RoofBase roof = r as RoofBase;

                                    // Surface node:
                                    aw_node nodeTag = new aw_node(StringLookup.Lookup("", 61500));
                                    nodeTag.add_parameter(StringLookup.Lookup("", 59447), r.Name);
                                    // Surface indices are global across spaces; each new index is
                                    // appended to this space's comma list and mapped to the
                                    // surface id and node.
                                    idx_element++;
                                    nodeTag.add_parameter(StringLookup.Lookup("", 61069), idx_element.ToString());
                                    if (str_tags == "")
                                        str_tags = idx_element.ToString();
                                    else
                                        str_tags += "," + idx_element.ToString();

                                    dict_idx_to_spc[idx_element] = ear.Id.Value;
                                    dict_idx_to_node.Add(idx_element, nodeTag);
                                    // Both the host element's id and unique id and the energy
                                    // surface's id and unique id are recorded, so a surface node
                                    // traces to either.
                                    nodeTag.add_parameter(StringLookup.Lookup("", 58705), r.Id.ToString());
                                    nodeTag.add_parameter(StringLookup.Lookup("", 61994), r.UniqueId);
                                    nodeTag.add_parameter(StringLookup.Lookup("", 59297), ear.Id.ToString());
                                    nodeTag.add_parameter(StringLookup.Lookup("", 63124), ear.UniqueId);

                                    double wall_tickness = 0;
                                    List<aw_node> layerNodes = new List<aw_node>();
                                    aw_node constructionParent = new aw_node(StringLookup.Lookup("", 60910));
                                    constructionParent.add_parameter(StringLookup.Lookup("", 59447), r.Name);
                                    string str_layers = "";
                                    bool is_wall = false;
                                    ElementId idConstruction = ElementId.InvalidElementId;
                                    CompoundStructure compoundStructure = null;
                                    string construction_uid = "";
                                    // The construction comes from the element's type: wall, floor,
                                    // ceiling (its type fetched from the element's own document,
                                    // which may be a link) or roof. Only walls set is_wall and
                                    // seed the thickness with WallType.Width, which remains the
                                    // value when the type has no compound structure.
                                    if (wall_rel != null)
                                    {
                                        compoundStructure = wall_rel.WallType.GetCompoundStructure();
                                        construction_uid = wall_rel.WallType.UniqueId;
                                        idConstruction = wall_rel.WallType.Id;
                                        is_wall = true;
                                        wall_tickness = wall_rel.WallType.Width;
                                    }
                                    if (floor != null)
                                    {
                                        compoundStructure = floor.FloorType.GetCompoundStructure();
                                        construction_uid = floor.FloorType.UniqueId;
                                        idConstruction = floor.FloorType.Id;
                                    }
                                    if (ceiling != null)
                                    {
                                        CeilingType ceilingType = r.Document.GetElement(ceiling.GetTypeId()) as CeilingType;
                                        if (ceilingType != null)
                                        {
                                            compoundStructure = ceilingType.GetCompoundStructure();
                                            construction_uid = ceilingType.UniqueId;
                                            idConstruction = ceilingType.Id;
                                        }
                                    }
                                    if (roof != null)
                                    {
                                        compoundStructure = roof.RoofType.GetCompoundStructure();
                                        construction_uid = roof.RoofType.UniqueId;
                                        idConstruction = roof.RoofType.Id;
                                    }

                                    if (compoundStructure != null)
                                    {
                                        // With a compound structure, the thickness becomes the sum
                                        // of all layer widths, including layers whose material is
                                        // skipped below.
                                        wall_tickness = 0;
                                        foreach (CompoundStructureLayer layer in compoundStructure.GetLayers().Reverse().ToArray()) //Revit seems to return the layers upside down...
                                        {
                                            ElementId eid = layer.MaterialId;
                                            Material nextMaterial = null;
                                            wall_tickness += layer.Width;

                                            // A layer id of 0 or below falls back to the category
                                            // material; a layer with neither adds width but no
                                            // material node.
                                            if (eid.Value > 0)
                                            {
                                                nextMaterial = r.Document.GetElement(eid) as Material;
                                            }
                                            else if (r.Category != null)
                                            {
                                                // No layer material, use the category material
                                                nextMaterial = r.Category.Material;
                                                if (nextMaterial != null)
                                                {
                                                    eid = nextMaterial.Id;
                                                }
                                            }

                                            if (eid.Value > 0 && nextMaterial != null)
                                            {
                                                aw_node constructionMaterial = null;
                                                // Material nodes are cached by material id and added
                                                // to thermal_root once, built with the width of the
                                                // first layer seen. A null from BuildMaterialNode
                                                // skips that layer entirely and is not cached, so it
                                                // is tried again for later layers.
                                                if (dict_idx_to_construction.TryGetValue(eid, out constructionMaterial) == false)
                                                {
                                                    if (!bln_find_material_parameter)
                                                    {
                                                        // The check reads the parameter held in
                                                        // Aw_Application._guid_material_category_parameter;
                                                        // a missing parameter or one without a value sets
                                                        // the flag.
                                                        Parameter materialParameter = nextMaterial.get_Parameter(Aw_Application._guid_material_category_parameter);
                                                        if (materialParameter == null || !materialParameter.HasValue)
                                                        {
                                                            bln_find_material_parameter = true;
                                                        }
                                                    }

                                                    constructionMaterial = BuildMaterialNode(nextMaterial, layer.Width);
                                                    if (constructionMaterial == null)
                                                        continue;

                                                    thermal_root.add_child(constructionMaterial);
                                                    dict_idx_to_construction.Add(eid, constructionMaterial);
                                                }

                                                layerNodes.Add(constructionMaterial);
                                                if (str_layers.Length > 0)
                                                {
                                                    str_layers += ",";
                                                }
                                                // str_layers lists the layer widths in meters, in
                                                // layer order and parallel to layerNodes, with a
                                                // zero width written as "0"; a 1 ft layer followed
                                                // by a zero-width layer gives roughly "0.3048,0".
                                                double layer_width = layer.Width;
                                                if (!layer_width.Equals(0d))
                                                {
                                                    str_layers += UnitUtils.ConvertFromInternalUnits(layer.Width, UnitTypeId.Meters).ToString();
                                                }
                                                else
                                                {
                                                    str_layers += "0";
                                                }
                                            }
                                        }
                                    }

                                    // A construction node is written only when at least one layer
                                    // had a material. The first surface of a type adds it to
                                    // thermal_root with the wall flag, layers, widths and a uid
                                    // (the type's, or the element's when empty). Later surfaces of
                                    // that type point to the same node.
                                    if (layerNodes.Count > 0)
                                    {
                                        aw_node existingConstruction = null;
                                        if (dict_interior_constructions.TryGetValue(idConstruction, out existingConstruction) == false)
                                        {
                                            constructionParent.add_parameter(StringLookup.Lookup("", 61435), is_wall ? StringLookup.Lookup("", 63495) : StringLookup.Lookup("", 60214));
                                            constructionParent.add_parameter(StringLookup.Lookup("", 57853), layerNodes);
                                            constructionParent.add_parameter(StringLookup.Lookup("", 61404), str_layers);
                                            if (construction_uid.Length > 0)
                                            {
                                                constructionParent.add_parameter(StringLookup.Lookup("", 63124), construction_uid);
                                            }
                                            else
                                            {
                                                constructionParent.add_parameter(StringLookup.Lookup("", 63124), r.UniqueId);
                                            }
                                            thermal_root.add_child(constructionParent);
                                            nodeTag.add_parameter(StringLookup.Lookup("", 60910), constructionParent);
                                            dict_interior_constructions.Add(idConstruction, constructionParent);
                                        }
                                        else
                                        {
                                            nodeTag.add_parameter(StringLookup.Lookup("", 60910), existingConstruction);
                                        }
                                    }

                                    // Thickness in meters is the layer sum, the wall type width,
                                    // or 0.
                                    nodeTag.add_parameter(StringLookup.Lookup("", 60476), UnitUtils.ConvertFromInternalUnits(wall_tickness, UnitTypeId.Meters).ToString());

                                    // The normal is normalised before ExportTransform maps it as a
                                    // vector; geometryOptions requests references and is only
                                    // passed to BuildSurfaceMesh.
                                    XYZ surface_normal = ExportTransform.OfVector(ear.Normal.Normalize());
                                    Options geometryOptions = new Options();
                                    geometryOptions.ComputeReferences = true;
                                    Polyloop polyloop = ear.GetPolyloop();
                                    IList<XYZ> ear_points = polyloop.GetPoints();
                                    double curve_length = 0;

                                    // Curtain walls without enough vertices: build them from the location line
                                    if (wall_rel != null && wall_rel.WallType.Kind == WallKind.Curtain)
                                    {
                                        // A straight curtain wall with fewer than three polyloop
                                        // points is replaced by a vertical rectangle from its
                                        // location line up to the element's top. The line
                                        // (0,0,0)-(10,0,0) with top Z 12 gives (0,0,0), (10,0,0),
                                        // (10,0,12), (0,0,12) and curve_length 10. If the curve is
                                        // not a Line, the point list is left empty.
                                        if (!isCurvedWall && ear_points.Count < 3)
                                        {
                                            ear_points.Clear();
                                            Line line = locationCurve.Curve as Line;
                                            if (line != null)
                                            {
                                                curve_length = line.Length;
                                                XYZ line_start = line.GetEndPoint(0);
                                                ear_points.Add(line_start);
                                                XYZ line_end = line.GetEndPoint(1);
                                                ear_points.Add(line_end);
                                                ear_points.Add(new XYZ(line_end.X, line_end.Y, elem_max.Z));
                                                ear_points.Add(new XYZ(line_start.X, line_start.Y, elem_max.Z));
                                            }
                                        }
                                    }

                                    string str_connexions = "";
                                    string str_sides = "";
                                    int connexion_count = 0;
                                    // Edges run over consecutive points, with the modulo closing
                                    // the loop from last to first, in export coordinates. Edges
                                    // shorter than distanceTolerance are skipped, and
                                    // ProcessConnexions adds to this surface's strings and count
                                    // under its index.
                                    for (int id = 0; id < ear_points.Count; id++)
                                    {
                                        XYZ edge_start = ExportTransform.OfPoint(ear_points[id]);
                                        XYZ edge_end = ExportTransform.OfPoint(ear_points[(id + 1) % ear_points.Count]);
                                        if (!(edge_start.DistanceTo(edge_end) < distanceTolerance))
                                        {
                                            ProcessConnexions(ref connexions, ref points, edge_start, edge_end, idx_element, ref str_connexions, ref str_sides, ref connexion_count, ref idx_warning, comparator);
                                        }
                                    }
                                    // Trailing commas, if any, are removed from both lists.
                                    str_connexions = str_connexions.TrimEnd(',');
                                    str_sides = str_sides.TrimEnd(',');
                                    nodeTag.add_parameter(StringLookup.Lookup("", 61685), str_connexions);
                                    nodeTag.add_parameter(StringLookup.Lookup("", 61902), str_sides);
                                    nodeTag.add_parameter(StringLookup.Lookup("", 61247), connexion_count.ToString());
                                    // The normal is written unrounded and the first polyloop point
                                    // rounded.
                                    nodeTag.add_parameter(StringLookup.Lookup("", 60452), FormatPoint(surface_normal, false));
                                    nodeTag.add_parameter(StringLookup.Lookup("", 59673), FormatPoint(ExportTransform.OfPoint(ear_points[0]), true));

                                    double surface_area = 0;
                                    // Straight curtain walls take their size from the element's
                                    // bounds, their centre from the midpoint of those bounds after
                                    // ExportTransform, and their area as location-line length
                                    // times height: length 10 and height 12 give 120 square
                                    // internal units before conversion.
                                    if (wall_rel != null && wall_rel.WallType.Kind == WallKind.Curtain && !isCurvedWall)
                                    {
                                        nodeTag.add_parameter(StringLookup.Lookup("", 57515), FormatPoint(elem_max - elem_min, true));
                                        nodeTag.add_parameter(StringLookup.Lookup("", 63279), FormatPoint((ExportTransform.OfPoint(elem_min) + ExportTransform.OfPoint(elem_max)) / 2d, true));
                                        surface_area = curve_length * (elem_max.Z - elem_min.Z);
                                    }
                                    else
                                    {
                                        BoundingBoxXYZ surfaceBox = ear.get_BoundingBox(null);
                                        // Without a surface box, the size is width by height with
                                        // a fixed depth of 0.1 and the centre is the untransformed
                                        // polyloop centre. With one, the size is the box's local
                                        // extent and the centre is the midpoint of its corners
                                        // after both transforms. Area comes from
                                        // surfaceAreaParameter, else 0.
                                        if (surfaceBox == null)
                                        {
                                            nodeTag.add_parameter(StringLookup.Lookup("", 57515), FormatPoint(new XYZ(ear.Width, ear.Height, 0.1), true));
                                            nodeTag.add_parameter(StringLookup.Lookup("", 63279), FormatPoint(polyloop.GetCenter(), true));
                                        }
                                        else
                                        {
                                            Transform surfaceTransform = surfaceBox.Transform;
                                            XYZ box_min = ExportTransform.OfPoint(surfaceTransform.OfPoint(surfaceBox.Min));
                                            XYZ box_max = ExportTransform.OfPoint(surfaceTransform.OfPoint(surfaceBox.Max));
                                            XYZ box_size = surfaceBox.Max - surfaceBox.Min;
                                            nodeTag.add_parameter(StringLookup.Lookup("", 57515), FormatPoint(box_size, true));
                                            nodeTag.add_parameter(StringLookup.Lookup("", 63279), FormatPoint((box_min + box_max) / 2d, true));
                                        }

                                        Parameter areaParameter = ear.get_Parameter(surfaceAreaParameter);
                                        if (areaParameter != null)
                                        {
                                            surface_area = areaParameter.AsDouble();
                                        }
                                    }
                                    nodeTag.add_parameter(StringLookup.Lookup("", 62456), UnitUtils.ConvertFromInternalUnits(surface_area, UnitTypeId.SquareMeters).ToString());

                                    double perimeter = 0;
                                    // The perimeter sums every edge, including the closing one and
                                    // the short edges skipped above, using untransformed points; a
                                    // 10 by 12 rectangle gives 44 internal units before conversion
                                    // to meters.
                                    for (int id = 0; id < ear_points.Count; id++)
                                    {
                                        perimeter += ear_points[id].DistanceTo(ear_points[(id + 1) % ear_points.Count]);
                                    }
                                    nodeTag.add_parameter(StringLookup.Lookup("", 60976), UnitUtils.ConvertFromInternalUnits(perimeter, UnitTypeId.Meters).ToString());

                                    // Neighbouring space:
                                    EnergyAnalysisSpace adjacentSpace = ear.GetAdjacentAnalyticalSpace();
                                    bool has_adjacent_space = false;
                                    // An adjacent space equal to this one writes a fixed looked-up
                                    // value. Another space writes its first-pass index, accepted
                                    // only when above 1, and only that case counts as having a
                                    // neighbour.
                                    if (adjacentSpace != null)
                                    {
                                        if (adjacentSpace.Id == sa.Id)
                                        {
                                            nodeTag.add_parameter(StringLookup.Lookup("", 57350), StringLookup.Lookup("", 63495));
                                        }
                                        else
                                        {
                                            int adjSpaceId = 0;
                                            if (dict_spc_to_idx.TryGetValue(adjacentSpace.Id.Value, out adjSpaceId) && adjSpaceId > 1)
                                            {
                                                nodeTag.add_parameter(StringLookup.Lookup("", 57350), adjSpaceId.ToString());
                                                has_adjacent_space = true;
                                            }
                                        }
                                    }
                                    // nxt_idx_element here is the owning space's index.
                                    nodeTag.add_parameter(StringLookup.Lookup("", 59091), nxt_idx_element.ToString());

                                    // Interior wall without a neighbouring space:
                                    if (ear.SurfaceType == EnergyAnalysisSurfaceType.InteriorWall && !has_adjacent_space)
                                    {
                                        // An interior wall without a numbered neighbour posts a
                                        // warning on the element unless the project's
                                        // show-warnings parameter exists with value 0; a missing
                                        // or unset parameter still warns.
                                        Parameter showWarnings = RevitDocument.ProjectInformation.get_Parameter(Aw_Application._guid_show_warnings_parameter);
                                        if (showWarnings == null || !showWarnings.HasValue || showWarnings.AsInteger() != 0)
                                        {
                                            // The message uses the application's interior-wall
                                            // failure definition id and names the host element;
                                            // Revit processes posted failures when the transaction
                                            // commits.
                                            FailureMessage warning = new FailureMessage(Aw_Application._id_interior_wall_warning);
                                            warning.SetFailingElement(r.Id);
                                            RevitDocument.PostFailure(warning);
                                        }
                                    }

                                    if (isCurvedWall)
                                    {
                                        // Curved surfaces are triangulated directly from the
                                        // polyloop points: three points form one triangle and four
                                        // form (0,1,2) and (2,3,0), while any other count adds no
                                        // geometry. Other surfaces go through BuildSurfaceMesh and
                                        // are appended with ExportTransform and the update flag
                                        // set.
                                        if (ear_points.Count == 3)
                                        {
                                            List<uint> trigons = new List<uint>();
                                            trigons.Add(0);
                                            trigons.Add(1);
                                            trigons.Add(2);
                                            // AddMeshGeometry receives the raw polyloop points
                                            // with explicit indices, whereas AppendMeshGeometry
                                            // receives ExportTransform and a Mesh.
                                            AddMeshGeometry(ear_points, trigons, nodeTag, true);
                                        }
                                        else if (ear_points.Count == 4)
                                        {
                                            List<uint> trigons = new List<uint>();
                                            trigons.Add(0);
                                            trigons.Add(1);
                                            trigons.Add(2);
                                            trigons.Add(2);
                                            trigons.Add(3);
                                            trigons.Add(0);
                                            AddMeshGeometry(ear_points, trigons, nodeTag, true);
                                        }
                                    }
                                    else
                                    {
                                        Mesh surfaceMesh = BuildSurfaceMesh(ear, polyloop, ear_points, geometryOptions, surface_area, comparator);
                                        AppendMeshGeometry(ExportTransform, surfaceMesh, nodeTag, true);
                                    }
                                    // The node joins thermal_root only after all its parameters
                                    // and geometry are set.
                                    thermal_root.add_child(nodeTag);
                                }
                            }

                            // Surface without a hosting element:
                            if (r == null)
                            {
                                // A surface with no host element uses the same node kind, zero
                                // thickness and no construction, and otherwise follows the hosted
                                // path for indexing, edges, area, perimeter and adjacency; it
                                // never raises the interior-wall warning.
                                if (!already_exported)
                                {
                                    // Marked at once so that the other space bounding this surface
                                    // reuses its index instead of writing it again.
                                    dict_air_walls.Add(ear.Id.Value, ear);
                                    Polyloop air_polyloop = ear.GetPolyloop();
                                    IList<XYZ> air_points = air_polyloop.GetPoints();
                                    aw_node airNode = new aw_node(StringLookup.Lookup("", 61500));
                                    idx_element++;
                                    airNode.add_parameter(StringLookup.Lookup("", 61069), idx_element.ToString());
                                    if (str_tags == "")
                                        str_tags = idx_element.ToString();
                                    else
                                        str_tags += "," + idx_element.ToString();

                                    dict_idx_to_spc[idx_element] = ear.Id.Value;
                                    dict_idx_to_node.Add(idx_element, airNode);
                                    airNode.add_parameter(StringLookup.Lookup("", 59297), ear.Id.ToString());
                                    airNode.add_parameter(StringLookup.Lookup("", 63124), ear.UniqueId);

                                    // The centre uses the box corners mapped by ExportTransform
                                    // only, or the untransformed polyloop centre when there is no
                                    // box.
                                    BoundingBoxXYZ airBox = ear.get_BoundingBox(null);
                                    if (airBox == null)
                                    {
                                        airNode.add_parameter(StringLookup.Lookup("", 63279), FormatPoint(air_polyloop.GetCenter(), true));
                                    }
                                    else
                                    {
                                        XYZ air_min = ExportTransform.OfPoint(airBox.Min);
                                        XYZ air_max = ExportTransform.OfPoint(airBox.Max);
                                        airNode.add_parameter(StringLookup.Lookup("", 63279), FormatPoint((air_min + air_max) / 2d, true));
                                    }

                                    double air_thickness = 0;
                                    // Hostless surfaces always report zero thickness.
                                    airNode.add_parameter(StringLookup.Lookup("", 60476), UnitUtils.ConvertFromInternalUnits(air_thickness, UnitTypeId.Meters).ToString());

                                    XYZ air_normal = ExportTransform.OfVector(ear.Normal.Normalize());
                                    Options airOptions = new Options();
                                    airOptions.ComputeReferences = true;

                                    string air_connexions = "";
                                    string air_sides = "";
                                    int air_connexion_count = 0;
                                    for (int id = 0; id < air_points.Count; id++)
                                    {
                                        XYZ edge_start = ExportTransform.OfPoint(air_points[id]);
                                        XYZ edge_end = ExportTransform.OfPoint(air_points[(id + 1) % air_points.Count]);
                                        if (!(edge_start.DistanceTo(edge_end) < distanceTolerance))
                                        {
                                            // Edges use the same rules as hosted surfaces and
                                            // share connexions, points and idx_warning with them.
                                            ProcessConnexions(ref connexions, ref points, edge_start, edge_end, idx_element, ref air_connexions, ref air_sides, ref air_connexion_count, ref idx_warning, comparator);
                                        }
                                    }
                                    air_connexions = air_connexions.TrimEnd(',');
                                    air_sides = air_sides.TrimEnd(',');
                                    airNode.add_parameter(StringLookup.Lookup("", 61685), air_connexions);
                                    airNode.add_parameter(StringLookup.Lookup("", 61902), air_sides);
                                    airNode.add_parameter(StringLookup.Lookup("", 61247), air_connexion_count.ToString());
                                    airNode.add_parameter(StringLookup.Lookup("", 60452), FormatPoint(air_normal, false));
                                    airNode.add_parameter(StringLookup.Lookup("", 63087), FormatPoint(ExportTransform.OfPoint(air_points[0]), true));

                                    double air_area = 0;
                                    Parameter airAreaParameter = ear.get_Parameter(surfaceAreaParameter);
                                    if (airAreaParameter != null)
                                    {
                                        air_area = airAreaParameter.AsDouble();
                                    }
                                    airNode.add_parameter(StringLookup.Lookup("", 62456), UnitUtils.ConvertFromInternalUnits(air_area, UnitTypeId.SquareMeters).ToString());

                                    double air_perimeter = 0;
                                    for (int id = 0; id < air_points.Count; id++)
                                    {
                                        air_perimeter += air_points[id].DistanceTo(air_points[(id + 1) % air_points.Count]);
                                    }
                                    airNode.add_parameter(StringLookup.Lookup("", 60976), UnitUtils.ConvertFromInternalUnits(air_perimeter, UnitTypeId.Meters).ToString());

                                    EnergyAnalysisSpace airAdjacentSpace = ear.GetAdjacentAnalyticalSpace();
                                    if (airAdjacentSpace != null)
                                    {
                                        if (airAdjacentSpace.Id == sa.Id)
                                        {
                                            airNode.add_parameter(StringLookup.Lookup("", 57350), StringLookup.Lookup("", 63495));
                                        }
                                        else
                                        {
                                            int airAdjSpaceId = 0;
                                            // Adjacency follows the hosted rule, but no neighbour
                                            // flag or warning is kept here.
                                            if (dict_spc_to_idx.TryGetValue(airAdjacentSpace.Id.Value, out airAdjSpaceId) && airAdjSpaceId > 1)
                                            {
                                                airNode.add_parameter(StringLookup.Lookup("", 57350), airAdjSpaceId.ToString());
                                            }
                                        }
                                    }
                                    airNode.add_parameter(StringLookup.Lookup("", 59091), nxt_idx_element.ToString());

                                    // Three points give one triangle with no curve check.
                                    if (air_points.Count == 3)
                                    {
                                        List<uint> trigons = new List<uint>();
                                        trigons.Add(0);
                                        trigons.Add(1);
                                        trigons.Add(2);
                                        AddMeshGeometry(air_points, trigons, airNode, true);
                                    }
                                    else
                                    {
                                        // Every other count, including fewer than three points, is
                                        // meshed by BuildSurfaceMesh with the area read from
                                        // surfaceAreaParameter.
                                        Mesh airMesh = BuildSurfaceMesh(ear, air_polyloop, air_points, airOptions, air_area, comparator);
                                        AppendMeshGeometry(ExportTransform, airMesh, airNode, true);
                                    }
                                    thermal_root.add_child(airNode);
                                }
                            }
                        }

                        // The space's tag list holds the indices of both newly written and
                        // previously exported surfaces, in visit order.
                        nodeRoomObj.add_parameter(StringLookup.Lookup("", 61035), str_tags);
                    }
                }

                // add general connections:
                foreach (aw_connexion cnx in connexions)
                {
                    // Each shared edge becomes a connection node under rooms_tag with its id, its
                    // end points rounded and the comma-joined integers in _walls; the walls
                    // parameter is omitted when that list is empty.
                    aw_node _connection = new aw_node(StringLookup.Lookup("", 57503));
                    _connection.add_parameter(StringLookup.Lookup("", 63621), cnx._ID.ToString());
                    // The length is the straight distance between the stored end points, converted
                    // from internal units to meters.
                    _connection.add_parameter(StringLookup.Lookup("", 58241), UnitUtils.ConvertFromInternalUnits(cnx._pntStart.DistanceTo(cnx._pntEnd), UnitTypeId.Meters).ToString());
                    _connection.add_parameter(StringLookup.Lookup("", 63010), FormatPoint(cnx._pntStart, true));
                    _connection.add_parameter(StringLookup.Lookup("", 58707), FormatPoint(cnx._pntEnd, true));

                    string str_walls = "";
                    foreach (int wll_int in cnx._walls)
                    {
                        if (str_walls != "")
                        {
                            str_walls += "," + wll_int;
                        }
                        else
                        {
                            str_walls += "" + wll_int;
                        }
                    }
                    if (str_walls != "") { _connection.add_parameter(StringLookup.Lookup("", 63248), str_walls); }
                    rooms_tag.add_child(_connection);
                }

                // Add shading surfaces (not bounding any space):
                int surfaceId = -1;
                // Shading surfaces have neither an analytical nor an adjacent space. They are
                // numbered from 0 and named with a looked-up prefix plus that number, so the third
                // becomes prefix plus "2", and the number is also written as a separate parameter.
                foreach (Element surface in surfaces)
                {
                    EnergyAnalysisSurface eas = surface as EnergyAnalysisSurface;
                    if (eas != null)
                    {
                        if (Aw_Application._global_progress_bar != null)
                            if (!Aw_Application._global_progress_bar.IsDisposed)
                                Aw_Application._global_progress_bar.increment_step();

                        EnergyAnalysisSpace par_sp = eas.GetAnalyticalSpace();
                        EnergyAnalysisSpace adj_sp = eas.GetAdjacentAnalyticalSpace();
                        if (par_sp == null && adj_sp == null)
                        {
                            surfaceId++;
                            Polyloop shading_polyloop = eas.GetPolyloop();
                            IList<XYZ> vertices = shading_polyloop.GetPoints();
                            aw_node surfaceNode = new aw_node(StringLookup.Lookup("", 61633));
                            surfaceNode.add_parameter(StringLookup.Lookup("", 59447), StringLookup.Lookup("", 62395) + surfaceId.ToString());

                            // Curved detection reads the surface's own Location. Curved shading
                            // uses the same three- or four-point triangulation; the rest goes
                            // through BuildSurfaceMesh with the surface area parameter or 0.
                            LocationCurve shading_curve = eas.Location as LocationCurve;
                            bool is_curved = false;
                            if (shading_curve != null)
                            {
                                if (shading_curve.Curve as Arc != null)
                                {
                                    is_curved = true;
                                }
                            }

                            if (is_curved)
                            {
                                if (vertices.Count == 3)
                                {
                                    List<uint> trigons = new List<uint>();
                                    trigons.Add(0);
                                    trigons.Add(1);
                                    trigons.Add(2);
                                    AddMeshGeometry(vertices, trigons, surfaceNode, true);
                                }
                                else if (vertices.Count == 4)
                                {
                                    List<uint> trigons = new List<uint>();
                                    trigons.Add(0);
                                    trigons.Add(1);
                                    trigons.Add(2);
                                    trigons.Add(2);
                                    trigons.Add(3);
                                    trigons.Add(0);
                                    AddMeshGeometry(vertices, trigons, surfaceNode, true);
                                }
                            }
                            else
                            {
                                Options shadingOptions = new Options();
                                shadingOptions.ComputeReferences = true;
                                double shading_area = 0;
                                Parameter shadingAreaParameter = eas.get_Parameter(surfaceAreaParameter);
                                if (shadingAreaParameter != null)
                                {
                                    shading_area = shadingAreaParameter.AsDouble();
                                }
                                Mesh shadingMesh = BuildSurfaceMesh(eas, shading_polyloop, vertices, shadingOptions, shading_area, comparator);
                                AppendMeshGeometry(ExportTransform, shadingMesh, surfaceNode, true);
                            }

                            surfaceNode.add_parameter(StringLookup.Lookup("", 60458), surfaceId.ToString());
                            thermal_root.add_child(surfaceNode);
                        }
                    }
                }

                if (Aw_Application._global_progress_bar != null)
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                        Aw_Application._global_progress_bar.Refresh();

                // The stopwatch is optional and is stopped before material configuration and
                // commit.
                if (sw != null)
                    sw.Stop();

                // The bar is shown and repainted before material configuration and hidden after
                // Commit.
                Aw_Application._global_progress_bar.Show();
                Aw_Application._global_progress_bar.Update();

                // Material configuration runs inside the open transaction, receiving every
                // exported material node keyed by material id, when a material lacked the category
                // parameter or isConfigured is set.
                if (bln_find_material_parameter || isConfigured)
                {
                    materialConfig.Setup(dict_idx_to_construction);
                    materialConfig.Config(RevitDocument);
                }

                // Commit comes only after every node and the material configuration are done, so
                // any exception before it leads to the rollback in the catch.
                analyticalModel.Commit();

                Aw_Application._global_progress_bar.Invalidate();
                Aw_Application._global_progress_bar.Hide();
            }
            catch (Exception e1)
            {
                // Hide progress bar if required
                if (Aw_Application._global_progress_bar != null)
                    if (!Aw_Application._global_progress_bar.IsDisposed)
                    {
                        Aw_Application._global_progress_bar.Hide();
                    }
                TaskDialog.Show("Error", e1.ToString());
                // The rollback undoes document changes made in this transaction only; nodes
                // already added to air_root, thermal_root and rooms_tag stay in those trees.
                analyticalModel.RollBack();
            }
        }
    }
}
