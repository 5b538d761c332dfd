// Stands in for the native host application behind CCommandsToAW: the files it lists on its start
// page, the registry path of its start-page settings, and the commands the start page sent it.
using System;
using System.Collections.Generic;

public class StartPageHost
{
	public struct Command
	{
		public readonly int Code;
		public readonly String Data;
		public Command(int code, String data) { Code = code; Data = data; }
	}

	public readonly List<String> RecentFiles = new List<String>();
	public readonly List<String> SampleFiles = new List<String>();
	public String DisplayStartPageRegistryPath;
	public readonly List<Command> ReceivedCommands = new List<Command>();
}
