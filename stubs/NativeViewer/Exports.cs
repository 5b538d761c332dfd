// Stand-in for the native viewer's exported functions that part 033 (AWLink) calls on a `fi*`: each finds the
// managed fake viewer (NativeViewer.Viewer) registered for that block, reads the wrapper's native text
// (UTF-16, as made by Marshal.StringToCoTaskMemUni), and returns text as a CoTaskMem block the wrapper frees.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace NativeViewer
{
    public static unsafe class Exports
    {
        private static readonly Dictionary<IntPtr, Viewer> viewers = new Dictionary<IntPtr, Viewer>();

        /// <summary>The fake viewer living at a block, or null (never created or deleted).</summary>
        public static Viewer Find(void* p)
        {
            lock (viewers)
            {
                Viewer v;
                viewers.TryGetValue(new IntPtr(p), out v);
                return v;
            }
        }

        private static string S(void* t) { return t == null ? null : Marshal.PtrToStringUni(new IntPtr(t)); }
        private static void* T(string s) { return s == null ? null : Marshal.StringToCoTaskMemUni(s).ToPointer(); }
        private static bool Out(void** target, string s) { if (target != null) *target = T(s); return s != null; }

        // ---- creation / deletion ----

        public static int AWLink_WebGl2_InitAW(fi* p, IntPtr appHwnd, void* dllPath, void* qtconfRccFile, IntPtr ribbonCb, IntPtr eventCb,
            IntPtr nodeParamCb, IntPtr selectionCb, IntPtr progressCb, void* appDataPath)
        {
            var v = new Viewer();
            lock (viewers)
                viewers[new IntPtr(p)] = v;
            return v.Init(appHwnd, S(dllPath), S(qtconfRccFile), ribbonCb, eventCb, nodeParamCb, selectionCb, progressCb, S(appDataPath));
        }

        public static void AWLink_WebGl2_Delete(fi* p)
        {
            Viewer v = Find(p);
            lock (viewers)
                viewers.Remove(new IntPtr(p));
            v?.Stop();
        }

        public static bool AWLink_WebGl2_IsAppInitialized(fi* p) { return Find(p)?.Initialized == true; }
        public static bool AWLink_WebGl2_InitArchICAD(fi* p) { return false; }
        public static bool AWLink_WebGl2_ClientConnectedState(fi* p) { return Find(p)?.Initialized == true; }

        // ---- edition / licence: not a licensed viewer, no edition, no module, always ----

        public static bool AWLink_WebGl2_IsStandardVersion(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsProfessionalVersion(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsPremiumVersion(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsDemo(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsUKVersion(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsEducation(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsDev(fi* p) { return false; }
        public static bool AWLink_WebGl2_CheckArch(fi* p, void* arch) { return false; }
        public static bool AWLink_WebGl2_CheckVersion(fi* p, void* module) { return false; }
        public static bool AWLink_WebGl2_IsPluginActive(fi* p, void* plugin) { return false; }
        public static bool AWLink_WebGl2_IsRestrictedMode(fi* p) { return Find(p) != null; }

        public static bool AWLink_WebGl2_IsRecupProjet(fi* p) { return Find(p)?.RecupProjet == true; }
        public static bool AWLink_WebGl2_IsPocProjet(fi* p) { return Find(p)?.PocProjet == true; }

        public static void AWLink_WebGl2_GetAppInfo(fi* p, void** version, void** release, void** appname)
        {
            AssemblyName name = typeof(Viewer).Assembly.GetName();
            Out(version, name.Version.ToString());
            Out(release, name.Version.Revision.ToString());
            Out(appname, name.Name);
        }

        // The stand-in holds no encoded files.
        public static void* AWLink_WebGl2_GetDecodedFile(fi* p, void* path) { return null; }

        // ---- window ----

        public static void AWLink_WebGl2_HideAW(fi* p) { Viewer v = Find(p); if (v != null) v.Visible = false; }
        public static void AWLink_WebGl2_ShowAW(fi* p) { Viewer v = Find(p); if (v != null) v.Visible = true; }
        public static bool AWLink_WebGl2_IsVisible(fi* p) { return Find(p)?.Visible == true; }
        public static void AWLink_WebGl2_SetIsRevitHidden(fi* p, bool hidden) { Viewer v = Find(p); if (v != null) v.RevitHidden = hidden; }
        public static void AWLink_WebGl2_SetAWEnabled(fi* p, bool enabled) { Viewer v = Find(p); if (v != null) v.Enabled = enabled; }
        public static void AWLink_WebGl2_FocusWindow(fi* p) { Viewer v = Find(p); if (v != null) v.Focused = true; }
        public static bool AWLink_WebGl2_HasFocus(fi* p) { return Find(p)?.Focused == true; }
        public static void AWLink_WebGl2_ResizeWindow(fi* p, int w, int h) { Viewer v = Find(p); if (v != null) { v.Width = w; v.Height = h; } }
        public static void AWLink_WebGl2_ReparentWindow(fi* p, void* hwnd) { Viewer v = Find(p); if (v != null) v.HostWindow = new IntPtr(hwnd); }
        public static void AWLink_WebGl2_ToggleMenus(fi* p, bool visible) { Viewer v = Find(p); if (v != null) v.MenusVisible = visible; }
        public static void AWLink_WebGl2_ToggleBar(fi* p) { Viewer v = Find(p); if (v != null) v.BarVisible = !v.BarVisible; }
        public static void AWLink_WebGl2_ToggleClippingPlane(fi* p) { Viewer v = Find(p); if (v != null) v.ClippingPlane = !v.ClippingPlane; }
        public static void AWLink_WebGl2_DoSnipping(fi* p, bool on) { Viewer v = Find(p); if (v != null) v.Snipping = on; }
        public static void AWLink_WebGl2_RestoreMouse(fi* p) { Viewer v = Find(p); if (v != null) v.MouseCaptured = false; }
        // The stand-in draws no window of its own, so there is nothing to fit to the host.
        public static void AWLink_WebGl2_ResizeMainWindow(fi* p) { }
        public static void AWLink_WebGl2_Trigger2DMirrored(fi* p) { Viewer v = Find(p); if (v != null) v.Mirrored2D = !v.Mirrored2D; }
        public static void* AWLink_WebGl2_GetTitle(fi* p) { return Find(p) is Viewer v ? T(v.Title) : null; }

        // The main element is the viewer's block; its window is the host window it is embedded in.
        public static long AWLink_WebGl2_GetMainElement(fi* p) { return Find(p) != null ? (long)p : 0; }
        public static IntPtr AWLink_WebGl2_GetMainElementWindowHandle(long element)
        {
            Viewer v = element == 0 ? null : Find((void*)element);
            return v == null ? IntPtr.Zero : v.HostWindow;
        }

        public static void AWLink_WebGl2_SyncCamera(fi* p, double px, double py, double pz, double dx, double dy, double dz, double zoom)
        {
            Viewer v = Find(p);
            if (v != null)
                v.Camera = new[] { px, py, pz, dx, dy, dz, zoom };
        }

        // ---- panels, dialogs, items, commands ----

        public static void AWLink_WebGl2_ShowAboutPanel(fi* p) { Find(p)?.ShownDialogs.Add("about"); }
        public static void AWLink_WebGl2_ShowLicensePanel(fi* p) { Find(p)?.ShownDialogs.Add("license"); }
        public static void AWLink_WebGl2_ShowRT12Evaluation(fi* p) { Find(p)?.ShownDialogs.Add("rt12"); }
        public static bool AWLink_WebGl2_ShowDialog(fi* p, void* name) { Viewer v = Find(p); v?.ShownDialogs.Add(S(name)); return v != null; }
        public static void AWLink_WebGl2_ExecuteAddInCommand(fi* p, void* cmd) { Find(p)?.Commands.Add(S(cmd)); }
        public static void AWLink_WebGl2_RunCommand(fi* p, void* cmd) { Find(p)?.Commands.Add(S(cmd)); }

        public static bool AWLink_WebGl2_OpenItem(fi* p, void* name) { return AWLink_WebGl2_OpenItem2(p, name, null); }
        public static bool AWLink_WebGl2_OpenItem2(fi* p, void* name, void* parent)
        {
            Viewer v = Find(p);
            if (v == null)
                return false;
            string parentName = S(parent);
            v.OpenedItem = string.IsNullOrEmpty(parentName) ? S(name) : parentName + "." + S(name);
            return true;
        }

        public static bool AWLink_WebGl2_EditItem(fi* p, void* name, void* uid)
        {
            Viewer v = Find(p);
            if (v == null)
                return false;
            v.EditedItem = S(name) ?? "";
            v.EditedUniqueId = S(uid) ?? "";
            return true;
        }

        public static bool AWLink_WebGl2_GetItemStatus(fi* p, void* name) { return Find(p)?.ToggleState(S(name)) == true; }
        public static bool AWLink_WebGl2_GetToggleState(fi* p, void* name) { return Find(p)?.ToggleState(S(name)) == true; }
        public static bool AWLink_WebGl2_ToggleItem(fi* p, void* name) { return Find(p)?.Toggle(S(name)) == true; }
        public static bool AWLink_WebGl2_CloseModel(fi* p) { return Find(p)?.CloseModel() == true; }
        public static bool AWLink_WebGl2_CloseEdition(fi* p) { return Find(p)?.CloseEdition() == true; }
        public static bool AWLink_WebGl2_HideChildren(fi* p) { Viewer v = Find(p); if (v != null) v.ChildrenVisible = false; return v != null; }
        public static bool AWLink_WebGl2_ShowChildren(fi* p) { Viewer v = Find(p); if (v != null) v.ChildrenVisible = true; return v != null; }

        // ---- messages ----

        public static void AWLink_WebGl2_LogMessage(fi* p, void* text) { Find(p)?.AddLog(S(text)); }
        public static void AWLink_WebGl2_AddWarningMessage(fi* p, void* text) { Find(p)?.AddLog(S(text)); }
        public static void AWLink_WebGl2_ErrorMessageBox(fi* p, void* text) { Find(p)?.AddLog(S(text)); }
        // No one is there to answer, so nothing is confirmed.
        public static bool AWLink_WebGl2_InfosMessageBox(fi* p, void* text, bool wantToExecute) { Find(p)?.AddLog(S(text)); return false; }
        public static void* AWLink_WebGl2_GetLLSVNMessage(fi* p) { return Find(p) is Viewer v ? T(v.LastMessage) : null; }

        // ---- selection, simulations, history ----

        public static bool AWLink_WebGl2_SetSelectionMode(fi* p, int mode) { return Find(p)?.SetSelectionMode(mode) == true; }
        public static int AWLink_WebGl2_GetSelectionMode(fi* p) { Viewer v = Find(p); return v == null ? -1 : v.SelectionMode; }
        public static void AWLink_WebGl2_PauseSimulations(fi* p) { Find(p)?.PauseSimulations(true); }
        public static void AWLink_WebGl2_RunSimulations(fi* p) { Find(p)?.PauseSimulations(false); }
        public static bool AWLink_WebGl2_AreSimulationsPaused(fi* p) { return Find(p)?.SimulationsPaused == true; }
        public static bool AWLink_WebGl2_AreSimulationsEnded(fi* p) { return Find(p)?.SimulationsEnded == true; }
        public static bool AWLink_WebGl2_IsSimulationRunning(fi* p) { Viewer v = Find(p); return v != null && !v.SimulationsPaused && !v.SimulationsEnded; }
        public static bool AWLink_WebGl2_IsReadyToRun(fi* p) { Viewer v = Find(p); return v != null && v.Initialized && !v.SimulationsEnded; }
        public static bool AWLink_WebGl2_CanUndo(fi* p) { return Find(p)?.CanUndo == true; }
        public static bool AWLink_WebGl2_CanRedo(fi* p) { return Find(p)?.CanRedo == true; }
        public static void AWLink_WebGl2_Undo(fi* p) { Find(p)?.Undo(); }
        public static void AWLink_WebGl2_Redo(fi* p) { Find(p)?.Redo(); }

        // ---- files ----

        public static bool AWLink_WebGl2_SaveAWFile(fi* p, void* path) { return Find(p)?.WriteModel(S(path), true) == true; }
        public static bool AWLink_WebGl2_SaveAsAWFile(fi* p, void* path) { return Find(p)?.WriteModel(S(path), true) == true; }
        public static bool AWLink_WebGl2_ExportFile(fi* p, void* path) { return Find(p)?.WriteModel(S(path), false) == true; }
        // The stand-in renders nothing: no screenshot; luminous autonomy leaves blank placeholder images.
        public static bool AWLink_WebGl2_CameraScreenshot(fi* p, void* path) { return false; }
        public static bool AWLink_WebGl2_RoomLuminousAutonomy(fi* p, void* path) { return Find(p)?.RoomLuminousAutonomy(S(path)) == true; }

        // ---- model data ----

        public static int AWLink_WebGl2_GetNodeCount(fi* p, void* node, void* filterName, void* filterValue)
        {
            Viewer v = Find(p);
            return v == null ? 0 : v.Count(S(node), S(filterName), S(filterValue));
        }

        public static void* AWLink_WebGl2_GetObject(fi* p, void* node, void* parameter, void* filterName, void* filterValue, int index)
        {
            Viewer v = Find(p);
            return v == null ? null : T(v.Query(S(node), S(parameter), S(filterName), S(filterValue), index));
        }

        /// <summary>A parameter inside a group ("group.parameter") of the index-th object passing the filter.</summary>
        public static void* AWLink_WebGl2_GetNestedObject(fi* p, void* node, void* group, void* parameter, void* filterName, void* filterValue, int index)
        {
            Viewer v = Find(p);
            return v == null ? null : T(v.Query(S(node), S(group) + "." + S(parameter), S(filterName), S(filterValue), index));
        }

        /// <summary>A calculation result: parameter path "a.b.c.parameter" of the first object passing the filter.</summary>
        public static void* AWLink_WebGl2_GetCalculationValue(fi* p, void* table, void* a, void* b, void* c, void* filterName, void* filterValue, void* parameter)
        {
            Viewer v = Find(p);
            return v == null ? null : T(v.Query(S(table), string.Join(".", S(a), S(b), S(c), S(parameter)), S(filterName), S(filterValue), 0));
        }

        public static void* AWLink_WebGl2_GetObjectByKey(fi* p, void* node, void* parameter, void* key)
        {
            Viewer v = Find(p);
            return v == null ? null : T(v.ReadByKey(S(node), S(parameter), S(key)));
        }

        public static bool AWLink_WebGl2_GetProperty(fi* p, void* node, void* parameter, void** value, void* key)
        {
            Viewer v = Find(p);
            return v != null && Out(value, v.ReadByKey(S(node), S(parameter), S(key)));
        }

        public static bool AWLink_WebGl2_GetNestedProperty(fi* p, void* node, void* group, void* parameter, void** value, void* key)
        {
            Viewer v = Find(p);
            return v != null && Out(value, v.ReadByKey(S(node), S(group) + "." + S(parameter), S(key)));
        }

        /// <summary>';'-lists of the keys and of one value per key of the viewer's properties table.</summary>
        public static void AWLink_WebGl2_GetProperties(fi* p, void** keys, void** values)
        {
            Viewer v = Find(p);
            if (v == null)
                return;
            Out(keys, string.Join(";", v.Properties.Keys));
            Out(values, string.Join(";", v.Properties.Values));
        }

        public static void AWLink_WebGl2_GetPropertyKey(fi* p, void* uid, void** key)
        {
            Viewer v = Find(p);
            string k = null;
            if (v != null)
                v.Properties.TryGetValue(S(uid) ?? "", out k);
            Out(key, k);
        }

        /// <summary>A parameter of the object with that key, or of the first object of the node when no key is given.</summary>
        public static bool AWLink_WebGl2_AwText(fi* p, void* node, void* parameter, void** value, void* key)
        {
            Viewer v = Find(p);
            if (v == null)
                return false;
            string k = S(key);
            return Out(value, k == null ? v.Query(S(node), S(parameter), null, null, 0) : v.ReadByKey(S(node), S(parameter), k));
        }

        public static bool AWLink_WebGl2_WriteParameterByNodeUniqueId(fi* p, void* node, void* parameter, void* value, void* key)
        {
            return Find(p)?.Write(S(node), S(parameter), S(value), S(key)) == true;
        }

        public static bool AWLink_WebGl2_IsComplete(fi* p) { Viewer v = Find(p); return v != null && v.Nodes.Count > 0; }
        public static bool AWLink_WebGl2_IsTranslated(fi* p) { return false; }
        public static bool AWLink_WebGl2_IsBusy(fi* p) { return false; }

        // ---- element ids pushed by the CAD side ----

        public static void AWLink_WebGl2_SetMaterialUids(fi* p, void* uids) { Viewer v = Find(p); if (v != null) v.MaterialUids = S(uids) ?? ""; }
        public static void AWLink_WebGl2_SetThermalBridgeUids(fi* p, void* ids, void* uids) { Viewer v = Find(p); if (v != null) v.ThermalBridgeUids = new[] { S(ids) ?? "", S(uids) ?? "" }; }
        public static void AWLink_WebGl2_SetOpeningUids(fi* p, void* ids, void* uids) { Viewer v = Find(p); if (v != null) v.OpeningUids = new[] { S(ids) ?? "", S(uids) ?? "" }; }
        public static void AWLink_WebGl2_SetPanelUids(fi* p, void* ids, void* uids) { Viewer v = Find(p); if (v != null) v.PanelUids = new[] { S(ids) ?? "", S(uids) ?? "" }; }
        // The model's thermal bridges; a model without any answers the uids last pushed.
        public static void* AWLink_WebGl2_GetThermalBridgeGuids(fi* p) { return Find(p) is Viewer v ? T(v.ThermalBridges.Count > 0 ? string.Join(";", v.ThermalBridges) : v.ThermalBridgeUids[1]) : null; }

        public static void AWLink_WebGl2_AddSolarReceiver(fi* p, void* positions, void* normals, void* uids, void* widths, void* heights, void* distances)
        {
            Find(p)?.SolarReceivers.Add(new[] { S(positions), S(normals), S(uids), S(widths), S(heights), S(distances) });
        }

        // ---- solar, environment, libraries: modules this stand-in is not licensed for answer nothing ----

        public static void* AWLink_WebGl2_AnalyzeSurfaces(fi* p, void* positions, void* normals) { return null; }

        public static void* AWLink_WebGl2_GetEnv(fi* p, void* section, void* key)
        {
            Viewer v = Find(p);
            string value = null;
            v?.Environment.TryGetValue(S(section) + "/" + S(key), out value);
            return T(value);
        }

        public static void* AWLink_WebGl2_GetSolarDescription(fi* p) { return null; }
        /// <summary>The heat maps of the rooms with these result ids ('_'-separated), one row (':'-separated) each.</summary>
        public static void* AWLink_WebGl2_RetrieveHeatMap(fi* p, void* ids, double spacing)
        {
            Viewer v = Find(p);
            if (v == null)
                return null;
            var rows = new List<string>();
            foreach (string id in (S(ids) ?? "").Split('_'))
            {
                string row;
                if (v.HeatMaps.TryGetValue(id, out row))
                    rows.Add(row);
            }
            return T(string.Join(":", rows));
        }

        public static void* AWLink_WebGl2_GetPVPanelFamily(fi* p) { return Find(p) is Viewer v ? T(string.Join(";", v.PVPanels)) : null; }
        public static void* AWLink_WebGl2_GetConstructionsMissingThermalAsset(fi* p)
        {
            return Find(p) is Viewer v ? T(string.Join("\a", v.MissingThermalAssets.Select(m => string.Join("\a", m)))) : null;
        }
    }
}
