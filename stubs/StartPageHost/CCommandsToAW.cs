// Stands in for CCommandsToAW, the native host application's command receiver that the host hands
// (as a pointer) to AWStartPageManagerProxy. Here it leads to a managed StartPageHost, which keeps
// what the start page sends and offers the host's recent files, samples and registry path.
using System;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 8)]
public unsafe struct CCommandsToAW
{
	private IntPtr value;

	public CCommandsToAW(StartPageHost host)
	{
		value = GCHandle.ToIntPtr(GCHandle.Alloc(host));
	}

	private StartPageHost Host
	{
		get { return (StartPageHost)GCHandle.FromIntPtr(value).Target; }
	}

	public void IssueCommand(int nCommand, char* strData)
	{
		Host.ReceivedCommands.Add(new StartPageHost.Command(nCommand, new String(strData)));
	}

	public int GetRecentFileCount() { return Host.RecentFiles.Count; }

	public String GetRecentFile(int index) { return Host.RecentFiles[index]; }

	public int GetSampleFileCount() { return Host.SampleFiles.Count; }

	public String GetSampleFile(int index) { return Host.SampleFiles[index]; }

	public String GetDisplayStartPageRegistryPath() { return Host.DisplayStartPageRegistryPath; }
}
