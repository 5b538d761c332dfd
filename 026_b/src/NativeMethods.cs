using System;
using System.IO;
using System.Runtime.InteropServices;

/// <summary>
/// The module's own native helpers. FreeNativeBuffer frees a native text buffer (as
/// NativeBufferHandle does).
/// </summary>
internal static unsafe class NativeMethods
{
	/// <summary>
	/// Full name of the start page background image beside this module, or null when there is none.
	/// </summary>
	internal static String GetBackgroundImageFilename()
	{
		String strFile = Path.Combine(Path.GetDirectoryName(typeof(NativeMethods).Assembly.Location), "StartPageBackground.png");
		return File.Exists(strFile) ? strFile : null;
	}

	internal static void FreeNativeBuffer(void* pBuffer)
	{
		if (pBuffer != null)
			Marshal.FreeHGlobal((IntPtr)pBuffer);
	}
}
