// The add-in's commands that write analysis results and elements into the model, each run as the host
// stand-in presses its button on a small hand-made model after start-up, and checked on the model afterwards.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using teldavik;
using Xunit;

namespace Teldavik.Tests
{
    /// <summary>
    /// Each test boots its own session with Booted and disposes of it through using. The tests
    /// therefore share only the Dir folder and the application's statics, which a new AddinSession
    /// resets.
    /// </summary>
    public class AnalysisCommandTests
    {
        // Two rooms side by side (6 m x 4 m, 3 m high) under a flat roof at level 1; lengths in metres.
        private const string Box = @"project name=Box latitude=48.85 longitude=2.35 angle=0
level id=L0 name=""Level 0"" elevation=0
level id=L1 name=""Level 1"" elevation=3
material id=MC name=Concrete color=128,128,128 conductivity=1.75 density=2400 specificheat=880
material id=MB name=Brick color=150,60,40
walltype id=WT name=""Wall 20"" layers=MC:0.2
floortype id=FT name=""Slab 20"" layers=MC:0.2
rooftype id=RT name=""Roof 20"" layers=MC:0.2
wall id=W1 type=WT level=L0 from=0,0 to=6,0 height=3
wall id=W2 type=WT level=L0 from=6,0 to=6,4 height=3
wall id=W3 type=WT level=L0 from=6,4 to=0,4 height=3
wall id=W4 type=WT level=L0 from=0,4 to=0,0 height=3
wall id=W5 type=WT level=L0 from=3,0 to=3,4 height=3
floor id=F1 type=FT level=L0 outline=0,0;6,0;6,4;0,4
roof id=R1 type=RT level=L1 outline=0,0;6,0;6,4;0,4
room id=K name=Kitchen number=1 level=L0 min=0,0,0 max=3,4,3
room id=B name=Bedroom number=2 level=L0 min=3,0,0 max=6,4,3
window id=G1 host=W1 at=1.5,0,1 width=1.2 height=1.4
plan id=P0 level=L0 name=""Level 0""
view3d name=Other
view3d name=""{3D}"" active=1
";

        // The add-in's shared parameters the model was given: generic-model type and reference, room lighting diagram
        // and luminous autonomy.
        private static string Shared =>
            $@"shared guid={Aw_Application._guid_generic_model_type_parameter} name=AWType type=integer categories=GenericModel
shared guid={Aw_Application._guid_generic_model_reference_uid_parameter} name=AWReference type=text categories=GenericModel
shared guid={Aw_Application._guid_lighting_diagram_room_parameter} name=AWLightingDiagram type=image categories=Rooms
shared guid={Aw_Application._guid_luminous_autonomy_room_parameter} name=AWLuminousAutonomy type=number categories=Rooms
";

        /// <summary>
        /// One folder per class load, made unique by a GUID; Booted wipes and recreates it, so each
        /// test starts from an empty folder.
        /// </summary>
        private static readonly string Dir = Path.Combine(Path.GetTempPath(), "teldavik-analysis-" + Guid.NewGuid().ToString("N"));

        // A started add-in with the box model (written to a folder of its own) open and its viewer link made.
        private static AddinSession Booted()
        {
            // Deleting first removes box.model, the box output folders and any copied model left
            // by an earlier test; without it, File.Copy in the bridge test would find other.model
            // already there and throw.
            if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
            Directory.CreateDirectory(Dir);
            // Constructing the session starts the add-in, which must happen before Shared is read,
            // because Shared interpolates the parameter GUIDs into the model text.
            var s = new AddinSession();
            try
            {
                File.WriteAllText(Path.Combine(Dir, "box.model"), Box + Shared); // the parameters' GUIDs are set at start-up
                s.Open(Path.Combine(Dir, "box.model"));
                // InitAW creates the viewer link that Viewer reads; without it s.Viewer returns
                // null and every test that writes to the viewer would fail.
                Assert.True(Aw_Application.InitAW(s.ActiveUIDocument));
                // Going idle runs the external events raised by start-up and link creation, so
                // commands later start from a settled host.
                s.Idle();
                return s;
            }
            catch (Exception)
            {
                // Dispose shuts the add-in down and drops the static viewer link before the
                // exception is rethrown, so a failed boot does not carry over into the next test.
                s.Dispose();
                throw;
            }
        }

