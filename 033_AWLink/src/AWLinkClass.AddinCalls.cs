/*
 * Forwards the CAD add-in's calls to the native viewer whose pointer p_webgl2 holds. Each member
 * that talks to the viewer reads p_webgl2 once into a local. When that local is null, the member
 * answers false, returns an empty string or leaves its ref argument as it was. Otherwise managed
 * texts are converted by ToNativeText and one exported viewer function runs. Texts the viewer
 * returns are copied and released by ReadNativeText, and every text sent in is released by
 * FreeNativeText. Within these members only InitAW sets p_webgl2, and the other members are either
 * such direct calls or aliases that forward to GetObject, getNestedParameterValue, ReadByKey or
 * WriteParameterByNodeUniqueId.
 */
using System;
using System.Runtime.InteropServices;
using static NativeViewer.Exports;

namespace AWLink
{
    /// <summary>
    /// Members the CAD add-in (part 001) calls that have no counterpart in AWLinkClass.cs. Same pattern:
    /// check the viewer, convert the texts, call one viewer function, free the texts, return. Texts the
    /// viewer hands back are copied into the ref/out argument and freed; with no viewer they are left as
    /// they are (out arguments get an empty string).
    /// </summary>
    public partial class AWLinkClass
    {
        /// <summary>
        /// Makes a native copy of a managed text. StringToCoTaskMemUni allocates a null-terminated
        /// UTF-16 buffer, or gives IntPtr.Zero for a null string. The buffer's address goes by
        /// reference to AWLink_ConvertString, and its result is what callers hand to the viewer and
        /// later to FreeNativeText.
        /// </summary>
        private static unsafe void* ToNativeText(string text)
        {
            IntPtr textPtr = Marshal.StringToCoTaskMemUni(text);
            return AWLink_ConvertString(ref textPtr);
        }

        /// <summary>
        /// Releases a text made by ToNativeText or returned by the viewer. A null pointer is
        /// skipped, so callers can free every slot without checking, including slots the viewer
        /// never filled.
        /// </summary>
        private static unsafe void FreeNativeText(void* pNetText)
        {
            if (pNetText != null)
            {
                IntPtr pCSharpText = new IntPtr(pNetText);
                SingletonSlotAe.o(pCSharpText);
            }
        }

        /// <summary>
        /// Copies a viewer-returned text into value and then frees it; the copy must come first,
        /// because the buffer is gone after FreeNativeText. A null pointer leaves value untouched,
        /// so the caller's prior value, or the empty string the out-argument members preset,
        /// survives when the viewer returns nothing.
        /// </summary>
        private static unsafe void ReadNativeText(void* pNetText, ref string value)
        {
            if (pNetText != null)
            {
                // PtrToStringUni reads UTF-16 characters up to the first null character.
                value = Marshal.PtrToStringUni(new IntPtr(pNetText));
                FreeNativeText(pNetText);
            }
        }

        /// <summary>
        /// Creates the viewer and hands it the five callbacks (ribbon update, event, node parameter,
        /// selection, progress). Returns 0 when the viewer could not start; the link then has no viewer.
        /// </summary>
        public unsafe int InitAW(IntPtr appHwnd, string dllPath, string qtconfRccFile, IntPtr ribbonCb, IntPtr eventCb, IntPtr nodeParamCb, IntPtr selectionCb, IntPtr progressCb, string appDataPath)
        {
            // One viewer per link: a former one is deleted first.
            DeleteApp();
            // The block is sized by sizeof(fi) and is passed to AWLink_WebGl2_InitAW typed as fi*.
            void* pAW = AWLink_OperatorNew((ulong)sizeof(fi));
            // Set before the start so that callbacks raised during it already reach this viewer.
            p_webgl2 = pAW;
            // The three paths exist only for the duration of the start call. They are freed right
            // after it, whatever the result, and any that converted to null is skipped by
            // FreeNativeText.
            void* pNetText = ToNativeText(dllPath);
            void* pNetText2 = ToNativeText(qtconfRccFile);
            void* pNetText3 = ToNativeText(appDataPath);
            // The five callback addresses go through unchanged as raw IntPtr values, between the
            // first two paths and the app data path.
            int result = AWLink_WebGl2_InitAW((fi*)pAW, appHwnd, pNetText, pNetText2, ribbonCb, eventCb, nodeParamCb, selectionCb, progressCb, pNetText3);
            FreeNativeText(pNetText);
            FreeNativeText(pNetText2);
            FreeNativeText(pNetText3);
            // A zero result means the start failed. DeleteApp is called again, so later calls find
            // no viewer and take their no-viewer branch; any nonzero value is returned to the
            // caller as is.
            if (result == 0)
            {
                DeleteApp();
            }

            // Reached on success and failure alike, after all three texts have been freed.
            SingletonSlotAf.o(this);
            return result;
        }

