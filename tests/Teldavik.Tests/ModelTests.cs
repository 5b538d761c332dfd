// The model handed to the viewer as a node tree, the analysis results files, the dialogs and the
// shared parameters, through the add-in's own classes as the host stand-in drives them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using teldavik;
using Xunit;
using Application = System.Windows.Forms.Application;
using Form = System.Windows.Forms.Form;

namespace Teldavik.Tests
{
    public class ModelTests
    {
        /// <summary>Answers each modal dialog of type T that shows while the test runs, as a user would, from a timer of the dialog's loop.</summary>
        private sealed class Answer<T> : IDisposable where T : Form
        {
            /// <summary>
            /// The timer is the Windows Forms one, so it ticks on the UI thread and keeps ticking
            /// inside a modal dialog's own message loop; that is what lets the answer reach a
            /// dialog whose ShowDialog call is still blocking the test. It ticks every 30 ms.
            /// </summary>
            private readonly Timer _timer = new Timer { Interval = 30 };
            /// <summary>
            /// The number of distinct dialogs of type T answered so far; tests assert on it to
            /// prove a dialog opened exactly once.
            /// </summary>
            public int Count;

            public Answer(Action<T> answer)
            {
                // Each tick answers at most one dialog: the first visible modal T not yet marked
                // by this Answer.
                _timer.Tick += (s, e) =>
                {
                    var f = Application.OpenForms.OfType<T>().FirstOrDefault(x => x.Visible && x.Modal && !Equals(x.Tag, this));
                    if (f == null) return;
                    // Marking the dialog through its Tag stops the next ticks from answering the
                    // same window again while it closes. A new instance of T has a fresh Tag and
                    // is answered and counted again.
                    f.Tag = this;
                    Count++;
                    // A failing answer keeps only the first exception and cancels the dialog, so
                    // the modal loop ends instead of hanging the test.
                    try { answer(f); }
                    catch (Exception ex) { _error = _error ?? ex; f.DialogResult = DialogResult.Cancel; }
                };
                _timer.Start();
            }

            /// <summary>
            /// Holds the first exception thrown by the answer, so it can be raised on the test
            /// thread in Dispose.
            /// </summary>
            private Exception _error;

            public void Dispose()
            {
                // The timer is stopped before the error is raised, so no further dialogs are
                // answered after the using block. An answer's failure surfaces at the end of the
                // using block that created it.
                _timer.Dispose();
                if (_error != null) throw new InvalidOperationException("The answer to " + typeof(T).Name + " failed", _error);
            }
        }

        /// <summary>
        /// Searches the whole control tree by name. It throws unless exactly one control has that
        /// name, or if that control is not of type C.
        /// </summary>
        private static C Find<C>(Control root, string name) where C : Control => (C)root.Controls.Find(name, true).Single();

