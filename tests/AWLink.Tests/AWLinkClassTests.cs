/*
 * Drives AWLinkClass through its public calls as a CAD add-in would. Each test gets a fresh link
 * and its own temp folder, and InitAW receives native pointers to the five recording delegates.
 * The assertions then read back what those delegates collected in events, nodeParams and
 * ribbonUpdates. Dispose tears the link down and deletes the folder. A link whose InitAW failed or
 * never ran is expected to answer false, 0 or -1, or to leave ref arguments untouched, rather than
 * throw.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using AWLink;
using Xunit;

namespace AWLink.Tests
{
    public class AWLinkClassTests : IDisposable
    {
        // Callback shapes as the CAD add-in declares them.
        public delegate void UpdateRibbonLayoutDelegate();
        public delegate void UpdateEventDelegate(string event_name, string event_data);
        public delegate void UpdateNodeParameterDelegate(string node_name, string parameter_name, string unique_id, string str_value);
        public delegate void UpdateSelectionDelegate(string selection, bool add_selection);
        public delegate void UpdateGlobalProgressBarDelegate();

        /// <summary>
        /// Event names from the event callback, plus "selection:" and "progress" entries from two
        /// other callbacks, in arrival order.
        /// </summary>
        private readonly List<string> events = new List<string>();
        /// <summary>
        /// Each parameter callback is stored as "node|parameter|uid|value", so one Contains check
        /// covers all four arguments.
        /// </summary>
        private readonly List<string> nodeParams = new List<string>();
        private int ribbonUpdates;
        /// <summary>
        /// The delegates are held in fields because InitAW only gets function pointers to them; a
        /// delegate that nothing references could be collected while the link still calls through
        /// its pointer.
        /// </summary>
        private readonly UpdateRibbonLayoutDelegate ribbon;
        private readonly UpdateEventDelegate evt;
        private readonly UpdateNodeParameterDelegate nodeParam;
        private readonly UpdateSelectionDelegate selection;
        private readonly UpdateGlobalProgressBarDelegate progress;
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder, which is
        /// also passed to InitAW as the app-data path.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "awlink-" + Guid.NewGuid().ToString("N"));
        private readonly AWLinkClass link = new AWLinkClass();

        public AWLinkClassTests()
        {
            // Assigned in the constructor because the lambdas use instance members, which field
            // initializers cannot reference.
            ribbon = () => ribbonUpdates++;
            evt = (n, d) => events.Add(n);
            nodeParam = (n, p, u, v) => nodeParams.Add(n + "|" + p + "|" + u + "|" + v);
            selection = (s, a) => events.Add("selection:" + s);
            progress = () => events.Add("progress");
        }

        public void Dispose()
        {
            link.Dispose();
            if (Directory.Exists(dir))
                Directory.Delete(dir, true);
        }

        private int Init(string appDataPath)
        {
            // Every call passes the same two file names and the five delegates as native pointers;
            // only the app-data path varies.
            return link.InitAW(IntPtr.Zero, "viewer.dll", "qt.conf.rcc",
                Marshal.GetFunctionPointerForDelegate(ribbon), Marshal.GetFunctionPointerForDelegate(evt),
                Marshal.GetFunctionPointerForDelegate(nodeParam), Marshal.GetFunctionPointerForDelegate(selection),
                Marshal.GetFunctionPointerForDelegate(progress), appDataPath);
        }

        [Fact]
        public void InitAW_creates_the_viewer_and_its_startup_event_reaches_the_callback()
        {
            // A nonzero result means the viewer started; InitAW is also expected to create the
            // app-data folder.
            Assert.NotEqual(0, Init(dir));
            Assert.True(link.IsAppInitialized());
            Assert.True(link.client_connected_state());
            Assert.Contains("VisuStartup", events);
            Assert.True(ribbonUpdates > 0);
            Assert.True(Directory.Exists(dir));
            // Not a licensed viewer.
            Assert.False(link.IsPremiumVersion() || link.IsProfessionalVersion() || link.IsDev() || link.CheckArch("re2020"));
            Assert.True(link.isRestrictedMode());
        }

        [Fact]
        public void InitAW_answers_0_and_leaves_no_viewer_when_the_viewer_cannot_start()
        {
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "file");
            File.WriteAllText(file, "");
            // The app-data path lies under a regular file, so no folder can be made there and the
            // viewer cannot start.
            Assert.Equal(0, Init(Path.Combine(file, "sub")));
            Assert.False(link.IsAppInitialized());
            // -1 is what the selection mode reads when no viewer exists.
            Assert.Equal(-1, link.GetSelectionMode());
        }

        [Fact]
        public void Undo_and_redo_step_back_and_forth_over_an_edit()
        {
            Init(dir);
            Assert.False(link.CanUndo());
            // Two writes to the same parameter give one undo step, from B back to A.
            link.WriteParameterByNodeUniqueId("Transfer.Include.RT12", "Name", "A", "uid-1");
            link.WriteParameterByNodeUniqueId("Transfer.Include.RT12", "Name", "B", "uid-1");
            Assert.True(link.CanUndo());

            link.Undo();
            string name = "";
            link.Get("Transfer.Include.RT12", "Name", ref name);
            Assert.Equal("A", name);
            Assert.True(link.CanRedo());
            // Undo reports the restored value through the node-parameter callback, not only
            // through Get.
            Assert.Contains("Transfer.Include.RT12|Name|uid-1|A", nodeParams);

            link.Redo();
            link.Get("Transfer.Include.RT12", "Name", ref name);
            Assert.Equal("B", name);
            Assert.False(link.CanRedo());
        }

        [Fact]
        public void Selection_mode_is_set_and_read_back()
        {
            Init(dir);
            // A fresh viewer starts in selection mode 0, and a change is also announced as an
            // UpdateSelectList event.
            Assert.Equal(0, link.GetSelectionMode());
            Assert.True(link.SetSelectionMode(5));
            Assert.Equal(5, link.GetSelectionMode());
            Assert.Contains("UpdateSelectList", events);
        }

        [Fact]
        public void Simulations_pause_and_run()
        {
            Init(dir);
            link.PauseSimulations();
            Assert.True(link.AreSimulationsPaused());
            Assert.False(link.isSimulationRunning());
            link.RunSimulations();
            Assert.False(link.AreSimulationsPaused());
            Assert.True(link.isSimulationRunning());
        }

        [Fact]
        public void The_model_is_saved_to_a_file_and_names_the_title()
        {
            Init(dir);
            link.WriteParameterByNodeUniqueId("Transfer.Include.RT12", "Name", "Zone 1", "uid-1");
            string path = Path.Combine(dir, "model.aw");
            Assert.True(link.SaveAWFile(path));
            // The saved file holds the written name as text.
            Assert.Contains("Zone 1", File.ReadAllText(path));
            string title = "";
            link.GetTitle(ref title);
            // The title is the saved file's name without its extension.
            Assert.Equal("model", title);
            // Saving into a folder that does not exist returns false.
            Assert.False(link.SaveAsAWFile(Path.Combine(dir, "missing", "x.aw")));
        }

        [Fact]
        public void Node_parameters_are_written_and_nodes_counted_with_filters()
        {
            Init(dir);
            link.WriteParameterByNodeUniqueId("Transfer.Include.ACV", "Type", "zone", "uid-1");
            link.WriteParameterByNodeUniqueId("Transfer.Include.ACV", "Type", "wall", "uid-2");
            link.WriteParameterByNodeUniqueId("Transfer.Include.ACV", "Name", "Z", "uid-1");
            // An empty filter counts every node of the type: uid-1 and uid-2 give 2. Filtering on
            // Type=wall keeps uid-2 alone, and writing Name to uid-1 again adds no node.
            Assert.Equal(2, link.GetNodeCount("Transfer.Include.ACV", "", ""));
            Assert.Equal(1, link.GetNodeCount("Transfer.Include.ACV", "Type", "wall"));
            Assert.Equal(0, link.GetNodeCount("Transfer.Include.RT5", "", ""));
            // A write with an empty node name is refused.
            Assert.False(link.WriteParameterByNodeUniqueId("", "Name", "x", "uid-3"));

            string value = "";
            // Index 1 picks the second node written, uid-2, whose Type is wall.
            link.GetObject("Transfer.Include.ACV", "Type", ref value, "", "", 1);
            Assert.Equal("wall", value);
            Assert.True(link.GetProperty("Transfer.Include.ACV", "Name", out value, "uid-1"));
            Assert.Equal("Z", value);
        }

        [Fact]
        public void Element_ids_pushed_to_the_viewer_are_read_back()
        {
            Init(dir);
            // The ids and guids go in as semicolon-separated strings, and the guids come back
            // exactly as given.
            link.SetThermalBridgeUids("1;2", "a;b");
            string guids = "";
            link.GetThermalBridgeGuids(ref guids);
            Assert.Equal("a;b", guids);
        }

        [Fact]
        public void DeleteApp_and_Dispose_twice_are_harmless()
        {
            Init(dir);
            // A second DeleteApp and a second Dispose must both be no-ops, and a disposed link
            // answers -1 just like one that was never initialized.
            link.DeleteApp();
            link.DeleteApp();
            Assert.False(link.IsAppInitialized());
            link.Dispose();
            link.Dispose();
            Assert.Equal(-1, link.GetSelectionMode());
        }

        [Fact]
        public void A_link_InitAW_never_created_answers_false_0_or_minus_1()
        {
            string text = "kept";
            Assert.False(link.IsAppInitialized());
            Assert.False(link.SaveAWFile("x.aw"));
            Assert.False(link.SetSelectionMode(2));
            Assert.Equal(-1, link.GetSelectionMode());
            Assert.Equal(0, link.GetNodeCount("Transfer.Include.RT12", "", ""));
            Assert.False(link.WriteParameterByNodeUniqueId("n", "p", "v", "u"));
            // Every state query answers false without a viewer, Complete included.
            Assert.False(link.CanUndo() || link.AreSimulationsPaused() || link.client_connected_state() || link.Complete);
            Assert.Equal(IntPtr.Zero, link.GetMainWindowHandle());
            // These calls must return without throwing and, as the following asserts show, leave
            // ref arguments as they were.
            link.Undo();
            link.PauseSimulations();
            link.SetThermalBridgeUids("1", "a");
            link.GetThermalBridgeGuids(ref text);
            link.Get("n", "p", ref text);
            Assert.Equal("kept", text);
            // GetProperty still sets its out argument when it fails, to an empty string.
            Assert.False(link.GetProperty("n", "p", out text, "u"));
            Assert.Equal("", text);
        }
    }
}
