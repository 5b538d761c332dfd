/*
 * Gives AWLinkClass private static entry points to the viewer: each AWLink_WebGl2_ method passes
 * its arguments unchanged to the Exports function of the same name and returns that function's
 * result unchanged. Text, paths and window handles cross as untyped void pointers, which
 * AWLink_ConvertString takes from an IntPtr. Raw memory comes from AWLink_OperatorNew and goes
 * back through AWLink_OperatorDelete. Every viewer method but
 * AWLink_WebGl2_GetMainElementWindowHandle takes the fi pointer p first; that one takes the long
 * from AWLink_WebGl2_GetMainElement instead, so GetMainElement has to be called before it.
 */
using System;
using System.Runtime.InteropServices;
using NativeViewer;

namespace AWLink
{
    /// <summary>
    /// The wrapper's own runtime helpers and its declarations of the viewer functions it calls
    /// (served by the viewer stand-in, stubs/NativeViewer).
    /// </summary>
    public partial class AWLinkClass
    {
        // Native text and window handles cross as the raw pointer of the IntPtr.
        private static unsafe void* AWLink_ConvertString(ref IntPtr value) => value.ToPointer();

        // operator new / sized operator delete of the viewer block.
        private static unsafe void* AWLink_OperatorNew(ulong size) => Marshal.AllocHGlobal(new IntPtr((long)size)).ToPointer();
        /// <summary>
        /// The size argument is not used, because FreeHGlobal finds the block from its pointer
        /// alone. So block must be a pointer that AWLink_OperatorNew returned (memory from
        /// AllocHGlobal), and each block may be freed only once.
        /// </summary>
        private static unsafe void AWLink_OperatorDelete(void* block, ulong size) => Marshal.FreeHGlobal(new IntPtr(block));