        /// <summary>
        /// ToArray takes the matching elements at the moment of the call, so later changes to the
        /// model do not alter the returned array.
        /// </summary>
        private static T[] All<T>(Document doc) => new FilteredElementCollector(doc).OfClass(typeof(T)).Cast<T>().ToArray();
        /// <summary>
        /// First throws when no non-type element has the name, so the names used must exist in the
        /// Box model, such as Kitchen or Concrete.
        /// </summary>
        private static Element Named(Document doc, string name) => new FilteredElementCollector(doc).WhereElementIsNotElementType().First(e => e.Name == name);

        // ---- solar map ----

        [Fact]
        public void AddSolarMap_needs_an_active_3D_view_and_stops_at_the_unlicensed_solar_module()
        {
            using (var s = Booted())
            {
                // The command reports Succeeded even though it stops at the licence check; that
                // stop shows only as a host dialog with the version message and as no spatial
                // field manager on the view.
                Assert.Equal(Result.Succeeded, s.Run("AddSolarMap"));
                Assert.Contains(s.Host.Dialogs, d => d.Contains(AWLink.Message.WRONG_AEC_VERSION));
                Assert.Null(SpatialFieldManager.GetSpatialFieldManager(s.Document.ActiveView));

                // Switching the active view to the plan is what makes the same command return
                // Failed.
                s.ActiveUIDocument.ActiveView = All<ViewPlan>(s.Document)[0];
                Assert.Equal(Result.Failed, s.Run("AddSolarMap"));
            }
        }

        [Fact]
        public void Solar_sampling_gives_one_point_per_grid_step_of_each_face_of_the_chosen_elements()
        {
            using (var s = Booted())
            {
                var walls = All<Wall>(s.Document).Take(2).Cast<Element>().ToList();
                var refs = new List<Reference>();
                var uvs = new List<UV>();
                var pos = new System.Text.StringBuilder();
                var nor = new System.Text.StringBuilder();
                int points = 0;
                // The static progress bar gets a fresh instance before the sampler is called
                // directly, outside any command run.
                Aw_Application._global_progress_bar = new aw_global_progress_bar();
                AddSolarMap.GetSolarMapPoints(Transform.Identity, refs, uvs, pos, nor, s.Document, walls, ref points, 1, false, false);
                Assert.True(points > 0);
                // The lists are parallel: uvs holds one UV per sampled point and one null per
                // reference, ending with a null, so its non-null and null counts must equal points
                // and refs.
                Assert.Equal(points, uvs.Count(uv => uv != null));
                Assert.Equal(refs.Count, uvs.Count(uv => uv == null));
                Assert.Null(uvs.Last());

                // A project turned 90° from true north: each point is turned once, (x, y) -> (-y, x); written "{y,x,z"
                // (z followed by the "0 " of each skipped point, the same in both runs).
                var turned = new System.Text.StringBuilder();
                int turnedPoints = 0;
                // The second run uses fresh lists and its own counter, so its position text can be
                // compared entry by entry with the first.
                AddSolarMap.GetSolarMapPoints(Transform.CreateRotation(XYZ.BasisZ, Math.PI / 2), new List<Reference>(), new List<UV>(), turned, new System.Text.StringBuilder(), s.Document, walls, ref turnedPoints, 1, false, false);
                // Splitting on the brace and keeping pieces that contain a comma gives one array
                // per point; the third piece carries trailing text, so it is compared as a raw
                // string.
                var plain = pos.ToString().Split('{').Where(p => p.Contains(',')).Select(p => p.Split(',')).ToList();
                var rotated = turned.ToString().Split('{').Where(p => p.Contains(',')).Select(p => p.Split(',')).ToList();
                Assert.NotEmpty(plain);
                Assert.Equal(plain.Count, rotated.Count);
                Func<string, double> number = x => double.Parse(x, System.Globalization.CultureInfo.InvariantCulture);
                for (int i = 0; i < plain.Count; i++)
                {
                    // Worked example: a point written {2,5 in the plain run must read {5,-2 in the
                    // turned run, its first field being the plain second and its second the plain
                    // first negated.
                    Assert.Equal(number(plain[i][1]), number(rotated[i][0]), 6);
                    Assert.Equal(-number(plain[i][0]), number(rotated[i][1]), 6);
                    Assert.Equal(plain[i][2], rotated[i][2]);
                }
            }
        }