        private static string Export(string model)
        {
            // A fresh directory per call, named with the GUID in its 32-digit form, keeps tests
            // apart. Each test that calls this deletes the whole directory once its session is
            // closed.
            var dir = Path.Combine(Path.GetTempPath(), "teldavik-model-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // The file is named house.model; the luminous autonomy test expects its output under a
            // "house" folder beside it.
            var path = Path.Combine(dir, "house.model");
            File.WriteAllText(path, model);
            return path;
        }

        /// <summary>
        /// Reads the sample file again on every access, so tests can edit their copy of the text
        /// without affecting one another.
        /// </summary>
        private static string Sample => File.ReadAllText(AddinSession.SampleModel);

        /// <summary>A dialog box of the host makes the add-in send the model state, and the next idle sends the full model:
        /// the open model translated into the viewer's node tree, written as the viewer's XML to the document's temporary file.</summary>
        private static string SyncThroughDialogBoxAndIdle(AddinSession s, out int materialDialogs)
        {
            // The viewer's XML is expected in a file of the temporary directory named after the
            // document's title.
            var temp = Path.Combine(Path.GetTempPath(), s.Document.Title);
            // Deleting the file first ensures that the text read at the end was written by this
            // sync and not by an earlier test. File.Delete does not throw when the file is absent.
            File.Delete(temp);
            using (var export = new Answer<ExportConfigForm>(f => f.DialogResult = DialogResult.OK))
            using (var materials = new Answer<MaterialConfig>(f => f.DialogResult = DialogResult.OK))
            {
                // Both answers stay active across the dialog box and the idle, since either step
                // may open the export or the material dialog.
                s.Host.ShowDialogBox("TaskDialog_Save_File");
                s.Idle();
                // The export dialog must open exactly once per sync; the material dialog count is
                // handed back for the caller to judge.
                Assert.Equal(1, export.Count);
                materialDialogs = materials.Count;
            }
            return File.ReadAllText(temp);
        }

        [Fact]
        public void The_model_with_rooms_walls_windows_and_materials_reaches_the_viewer_as_a_node_tree()
        {
            using (var s = new AddinSession())
            {
                s.Open();
                Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, s.Run("SetObjectMode"));
                s.Idle();
                string xml = SyncThroughDialogBoxAndIdle(s, out int materialDialogs);

                Assert.Equal(1, materialDialogs);   // the energy model's materials lack their category: the material dialog asks
                Assert.StartsWith("<node id=\"0\" type=\"Document\"", xml);
                foreach (var name in new[] { "Kitchen", "Living room", "Wall 30", "Slab 20", "Roof 25", "Window 120", "Concrete", "Mineral wool", "TriangleMesh_VertexIndices" })
                    Assert.Contains(name, xml);
                // The sync records the document's path in the add-in's static model path.
                Assert.Equal(s.Document.PathName, Aw_Application._model_path);
                // A clean sync leaves no host dialogs behind.
                Assert.Empty(s.Host.Dialogs);
            }
        }

        [Fact]
        public void After_a_host_dialog_and_an_idle_the_viewer_holds_the_model_and_its_rooms()
        {
            using (var s = new AddinSession())
            {
                var doc = s.Open().Document;
                s.Run("SetObjectMode");
                s.Idle();
                // Starting the object mode and idling alone does not complete the transfer; the
                // host dialog box is what triggers it.
                Assert.False(Aw_Application.AW_transfer_class.Complete);

                s.Host.ShowDialogBoxThenIdle("TaskDialog_Save_File");
                Assert.True(Aw_Application.AW_transfer_class.Complete);
                string spaces = StringLookup.Lookup("", 58981);
                // The sample model has two rooms, Kitchen and Living room, so this lookup key
                // yields two nodes.
                Assert.Equal(2, Aw_Application.AW_transfer_class.GetNodeCount(spaces, "", ""));
                var kitchen = new FilteredElementCollector(doc).OfClass(typeof(SpatialElement)).Single(e => e.Name == "Kitchen");
                // Reading the node keyed by the kitchen's UniqueId gives back the room's name,
                // tying the viewer's tree to the host element.
                Assert.Equal("Kitchen", s.Viewer.ReadByKey(spaces, StringLookup.Lookup("", 59447), kitchen.UniqueId));
            }
        }

        [Fact]
        public void RoomLuminousAutonomy_after_a_sync_gives_each_room_of_the_model_an_image_type()
        {
            // Works on an exported copy, so the command's output folders are created inside a
            // directory the test deletes.
            var path = Export(Sample);
            using (var s = new AddinSession())
            {
                var doc = s.Open(path).Document;
                s.Run("SetObjectMode");
                s.Host.ShowDialogBoxThenIdle("TaskDialog_Save_File");

                Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, s.Run("RoomLuminousAutonomy"));
                var images = new FilteredElementCollector(doc).OfClass(typeof(ImageType)).Cast<ImageType>().Select(i => i.Path).OrderBy(p => p);
                var tmp = Path.Combine(Path.GetDirectoryName(path), "house", "tmp");
                // OrderBy sorts the image paths, so "Kitchen" comes before "Living room" whatever
                // order the command created them in. Each room gets one overheat.hdr under
                // house/tmp/<room name>.
                Assert.Equal(new[] { Path.Combine(tmp, "Kitchen", "overheat.hdr"), Path.Combine(tmp, "Living room", "overheat.hdr") }, images);
            }
            // Deleting the directory after the session is disposed removes the model copy and
            // everything the command wrote beside it, recursively.
            Directory.Delete(Path.GetDirectoryName(path), true);
        }

