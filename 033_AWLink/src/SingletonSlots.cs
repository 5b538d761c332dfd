/*
 * Wraps each runtime helper or viewer function the wrapper needs in its own static class with a
 * single method o, so a call site names the class and calls o. The first three classes work on the
 * managed side: one releases text memory, and two call GC.KeepAlive on the wrapper. Each of the
 * others passes its arguments unchanged to one Exports function and returns that function's
 * result, with no checks on p or on the raw pointers.
 */
using System;
using System.Runtime.InteropServices;
using NativeViewer;

namespace AWLink
{
    // Runtime helpers the wrapper calls through slots.

    /// <summary>Frees a converted text (made by Marshal.StringToCoTaskMemUni).</summary>
    internal static class SingletonSlotAe
    {
        /// <summary>
        /// Pass only a pointer from StringToCoTaskMemUni, and free it once; FreeCoTaskMem does
        /// nothing for IntPtr.Zero.
        /// </summary>
        internal static void o(IntPtr text) => Marshal.FreeCoTaskMem(text);
    }

    /// <summary>Keeps the wrapper alive until the viewer call before it has returned.</summary>
    internal static class SingletonSlotAf
    {
        /// <summary>
        /// KeepAlive does nothing but keep link reachable up to this point, so it has to run after
        /// the viewer call returns. Called earlier, it would let the wrapper be collected while
        /// that call is still running.
        /// </summary>
        internal static void o(AWLinkClass link) => GC.KeepAlive(link);
    }

    /// <summary>Keep-alive on the not-initialised answer of IsAppInitialized.</summary>
    internal static class SingletonSlotAk
    {
        /// <summary>
        /// Behaves the same as SingletonSlotAf.o; only the call site differs.
        /// </summary>
        internal static void o(AWLinkClass link) => GC.KeepAlive(link);
    }

    // Viewer methods the wrapper calls through slots.

    internal static unsafe class SingletonSlotAh { internal static void o(fi* p) => Exports.AWLink_WebGl2_HideAW(p); }
    internal static unsafe class SingletonSlotAi { internal static void o(fi* p) => Exports.AWLink_WebGl2_ShowAW(p); }
    internal static unsafe class SingletonSlotAj { internal static void o(fi* p, bool hidden) => Exports.AWLink_WebGl2_SetIsRevitHidden(p, hidden); }
    /// <summary>
    /// These six version and licence queries take only p and return the viewer's bool as given.
    /// </summary>
    internal static unsafe class SingletonSlotAl { internal static bool o(fi* p) => Exports.AWLink_WebGl2_IsStandardVersion(p); }
    internal static unsafe class SingletonSlotAm { internal static bool o(fi* p) => Exports.AWLink_WebGl2_IsProfessionalVersion(p); }
    internal static unsafe class SingletonSlotAn { internal static bool o(fi* p) => Exports.AWLink_WebGl2_IsPremiumVersion(p); }
    internal static unsafe class SingletonSlotAo { internal static bool o(fi* p) => Exports.AWLink_WebGl2_IsDemo(p); }
    internal static unsafe class SingletonSlotAp { internal static bool o(fi* p) => Exports.AWLink_WebGl2_IsUKVersion(p); }
    internal static unsafe class SingletonSlotAs { internal static bool o(fi* p) => Exports.AWLink_WebGl2_IsEducation(p); }
    /// <summary>
    /// Save, save-as and export take the path as a raw text pointer and return the viewer's bool
    /// unchanged.
    /// </summary>
    internal static unsafe class SingletonSlotAt { internal static bool o(fi* p, void* path) => Exports.AWLink_WebGl2_SaveAWFile(p, path); }
    internal static unsafe class SingletonSlotAu { internal static bool o(fi* p, void* path) => Exports.AWLink_WebGl2_SaveAsAWFile(p, path); }
    internal static unsafe class SingletonSlotAv { internal static bool o(fi* p, void* path) => Exports.AWLink_WebGl2_ExportFile(p, path); }
    internal static unsafe class SingletonSlotAw { internal static void o(fi* p, bool enabled) => Exports.AWLink_WebGl2_SetAWEnabled(p, enabled); }
    internal static unsafe class SingletonSlotAx { internal static void o(fi* p) => Exports.AWLink_WebGl2_ShowAboutPanel(p); }
    internal static unsafe class SingletonSlotAy { internal static void o(fi* p) => Exports.AWLink_WebGl2_ShowLicensePanel(p); }
    internal static unsafe class SingletonSlotAz { internal static void o(fi* p) => Exports.AWLink_WebGl2_ShowRT12Evaluation(p); }
    internal static unsafe class SingletonSlotBa { internal static void o(fi* p, void* text) => Exports.AWLink_WebGl2_LogMessage(p, text); }
    internal static unsafe class SingletonSlotBb { internal static bool o(fi* p, void* name) => Exports.AWLink_WebGl2_ShowDialog(p, name); }
    /// <summary>
    /// Takes a second text pointer, parent, alongside the name that OpenItem in the next class
    /// takes alone.
    /// </summary>
    internal static unsafe class SingletonSlotBc { internal static bool o(fi* p, void* name, void* parent) => Exports.AWLink_WebGl2_OpenItem2(p, name, parent); }
    internal static unsafe class SingletonSlotBd { internal static bool o(fi* p, void* name) => Exports.AWLink_WebGl2_OpenItem(p, name); }
    internal static unsafe class SingletonSlotBe { internal static bool o(fi* p, void* name, void* uid) => Exports.AWLink_WebGl2_EditItem(p, name, uid); }
    internal static unsafe class SingletonSlotBf { internal static bool o(fi* p, void* name) => Exports.AWLink_WebGl2_GetItemStatus(p, name); }
    internal static unsafe class SingletonSlotBg { internal static bool o(fi* p, void* name) => Exports.AWLink_WebGl2_IsPluginActive(p, name); }
    internal static unsafe class SingletonSlotBh { internal static bool o(fi* p, void* name) => Exports.AWLink_WebGl2_ToggleItem(p, name); }
    /// <summary>
    /// The mode goes through as a plain int with no range check; GetSelectionMode below returns it
    /// the same way.
    /// </summary>
    internal static unsafe class SingletonSlotBi { internal static bool o(fi* p, int mode) => Exports.AWLink_WebGl2_SetSelectionMode(p, mode); }
    internal static unsafe class SingletonSlotBj { internal static int o(fi* p) => Exports.AWLink_WebGl2_GetSelectionMode(p); }
    /// <summary>
    /// Node, parameter, value and uid each cross as a raw text pointer, in this order.
    /// </summary>
    internal static unsafe class SingletonSlotBo { internal static bool o(fi* p, void* node, void* parameter, void* value, void* uid) => Exports.AWLink_WebGl2_WriteParameterByNodeUniqueId(p, node, parameter, value, uid); }
}