        [Fact]
        public void Solar_rules_grid_step_by_precision_and_colour_scale_from_the_viewer_ranges()
        {
            // Each call pins one case of the precision rule; the isMass flag makes the same inputs
            // (0, 5) as the line above give a coarser step, 3.5 instead of 1.
            Assert.Equal(0.2, SolarMapData.GetPrecision(3, 1.5));
            Assert.Equal(1, SolarMapData.GetPrecision(0, 5));
            Assert.Equal(3.5, SolarMapData.GetPrecision(0, 5, isMass: true));
            Assert.Equal(2, SolarMapData.GetPrecision(2, 60));

            var colours = new AnalysisDisplayColorSettings();
            // The stop string reads as groups of four: position, then red, green, blue; here 0 is
            // blue, 50 is green and 100 is red, which the three colour checks confirm.
            SolarMapData.ApplyGradient("[0,500]", "[0,0,0,255,50,0,255,0,100,255,0,0]", 2, colours);
            Assert.Equal(255, colours.MinColor.Blue);
            Assert.Equal(255, colours.MaxColor.Red);
            var middle = colours.GetIntermediateColors().Single();
            Assert.Equal(255, middle.Color.Green);
            Assert.Equal(500, middle.Value, 6);

            // A range that does not start at zero: the middle stop sits half-way between its ends.
            colours = new AnalysisDisplayColorSettings();
            SolarMapData.ApplyGradient("[100,500]", "[0,0,0,255,50,0,255,0,100,255,0,0]", 2, colours);
            // The expected middle values, 500 for [0,500] and 600 for [100,500], are consistent
            // with both range ends doubled before the stop at 50 % is placed: 0..1000 gives 500
            // and 200..1000 gives 600.
            Assert.Equal(600, colours.GetIntermediateColors().Single().Value, 6);
        }

        // ---- room analysis ----

        [Fact]
        public void AddRoomAnalysis_keeps_to_the_project_state_gate()
        {
            using (var s = Booted())
            {
                // Without RoomHeatMaps the viewer is not marked as a proof-of-concept project, so
                // the command only logs to the viewer and creates no DirectShape.
                Assert.Equal(Result.Succeeded, s.Run("AddRoomAnalysis"));
                Assert.NotEmpty(s.Viewer.Log);
                Assert.Empty(All<DirectShape>(s.Document));
            }
        }

        // A proof-of-concept project whose rooms have a luminous autonomy and a heat map in the viewer.
        private static void RoomHeatMaps(AddinSession s)
        {
            // PocProjet is set before any command reads the viewer; the values and heat maps
            // written here are what AddRoomAnalysis turns into floor shapes.
            var v = s.Viewer;
            v.PocProjet = true;
            using (var t = new Transaction(s.Document, "values"))
            {
                t.Start();
                // Parameter writes need the open transaction; Set returns false when the value is
                // refused, which the assertion catches. Kitchen gets 40 and every other room 70.
                foreach (var room in All<SpatialElement>(s.Document).OfType<Room>())
                    Assert.True(room.get_Parameter(Aw_Application._guid_luminous_autonomy_room_parameter).Set(room.Name == "Kitchen" ? 40.0 : 70.0));
                t.Commit();
            }
            // The heat maps lie on the rooms' floor: the code colours the floor shape's upward face.
            foreach (var (room, id, colour, contour) in new[] { ("Kitchen", "11", "RGB0.50 - 0.25 - 1.00", "0 0 0;3 0 0;3 4 0;0 4 0;0 0 0"), ("Bedroom", "12", "RGB1.00 - 0.00 - 0.00", "3 0 0;6 0 0;6 4 0;3 4 0;3 0 0") })
            {
                // Each room is keyed by its name; its result id ties the row to the contour stored
                // under the same id in HeatMaps, and its colour goes under the first-value header.
                v.Write(Aw_Application.AnalysisString, Aw_Application.CategoryHeader, room, room);
                v.Write(Aw_Application.AnalysisString, Aw_Application.ResultIDHeader, id, room);
                v.Write(Aw_Application.AnalysisString, Aw_Application.PremiereHeader + ".", colour, room);
                v.HeatMaps[id] = contour;
            }
        }