        [Fact]
        public void A_model_without_rooms_gives_a_tree_without_spaces()
        {
            // Drops every line that starts with "room" or "value", leaving walls, slabs and the
            // rest intact.
            var path = Export(string.Join("\n", Sample.Split('\n').Where(l => !l.StartsWith("room") && !l.StartsWith("value"))));
            using (var s = new AddinSession())
            {
                s.Open(path);
                s.Run("SetObjectMode");
                s.Idle();
                string xml = SyncThroughDialogBoxAndIdle(s, out _);

                Assert.Contains("type=\"Building\"", xml);
                Assert.Contains("Wall 30", xml);
                Assert.DoesNotContain("Kitchen", xml);
                Assert.NotEmpty(s.Host.Dialogs);   // the host refuses an energy model without rooms
            }
            Directory.Delete(Path.GetDirectoryName(path), true);
        }
    
        [Fact]
        public void Module_start_and_the_energy_model_create_their_shared_parameters()
        {
            using (var s = new AddinSession())
            {
                var doc = s.Open().Document;
                Assert.Null(doc.ProjectInformation.get_Parameter(Aw_Application._guid_ignored_categories_parameter));
                s.Run("SetObjectMode");
                s.Idle();   // the viewer's start (VisuStartup) creates the module parameters
                Assert.NotNull(doc.ProjectInformation.get_Parameter(Aw_Application._guid_ignored_categories_parameter));
                Assert.NotNull(doc.ProjectInformation.get_Parameter(Aw_Application._guid_meteo_info_parameter));
                Assert.NotNull(SharedParameterElement.Lookup(doc, Aw_Application._guid_composition_roof_parameter));

                // The analytical surface room parameter is absent after module start; only the
                // energy model preview creates it.
                Assert.Null(SharedParameterElement.Lookup(doc, Aw_Application._guid_analytical_surface_room_parameter));
                s.Run("PreviewEnergyModel");
                Assert.NotNull(SharedParameterElement.Lookup(doc, Aw_Application._guid_analytical_surface_room_parameter));
            }
        }

