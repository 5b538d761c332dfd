/*
 * Windows hook handling for the add-in: a keyboard hook callback decides which keys go on to Revit
 * and maps some Ctrl shortcuts to AW_transfer_class undo, redo and mirror actions or to a 3D sync.
 * An optional low-level mouse hook runs on its own high-priority thread with a message loop, and
 * wheel events record a direction that expires after a timeout. The hook handles, the hook thread,
 * its cancellation source and the wheel state are static fields shared between the Revit thread
 * and the hook thread. syncRoot guards the wheel state.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Controls;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using AWLink;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Element = Autodesk.Revit.DB.Element;
using IWin32Window = System.Windows.Forms.IWin32Window;
using Keys = System.Windows.Forms.Keys;
using Point = System.Drawing.Point;
using File = System.IO.File;

namespace teldavik
{
	public partial class Aw_Application : IExternalApplication
	{
		#region Delegates

		/// <summary>
		/// Delegate types for callbacks raised from Node-RED messages; their fields live in
		/// Callbacks below.
		/// </summary>
		public delegate void
			UpdateRibbonLayoutDelegate(); //Ribbon update needed to launch from command line using externalevent

		public delegate
			void UpdateEventDelegate(string event_name, string event_data); //Event called from Node red. Teldavik event button event data calls this.

		public delegate
			void UpdateSelectionDelegate(string selection, bool add_selection); //Node red pushes selection event data to the dockable

		public delegate void UpdateNodeParameterDelegate(string node_name, string parameter_name, string unique_id,
			string str_value); //Unique id is used to read data from element. Value needs to match element parameter data type

		public delegate
			void UpdateGlobalProgressBarDelegate(); //History panel works as global progress indication. There needs to be Node message code that is related to teldavik global progress bar update

		public delegate
			void SelectDelegate(
				int element_id,
				bool add_selection); //Node red can push selection message to a revit class that selects elements or adds them to the active set. add_selection boolean decides should previous selection be emptied.

		/// <summary>
		/// Matches the Win32 hook procedure signature: hook code, wParam and lParam.
		/// </summary>
		private delegate int ApplicationState(int nCode, IntPtr wParam, IntPtr lParam);

		#endregion

		#region Tab panel variables

		/// <summary>
		/// Static callback slots; each stays null until some code assigns a handler.
		/// </summary>
		static class Callbacks
		{
			//Apply event handler method when changing something
			public static UpdateRibbonLayoutDelegate RibbonLayoutUpdate;
			public static UpdateEventDelegate EventUpdate;
			public static UpdateSelectionDelegate SelectionUpdate;
			public static UpdateNodeParameterDelegate NodeParameterUpdate;
			public static UpdateGlobalProgressBarDelegate GlobalProgressBarUpdate;
		};

		/// <summary>
		/// Describes a dockable pane: its name, GUID, caption and where it docks.
		/// </summary>
		private struct PaneInfo
		{
			public string Name;
			public Guid PaneGuid;
			public string Caption;
			public DockPosition Position;

			public PaneInfo(string name, Guid pane_guid, string caption, DockPosition position)
			{
				Name = name;
				PaneGuid = pane_guid;
				Caption = caption;
				Position = position;
			}
		}

		private enum DockPosition
		{
			Left = 0,
			Right = 1,
			Floating = 2
		}

		#endregion

		#region Utility methods

		/// <summary>
		/// Shutdown order: cancel the token, which exits the hook thread's message loop. Then wait
		/// up to one second for the thread, interrupt it if still running, and only then remove the
		/// mouse hook. The keyboard hook is removed in every case.
		/// </summary>
		private void StopMouseHook()
		{
			if (mouseHookThread != null)
			{
				if (mouseHookCancellation != null)
				{
					mouseHookCancellation.Cancel();
					mouseHookThread.Join(1000);
					mouseHookThread.Interrupt();
					mouseHookCancellation.Dispose();
					mouseHookCancellation = null;
				}
				mouseHookThread = null;
			}

			if (mouseHookActive)
			{
				UnhookWindowsHookEx(mouseHookHandle);
				mouseHookActive = false;
			}

			UnhookWindowsHookEx(keyboardHookHandle);
		}

		/// <summary>
		/// Sequential layout so the fields marshal in declared order.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
		public struct KeyboardHookStruct
		{
			public int vkCode;
			public int scanCode;
			public int flags;
			public int time;
			public int dwExtraInfo;
		}

		#endregion

		#region Windows structure definitions

		/// <summary>
		/// Hook ids passed to SetWindowsHookEx; this code installs WH_MOUSE_LL (14).
		/// </summary>
		public enum HookType : int
		{
			WH_JOURNALRECORD = 0,
			WH_JOURNALPLAYBACK = 1,
			WH_KEYBOARD = 2,
			WH_GETMESSAGE = 3,
			WH_CALLWNDPROC = 4,
			WH_CBT = 5,
			WH_SYSMSGFILTER = 6,
			WH_MOUSE = 7,
			WH_HARDWARE = 8,
			WH_DEBUG = 9,
			WH_SHELL = 10,
			WH_FOREGROUNDIDLE = 11,
			WH_CALLWNDPROCRET = 12,
			WH_KEYBOARD_LL = 13,
			WH_MOUSE_LL = 14
		}

		/// <summary>
		/// wParam message codes a low-level mouse hook receives; only WM_MOUSEWHEEL is acted on.
		/// </summary>
		protected enum MouseMessages
		{
			WM_LBUTTONDOWN = 0x0201,
			WM_LBUTTONUP = 0x0202,
			WM_MOUSEMOVE = 0x0200,
			WM_MOUSEWHEEL = 0x020A,
			WM_RBUTTONDOWN = 0x0204,
			WM_RBUTTONUP = 0x0205
		}

		private struct MousePoint
		{
			public int X;
			public int Y;
		} ;

		/// <summary>
		/// Read from lParam of a low-level mouse event. The wheel delta sits in the high word of
		/// MouseData, so the sign of the whole int is the sign of the delta.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		private struct MouseHookStruct
		{
			public MousePoint Point;
			public int MouseData;
			public uint Flags;
			public uint Time;
			public IntPtr ExtraInfo;
		} ;

		#endregion


		/// <summary>
		/// Returning 1 swallows the key; returning CallNextHookEx passes it on. A negative code
		/// must always be passed on without processing.
		/// </summary>
		private int HandleKeyboardHook(int scode, IntPtr wParam, IntPtr lParam)
		{
			if (scode < 0)
				return CallNextHookEx(IntPtr.Zero, scode, wParam, lParam);
			
			// For a keyboard hook, wParam carries the virtual-key code.
			Keys key = (Keys)wParam.ToInt32();

			// Bit 30 of lParam is the previous key state, and bit 31 is clear while the key is
			// pressed. A key that was already down, as in auto-repeat, sets hasPendingCommand.
			bool upTrans = (lParam.ToInt64() & 0x40000000L) == 0L;
			bool keyDown = (lParam.ToInt64() & 0x80000000L) == 0L;
			if (!upTrans) hasPendingCommand = true;
			// IsShortcutKey returns false only for Delete, Escape, F1 or Ctrl+Z/Y/C/D/V/X/O/S
			// while the main window is enabled. Those keys are handled here, and every other key
			// goes on to Revit unchanged.
			if (!IsShortcutKey(key))
			{
				// Target window for reposted keys: the process's main window handle if PInvoke
				// confirms it, otherwise one looked up by process id.
				IntPtr focus_window = PInvoke.IsMainWindow(Process.GetCurrentProcess().MainWindowHandle) == false
					? PInvoke.GetProcessMainWindow(Process.GetCurrentProcess().Id)
					: Process.GetCurrentProcess().MainWindowHandle;
				switch ((int)System.Windows.Forms.Control.ModifierKeys)
				{
					// 0x00020000 is Keys.Control alone; Ctrl with any other modifier goes to the
					// default branch. Ctrl+C, V, X and O match no branch here and are swallowed by
					// the return after the switch.
					case 0x00020000:
						{
							if (key == Keys.Z && keyDown)
							{
								AW_transfer_class.Undo();
							}
							else if (key == Keys.Y && keyDown)
							{
								AW_transfer_class.Redo();
							}
							else if (key == Keys.D && keyDown)
							{
								hasPendingCommand = false;
								AW_transfer_class.Trigger_2D_mirrored();
							}
							else if (key == Keys.S && keyDown)
							{
								// Ctrl+S triggers the 3D sync only when a command is pending and a
								// document is open. Otherwise the key passes on to Revit.
								if (hasPendingCommand)
								{
									hasPendingCommand = false;
									if (_current_document != null)
									{
										Trigger_sync_3D(_current_document);
										return 1;
									}
								}
								return CallNextHookEx(IntPtr.Zero, scode, wParam, lParam);
							}
						}
						break;
					default:
						{
							// Delete, Escape or F1 is reposted to the main window as message
							// MaxBufferLength only on a press with a pending command. In every
							// case the original keystroke is swallowed.
							if (keyDown && hasPendingCommand)
							{
								hasPendingCommand = false;
								PInvoke.PostMessage(focus_window, MaxBufferLength, wParam, lParam);
							}
						}
						break;
				}
				return 1;
			}

			return CallNextHookEx(IntPtr.Zero, scode, wParam, lParam);
		}

		/// <summary>
		/// Returns true when the key should bypass HandleKeyboardHook's own handling. Delete,
		/// Escape, F1 and the listed Ctrl combinations come back false only while the main window
		/// is enabled.
		/// </summary>
		private bool IsShortcutKey(Keys key)
		{
			if (key != Keys.Delete &&
				key != Keys.Escape &&
				key != Keys.F1)
			{
				if ((int)System.Windows.Forms.Control.ModifierKeys != 0x00020000)
					return true;
				if (key != Keys.Z &&
					key != Keys.Y &&
					key != Keys.C &&
					key != Keys.D &&
					key != Keys.V &&
					key != Keys.X &&
					key != Keys.O &&
					key != Keys.S)
					return true;
			}
			if (PInvoke.IsWindowEnabled(Process.GetCurrentProcess().MainWindowHandle) == true)
				return false;
			return true;
		}

		#region Scroll wheel preview 

		/// <returns>Zero idle, positive scroll up, negative scroll down</returns>
		public static int GetMouseWheelDirection()
		{
			// Direction from the last wheel event until wheelTimeoutTicks passes; after that, 0
			// until the next wheel event sets it again.
			lock (syncRoot)
			{
				if (DateTime.Now.Ticks > wheelTimeoutTicks)
				{
					wheelDirection = 0;
				}

				return wheelDirection;
			}
		}

		public static bool IsMouseHooked
		{
			// Tracks the thread field, not mouseHookActive.
			get { return mouseHookThread != null; }
		}

		/// <summary>
		/// Returns the new state: true after starting the hook thread, false after stopping it.
		/// Stopping cancels and unhooks but does not wait for the thread, unlike StopMouseHook.
		/// </summary>
		public static bool ToggleMouseHook()
		{
			if (mouseHookThread == null)
			{
				mouseHookCancellation = new CancellationTokenSource();
				mouseHookThread = new Thread(() => StartMouseHook(mouseHookCancellation.Token));
				mouseHookThread.Priority = ThreadPriority.Highest;
				mouseHookThread.Start();
				mouseHookActive = true;

				return true;
			}
			else
			{
				if (mouseHookCancellation != null)
					mouseHookCancellation.Cancel();
				UnhookWindowsHookEx(mouseHookHandle);

				mouseHookActive = false;
				mouseHookThread = null;

				return false;
			}
		}

		private static void StartMouseHook(CancellationToken token)
		{
			// Low-level hooks need a message loop on the thread that installs them, so this thread
			// runs one until cancelled.
			mouseHookHandle = SetWindowsHookEx(HookType.WH_MOUSE_LL, ExceptionDescriber, moduleHandle, 0);
			var hook_context = new System.Windows.Forms.ApplicationContext();
			// Cancellation exits the message loop. If the token is already cancelled, Register
			// runs the callback at once and the loop is never entered.
			token.Register(() => hook_context.ExitThread());
			if (!token.IsCancellationRequested)
				System.Windows.Forms.Application.Run(hook_context);
		}

		private int HandleMouseHook(int scode, IntPtr wParam, IntPtr lParam)
		{
			// Only wheel messages update state; every event, wheel or not, is passed on to the
			// next hook.
			if (scode >= 0 && (MouseMessages)(int)wParam == MouseMessages.WM_MOUSEWHEEL)
			{
				var mouse_hook_struct = (MouseHookStruct)Marshal.PtrToStructure(lParam, typeof(MouseHookStruct));
				UpdateWheelTimestamp(mouse_hook_struct.MouseData > 0);
			}

			return CallNextHookEx(mouseHookHandle, scode, wParam, lParam);
		}

		/// <param name="is_scroll_up">True when the wheel was scrolled up</param>
		private void UpdateWheelTimestamp(bool is_scroll_up)
		{
			// Updates the timeout and direction under syncRoot, so GetMouseWheelDirection never
			// reads a half-updated pair. A scroll extends the timeout by WheelDelayTicks from now.
			lock (syncRoot)
			{
				wheelTimeoutTicks = DateTime.Now.Ticks + WheelDelayTicks;
				wheelDirection = is_scroll_up ? 1 : -1;
			}
		}

		#endregion Scroll wheel preview
	}

}
