using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace LicenseUtility.GUI
{
    internal static class NativeMethods
    {
        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool SetForegroundWindow(IntPtr hWnd);

        /// <summary>
        /// Brings the window back on top after focus went elsewhere (the browser of a sign-in),
        /// restoring it first when it was minimised.
        /// </summary>
        public static void BringWindowToFront(Window window)
        {
            if (window.WindowState == WindowState.Minimized)
            {
                window.WindowState = WindowState.Normal;
            }
            window.Activate();
            SetForegroundWindow(new WindowInteropHelper(window).Handle);
        }
    }
}