        [Fact]
        public void The_export_and_material_dialogs_open_with_their_controls_and_give_the_users_choices()
        {
            // Appends a material Plaster, a wall type WP with a single 0.02 layer of it, and a
            // wall W9 of that type, so the material dialog has a row with no thermal asset.
            var path = Export(Sample + "\nmaterial id=MP name=Plaster\nwalltype id=WP name=\"Wall P\" layers=MP:0.02\nwall id=W9 type=WP level=L0 from=0,10 to=5,10 height=3\n");
            using (var s = new AddinSession())
            {
                var doc = s.Open(path).Document;
                var translator = new aw_translator();
                var categories = new List<string>();
                using (new Answer<ExportConfigForm>(f =>
                {
                    // The category check boxes sit in tableLayoutPanel2; their texts are the
                    // category names the dialog offers.
                    var boxes = f.Controls.Find("tableLayoutPanel2", true).Single().Controls.OfType<CheckBox>().ToList();
                    categories.AddRange(boxes.Select(b => b.Text));
                    // The box is matched by the host's name for the Windows category, and Single
                    // fails unless exactly one box carries it.
                    boxes.Single(b => b.Text == doc.Settings.Categories.get_Item(BuiltInCategory.OST_Windows).Name).Checked = false;
                    f.DialogResult = DialogResult.OK;
                }))
                    translator.open_aw_config(doc);
                Assert.Contains(doc.Settings.Categories.get_Item(BuiltInCategory.OST_Walls).Name, categories);
                // The unchecked box carries through to the shared form that GetExportConfigForm
                // returns, while Walls stays exported.
                Assert.False(ExportConfigForm.GetExportConfigForm().IsExported(BuiltInCategory.OST_Windows, out _));
                Assert.True(ExportConfigForm.GetExportConfigForm().IsExported(BuiltInCategory.OST_Walls, out _));

                var materials = new FilteredElementCollector(doc).OfClass(typeof(Material)).Cast<Material>().ToList();
                var plaster = materials.Single(m => m.Name == "Plaster");
                var concrete = materials.Single(m => m.Name == "Concrete");
                // The MaterialThermalLayer answer is started before the material dialog, because
                // that dialog opens from a button click inside the MaterialConfig answer. Its own
                // timer then answers it from the nested modal loop.
                using (new Answer<MaterialThermalLayer>(f =>
                {
                    Assert.True(Find<ComboBox>(f, "cbxBehavior").Enabled);   // a composite envelope's behaviour can be picked
                    Find<TextBox>(f, "txtConductivity").Text = "0.5";
                    Find<TextBox>(f, "txtSpecificHeat").Text = "1000";
                    Find<TextBox>(f, "txtDensity").Text = "1200";
                    Find<Button>(f, "btnOK").PerformClick();
                }))
                using (var answer = new Answer<MaterialConfig>(f =>
                {
                    // Plaster lacks a thermal asset: its row has the button that opens the thermal layer dialog.
                    f.Controls.Find(plaster.Id.ToString(), true).OfType<Button>().Single().PerformClick();
                    // Index 3 is read back below as the integer 3 in the material category shared
                    // parameter.
                    f.Controls.Find(concrete.Id.ToString(), true).OfType<ComboBox>().Single().SelectedIndex = 3;
                    f.DialogResult = DialogResult.OK;
                }))
                {
                    translator.open_material_config(doc);
                    // On failure the message shows the count and the host dialogs that were
                    // raised.
                    Assert.True(answer.Count == 1, answer.Count + string.Join("\n", s.Host.Dialogs));
                }
                // Clicking OK in the thermal layer dialog gives Plaster a thermal asset, with the
                // conductivity entered above.
                Assert.NotEqual(ElementId.InvalidElementId, plaster.ThermalAssetId);
                Assert.True(((PropertySetElement)doc.GetElement(plaster.ThermalAssetId)).GetThermalAsset().ThermalConductivity > 0);
                Assert.Equal(3, concrete.get_Parameter(Aw_Application._guid_material_category_parameter).AsInteger());
            }
            Directory.Delete(Path.GetDirectoryName(path), true);
        }

        [Fact]
        public void The_export_dialog_opens_for_a_model_whose_3D_views_were_deleted()
        {
            // The active 3D view line is replaced by an active plan view, so the 3D views deleted
            // below include none that is active.
            var path = Export(Sample.Replace("view3d name=\"{3D}\" active=1", "plan id=P0 level=L0 name=\"Level 0\" active=1"));
            using (var s = new AddinSession())
            {
                var doc = s.Open(path).Document;
                using (var t = new Transaction(doc, "delete the 3D views"))
                {
                    t.Start();
                    // Every View3D element is removed, so the export dialog must open without any
                    // 3D view.
                    doc.Delete(new FilteredElementCollector(doc).OfClass(typeof(View3D)).ToElementIds());
                    t.Commit();
                }
                using (var answer = new Answer<ExportConfigForm>(f => f.DialogResult = DialogResult.OK))
                {
                    new aw_translator().open_aw_config(doc);
                    Assert.Equal(1, answer.Count);
                }
            }
            Directory.Delete(Path.GetDirectoryName(path), true);
        }