        /// <summary>
        /// The five callbacks cross as IntPtr values, and the DLL path, rcc file and app-data path
        /// as raw pointers. The int status comes back untouched, and nothing here checks it or
        /// checks that p is non-null.
        /// </summary>
        private static unsafe int AWLink_WebGl2_InitAW(fi* p, IntPtr appHwnd, void* dllPath, void* qtconfRccFile, IntPtr ribbonCb, IntPtr eventCb, IntPtr nodeParamCb, IntPtr selectionCb, IntPtr progressCb, void* appDataPath)
            => Exports.AWLink_WebGl2_InitAW(p, appHwnd, dllPath, qtconfRccFile, ribbonCb, eventCb, nodeParamCb, selectionCb, progressCb, appDataPath);
        private static unsafe void AWLink_WebGl2_Delete(fi* p) => Exports.AWLink_WebGl2_Delete(p);
        private static unsafe bool AWLink_WebGl2_IsAppInitialized(fi* p) => Exports.AWLink_WebGl2_IsAppInitialized(p);
        /// <summary>
        /// The node, filter name and filter value cross as raw pointers; the count is returned with
        /// no check.
        /// </summary>
        private static unsafe int AWLink_WebGl2_GetNodeCount(fi* p, void* node, void* filterName, void* filterValue) => Exports.AWLink_WebGl2_GetNodeCount(p, node, filterName, filterValue);
        private static unsafe bool AWLink_WebGl2_CloseModel(fi* p) => Exports.AWLink_WebGl2_CloseModel(p);
        private static unsafe bool AWLink_WebGl2_CloseEdition(fi* p) => Exports.AWLink_WebGl2_CloseEdition(p);
        private static unsafe bool AWLink_WebGl2_HideChildren(fi* p) => Exports.AWLink_WebGl2_HideChildren(p);
        private static unsafe bool AWLink_WebGl2_ShowChildren(fi* p) => Exports.AWLink_WebGl2_ShowChildren(p);
        /// <summary>
        /// This and the bool queries after it, up to CanRedo, take only p and return the viewer's
        /// answer as is.
        /// </summary>
        private static unsafe bool AWLink_WebGl2_HasFocus(fi* p) => Exports.AWLink_WebGl2_HasFocus(p);
        private static unsafe bool AWLink_WebGl2_IsDev(fi* p) => Exports.AWLink_WebGl2_IsDev(p);
        private static unsafe bool AWLink_WebGl2_AreSimulationsPaused(fi* p) => Exports.AWLink_WebGl2_AreSimulationsPaused(p);
        private static unsafe bool AWLink_WebGl2_AreSimulationsEnded(fi* p) => Exports.AWLink_WebGl2_AreSimulationsEnded(p);
        private static unsafe bool AWLink_WebGl2_IsVisible(fi* p) => Exports.AWLink_WebGl2_IsVisible(p);
        private static unsafe bool AWLink_WebGl2_CanUndo(fi* p) => Exports.AWLink_WebGl2_CanUndo(p);
        private static unsafe bool AWLink_WebGl2_CanRedo(fi* p) => Exports.AWLink_WebGl2_CanRedo(p);
        /// <summary>
        /// These void commands, through ToggleClippingPlane, take only p and give no sign of
        /// success.
        /// </summary>
        private static unsafe void AWLink_WebGl2_FocusWindow(fi* p) => Exports.AWLink_WebGl2_FocusWindow(p);
        private static unsafe void AWLink_WebGl2_PauseSimulations(fi* p) => Exports.AWLink_WebGl2_PauseSimulations(p);
        private static unsafe void AWLink_WebGl2_RunSimulations(fi* p) => Exports.AWLink_WebGl2_RunSimulations(p);
        private static unsafe void AWLink_WebGl2_ToggleBar(fi* p) => Exports.AWLink_WebGl2_ToggleBar(p);
        private static unsafe void AWLink_WebGl2_Undo(fi* p) => Exports.AWLink_WebGl2_Undo(p);
        private static unsafe void AWLink_WebGl2_Redo(fi* p) => Exports.AWLink_WebGl2_Redo(p);
        private static unsafe void AWLink_WebGl2_ToggleClippingPlane(fi* p) => Exports.AWLink_WebGl2_ToggleClippingPlane(p);
        /// <summary>
        /// The long returned is the value that AWLink_WebGl2_GetMainElementWindowHandle needs,
        /// since that method takes no p.
        /// </summary>
        private static unsafe long AWLink_WebGl2_GetMainElement(fi* p) => Exports.AWLink_WebGl2_GetMainElement(p);
        private static IntPtr AWLink_WebGl2_GetMainElementWindowHandle(long element) => Exports.AWLink_WebGl2_GetMainElementWindowHandle(element);
        /// <summary>
        /// Width and height go through without any range check, so zero or negative values reach
        /// the viewer as given.
        /// </summary>
        private static unsafe void AWLink_WebGl2_ResizeWindow(fi* p, int width, int height) => Exports.AWLink_WebGl2_ResizeWindow(p, width, height);
        private static unsafe void AWLink_WebGl2_ReparentWindow(fi* p, void* hwnd) => Exports.AWLink_WebGl2_ReparentWindow(p, hwnd);
        private static unsafe void AWLink_WebGl2_ToggleMenus(fi* p, bool visible) => Exports.AWLink_WebGl2_ToggleMenus(p, visible);
        private static unsafe void AWLink_WebGl2_SetMaterialUids(fi* p, void* uids) => Exports.AWLink_WebGl2_SetMaterialUids(p, uids);
        private static unsafe bool AWLink_WebGl2_CameraScreenshot(fi* p, void* path) => Exports.AWLink_WebGl2_CameraScreenshot(p, path);
        private static unsafe bool AWLink_WebGl2_RoomLuminousAutonomy(fi* p, void* path) => Exports.AWLink_WebGl2_RoomLuminousAutonomy(p, path);
        /// <summary>
        /// The ids and uids, here and in the two setters below, each cross as a single raw pointer;
        /// their layout is whatever the caller built, and nothing here checks it.
        /// </summary>
        private static unsafe void AWLink_WebGl2_SetThermalBridgeUids(fi* p, void* ids, void* uids) => Exports.AWLink_WebGl2_SetThermalBridgeUids(p, ids, uids);
        private static unsafe void AWLink_WebGl2_SetOpeningUids(fi* p, void* ids, void* uids) => Exports.AWLink_WebGl2_SetOpeningUids(p, ids, uids);
        private static unsafe void AWLink_WebGl2_SetPanelUids(fi* p, void* ids, void* uids) => Exports.AWLink_WebGl2_SetPanelUids(p, ids, uids);
        /// <summary>
        /// The six arrays of receiver data cross as separate raw pointers in one call.
        /// </summary>
        private static unsafe void AWLink_WebGl2_AddSolarReceiver(fi* p, void* positions, void* normals, void* uids, void* widths, void* heights, void* distances)
            => Exports.AWLink_WebGl2_AddSolarReceiver(p, positions, normals, uids, widths, heights, distances);
        /// <summary>
        /// Camera position, direction and zoom cross as seven plain doubles; the direction is not
        /// normalised here.
        /// </summary>
        private static unsafe void AWLink_WebGl2_SyncCamera(fi* p, double posX, double posY, double posZ, double dirX, double dirY, double dirZ, double zoom)
            => Exports.AWLink_WebGl2_SyncCamera(p, posX, posY, posZ, dirX, dirY, dirZ, zoom);
    }
}