        // ---- bool answers of the viewer, no argument ----

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool InitArchICAD()
        {
            // Taking p_webgl2 once into a local makes the null check and the call use the same
            // pointer. With no viewer the bool members return false before SingletonSlotAf.o is
            // reached.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_InitArchICAD((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// IsConnected and link_running both forward here, so all three answer false when there is
        /// no viewer, the same as a viewer reporting no client.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool client_connected_state()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_ClientConnectedState((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsRecupProjet()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_IsRecupProjet((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsPocProjet()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_IsPocProjet((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool isRestrictedMode()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_IsRestrictedMode((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool isSimulationRunning()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_IsSimulationRunning((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool isReadyToRun()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_IsReadyToRun((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool real_time_is_active()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_IsReadyToRun((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        // ---- state read as properties ----

        /// <summary>The CAD model has been sent to the viewer.</summary>
        public unsafe bool Complete
        {
            // Every read calls into the viewer again and nothing is cached, so two reads can
            // differ if the viewer's state changes between them.
            get
            {
                void* pWebGl2 = p_webgl2;
                if (pWebGl2 == null)
                {
                    return false;
                }

                bool result = AWLink_WebGl2_IsComplete((fi*)pWebGl2);
                SingletonSlotAf.o(this);
                return result;
            }
        }

        public unsafe bool Translated
        {
            get
            {
                void* pWebGl2 = p_webgl2;
                if (pWebGl2 == null)
                {
                    return false;
                }

                bool result = AWLink_WebGl2_IsTranslated((fi*)pWebGl2);
                SingletonSlotAf.o(this);
                return result;
            }
        }

        /// <summary>
        /// revit_busy forwards here, so with no viewer both report false, which a caller cannot
        /// tell apart from a viewer that is idle.
        /// </summary>
        public unsafe bool IsBusy
        {
            get
            {
                void* pWebGl2 = p_webgl2;
                if (pWebGl2 == null)
                {
                    return false;
                }

                bool result = AWLink_WebGl2_IsBusy((fi*)pWebGl2);
                SingletonSlotAf.o(this);
                return result;
            }
        }

        public bool revit_busy => IsBusy;

        public bool IsConnected => client_connected_state();

        public bool link_running => client_connected_state();

        // ---- no-argument actions ----

        public unsafe void Trigger_2D_mirrored()
        {
            // Unlike the bool members, the void actions reach SingletonSlotAf.o even when there is
            // no viewer, because that call sits after the null check rather than behind an early
            // return.
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_Trigger2DMirrored((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void RestoreMouse()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_RestoreMouse((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void ResizeMainWindow()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_ResizeMainWindow((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// The flag is marshalled as a one-byte bool (U1), like the bool returns in this class, and
        /// is passed to the viewer unchanged.
        /// </summary>
        public unsafe void AirWalker_DoSnipping([MarshalAs(UnmanagedType.U1)] bool snipping)
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_DoSnipping((fi*)pAW, snipping);
            }

            SingletonSlotAf.o(this);
        }

        // ---- one text in ----

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool CheckArch(string arch_name)
        {
            // The name is converted only once a viewer is known to exist, so with no viewer
            // nothing is allocated. It is freed after the call and before the answer is returned.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(arch_name);
            bool result = AWLink_WebGl2_CheckArch((fi*)pWebGl2, pNetText);
            FreeNativeText(pNetText);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool check_version(string module_name)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(module_name);
            bool result = AWLink_WebGl2_CheckVersion((fi*)pWebGl2, pNetText);
            FreeNativeText(pNetText);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool get_toggle_state(string toggle_name)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(toggle_name);
            bool result = AWLink_WebGl2_GetToggleState((fi*)pWebGl2, pNetText);
            FreeNativeText(pNetText);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// wantToExecute defaults to false and reaches the viewer unchanged. The viewer's bool is
        /// returned, and false also comes back when there is no viewer.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool InfosMessageBox(string message, [MarshalAs(UnmanagedType.U1)] bool wantToExecute = false)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(message);
            bool result = AWLink_WebGl2_InfosMessageBox((fi*)pWebGl2, pNetText, wantToExecute);
            FreeNativeText(pNetText);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Nothing comes back from this call, so with no viewer the message is dropped silently,
        /// without even being converted.
        /// </summary>
        public unsafe void ErrorMessageBox(string message)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(message);
                AWLink_WebGl2_ErrorMessageBox((fi*)pWebGl2, pNetText);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void Add_warning_message(string message)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(message);
                AWLink_WebGl2_AddWarningMessage((fi*)pWebGl2, pNetText);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Execute_add_in_command and runCommand call two different viewer exports, even though
        /// they take the same single command text.
        /// </summary>
        public unsafe void Execute_add_in_command(string command_name)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(command_name);
                AWLink_WebGl2_ExecuteAddInCommand((fi*)pWebGl2, pNetText);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void runCommand(string command_name)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(command_name);
                AWLink_WebGl2_RunCommand((fi*)pWebGl2, pNetText);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        // ---- texts out ----

        public unsafe string GetLL_SVN_Message()
        {
            // The empty string is what the caller gets both with no viewer and when the viewer
            // returns a null pointer. This is the only text-out member here that returns its text
            // instead of filling a ref or out argument.
            string message = string.Empty;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return message;
            }

            // The returned pointer goes straight to ReadNativeText, which owns it from here: it
            // copies the text, then frees the pointer.
            ReadNativeText(AWLink_WebGl2_GetLLSVNMessage((fi*)pWebGl2), ref message);
            SingletonSlotAf.o(this);
            return message;
        }

        /// <summary>
        /// With no viewer, or a null answer from it, title keeps whatever the caller passed in, so
        /// a preset default survives.
        /// </summary>
        public unsafe void GetTitle(ref string title)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                ReadNativeText(AWLink_WebGl2_GetTitle((fi*)pWebGl2), ref title);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void GetThermalBridgeGuids(ref string guids)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                ReadNativeText(AWLink_WebGl2_GetThermalBridgeGuids((fi*)pWebGl2), ref guids);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void AW_get_pv_panel_family(ref string family_names)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                ReadNativeText(AWLink_WebGl2_GetPVPanelFamily((fi*)pWebGl2), ref family_names);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Like the other ref text-out members, constructions is overwritten only when the viewer
        /// returns a non-null text.
        /// </summary>
        public unsafe void Get_list_of_construction_with_missing_thermal_asset(ref string constructions)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                ReadNativeText(AWLink_WebGl2_GetConstructionsMissingThermalAsset((fi*)pWebGl2), ref constructions);
            }

            SingletonSlotAf.o(this);
        }

        public unsafe void get_solar_description(ref string description)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                ReadNativeText(AWLink_WebGl2_GetSolarDescription((fi*)pWebGl2), ref description);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// The three slots start null and the viewer writes its texts through their addresses. Each
        /// slot is read and freed on its own. For example, if the viewer fills version and appname
        /// but leaves release null, release keeps the caller's text.
        /// </summary>
        public unsafe void GetAppInfo(ref string version, ref string release, ref string appname)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = null;
                void* pNetText2 = null;
                void* pNetText3 = null;
                AWLink_WebGl2_GetAppInfo((fi*)pWebGl2, &pNetText, &pNetText2, &pNetText3);
                ReadNativeText(pNetText, ref version);
                ReadNativeText(pNetText2, ref release);
                ReadNativeText(pNetText3, ref appname);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// The input path stays allocated while the viewer's answer is copied and freed, and it is
        /// released last.
        /// </summary>
        public unsafe void GetDecodedFile(string file_path, ref string decoded_file_path)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(file_path);
                ReadNativeText(AWLink_WebGl2_GetDecodedFile((fi*)pWebGl2, pNetText), ref decoded_file_path);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Section and key are both converted before the call, and both are freed only after the
        /// answer has been copied into value.
        /// </summary>
        public unsafe void get_env(string section, string key, ref string value)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(section);
                void* pNetText2 = ToNativeText(key);
                ReadNativeText(AWLink_WebGl2_GetEnv((fi*)pWebGl2, pNetText, pNetText2), ref value);
                FreeNativeText(pNetText);
                FreeNativeText(pNetText2);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Two texts go in and one comes out, the same shape as get_env; results keeps the caller's
        /// value when the viewer answers null.
        /// </summary>
        public unsafe void analyze_surfaces(string positions, string normals, ref string results)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(positions);
                void* pNetText2 = ToNativeText(normals);
                ReadNativeText(AWLink_WebGl2_AnalyzeSurfaces((fi*)pWebGl2, pNetText, pNetText2), ref results);
                FreeNativeText(pNetText);
                FreeNativeText(pNetText2);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Only ids is converted; spacing goes to the viewer as a plain double, with no check here.
        /// </summary>
        public unsafe void RetrieveHeatMap(string ids, double spacing, ref string heat_map)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(ids);
                ReadNativeText(AWLink_WebGl2_RetrieveHeatMap((fi*)pWebGl2, pNetText, spacing), ref heat_map);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        // ---- model data: reads ----

        /// <summary>A parameter of the index-th object of a node whose filter parameter has the filter value (no filter: any object).</summary>
        public unsafe void GetObject(string node_name, string parameter_name, ref string value, string filter_name, string filter_value, int index)
        {
            // The four inputs are converted in argument order and freed in that order once the
            // answer is in value. Index 0 is the first object that passes the filter; every alias
            // here passes 0 except getEntryValue and the transfer table's indexed get.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(node_name);
                void* pNetText2 = ToNativeText(parameter_name);
                void* pNetText3 = ToNativeText(filter_name);
                void* pNetText4 = ToNativeText(filter_value);
                ReadNativeText(AWLink_WebGl2_GetObject((fi*)pWebGl2, pNetText, pNetText2, pNetText3, pNetText4, index), ref value);
                FreeNativeText(pNetText);
                FreeNativeText(pNetText2);
                FreeNativeText(pNetText3);
                FreeNativeText(pNetText4);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Because this overload passes index 0, only the first matching object can be read through
        /// it; later ones need getEntryValue or the transfer table's indexed get.
        /// </summary>
        public void Get(string node_name, string parameter_name, ref string value, string filter_name, string filter_value)
        {
            GetObject(node_name, parameter_name, ref value, filter_name, filter_value, 0);
        }

        /// <summary>
        /// Empty filter name and value mean no filter, so this reads the given parameter of the
        /// node's first object.
        /// </summary>
        public void Get(string node_name, string parameter_name, ref string value)
        {
            GetObject(node_name, parameter_name, ref value, "", "", 0);
        }

        /// <summary>
        /// The same call as the filtered Get, with scope standing in the node-name slot;
        /// lookupValue does the same with table.
        /// </summary>
        public void getParameterValue(string scope, string parameter_name, ref string value, string filter_name, string filter_value)
        {
            GetObject(scope, parameter_name, ref value, filter_name, filter_value, 0);
        }

        public void lookupValue(string table, string parameter_name, ref string value, string filter_name, string filter_value)
        {
            GetObject(table, parameter_name, ref value, filter_name, filter_value, 0);
        }

        public void getFieldValue(string scope, string field_name, ref string value)
        {
            GetObject(scope, field_name, ref value, "", "", 0);
        }

        public void getEntryValue(string table, string parameter_name, ref string value, string filter_name, string filter_value, int index)
        {
            GetObject(table, parameter_name, ref value, filter_name, filter_value, index);
        }

        /// <summary>
        /// DataRead has three overloads that reach three different viewer functions. This one reads
        /// the node's first object unfiltered, the six-argument one reads through a group, and the
        /// four-argument one reads by key.
        /// </summary>
        public void DataRead(string node_name, string parameter_name, ref string value)
        {
            GetObject(node_name, parameter_name, ref value, "", "", 0);
        }

        /// <summary>A parameter inside a group of the first object of a node passing the filter.</summary>
        public unsafe void getNestedParameterValue(string scope, string group_name, string parameter_name, ref string value, string filter_name, string filter_value)
        {
            // Always asks the nested read for index 0, and no member here passes another index to
            // it.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(scope);
                void* pNetText2 = ToNativeText(group_name);
                void* pNetText3 = ToNativeText(parameter_name);
                void* pNetText4 = ToNativeText(filter_name);
                void* pNetText5 = ToNativeText(filter_value);
                ReadNativeText(AWLink_WebGl2_GetNestedObject((fi*)pWebGl2, pNetText, pNetText2, pNetText3, pNetText4, pNetText5, 0), ref value);
                FreeNativeText(pNetText);
                FreeNativeText(pNetText2);
                FreeNativeText(pNetText3);
                FreeNativeText(pNetText4);
                FreeNativeText(pNetText5);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// table fills the node slot and scope the group slot of the nested read, so the names here
        /// map one place to the right of getNestedParameterValue's.
        /// </summary>
        public void getRelatedValue(string table, string scope, string parameter_name, ref string value, string filter_name, string filter_value)
        {
            getNestedParameterValue(table, scope, parameter_name, ref value, filter_name, filter_value);
        }

        public void DataRead(string node_name, string group_name, string parameter_name, ref string value, string filter_name, string filter_value)
        {
            getNestedParameterValue(node_name, group_name, parameter_name, ref value, filter_name, filter_value);
        }

        public unsafe void getCalculationValue(string table, string path1, string path2, string path3, string filter_name, string filter_value, string parameter_name, ref string value)
        {
            // The seven texts are converted, passed and freed in the method's own argument order,
            // with parameter_name last, unlike GetObject where the parameter comes second.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(table);
                void* pNetText2 = ToNativeText(path1);
                void* pNetText3 = ToNativeText(path2);
                void* pNetText4 = ToNativeText(path3);
                void* pNetText5 = ToNativeText(filter_name);
                void* pNetText6 = ToNativeText(filter_value);
                void* pNetText7 = ToNativeText(parameter_name);
                ReadNativeText(AWLink_WebGl2_GetCalculationValue((fi*)pWebGl2, pNetText, pNetText2, pNetText3, pNetText4, pNetText5, pNetText6, pNetText7), ref value);
                FreeNativeText(pNetText);
                FreeNativeText(pNetText2);
                FreeNativeText(pNetText3);
                FreeNativeText(pNetText4);
                FreeNativeText(pNetText5);
                FreeNativeText(pNetText6);
                FreeNativeText(pNetText7);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>A parameter of the object a node keeps under that key (CAD unique id, element id or name).</summary>
        private unsafe void ReadByKey(string node_name, string parameter_name, ref string value, string key)
        {
            // The key is converted like any other text; the element-id aliases pass null here when
            // they get no element id, and ToNativeText receives that null.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(node_name);
                void* pNetText2 = ToNativeText(parameter_name);
                void* pNetText3 = ToNativeText(key);
                ReadNativeText(AWLink_WebGl2_GetObjectByKey((fi*)pWebGl2, pNetText, pNetText2, pNetText3), ref value);
                FreeNativeText(pNetText);
                FreeNativeText(pNetText2);
                FreeNativeText(pNetText3);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// A string key is passed as is, whereas the element-id aliases first turn their object
        /// into text.
        /// </summary>
        public void DataRead(string node_name, string parameter_name, ref string value, string key)
        {
            ReadByKey(node_name, parameter_name, ref value, key);
        }

        /// <summary>The element id (the CAD host's ElementId) keys the object by its text.</summary>
        public void get_node_parameter_data_string(string node_name, string parameter_name, ref string value, object element_id)
        {
            // The key is whatever ToString returns for the host's id object, or null when
            // element_id is null; the write aliases further down build their key the same way.
            ReadByKey(node_name, parameter_name, ref value, element_id?.ToString());
        }

        public void Request_Single_Info(string node_name, string parameter_name, ref string value, object element_id)
        {
            ReadByKey(node_name, parameter_name, ref value, element_id?.ToString());
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool Aw_Text(string node_name, string parameter_name, ref string value, string unique_id)
        {
            // Unlike the keyed reads above, this returns the viewer's bool as well as the text.
            // pNetValue starts null, so if the viewer writes no text, value keeps the caller's
            // value while the bool is still returned. The three inputs are freed only after value
            // has been copied.
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(node_name);
            void* pNetText2 = ToNativeText(parameter_name);
            void* pNetText3 = ToNativeText(unique_id);
            void* pNetValue = null;
            bool result = AWLink_WebGl2_AwText((fi*)pWebGl2, pNetText, pNetText2, &pNetValue, pNetText3);
            ReadNativeText(pNetValue, ref value);
            FreeNativeText(pNetText);
            FreeNativeText(pNetText2);
            FreeNativeText(pNetText3);
            SingletonSlotAf.o(this);
            return result;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool Aw_Text(string node_name, string parameter_name, ref string value)
        {
            // A null unique_id is passed on, and ToNativeText receives it as a null string.
            return Aw_Text(node_name, parameter_name, ref value, null);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool GetProperty(string node_name, string parameter_name, out string value, string unique_id)
        {
            // value is an out argument, so it is set to empty before the null check. With no
            // viewer the caller gets false and the empty string; with a viewer that writes no
            // text, the caller gets the empty string and the viewer's bool.
            value = string.Empty;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(node_name);
            void* pNetText2 = ToNativeText(parameter_name);
            void* pNetText3 = ToNativeText(unique_id);
            void* pNetValue = null;
            bool result = AWLink_WebGl2_GetProperty((fi*)pWebGl2, pNetText, pNetText2, &pNetValue, pNetText3);
            ReadNativeText(pNetValue, ref value);
            FreeNativeText(pNetText);
            FreeNativeText(pNetText2);
            FreeNativeText(pNetText3);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// This overload adds group_name between the node and the parameter, as
        /// getNestedParameterValue does. It takes a unique id instead of a filter and reports the
        /// viewer's bool.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool GetProperty(string node_name, string group_name, string parameter_name, out string value, string unique_id)
        {
            value = string.Empty;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            void* pNetText = ToNativeText(node_name);
            void* pNetText2 = ToNativeText(group_name);
            void* pNetText3 = ToNativeText(parameter_name);
            void* pNetText4 = ToNativeText(unique_id);
            void* pNetValue = null;
            bool result = AWLink_WebGl2_GetNestedProperty((fi*)pWebGl2, pNetText, pNetText2, pNetText3, &pNetValue, pNetText4);
            ReadNativeText(pNetValue, ref value);
            FreeNativeText(pNetText);
            FreeNativeText(pNetText2);
            FreeNativeText(pNetText3);
            FreeNativeText(pNetText4);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>The viewer's properties table as two ';'-lists, keys and values.</summary>
        public unsafe void GetProperty(out string keys, out string values)
        {
            // Both lists start empty and are filled independently, so one can come back empty
            // while the other holds text.
            keys = string.Empty;
            values = string.Empty;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = null;
                void* pNetText2 = null;
                AWLink_WebGl2_GetProperties((fi*)pWebGl2, &pNetText, &pNetText2);
                ReadNativeText(pNetText, ref keys);
                ReadNativeText(pNetText2, ref values);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// key stays empty with no viewer, or when the viewer writes no text for that unique id;
        /// the unique id text is freed after the copy.
        /// </summary>
        public unsafe void GetProperty(string unique_id, out string key)
        {
            key = string.Empty;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                void* pNetText = ToNativeText(unique_id);
                void* pNetValue = null;
                AWLink_WebGl2_GetPropertyKey((fi*)pWebGl2, pNetText, &pNetValue);
                ReadNativeText(pNetValue, ref key);
                FreeNativeText(pNetText);
            }

            SingletonSlotAf.o(this);
        }

        // ---- model data: writes (the viewer's own parameter write, keyed by the element id's text) ----

        [return: MarshalAs(UnmanagedType.U1)]
        public bool set_node_parameter_data_string(string node_name, string parameter_name, string value, object element_id)
        {
            // The element id's text becomes the unique id for WriteParameterByNodeUniqueId, and
            // its bool is returned unchanged; Transfer_Single_Info does exactly the same.
            return WriteParameterByNodeUniqueId(node_name, parameter_name, value, element_id?.ToString());
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool Transfer_Single_Info(string node_name, string parameter_name, string value, object element_id)
        {
            return WriteParameterByNodeUniqueId(node_name, parameter_name, value, element_id?.ToString());
        }

        /// <summary>Reads the transfer tables of the viewer (count, indexed object, filtered object).</summary>
        public sealed class transfer_tab_data_class
        {
            /// <summary>
            /// Every get forwards through this link, so reads use the link's p_webgl2 at call time,
            /// not its value when this object was made.
            /// </summary>
            private readonly AWLinkClass link;

            /// <summary>
            /// The constructor is internal, so outside code gets an instance only through the
            /// link's _transfer_tab_data_class.
            /// </summary>
            internal transfer_tab_data_class(AWLinkClass link)
            {
                this.link = link;
            }

            /// <summary>
            /// Returns what the link's GetNodeCount gives for the node and filter. Paired with the
            /// indexed get below, a count of 3 would be walked with indexes 0, 1 and 2.
            /// </summary>
            public int get(string node_name, string filter_name, string filter_value)
            {
                return link.GetNodeCount(node_name, filter_name, filter_value);
            }

            public void get(string node_name, string parameter_name, ref string value, string filter_name, string filter_value, int index)
            {
                link.GetObject(node_name, parameter_name, ref value, filter_name, filter_value, index);
            }

            public void get(string node_name, string parameter_name, ref string value, string filter_name, string filter_value)
            {
                link.GetObject(node_name, parameter_name, ref value, filter_name, filter_value, 0);
            }
        }

        /// <summary>
        /// Created on the first read of _transfer_tab_data_class and reused afterwards, so callers
        /// share one instance per link.
        /// </summary>
        private transfer_tab_data_class m_transfer_tab_data_class;

        public transfer_tab_data_class _transfer_tab_data_class => m_transfer_tab_data_class ??= new transfer_tab_data_class(this);
    }
}