        [Fact]
        public void AddRoomAnalysis_colours_a_floor_shape_per_room_from_the_viewer_heat_map_RemoveLightMap_leaves_them_and_RemoveRoomAnalysis_removes_them()
        {
            using (var s = Booted())
            {
                RoomHeatMaps(s);
                // The command's message and the host dialogs go into the assertion text, so a
                // failed run shows why.
                Assert.True(s.Run("AddRoomAnalysis", out var message) == Result.Succeeded, message + string.Join("\n", s.Host.Dialogs));
                // Only shapes tagged RoomFloor are counted, one per room, and the whole run is
                // stored as a single room-analysis result.
                var floors = All<DirectShape>(s.Document).Where(d => AWGenericModel.GetType(d) == AWGenericModelType.RoomFloor).ToList();
                Assert.Equal(2, floors.Count);
                Assert.Equal(1, AnalysisResultData.CountResults(s.Document, AnalysisResultType.RoomAnalysis));

                // RemoveLightMap leaves the room floors in place, so the DirectShape count stays
                // at 2; only RemoveRoomAnalysis clears them.
                Assert.Equal(Result.Succeeded, s.Run("RemoveLightMap"));
                Assert.Equal(2, All<DirectShape>(s.Document).Length);

                Assert.Equal(Result.Succeeded, s.Run("RemoveRoomAnalysis"));
                Assert.Empty(All<DirectShape>(s.Document));
            }
        }

        [Fact]
        public void Analysis_results_are_saved_beside_the_document_and_dropped_when_it_closes()
        {
            using (var s = Booted())
            {
                RoomHeatMaps(s);
                Assert.Equal(Result.Succeeded, s.Run("AddRoomAnalysis"));
                var doc = s.Document;
                // Single requires exactly one stored result after one run.
                var result = AnalysisResultData.GetResults(doc).Single();

                // Saving writes each result as JSON into a Files folder under a folder named after
                // the model. The file name is made from the result type number, the subtype and
                // the active view's UniqueId.
                doc.Save();
                var file = Path.Combine(Dir, "box", "Files", "AnalysisResult_" + (int)AnalysisResultType.RoomAnalysis + "_" + result.SubType + "_" + doc.ActiveView.UniqueId + ".json");
                Assert.True(File.Exists(file));
                Assert.Equal(result.Primitives.Count, AnalysisResultXml.Load(file).Faces.Length);

                // Loading the results folder again (as on a document open) starts a new list: an analysis run after
                // it lands in that list.
                AnalysisResultData.LoadResults(doc, Dir);
                Assert.Equal(Result.Succeeded, s.Run("AddRoomAnalysis"));
                Assert.Equal(result.Primitives.Count, AnalysisResultData.GetResults(doc).Single().Primitives.Count);

                // Closing without saving must drop the document's results from memory, so
                // GetResults on the closed document is empty.
                doc.Close(false);
                Assert.Empty(AnalysisResultData.GetResults(doc));
            }
        }

        // ---- thermal bridges ----

