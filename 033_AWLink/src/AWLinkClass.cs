/*
 * Wraps one native object, held as the raw pointer p_webgl2, behind a managed class whose public
 * methods mostly forward either to an AWLink_WebGl2 entry point or to the o method of a
 * SingletonSlot class. Each wrapper checks p_webgl2 first and, when it is null, skips every call
 * that takes the pointer and falls back to a fixed default: false, 0, -1, no action, or a handle
 * looked up with 0. String arguments are copied with Marshal.StringToCoTaskMemUni and run through
 * AWLink_ConvertString. The result goes to the native call, and afterwards any non-null result is
 * passed to SingletonSlotAe.o. Most methods then call SingletonSlotAf.o(this), though the
 * early-return paths skip it. DeleteApp, StopWebGl2 and Dispose release the object and reset the
 * pointer to null, so later calls fall back to the defaults.
 */
using System;
using System.Runtime.InteropServices;

namespace AWLink
{
    public partial class AWLinkClass : IDisposable
    {
        /// <summary>
        /// Native object that every wrapper tests and passes on, cast to fi*; null means there is
        /// none. Both release paths set it back to null after freeing it, so a second release finds
        /// null and does nothing.
        /// </summary>
        private unsafe void* p_webgl2;

        /// <summary>
        /// The constructor does no work, so a new instance starts with p_webgl2 null and every
        /// wrapper takes its null path until the field is given a value.
        /// </summary>
        public AWLinkClass()
        {

        }
        /// <summary>
        /// Releases the native object in two steps: AWLink_WebGl2_Delete on it, then
        /// AWLink_OperatorDelete on the same address with 1UL. It then clears the field.
        /// Dispose(false) takes this path, and the steps match DeleteApp exactly.
        /// </summary>
        private unsafe void StopWebGl2()
        {
            void* webGl2 = p_webgl2;
            if (webGl2 != null)
            {
                AWLink_WebGl2_Delete((fi*)webGl2);
                // Comes after AWLink_WebGl2_Delete has finished with the object; in the other
                // order the delete call would be handed an address already given to
                // AWLink_OperatorDelete.
                AWLink_OperatorDelete(webGl2, 1UL);
                // Clearing the field makes a repeat call fail the null test, so the two release
                // calls never run twice on one pointer.
                p_webgl2 = null;
            }
        }
        /// <summary>
        /// Same release sequence as StopWebGl2. Dispose(true) uses this one, and a direct call is
        /// allowed too. After it, every wrapper returns its default and performs none of the calls
        /// that take the pointer.
        /// </summary>
        public unsafe void DeleteApp()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_Delete((fi*)pAW);
                AWLink_OperatorDelete(pAW, 1UL);
                p_webgl2 = null;
            }
        }

        /// <summary>
        /// Passes the object to SingletonSlotAh.o when present. SingletonSlotAf.o(this) runs either
        /// way, unlike the bool wrappers, which return before reaching it when the pointer is null.
        /// </summary>
        public unsafe void HideAW()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                SingletonSlotAh.o((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Counterpart of HideAW that calls SingletonSlotAi.o instead, with the same
        /// SingletonSlotAf.o(this) call at the end whether or not an object exists.
        /// </summary>
        public unsafe void ShowAW()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                SingletonSlotAi.o((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Forwards the flag unchanged to SingletonSlotAj.o. The U1 attribute declares the bool as
        /// a single byte for any interop marshaling of this method.
        /// </summary>
        public unsafe void SetIsRevitHidden([MarshalAs(UnmanagedType.U1)] bool hidden)
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                SingletonSlotAj.o((fi*)pAW, hidden);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Marks the bool result as a one-byte value for interop marshaling, as on every other
        /// bool-returning method in this class.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsAppInitialized()
        {
            void* pWebGl2 = p_webgl2;
            bool result = false;
            if (pWebGl2 != null)
            {
                // False comes back both when there is no object and when the native call reports
                // the app as not initialized; only the second case reaches SingletonSlotAk.o.
                result = AWLink_WebGl2_IsAppInitialized((fi*)pWebGl2);
                if (!result)
                {
                    // Runs only on a false native answer. This method makes no SingletonSlotAf.o
                    // call on any path, unlike most other wrappers.
                    SingletonSlotAk.o(this);
                }
                return result;
            }

            return false;
        }

        /// <summary>
        /// The edition checks from here to IsEducation share one shape: a false default, one
        /// SingletonSlot call when the object exists, and SingletonSlotAf.o(this) regardless. With
        /// no object, all of them read false at once.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsStandardVersion()
        {
            void* pWebGl2 = p_webgl2;
            var result = false;
            if (pWebGl2 != null)
            {
                result = SingletonSlotAl.o((fi*)pWebGl2);
            }
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same shape as IsStandardVersion, asking SingletonSlotAm.o instead; the null path still
        /// calls SingletonSlotAf.o(this) before returning false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsProfessionalVersion()
        {
            void* pWebGl2 = p_webgl2;
            var result = false;
            if (pWebGl2 != null)
            {
                result = SingletonSlotAm.o((fi*)pWebGl2);
            }
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same shape, using SingletonSlotAn.o; a missing object and a native false give the same
        /// result here.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsPremiumVersion()
        {
            void* pWebGl2 = p_webgl2;
            var result = false;
            if (pWebGl2 != null)
            {
                result = SingletonSlotAn.o((fi*)pWebGl2);
            }
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same shape, using SingletonSlotAo.o.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsDemo()
        {
            void* pWebGl2 = p_webgl2;
            var result = false;
            if (pWebGl2 != null)
            {
                result = SingletonSlotAo.o((fi*)pWebGl2);
            }
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same shape, using SingletonSlotAp.o.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsUKVersion()
        {
            void* pWebGl2 = p_webgl2;
            var result = false;
            if (pWebGl2 != null)
            {
                result = SingletonSlotAp.o((fi*)pWebGl2);
            }
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same shape, using SingletonSlotAs.o. No letter is skipped in the method order, so this
        /// and IsUKVersion are not adjacent slots: Aq and Ar do not appear in this file.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsEducation()
        {
            void* pWebGl2 = p_webgl2;
            var result = false;
            if (pWebGl2 != null)
            {
                result = SingletonSlotAs.o((fi*)pWebGl2);
            }
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Sends a file name to SingletonSlotAt.o and returns its bool. The string is first copied
        /// to unmanaged memory, then converted, then passed on. The converted pointer is handed to
        /// SingletonSlotAe.o only after the save call has returned. With no object, it returns
        /// false before any allocation and before SingletonSlotAf.o(this).
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool SaveAWFile(string file_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                // StringToCoTaskMemUni copies file_name into unmanaged memory as UTF-16 with a
                // terminating null character, and returns IntPtr.Zero when file_name is null.
                IntPtr file_name_textPtr = Marshal.StringToCoTaskMemUni(file_name);
                // The pointer is passed by ref, so AWLink_ConvertString can read it or overwrite
                // the local. The pointer it returns, not file_name_textPtr, is what the save call
                // receives.
                pNetText = AWLink_ConvertString(ref file_name_textPtr);
                // Reads the field directly. The null test above used the local pWebGl2, which
                // holds the same value at this point.
                result = SingletonSlotAt.o((fi*)p_webgl2, pNetText);
                // A null converted pointer is not passed on, so SingletonSlotAe.o is only ever
                // given non-null values, and only once the native call is done with them.
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            // Reached only on the non-null path, because the null case has already returned false.
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same sequence as SaveAWFile with SingletonSlotAu.o in place of SingletonSlotAt.o, except
        /// that the null test reads the field itself rather than a local copy.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool SaveAsAWFile(string file_name)
        {
            void* pNetText;
            bool result = false;

            if (p_webgl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr file_name_textPtr = Marshal.StringToCoTaskMemUni(file_name);
                pNetText = AWLink_ConvertString(ref file_name_textPtr);
                result = SingletonSlotAu.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same sequence as SaveAWFile, handing the converted name to SingletonSlotAv.o and
        /// returning its bool.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool ExportFile(string file_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr file_name_textPtr = Marshal.StringToCoTaskMemUni(file_name);
                pNetText = AWLink_ConvertString(ref file_name_textPtr);
                result = SingletonSlotAv.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Passes IsEnabled unchanged to SingletonSlotAw.o when an object exists;
        /// SingletonSlotAf.o(this) runs in both cases.
        /// </summary>
        public unsafe void SetAWEnabled([MarshalAs(UnmanagedType.U1)] bool IsEnabled)
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                SingletonSlotAw.o((fi*)pAW, IsEnabled);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Calls SingletonSlotAx.o with the object when present. Like the other void wrappers, it
        /// gives the caller no sign of whether anything was shown.
        /// </summary>
        public unsafe void ShowAboutPanel()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                SingletonSlotAx.o((fi*)pWebGl2);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Same pattern as ShowAboutPanel, using SingletonSlotAy.o.
        /// </summary>
        public unsafe void ShowLicensePanel()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                SingletonSlotAy.o((fi*)pWebGl2);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Same pattern, using SingletonSlotAz.o.
        /// </summary>
        public unsafe void ShowRT12Evaluation()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                SingletonSlotAz.o((fi*)pWebGl2);
            }
            
            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Unlike most void wrappers, this one calls SingletonSlotAf.o(this) only inside the
        /// non-null branch, so with no object it does nothing at all. Any status from
        /// SingletonSlotBa.o is not returned.
        /// </summary>
        public unsafe void LogMessage(string message)
        {
            void* pNetText;
            if (p_webgl2 != null)
            {
                IntPtr messagePtr = Marshal.StringToCoTaskMemUni(message);
                pNetText = AWLink_ConvertString(ref messagePtr);
                SingletonSlotBa.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                SingletonSlotAf.o(this);
            }
        }

        /// <summary>
        /// Converts dialog_name the same way as the save methods and returns the bool from
        /// SingletonSlotBb.o; false also covers the case of no object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool ShowDialog(string dialog_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr dialog_nameTextPtr = Marshal.StringToCoTaskMemUni(dialog_name);
                pNetText = AWLink_ConvertString(ref dialog_nameTextPtr);
                result = SingletonSlotBb.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Converts both names before the native call. Each converted pointer is then checked and
        /// passed to SingletonSlotAe.o separately, so a null result for one does not prevent the
        /// other from being passed on.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool OpenItem(string item_name, string parent_item_name)
        {
            void* pNetText;
            void* pNetText2;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr item_nameTextPtr = Marshal.StringToCoTaskMemUni(item_name);
                pNetText = AWLink_ConvertString(ref item_nameTextPtr);
                IntPtr parent_item_nameTextPtr = Marshal.StringToCoTaskMemUni(parent_item_name);
                pNetText2 = AWLink_ConvertString(ref parent_item_nameTextPtr);
                // The item comes first and the parent second, matching the parameter order of this
                // overload.
                result = SingletonSlotBc.o((fi*)p_webgl2, pNetText, pNetText2);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                if (pNetText2 != null)
                {
                    IntPtr pCSharpText2 = new IntPtr(pNetText2);
                    SingletonSlotAe.o(pCSharpText2);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// The one-argument overload calls SingletonSlotBd.o, a different entry from the
        /// two-argument SingletonSlotBc.o, rather than forwarding to it with some default parent.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool OpenItem(string item_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }
            else
            {
                IntPtr item_nameTextPtr = Marshal.StringToCoTaskMemUni(item_name);
                pNetText = AWLink_ConvertString(ref item_nameTextPtr);
                result = SingletonSlotBd.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same two-string sequence as the two-argument OpenItem: item_name first and revitUniqueId
        /// second, passed to SingletonSlotBe.o.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool EditItem(string item_name, string revitUniqueId)
        {
            void* pNetText;
            void* pNetText2;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr item_nameTextPtr = Marshal.StringToCoTaskMemUni(item_name);
                pNetText = AWLink_ConvertString(ref item_nameTextPtr);
                IntPtr revitUniqueIdPtr = Marshal.StringToCoTaskMemUni(revitUniqueId);
                pNetText2 = AWLink_ConvertString(ref revitUniqueIdPtr);
                result = SingletonSlotBe.o((fi*)p_webgl2, pNetText, pNetText2);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                if (pNetText2 != null)
                {
                    IntPtr pCSharpText2 = new IntPtr(pNetText2);
                    SingletonSlotAe.o(pCSharpText2);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Reduces whatever SingletonSlotBf.o reports to a bool. A missing object also yields
        /// false, so callers cannot tell that case from a native false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool GetItemStatus(string item_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr item_nameTextPtr = Marshal.StringToCoTaskMemUni(item_name);
                pNetText = AWLink_ConvertString(ref item_nameTextPtr);
                result = SingletonSlotBf.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same single-string pattern, asking SingletonSlotBg.o about plugin_name; false when there
        /// is no object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsPluginActive(string plugin_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr plugin_nameTextPtr = Marshal.StringToCoTaskMemUni(plugin_name);
                pNetText = AWLink_ConvertString(ref plugin_nameTextPtr);
                result = SingletonSlotBg.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same single-string pattern with SingletonSlotBh.o. The bool returned is whatever that
        /// call gives, not the item's new state as computed here.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool ToggleItem(string item_name)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr item_nameTextPtr = Marshal.StringToCoTaskMemUni(item_name);
                pNetText = AWLink_ConvertString(ref item_nameTextPtr);
                result = SingletonSlotBh.o((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// mode is passed through with no range check, so any int, negatives included, reaches
        /// SingletonSlotBi.o. With no object it returns false and skips SingletonSlotAf.o.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool SetSelectionMode(int mode)
        {
            void* webGl2 = p_webgl2;
            if (webGl2 == null)
            {
                return false;
            }

            bool result = SingletonSlotBi.o((fi*)webGl2, mode);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Returns -1 when there is no object, without calling SingletonSlotAf.o. Otherwise it
        /// returns whatever SingletonSlotBj.o gives.
        /// </summary>
        public unsafe int GetSelectionMode()
        {
            void* webGl2 = p_webgl2;
            if (webGl2 == null)
            {
                return -1;
            }

            int result = SingletonSlotBj.o((fi*)webGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// The local names do not follow the parameter order: nodeName goes to pNetText2,
        /// parameterName to pNetText5, parameterValue to pNetText4 and revitUniqueId to pNetText3.
        /// The native call takes them in that same sequence, so the four strings arrive in
        /// parameter order.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool WriteParameterByNodeUniqueId(string nodeName, string parameterName, string parameterValue, string revitUniqueId)
        {
            void* pNetText5;
            void* pNetText4;
            void* pNetText3;
            void* pNetText2;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }
            IntPtr nodeNameTextPtr = Marshal.StringToCoTaskMemUni(nodeName);
            pNetText2 = AWLink_ConvertString(ref nodeNameTextPtr);
            IntPtr parameterNameTextPtr = Marshal.StringToCoTaskMemUni(parameterName);
            pNetText5 = AWLink_ConvertString(ref parameterNameTextPtr);
            IntPtr parameterValueTextPtr = Marshal.StringToCoTaskMemUni(parameterValue);
            pNetText4 = AWLink_ConvertString(ref parameterValueTextPtr);
            IntPtr revitUniqueIdPtr = Marshal.StringToCoTaskMemUni(revitUniqueId);
            pNetText3 = AWLink_ConvertString(ref revitUniqueIdPtr);
            // Argument order here is node, parameter name, value, unique id; changing the locals
            // above without changing this line would swap fields on the native side.
            result = SingletonSlotBo.o((fi*)p_webgl2, pNetText2, pNetText5, pNetText4, pNetText3);
            // Each of the four converted pointers gets its own null test, so a null from one
            // conversion does not stop the others from being passed to SingletonSlotAe.o.
            if (pNetText2 != null)
            {
                IntPtr pCSharpText2 = new IntPtr(pNetText2);
                SingletonSlotAe.o(pCSharpText2);
            }
            if (pNetText5 != null)
            {
                IntPtr pCSharpText5 = new IntPtr(pNetText5);
                SingletonSlotAe.o(pCSharpText5);
            }
            if (pNetText4 != null)
            {
                IntPtr pCSharpText4 = new IntPtr(pNetText4);
                SingletonSlotAe.o(pCSharpText4);
            }
            if (pNetText3 != null)
            {
                IntPtr pCSharpText3 = new IntPtr(pNetText3);
                SingletonSlotAe.o(pCSharpText3);
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Counts nodes through AWLink_WebGl2_GetNodeCount with three converted strings. With no
        /// object it returns 0, which a caller cannot tell apart from a real count of zero.
        /// </summary>
        public unsafe int GetNodeCount(string nodeName, string filterName, string filterValue)
        {
            void* pNetText3;
            void* pNetText2;
            void* pNetText;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return 0;
            }
            IntPtr nodeNameTextPtr = Marshal.StringToCoTaskMemUni(nodeName);
            pNetText = AWLink_ConvertString(ref nodeNameTextPtr);
            IntPtr filterNameTextPtr = Marshal.StringToCoTaskMemUni(filterName);
            pNetText2 = AWLink_ConvertString(ref filterNameTextPtr);
            IntPtr filterValueTextPtr = Marshal.StringToCoTaskMemUni(filterValue);
            pNetText3 = AWLink_ConvertString(ref filterValueTextPtr);
            int result = AWLink_WebGl2_GetNodeCount((fi*)p_webgl2, pNetText, pNetText2, pNetText3);
            if (pNetText != null)
            {
                IntPtr pCSharpText = new IntPtr(pNetText);
                SingletonSlotAe.o(pCSharpText);
            }
            if (pNetText2 != null)
            {
                // Reusing the name pCSharpText is legal because each if block opens its own scope.
                IntPtr pCSharpText = new IntPtr(pNetText2);
                SingletonSlotAe.o(pCSharpText);
            }
            if (pNetText3 != null)
            {
                IntPtr pCSharpText = new IntPtr(pNetText3);
                SingletonSlotAe.o(pCSharpText);
            }

            SingletonSlotAf.o(this);
            return result;
        }
        /// <summary>
        /// The methods from here to HasFocus call AWLink_WebGl2 entry points directly rather than
        /// SingletonSlot methods. Each returns false, without calling SingletonSlotAf.o, when there
        /// is no object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool CloseModel()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_CloseModel((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }
        /// <summary>
        /// Same pattern as CloseModel, using AWLink_WebGl2_CloseEdition.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool CloseEdition()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_CloseEdition((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same pattern, using AWLink_WebGl2_HideChildren.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool HideChildren()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_HideChildren((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same pattern, using AWLink_WebGl2_ShowChildren.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool ShowChildren()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_ShowChildren((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same pattern, using AWLink_WebGl2_HasFocus; with no object it reports false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool HasFocus()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_HasFocus((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Unlike the other wrappers, the null case still calls native code. It passes 0 in place
        /// of a main element and also calls SingletonSlotAf.o(this), so both paths return a handle
        /// from the same lookup.
        /// </summary>
        public unsafe IntPtr GetMainWindowHandle()
        {

            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                IntPtr result0 = AWLink_WebGl2_GetMainElementWindowHandle(0);
                SingletonSlotAf.o(this);
                return result0;
            }

            // Two native calls in a row: the element obtained from the object feeds straight into
            // the handle lookup.
            IntPtr result1 = AWLink_WebGl2_GetMainElementWindowHandle(AWLink_WebGl2_GetMainElement((fi*)pWebGl2));
            SingletonSlotAf.o(this);
            return result1;
        }

        /// <summary>
        /// width and height reach the native call unchecked. SingletonSlotAf.o(this) runs only when
        /// an object exists.
        /// </summary>
        public unsafe void ResizeWindow(int width, int height)
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                AWLink_WebGl2_ResizeWindow((fi*)pWebGl2, width, height);
                SingletonSlotAf.o(this);
            }
        }

        /// <summary>
        /// Same shape as ResizeWindow: one native call with the object, and SingletonSlotAf.o(this)
        /// only inside the branch.
        /// </summary>
        public unsafe void FocusWindow()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                AWLink_WebGl2_FocusWindow((fi*)pWebGl2);
                SingletonSlotAf.o(this);
            }
        }

        /// <summary>
        /// The handle itself is not what AWLink_WebGl2_ReparentWindow receives. It first goes
        /// through AWLink_ConvertString, and that call's result is passed on.
        /// </summary>
        public unsafe void ReparentWindow(IntPtr handle)
        {
            if (p_webgl2 != null)
            {
                // A local copy is made so that AWLink_ConvertString, which takes its argument by
                // ref, writes to handle2 and leaves the parameter untouched.
                IntPtr handle2 = handle;
                AWLink_WebGl2_ReparentWindow((fi*)p_webgl2, AWLink_ConvertString(ref handle2));
                SingletonSlotAf.o(this);
            }
        }

        /// <summary>
        /// Returns false with no object; SingletonSlotAf.o(this) runs only when the native call was
        /// made.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsDev()
        {
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                result = AWLink_WebGl2_IsDev((fi*)pWebGl2);
                SingletonSlotAf.o(this);
            }

            return result;
        }

        /// <summary>
        /// Calls AWLink_WebGl2_PauseSimulations when an object exists; SingletonSlotAf.o(this) runs
        /// regardless.
        /// </summary>
        public unsafe void PauseSimulations()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_PauseSimulations((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Mirror of PauseSimulations, using AWLink_WebGl2_RunSimulations.
        /// </summary>
        public unsafe void RunSimulations()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_RunSimulations((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Returns false with no object, which reads the same as running simulations.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool AreSimulationsPaused()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_AreSimulationsPaused((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same pattern, using AWLink_WebGl2_AreSimulationsEnded; false with no object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool AreSimulationsEnded()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_AreSimulationsEnded((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Returns false with no object; SingletonSlotAf.o(this) is called only in the branch that
        /// queried native code.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IsVisible()
        {
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                result = AWLink_WebGl2_IsVisible((fi*)pWebGl2);
                SingletonSlotAf.o(this);
            }

            return result;
        }

        /// <summary>
        /// The parameter named IsVisible shadows the IsVisible method inside this body and is
        /// forwarded as the flag for AWLink_WebGl2_ToggleMenus.
        /// </summary>
        public unsafe void ToggleMenus([MarshalAs(UnmanagedType.U1)] bool IsVisible)
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_ToggleMenus((fi*)pAW, IsVisible);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Takes no argument, so the state after the call depends only on the native side.
        /// </summary>
        public unsafe void ToggleBar()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_ToggleBar((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Same pattern as CloseModel, using AWLink_WebGl2_CanUndo; false with no object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool CanUndo()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_CanUndo((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same pattern, using AWLink_WebGl2_CanRedo.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool CanRedo()
        {
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            bool result = AWLink_WebGl2_CanRedo((fi*)pWebGl2);
            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Calls AWLink_WebGl2_Undo with no CanUndo check here, so callers wanting that guard must
        /// call CanUndo first.
        /// </summary>
        public unsafe void Undo()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_Undo((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Same as Undo, using AWLink_WebGl2_Redo.
        /// </summary>
        public unsafe void Redo()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_Redo((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// One native call when the object exists, then SingletonSlotAf.o(this) regardless.
        /// </summary>
        public unsafe void ToggleClippingPlane()
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_ToggleClippingPlane((fi*)pAW);
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// materialUids reaches AWLink_WebGl2_SetMaterialUids as one converted string.
        /// SingletonSlotAf.o(this) runs even when there is no object.
        /// </summary>
        public unsafe void SetMaterialUids(string materialUids)
        {
            void* pNetText;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                IntPtr materialUidsPtr = Marshal.StringToCoTaskMemUni(materialUids);
                pNetText = AWLink_ConvertString(ref materialUidsPtr);
                AWLink_WebGl2_SetMaterialUids((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// The seven doubles pass through in order without any normalization here. For example, a
        /// direction of (0, 0, 2) arrives at AWLink_WebGl2_SyncCamera exactly as given.
        /// </summary>
        public unsafe void SyncCamera(double posX, double posY, double posZ, double dirX, double dirY, double dirZ, double zoom)
        {
            void* pAW = p_webgl2;
            if (pAW != null)
            {
                AWLink_WebGl2_SyncCamera((fi*)pAW, posX, posY, posZ, dirX, dirY, dirZ, zoom);
            }

            SingletonSlotAf.o(this);
        }
        /// <summary>
        /// Converts path the same way as the save methods and returns the bool from
        /// AWLink_WebGl2_CameraScreenshot; false when there is no object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool CameraScreenshot(string path)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr pathPtr = Marshal.StringToCoTaskMemUni(path);
                pNetText = AWLink_ConvertString(ref pathPtr);
                result = AWLink_WebGl2_CameraScreenshot((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// Same single-string pattern, using AWLink_WebGl2_RoomLuminousAutonomy.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool RoomLuminousAutonomy(string path)
        {
            void* pNetText;
            bool result = false;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 == null)
            {
                return false;
            }

            else
            {
                IntPtr pathPtr = Marshal.StringToCoTaskMemUni(path);
                pNetText = AWLink_ConvertString(ref pathPtr);
                result = AWLink_WebGl2_RoomLuminousAutonomy((fi*)p_webgl2, pNetText);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
            }

            SingletonSlotAf.o(this);
            return result;
        }

        /// <summary>
        /// ids and uids are converted in that order and passed as two separate strings. No status
        /// is returned, and SingletonSlotAf.o(this) runs with or without an object.
        /// </summary>
        public unsafe void SetThermalBridgeUids(string ids, string uids)
        {
            void* pNetText2;
            void* pNetText;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                IntPtr idsPtr = Marshal.StringToCoTaskMemUni(ids);
                pNetText = AWLink_ConvertString(ref idsPtr);
                IntPtr uidsPtr = Marshal.StringToCoTaskMemUni(uids);
                pNetText2 = AWLink_ConvertString(ref uidsPtr);
                AWLink_WebGl2_SetThermalBridgeUids((fi*)p_webgl2, pNetText, pNetText2);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                if (pNetText2 != null)
                {
                    IntPtr pCSharpText2 = new IntPtr(pNetText2);
                    SingletonSlotAe.o(pCSharpText2);
                }
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Same two-string pattern as SetThermalBridgeUids, using AWLink_WebGl2_SetOpeningUids.
        /// </summary>
        public unsafe void SetOpeningUids(string ids, string uids)
        {
            void* pNetText2;
            void* pNetText;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                IntPtr idsPtr = Marshal.StringToCoTaskMemUni(ids);
                pNetText = AWLink_ConvertString(ref idsPtr);
                IntPtr uidsPtr = Marshal.StringToCoTaskMemUni(uids);
                pNetText2 = AWLink_ConvertString(ref uidsPtr);
                AWLink_WebGl2_SetOpeningUids((fi*)p_webgl2, pNetText, pNetText2);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                if (pNetText2 != null)
                {
                    IntPtr pCSharpText2 = new IntPtr(pNetText2);
                    SingletonSlotAe.o(pCSharpText2);
                }
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Same two-string pattern, using AWLink_WebGl2_SetPanelUids.
        /// </summary>
        public unsafe void SetPanelUids(string ids, string uids)
        {
            void* pNetText2;
            void* pNetText;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                IntPtr idsPtr = Marshal.StringToCoTaskMemUni(ids);
                pNetText = AWLink_ConvertString(ref idsPtr);
                IntPtr uidsPtr = Marshal.StringToCoTaskMemUni(uids);
                pNetText2 = AWLink_ConvertString(ref uidsPtr);
                AWLink_WebGl2_SetPanelUids((fi*)p_webgl2, pNetText, pNetText2);
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                if (pNetText2 != null)
                {
                    IntPtr pCSharpText2 = new IntPtr(pNetText2);
                    SingletonSlotAe.o(pCSharpText2);
                }
            }

            SingletonSlotAf.o(this);
        }

        /// <summary>
        /// Six strings are converted in parameter order into pNetText through pNetText6 and passed
        /// in that same order. Positions, normals, uids, widths, heights and distances therefore
        /// keep their positions on the native side.
        /// </summary>
        public unsafe void AddSolarReceiver(string positions, string normals, string uids, string widths, string heights, string distances)
        {
            void* pNetText6;
            void* pNetText5;
            void* pNetText4;
            void* pNetText3;
            void* pNetText2;
            void* pNetText;
            void* pWebGl2 = p_webgl2;
            if (pWebGl2 != null)
            {
                IntPtr positionsPtr = Marshal.StringToCoTaskMemUni(positions);
                pNetText = AWLink_ConvertString(ref positionsPtr);
                IntPtr normalsPtr = Marshal.StringToCoTaskMemUni(normals);
                pNetText2 = AWLink_ConvertString(ref normalsPtr);
                IntPtr uidsPtr = Marshal.StringToCoTaskMemUni(uids);
                pNetText3 = AWLink_ConvertString(ref uidsPtr);
                IntPtr widthsPtr = Marshal.StringToCoTaskMemUni(widths);
                pNetText4 = AWLink_ConvertString(ref widthsPtr);
                IntPtr heightsPtr = Marshal.StringToCoTaskMemUni(heights);
                pNetText5 = AWLink_ConvertString(ref heightsPtr);
                IntPtr distancesPtr = Marshal.StringToCoTaskMemUni(distances);
                pNetText6 = AWLink_ConvertString(ref distancesPtr);
                AWLink_WebGl2_AddSolarReceiver((fi*)p_webgl2, pNetText, pNetText2, pNetText3, pNetText4, pNetText5, pNetText6);
                // Each of the six converted pointers is tested and passed to SingletonSlotAe.o on
                // its own, after the native call has returned.
                if (pNetText != null)
                {
                    IntPtr pCSharpText = new IntPtr(pNetText);
                    SingletonSlotAe.o(pCSharpText);
                }
                if (pNetText2 != null)
                {
                    IntPtr pCSharpText2 = new IntPtr(pNetText2);
                    SingletonSlotAe.o(pCSharpText2);
                }
                if (pNetText3 != null)
                {
                    IntPtr pCSharpText3 = new IntPtr(pNetText3);
                    SingletonSlotAe.o(pCSharpText3);
                }
                if (pNetText4 != null)
                {
                    IntPtr pCSharpText4 = new IntPtr(pNetText4);
                    SingletonSlotAe.o(pCSharpText4);
                }
                if (pNetText5 != null)
                {
                    IntPtr pCSharpText5 = new IntPtr(pNetText5);
                    SingletonSlotAe.o(pCSharpText5);
                }
                if (pNetText6 != null)
                {
                    IntPtr pCSharpText6 = new IntPtr(pNetText6);
                    SingletonSlotAe.o(pCSharpText6);
                }
            }

            SingletonSlotAf.o(this);
        }

        #region IDisposable Support
        /// <summary>
        /// A_0 true takes DeleteApp and false takes StopWebGl2. The two run identical release
        /// steps, so the flag only selects which method performs them.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool A_0)
        {
            if (A_0)
            {
                DeleteApp();
            }
            else
            {
                StopWebGl2();
            }
        }
        #endregion

        /// <summary>
        /// Releases the native object through Dispose(true) and then calls SingletonSlotAf.o(this).
        /// A second call finds p_webgl2 null and releases nothing, but still reaches
        /// SingletonSlotAf.o.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Tells the garbage collector not to run a finalizer for this instance, since the
            // native object has just been released.
            GC.SuppressFinalize(this);
            SingletonSlotAf.o(this);
        }
    }
}
