// Stand-in for the native 3D viewer behind part 033 (AWLink): a managed fake viewer object keeping the state
// the wrapper's calls read back. It is not a licensed viewer: every edition, licence and module answer is off,
// always (Exports answers them).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace NativeViewer
{
    // Callback shapes the viewer calls back into its host (as handed to InitAW).
    public delegate void RibbonCallback();
    public delegate void EventCallback(string event_name, string event_data);
    public delegate void NodeParameterCallback(string node_name, string parameter_name, string unique_id, string str_value);
    public delegate void SelectionCallback(string selection, bool add_selection);
    public delegate void ProgressCallback();

    public sealed class Viewer
    {
        public IntPtr HostWindow;
        public string DllPath, QtConfRccFile, AppDataPath;
        public bool Initialized, Visible = true, RevitHidden, Enabled = true, Focused, MenusVisible = true, BarVisible = true;
        public bool ClippingPlane, ChildrenVisible = true, Snipping, Mirrored2D, MouseCaptured;
        public int Width, Height, SelectionMode;
        public bool SimulationsPaused, SimulationsEnded;
        public string CurrentFile = "", OpenedItem = "", EditedItem = "", EditedUniqueId = "";
        public readonly List<string> Log = new List<string>();
        public readonly List<string> ShownDialogs = new List<string>();
        public readonly List<string> Commands = new List<string>();
        public readonly Dictionary<string, bool> Toggles = new Dictionary<string, bool>();
        public readonly Dictionary<string, string> Environment = new Dictionary<string, string>();
        public readonly Dictionary<string, string> Properties = new Dictionary<string, string>();
        public string MaterialUids = "";
        public string[] ThermalBridgeUids = { "", "" }, OpeningUids = { "", "" }, PanelUids = { "", "" };
        public readonly List<string[]> SolarReceivers = new List<string[]>();
        // Project state (off: neither a recovered nor a proof-of-concept project) and model data the CAD side reads:
        // thermal bridges ("id~name~connexion~{..}~{..}~{..}~xs~ys~zs~xe~ye~ze"), PV panels (one '~' record each),
        // constructions lacking a thermal asset (9 fields each), room heat maps by result id ("x y z;x y z;...").
        public bool RecupProjet, PocProjet;
        public readonly List<string> ThermalBridges = new List<string>();
        public readonly List<string> PVPanels = new List<string>();
        public readonly List<string[]> MissingThermalAssets = new List<string[]>();
        public readonly Dictionary<string, string> HeatMaps = new Dictionary<string, string>();
        public double[] Camera = new double[7];
        // The model's space nodes and their name parameter, under the names the CAD side sends them (the opaque
        // tokens its hidden-string holder gives for them; nothing is decoded).
        public const string SpaceNode = "0000e665-0000-0000-0000-000000000000", NameParameter = "0000e837-0000-0000-0000-000000000000";

        // Model data: node path -> objects, each with its key (CAD unique id or element id) and parameters.
        public sealed class Item
        {
            public string Key;
            public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        }
        public readonly Dictionary<string, List<Item>> Nodes = new Dictionary<string, List<Item>>();

        private sealed class Edit
        {
            public string Node, Key, Parameter, Before, After;
        }
        private readonly Stack<Edit> undo = new Stack<Edit>();
        private readonly Stack<Edit> redo = new Stack<Edit>();

        private Delegate ribbonCb, eventCb, nodeParamCb, selectionCb, progressCb;

        // ---- start-up / callbacks ----

        public int Init(IntPtr appHwnd, string dllPath, string qtconfRccFile, IntPtr ribbon, IntPtr evt, IntPtr nodeParam,
            IntPtr selection, IntPtr progress, string appDataPath)
        {
            try
            {
                // The viewer works in its application data folder; no folder, no viewer.
                if (!string.IsNullOrEmpty(appDataPath))
                    Directory.CreateDirectory(appDataPath);
            }
            catch (Exception)
            {
                return 0;
            }
            HostWindow = appHwnd;
            DllPath = dllPath;
            QtConfRccFile = qtconfRccFile;
            AppDataPath = appDataPath;
            ribbonCb = ToDelegate(ribbon, typeof(RibbonCallback));
            eventCb = ToDelegate(evt, typeof(EventCallback));
            nodeParamCb = ToDelegate(nodeParam, typeof(NodeParameterCallback));
            selectionCb = ToDelegate(selection, typeof(SelectionCallback));
            progressCb = ToDelegate(progress, typeof(ProgressCallback));
            Initialized = true;
            RaiseEvent("VisuStartup", "");
            RaiseRibbon();
            return 1;
        }

        private static Delegate ToDelegate(IntPtr fn, Type type)
        {
            return fn == IntPtr.Zero ? null : Marshal.GetDelegateForFunctionPointer(fn, type);
        }

        private void RaiseRibbon() { ribbonCb?.DynamicInvoke(); }
        private void RaiseEvent(string name, string data) { eventCb?.DynamicInvoke(name, data); }
        private void RaiseProgress() { progressCb?.DynamicInvoke(); }

        public void Stop()
        {
            Initialized = false;
            ribbonCb = eventCb = nodeParamCb = selectionCb = progressCb = null;
        }

        // ---- selection ----

        public bool SetSelectionMode(int mode)
        {
            if (mode < 0)
                return false;
            SelectionMode = mode;
            // A new mode starts with an empty selection.
            selectionCb?.DynamicInvoke("", false);
            RaiseEvent("UpdateSelectList", "");
            RaiseRibbon();
            return true;
        }

        // ---- simulations ----

        public void PauseSimulations(bool paused)
        {
            SimulationsPaused = paused;
            if (!paused)
                SimulationsEnded = false;
            RaiseRibbon();
        }

        // ---- model data and its history ----

        private List<Item> NodeItems(string node)
        {
            List<Item> items;
            Nodes.TryGetValue(node ?? "", out items);
            return items ?? new List<Item>();
        }

        private static bool Matches(Item item, string filterName, string filterValue)
        {
            if (string.IsNullOrEmpty(filterName))
                return true;
            string v;
            return item.Values.TryGetValue(filterName, out v) && v == (filterValue ?? "");
        }

        public int Count(string node, string filterName, string filterValue)
        {
            return NodeItems(node).Count(i => Matches(i, filterName, filterValue));
        }

        /// <summary>Value of a parameter of the index-th object of a node passing the filter; null if none.</summary>
        public string Query(string node, string parameter, string filterName, string filterValue, int index)
        {
            Item item = NodeItems(node).Where(i => Matches(i, filterName, filterValue)).Skip(index).FirstOrDefault();
            string v = null;
            if (item != null)
                item.Values.TryGetValue(parameter ?? "", out v);
            return v;
        }

        public string ReadByKey(string node, string parameter, string key)
        {
            Item item = NodeItems(node).FirstOrDefault(i => i.Key == key);
            string v = null;
            if (item != null)
                item.Values.TryGetValue(parameter ?? "", out v);
            return v;
        }

        /// <summary>Writes a parameter of the object of a node with that key (added if new) as one undoable edit.</summary>
        public bool Write(string node, string parameter, string value, string key)
        {
            if (string.IsNullOrEmpty(node) || string.IsNullOrEmpty(parameter))
                return false;
            var edit = new Edit { Node = node, Key = key ?? "", Parameter = parameter, Before = ReadByKey(node, parameter, key ?? ""), After = value ?? "" };
            Apply(edit.Node, edit.Key, edit.Parameter, edit.After);
            undo.Push(edit);
            redo.Clear();
            RaiseEvent("UpdateDisplayState", "");
            RaiseRibbon();
            return true;
        }

        private void Apply(string node, string key, string parameter, string value)
        {
            List<Item> items;
            if (!Nodes.TryGetValue(node, out items))
                Nodes[node] = items = new List<Item>();
            Item item = items.FirstOrDefault(i => i.Key == key);
            if (item == null)
                items.Add(item = new Item { Key = key });
            if (value == null)
                item.Values.Remove(parameter);
            else
                item.Values[parameter] = value;
        }

        public bool CanUndo { get { return undo.Count > 0; } }
        public bool CanRedo { get { return redo.Count > 0; } }

        public void Undo() { Step(undo, redo, true); }
        public void Redo() { Step(redo, undo, false); }

        private void Step(Stack<Edit> from, Stack<Edit> to, bool back)
        {
            if (from.Count == 0)
                return;
            Edit edit = from.Pop();
            string value = back ? edit.Before : edit.After;
            Apply(edit.Node, edit.Key, edit.Parameter, value);
            to.Push(edit);
            // The host hears of the value the viewer now holds.
            nodeParamCb?.DynamicInvoke(edit.Node, edit.Parameter, edit.Key, value ?? "");
            RaiseEvent("UpdateDisplayState", "");
            RaiseRibbon();
        }

        public bool CloseModel()
        {
            Nodes.Clear();
            undo.Clear();
            redo.Clear();
            CurrentFile = "";
            OpenedItem = EditedItem = EditedUniqueId = "";
            RaiseEvent("ModelReset", "");
            return true;
        }

        public bool CloseEdition()
        {
            bool editing = EditedItem.Length > 0;
            EditedItem = EditedUniqueId = "";
            return editing;
        }

        // ---- files ----

        /// <summary>Writes the model (node, key, parameter, value per line) to the file; false if it can't be written.</summary>
        public bool WriteModel(string path, bool becomesCurrent)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            RaiseProgress();
            var sb = new StringBuilder();
            foreach (var node in Nodes)
                foreach (Item item in node.Value)
                    foreach (var p in item.Values)
                        sb.Append(Escape(node.Key)).Append('\t').Append(Escape(item.Key)).Append('\t')
                          .Append(Escape(p.Key)).Append('\t').Append(Escape(p.Value)).Append('\n');
            try
            {
                File.WriteAllText(path, sb.ToString(), Encoding.UTF8);
            }
            catch (Exception)
            {
                return false;
            }
            if (becomesCurrent)
                CurrentFile = path;
            RaiseEvent("UpdateUploadButtonState", "");
            return true;
        }

        private static string Escape(string s)
        {
            return (s ?? "").Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\n", "\\n");
        }

        /// <summary>
        /// Luminous autonomy of the model's rooms: the stand-in computes none and leaves a blank placeholder image per
        /// room (path/room name/overheat.hdr); false if the folders can't be written.
        /// </summary>
        public bool RoomLuminousAutonomy(string path)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            try
            {
                foreach (Item room in NodeItems(SpaceNode))
                {
                    string name;
                    if (!room.Values.TryGetValue(NameParameter, out name) || name.Length == 0)
                        continue;
                    Directory.CreateDirectory(Path.Combine(path, name));
                    File.WriteAllBytes(Path.Combine(path, name, "overheat.hdr"), new byte[0]);
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        public string Title
        {
            get { return CurrentFile.Length == 0 ? "" : Path.GetFileNameWithoutExtension(CurrentFile); }
        }

        // ---- toggles ----

        public bool ToggleState(string name)
        {
            bool on;
            Toggles.TryGetValue(name ?? "", out on);
            return on;
        }

        public bool Toggle(string name)
        {
            bool on = !ToggleState(name);
            Toggles[name ?? ""] = on;
            RaiseRibbon();
            return on;
        }

        // ---- messages ----

        public void AddLog(string message)
        {
            Log.Add(message ?? "");
        }

        public string LastMessage
        {
            get { return Log.Count == 0 ? "" : Log[Log.Count - 1]; }
        }
    }
}