        private static void BridgeFamilies()
        {
            // Both bridge family files are small text files written at the paths the add-in reads.
            // Those paths follow the open model, so this must run after Booted has opened
            // box.model.
            foreach (var path in new[] { ThermalBridgeData.VerticalThermalBridgePath, ThermalBridgeData.HorizontalThermalBridgePath })
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, "family");
            }
        }

        [Fact]
        public void AddThermalBridge_places_the_viewer_bridges_at_the_nearest_level_and_RemoveThermalBridge_deletes_them()
        {
            using (var s = Booted())
            {
                BridgeFamilies();
                // With no bridges in the viewer, the command succeeds and loads no horizontal
                // bridge family.
                Assert.Equal(Result.Succeeded, s.Run("AddThermalBridge"));
                Assert.DoesNotContain(All<Family>(s.Document), f => f.Name == ThermalBridgeData.HorizontalThermalBridgeName);

                s.Viewer.Write("Transfer", "Name", "Box", "box");
                // After the Transfer Name entry and this one bridge row reach the viewer, the same
                // command places exactly one horizontal bridge instance. It lands on Level 1, and
                // its UniqueId is recorded in the viewer's second uid list.
                s.Viewer.ThermalBridges.Add("7~Roof edge~W1~{1}~{0.5}~{0,1}~0~0~2.6~6~0~2.6");
                Assert.Equal(Result.Succeeded, s.Run("AddThermalBridge"));
                var bridge = All<FamilyInstance>(s.Document).Single(f => f.Symbol.FamilyName == ThermalBridgeData.HorizontalThermalBridgeName);
                Assert.Equal("Level 1", s.Document.GetElement(bridge.LevelId).Name);
                Assert.Contains(bridge.UniqueId, s.Viewer.ThermalBridgeUids[1]);

                Assert.Equal(Result.Succeeded, s.Run("RemoveThermalBridge"));
                Assert.DoesNotContain(All<FamilyInstance>(s.Document), f => f.Symbol.FamilyName == ThermalBridgeData.HorizontalThermalBridgeName);

                // Another model's bridge families are looked for in that model's own folder.
                File.Copy(Path.Combine(Dir, "box.model"), Path.Combine(Dir, "other.model"));
                s.Open(Path.Combine(Dir, "other.model"));
                Assert.Equal("other", Path.GetFileName(Path.GetDirectoryName(ThermalBridgeData.VerticalThermalBridgePath)));
            }
        }

        // ---- PV panels ----

        [Fact]
        public void AddPVPanels_stops_at_the_unlicensed_viewer()
        {
            using (var s = Booted())
            {
                // A panel row and a family file are supplied so the command reaches the licence
                // check. It returns Succeeded but only shows a dialog, places no panel and leaves
                // both viewer uid entries empty.
                s.Viewer.PVPanels.Add("PV1~3~2~3.3~0.8~1.2~0.06~0~0~1~0~0.1~12~");
                Directory.CreateDirectory(Path.GetDirectoryName(PVPanelData.PVPanelPath));
                File.WriteAllText(PVPanelData.PVPanelPath, "family");
                Assert.Equal(Result.Succeeded, s.Run("AddPVPanels"));
                Assert.Contains(s.Host.Dialogs, d => d.Contains("Profesyonel"));
                Assert.DoesNotContain(All<FamilyInstance>(s.Document), f => f.Symbol.FamilyName == PVPanelData.PVPanelName);
                Assert.Equal(new[] { "", "" }, s.Viewer.PanelUids);
            }
        }

        // ---- wall set ----

        [Fact]
        public void AddWallSet_shows_each_energy_surface_the_viewer_knows_in_its_type_colour_and_RemoveWallSet_deletes_them()
        {
            using (var s = Booted())
            {
                // The energy analysis model is created inside a transaction; this produces the
                // EnergyAnalysisSurface elements that are then registered in the viewer.
                using (var t = new Transaction(s.Document, "energy model"))
                {
                    t.Start();
                    EnergyAnalysisDetailModel.Create(s.Document, new EnergyAnalysisDetailModelOptions());
                    t.Commit();
                }
                var surfaces = All<EnergyAnalysisSurface>(s.Document);
                foreach (var surface in surfaces)
                    s.Viewer.Write(StringTable.Lookup("", 62307), StringTable.Lookup("", 61506), surface.SurfaceType.ToString(), surface.UniqueId);

                Assert.Equal(Result.Succeeded, s.Run("AddWallSet"));
                var shapes = All<DirectShape>(s.Document);
                Assert.Equal(surfaces.Length, shapes.Length);
                // Colour by surface type: roof, exterior wall, interior wall, floor on grade.
                var colours = new Dictionary<gbXMLSurfaceType, string> { [gbXMLSurfaceType.Roof] = "38,15,153", [gbXMLSurfaceType.ExteriorWall] = "133,178,44",
                    [gbXMLSurfaceType.InteriorWall] = "195,229,126", [gbXMLSurfaceType.SlabOnGrade] = "101,81,204" };
                foreach (var shape in shapes)
                {
                    // Each shape stores its surface's UniqueId as its generic-model reference,
                    // which is how a shape is traced back to its surface type and expected colour.
                    var type = surfaces.Single(x => x.UniqueId == AWGenericModel.GetGenericModelReference(shape)).SurfaceType;
                    var colour = s.Document.ActiveView.GetElementOverrides(shape.Id).SurfaceForegroundPatternColor;
                    Assert.Equal(colours[type], $"{colour.Red},{colour.Green},{colour.Blue}");
                }
                // The four expected colours all differ in red, so four distinct red values show
                // that all four surface types of the box were coloured.
                Assert.Equal(4, shapes.Select(d => s.Document.ActiveView.GetElementOverrides(d.Id).SurfaceForegroundPatternColor.Red).Distinct().Count());

                Assert.Equal(Result.Succeeded, s.Run("RemoveWallSet"));
                Assert.Empty(All<DirectShape>(s.Document));
            }
        }

        [Fact]
        public void A_shape_made_from_a_polygon_s_vertices_closes_the_polygon_back_to_its_first_vertex()
        {
            using (var s = Booted())
            using (var t = new Transaction(s.Document, "shape"))
            {
                t.Start();
                // The square lists four vertices without repeating the first, so the shape itself
                // must close the outline back to the origin.
                var square = new List<XYZ> { XYZ.Zero, new XYZ(0, 3, 0), new XYZ(3, 3, 0), new XYZ(3, 0, 0) };
                var shape = AWGenericModel.Create(s.Document, AWGenericModelType.RoomFloor, "K", square, XYZ.BasisZ);
                var solid = shape.get_Geometry(new Options()).OfType<Solid>().Single();
                // The expected volume matches a 3 × 3 footprint of area 9 extruded by
                // ShortCurveTolerance; an outline left open would give no solid, and Single would
                // throw.
                Assert.Equal(9 * s.Document.Application.ShortCurveTolerance, solid.Volume, 9);
                t.Commit();
            }
        }

        // ---- openings ----

        [Fact]
        public void Opening_rows_turn_their_size_and_normal_with_the_link_but_only_move_their_base()
        {
            using (var s = Booted())
            {
                // The row is read through a translation of 10 along X. The base moves by 10 plus
                // the row's 1000 mm in internal units, while size 1.2 and normal (0, -1, 0) come
                // through the pure translation unchanged.
                Assert.True(OpeningData.Create(s.Document, Transform.CreateTranslation(new XYZ(10, 0, 0)), new[] { "G~1~uid~1000~0~500~1.2~1.4~0.2~0~-1~0" }, out var openings));
                var opening = openings.Single();
                Assert.Equal(10 + UnitUtils.ConvertToInternalUnits(1000, UnitTypeId.Millimeters), opening.Base.X, 6);
                Assert.Equal(1.2, opening.Size.X, 6);
                Assert.Equal(0, opening.Normal.X, 6);
                Assert.Equal(-1, opening.Normal.Y, 6);
            }
        }

        // ---- materials ----

        [Fact]
        public void ImportMaterials_gives_the_listed_materials_their_parameters_and_a_thermal_asset_and_tells_the_viewer()
        {
            using (var s = Booted())
            {
                // The missing-asset row for Brick carries the conductivity 0.8 and the texture
                // file brick.png, the two values read back below.
                s.Viewer.MissingThermalAssets.Add(new[] { "Brick", "I", "H", "brick.png", "0.8", "1800", "0.2", "840", "3" });
                Assert.Equal(Result.Succeeded, s.Run("ImportMaterials"));
                var brick = (Material)Named(s.Document, "Brick");
                // The thermal asset lives on a separate property-set element reached through
                // ThermalAssetId; its conductivity is stored in internal units and converted back
                // to W/(m·K) for the comparison.
                var asset = ((PropertySetElement)s.Document.GetElement(brick.ThermalAssetId)).GetThermalAsset();
                Assert.Equal(0.8, UnitUtils.ConvertFromInternalUnits(asset.ThermalConductivity, UnitTypeId.WattsPerMeterKelvin), 6);
                Assert.Equal("brick.png", brick.get_Parameter(Aw_Application._guid_texture_material_parameter).AsString());
                Assert.Contains(brick.UniqueId + "\u0007Brick", s.Viewer.Log);
            }
        }

        // ---- luminous autonomy ----

        [Fact]
        public void RoomLuminousAutonomy_stores_each_room_overheat_image_and_fails_for_a_room_without_one()
        {
            using (var s = Booted())
            {
                // Images are looked up under box/tmp/<room name>/overheat.hdr beside the model;
                // each file holds just a header line.
                var tmp = Path.Combine(Dir, "box", "tmp");
                Directory.CreateDirectory(Path.Combine(tmp, "Kitchen"));
                File.WriteAllText(Path.Combine(tmp, "Kitchen", "overheat.hdr"), "#?RADIANCE");
                // With only Kitchen's image present, the command fails as a whole and creates no
                // ImageType: one room without an image blocks all rooms.
                Assert.Equal(Result.Failed, s.Run("RoomLuminousAutonomy"));
                Assert.Empty(All<ImageType>(s.Document));

                Directory.CreateDirectory(Path.Combine(tmp, "Bedroom"));
                File.WriteAllText(Path.Combine(tmp, "Bedroom", "overheat.hdr"), "#?RADIANCE");
                // Once every room has an image, each room's lighting-diagram parameter points to
                // an ImageType whose path is that room's file.
                Assert.Equal(Result.Succeeded, s.Run("RoomLuminousAutonomy"));
                foreach (var room in All<SpatialElement>(s.Document).OfType<Room>())
                {
                    var image = (ImageType)s.Document.GetElement(room.get_Parameter(Aw_Application._guid_lighting_diagram_room_parameter).AsElementId());
                    Assert.Equal(Path.Combine(tmp, room.Name, "overheat.hdr"), image.Path);
                }
            }
        }

        // ---- energy model preview ----

        [Fact]
        public void PreviewEnergyModel_makes_the_solar_3D_view_the_energy_model_and_its_two_schedules()
        {
            using (var s = Booted())
            {
                // The command is expected to make the solar 3D view active, switch on volume
                // computation, build the main energy model and add two schedules, each checked
                // below.
                Assert.True(s.Run("PreviewEnergyModel", out string msg) == Result.Succeeded, msg);
                Assert.Equal("3D Solar (Design Glazing)", s.Document.ActiveView.Name);
                Assert.True(AreaVolumeSettings.GetAreaVolumeSettings(s.Document).ComputeVolumes);
                Assert.NotNull(EnergyAnalysisDetailModel.GetMainEnergyAnalysisDetailModel(s.Document));
                Assert.Equal(new[] { "3D Solar (Analytical Aperture)", "3D Solar (Analytical Surface)" }, All<ViewSchedule>(s.Document).Select(v => v.Name).OrderBy(n => n));
                var surface = All<EnergyAnalysisSurface>(s.Document).First();
                // Each analytical surface gets its space name and reference level written into
                // shared parameters; only the first surface is checked, on Level 0, where the
                // box's rooms sit.
                Assert.Equal(surface.GetAnalyticalSpace().SpaceName, surface.get_Parameter(Aw_Application._guid_analytical_surface_room_parameter).AsString());
                Assert.Equal("Level 0", surface.get_Parameter(Aw_Application._guid_analytical_surface_reference_level_parameter).AsString());
                Assert.Equal(4, All<ViewSchedule>(s.Document).Single(v => v.Name == "3D Solar (Analytical Surface)").Definition.GetFieldCount() - 2);
            }
        }

        // ---- updaters ----

        [Fact]
        public void Updaters_send_room_names_and_material_values_to_the_viewer_flag_a_moved_site_and_pass_a_section_box_on()
        {
            using (var s = Booted())
            {
                var kitchen = (Room)Named(s.Document, "Kitchen");
                var concrete = (Material)Named(s.Document, "Concrete");
                // Starting values are written first so the checks can tell what the updaters
                // overwrote. Conductivity and density change in the transaction below, while
                // thermal resistance is left alone and must stay 0.5.
                s.Viewer.Write("material_update_g_value", "mat_update_conductivity", "1.75", concrete.Id.ToString());
                s.Viewer.Write("material_update_g_value", "mat_update_density", "2400", concrete.Id.ToString());
                s.Viewer.Write("material_update_g_value", "mat_update_thermal_resistance", "0.5", concrete.Id.ToString());
                // All edits go into one transaction, and the updaters react when it commits. That
                // is when the viewer entries, the site flag and the copied section box are
                // checked.
                using (var t = new Transaction(s.Document, "edit"))
                {
                    t.Start();
                    kitchen.Name = "Cuisine";
                    var assetElement = (PropertySetElement)s.Document.GetElement(concrete.ThermalAssetId);
                    var asset = assetElement.GetThermalAsset();
                    asset.ThermalConductivity = UnitUtils.ConvertToInternalUnits(2.0, UnitTypeId.WattsPerMeterKelvin);
                    asset.Density = UnitUtils.ConvertToInternalUnits(2000, UnitTypeId.KilogramsPerCubicMeter);
                    assetElement.SetThermalAsset(asset);
                    // Changing the latitude and the project position's angle is what sets the
                    // project-location-changed flag.
                    s.Document.ActiveProjectLocation.GetSiteLocation().Latitude = 0.5;
                    s.Document.ActiveProjectLocation.SetProjectPosition(XYZ.Zero, new ProjectPosition(0, 0, 0, 0.1));
                    // The section-box toggle is turned on before the far offset of the Other view
                    // changes, so that change is copied into Copypaste.Box.
                    Aw_Application._section_box_toggle_button.IsChecked = true;
                    All<View3D>(s.Document).Single(v => v.Name == "Other").get_Parameter(BuiltInParameter.VIEWER_BOUND_OFFSET_FAR).Set(10.0);
                    t.Commit();
                }
                Assert.Equal("Cuisine", s.Viewer.ReadByKey("update_data", "update_room_name", kitchen.Id.ToString()));
                Assert.NotEqual("1.75", s.Viewer.ReadByKey("material_update_g_value", "mat_update_conductivity", concrete.Id.ToString()));
                Assert.NotEqual("2400", s.Viewer.ReadByKey("material_update_g_value", "mat_update_density", concrete.Id.ToString()));
                Assert.Equal("0.5", s.Viewer.ReadByKey("material_update_g_value", "mat_update_thermal_resistance", concrete.Id.ToString()));
                Assert.True(Aw_Application._project_location_changed);
                Assert.NotNull(SectionBoxUpdateListener.Copypaste.Box);

                // A view whose section box is on keeps its own box when it changes while another view is active (nothing copied yet).
                SectionBoxUpdateListener.Copypaste.Box = null;
                var other = All<View3D>(s.Document).Single(v => v.Name == "Other");
                using (var t = new Transaction(s.Document, "section box"))
                {
                    t.Start();
                    other.SetSectionBox(new BoundingBoxXYZ { Min = XYZ.Zero, Max = new XYZ(2, 2, 2) });
                    t.Commit();
                }
                Assert.Equal(2, other.GetSectionBox().Max.Z, 6);

                // The section-box step follows the view being opened: off in a plan, on again back in a 3D view.
                s.ActiveUIDocument.ActiveView = All<ViewPlan>(s.Document)[0];
                Assert.False(Aw_Application._section_box_step.Enabled);
                s.ActiveUIDocument.ActiveView = other;
                Assert.True(Aw_Application._section_box_step.Enabled);
            }
        }
    }
}
