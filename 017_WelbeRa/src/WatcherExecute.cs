/*
 * Lists the file paths of the modules loaded in a process, or returns null when the process can't
 * be opened for query and memory-read access or its modules can't be listed; the handle is closed
 * in every case.
 */
using System.IO.Pipes;
using System.Security.Principal;
using System.Text;

namespace WelbeRa;

public partial class Watcher
{
	/// <summary>
	/// Split out the unsafe P/Invoke functions into another partial file for easier in-editor handling.
	/// </summary>
	private static string[]? GetLoadedModules(int processId)
	{
		var hProcess = OpenProcess(PROCESS_QUERY_INFORMATION | PROCESS_VM_READ, false, processId);
		if (hProcess == IntPtr.Zero)
		{
			return null;
		}

		// The buffer size is given in bytes, so 1024 handles on 64-bit means 8192.
		var moduleHandlesSize = (uint)(IntPtr.Size * 1024);
		var moduleHandles = new IntPtr[1024];

		try
		{
			if (!EnumProcessModules(hProcess, moduleHandles, moduleHandlesSize, out uint moduleHandlesUsed))
			{
				return null;
			}

			// The count that comes back is in bytes too; 160 bytes on 64-bit means 20 modules.
			var numModules = (int)((long)moduleHandlesUsed / (long)IntPtr.Size);

			var res = new string[numModules];
			for (int i = 0; i < numModules; i++)
			{
				var moduleName = new StringBuilder(1024);
				GetModuleFileNameEx(hProcess, moduleHandles[i], moduleName, moduleName.Capacity);
				res[i] = moduleName.ToString();
			}

			return res;
		}
		finally
		{
			CloseHandle(hProcess);
		}
	}
}