        [Fact]
        public void A_node_tree_with_a_parameter_of_empty_value_reads_back()
        {
            // An element with no text, as _name here, must read back as an empty string and not as
            // null, next to a parameter with a value.
            var node = aw_node.Create("<ROOT_ELEMENT_NAME><node id=\"ROOT_NODE_ID\" type=\"Material\"><_name></_name><_density>2400</_density></node></ROOT_ELEMENT_NAME>");
            Assert.NotNull(node);
            Assert.Equal("", node.get_parameter("_name")._value);
            Assert.Equal("2400", node.get_parameter("_density")._value);
        }

        [Fact]
        public void The_analysis_dialogs_and_message_boxes_open_with_their_controls_and_return_what_their_callers_read()
        {
            using (var s = new AddinSession())
            {
                var doc = s.Open().Document;
                using (new Answer<RoomAnalysisConfigForm>(f => { Find<ComboBox>(f, "comboBoxAnalysisType").SelectedIndex = 1; f.DialogResult = DialogResult.OK; }))
                using (var room = new RoomAnalysisConfigForm())
                {
                    Assert.Equal(DialogResult.OK, room.ShowDialog());
                    Assert.Equal(RoomAnalysisType.LightingComfort, room.AnalysisType);
                    Assert.Equal(Aw_Application._guid_luminous_comfort_room_parameter, room.AnalysisTypeGuid);
                    Find<ComboBox>(room, "comboBoxAnalysisType").SelectedIndex = 0;   // the dialog remembers the choice: back to the first
                }

                using (new Answer<SolarMapConfForm>(f => f.DialogResult = DialogResult.OK))
                using (var solar = new SolarMapConfForm(doc))
                {
                    Assert.Equal(DialogResult.OK, solar.ShowDialog());
                    // By default the solar map filter includes the walls category and leaves the
                    // windows frame unchecked.
                    Assert.Contains((long)BuiltInCategory.OST_Walls, solar.GetFilter());
                    Assert.False(solar.IsWindowsFrameChecked());
                }

                // Cancelling the light map dialog returns Cancel from ShowDialog.
                using (new Answer<LightMapConfigForm>(f => f.DialogResult = DialogResult.Cancel))
                using (var light = new LightMapConfigForm())
                    Assert.Equal(DialogResult.Cancel, light.ShowDialog());

                using (new Answer<AnalysisResultForm>(f => f.DialogResult = DialogResult.OK))
                using (var results = new AnalysisResultForm())
                {
                    results.AddImportData("a.json", "Solar", "Sun", "{3D}", doc.ActiveView.UniqueId, AnalysisResultType.SolarMap, 0, true);
                    results.AddImportData("b.json", "Light", "Day", "{3D}", doc.ActiveView.UniqueId, AnalysisResultType.LightMap, 1, false);
                    Assert.Equal(DialogResult.OK, results.ShowDialog(true, new List<AnalysisResultData>()));
                    // Of the two imports, only the first, added with true as its last argument,
                    // comes back from GetResultPaths.
                    Assert.Equal(new[] { "a.json" }, results.GetResultPaths());
                }

                // Answer<Form> matches any modal form, so it catches the message window that
                // AskMessage shows; cancelling it makes AskMessage return false.
                using (new Answer<Form>(f => f.DialogResult = DialogResult.Cancel))
                    Assert.False(Aw_Application.AskMessage("Proceed?"));
                // Clicking the accept button makes AskMessage return true. The same Answer then
                // also closes the new window that ShowMessage opens, since it is a different
                // instance with an unmarked Tag.
                using (new Answer<Form>(f => f.AcceptButton.PerformClick()))
                {
                    Assert.True(Aw_Application.AskMessage("Proceed?", true));
                    Aw_Application.ShowMessage("Done");
                }
            }
        }
    }
}
