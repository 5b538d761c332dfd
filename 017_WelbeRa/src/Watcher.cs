using System.Diagnostics;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;

namespace WelbeRa;

public partial class Watcher
{
	public enum PipeMessage
	{
		Invalid = 0,
		Init,
		Ping,
		NamedUserProcessId,
		Sync,
	}

	private static int tick = 60 * 1000;    // check every minute
	private static int synchLimit = 60 * 60 * 1000;   // within an hour, do a SynchChildren by force.

	// Store all Welvidex Named User process IDs
	private HashSet<int> welvidexNamedUserProcessIds = new();

	// Store a cached PipeName for multiple use.
	private static string pipeName = @$"WelvidexNamedUserWatcher_{UserHelper.VscGetCurrentTermServUsername()}";

	private bool synchNeeded = true;

	public Watcher()
	{
		Init(true);
	}

	/// <summary>
	/// Always there for any derived classes to call
	/// </summary>
	public void Init(bool resetClient = true) => InitInternal(resetClient);

	/// <summary>
	/// Handle clean init and load that could result in this gets called repeatedly
	/// </summary>
	private void InitInternal(bool resetClient)
	{
		// Set the sync flag
		synchNeeded = true;

		// Optionally reset the client connection
		if (resetClient)
		{
			NamedUserServiceClient.Destroy();
		}

		// Then use the singleton to ensure it's there for the first call
		var client = NamedUserServiceClient.GetClient();

		// Process any children that it exposes
		client.SynchChildren(this);

		// Start a reloader instance of this program
		Process process = new()
		{
			StartInfo = new ProcessStartInfo()
			{
				FileName = Environment.ProcessPath,
				Arguments = "/reloader",
				CreateNoWindow = true,
				UseShellExecute = false,
				RedirectStandardOutput = true,
			}
		};
		process.Start();

		// Read the logon parameters (user id, sid and uuid) that the reloader reports
		var parameters = process.StandardOutput.ReadLine()?.Trim()
			?.Split(';');

		process.WaitForExit();
		if (parameters != null && parameters.Length == 3)
		{
			client.UserId = parameters[0];
			client.Sid = parameters[1];
			client.Uuid = parameters[2];
		}

		// Track all the Welvidex processes found on the machine
		foreach (var id in FindAllWelvidexProcessIds())
		{
			AddNamedUserProcessId(id);
		}
	}

	/// <summary>
	/// Answers a ping; nothing else to do.
	/// </summary>
	private void Pong()
	{ }

	/// <summary>
	/// Finds all the process ids of the processes that have the Welvidex framework module loaded.
	/// </summary>
	private static HashSet<int> FindAllWelvidexProcessIds()
	{
		// Get the current user's SID first
		var user = WindowsIdentity.GetCurrent();
		var sid = user?.User?.Value ?? null;

		// Local function just to make the lambda a little more readable
		var moduleNameMatches = new Func<string, bool>(
			(m) => (m?.EndsWith("WelvidexPA.Framework.dll", StringComparison.OrdinalIgnoreCase) ?? false)
		);

		// Now get all the associated welvidex processes.
		var term = new HashSet<int>();
		var all = Process.GetProcesses().Select(process => process.Id).ToList();
		foreach (var processId in all)
		{
			var modules = GetLoadedModules(processId);
			if (modules == null)
			{
				continue;
			}

			if (modules.Any(moduleNameMatches))
			{
				term.Add(processId);
			}
		}

		return term;
	}

	/// <summary>
	/// Runs the named pipe server and the process watcher until cancelled.
	/// </summary>
	public async Task ExecuteAsync()
	{
		var cts = new CancellationTokenSource();
		Console.CancelKeyPress += (sender, eventArgs) =>
		{
			eventArgs.Cancel = true;
			cts.Cancel();
		};

		try
		{
			await Task.WhenAll(
				Task.Run(() => StartNamedPipeServer(cts.Token), cts.Token),
				Task.Run(() => StartProcessWatcher(cts.Token), cts.Token)
			);
		}
		finally
		{
			cts.Dispose();
		}
	}

	private void StartNamedPipeServer(CancellationToken stoppingToken)
	{
		while (!stoppingToken.IsCancellationRequested)
		{
			var security = new PipeSecurity();
			using var currentIdentity = WindowsIdentity.GetCurrent();
			security.AddAccessRule(
				new PipeAccessRule(
					currentIdentity.User!,
					PipeAccessRights.FullControl,
					System.Security.AccessControl.AccessControlType.Allow
				)
			);

			using var server = NamedPipeServerStreamAcl.Create(
				pipeName,                                 // Pipe name
				PipeDirection.InOut,                      // Communication direction
				1,                                        // Maximum number of server instances
				PipeTransmissionMode.Byte,                // Transmission mode
				PipeOptions.Asynchronous,                 // Pipe options
				1024,                                     // Input buffer size
				1024,                                     // Output buffer size
				security,                                 // Pipe security
				HandleInheritability.None                 // Inheritability
			);

			try
			{
				server.WaitForConnectionAsync(stoppingToken).Wait();

				using var reader = new StreamReader(server);
				var message = HandlePipeMessage(reader.ReadLine() ?? string.Empty);
				if (!String.IsNullOrEmpty(message))
				{
					using var writer = new StreamWriter(server);
					writer.AutoFlush = true;
					writer.WriteLine(message);
				}
			}
			catch
			{ }
		}
	}

	private void StartProcessWatcher(CancellationToken stoppingToken)
	{
		int synchCount = 0;

		try
		{
			while (!stoppingToken.IsCancellationRequested)
			{
				// If we have any processes that we haven't got a handle to, then see
				// if that instance of welvidex has any children...  Only run this subroutine every minute
				// or so as it's expensive.
				if (synchNeeded || synchCount >= synchLimit)
				{
					synchNeeded = !NamedUserServiceClient.GetClient().SynchChildren(
						Enumerable.ToArray(
							Enumerable.Select(FindAllWelvidexProcessIds(), id => id.ToString())
						)
					).Result;

					if (!synchNeeded)
					{
						synchCount = 0;
					}
				}

				// Lock the process id set, then see if any of those processes
				// have exited gracefully on their own.
				lock (welvidexNamedUserProcessIds)
				{
					if (welvidexNamedUserProcessIds.Count > 0)
					{
						var allProcessIds = Process.GetProcesses().Select(process => process.Id)
							.ToList();
						var removeProcessIds = welvidexNamedUserProcessIds
							.Where(id => !allProcessIds.Contains(id))
							.ToList();

						foreach (var id in removeProcessIds)
						{
							RemoveNamedUserProcessId(id);
						}
					}
				}

				// Wait for tick interval.
				stoppingToken.WaitHandle.WaitOne(tick);
				synchCount = synchCount + tick;
			}
		}
		catch (OperationCanceledException)
		{ }
	}

	private string? HandlePipeMessage(string message)
	{
		string? response = null;
		if (!ParsePipeMessage(message, out var key, out var value))
		{
			return response;
		}

		switch (key)
		{
			case PipeMessage.Init:
				Init(resetClient: true);
				break;

			case PipeMessage.Ping:
				Pong();
				break;

			case PipeMessage.NamedUserProcessId:
				if (Int32.TryParse(value, out var processId))
				{
					AddNamedUserProcessId(processId);
				}
				break;

			case PipeMessage.Sync:
				var client = NamedUserServiceClient.GetClient();
				if (client == null
					|| String.IsNullOrEmpty(client.UserId)
					|| String.IsNullOrEmpty(client.Sid)
					|| String.IsNullOrEmpty(client.Uuid)
				)
				{
					Init(resetClient: true);
				}
				else
				{
					synchNeeded = true;
				}
				break;
		}

		return response;
	}

	private void AddNamedUserProcessId(int processId)
	{
		lock (welvidexNamedUserProcessIds)
		{
			welvidexNamedUserProcessIds.Add(processId);
		}
	}

	private void RemoveNamedUserProcessId(int processId)
	{
		var sync = false;
		lock (welvidexNamedUserProcessIds)
		{
			if (welvidexNamedUserProcessIds.Contains(processId))
			{
				welvidexNamedUserProcessIds.Remove(processId);
				sync = true;
			}
		}

		if (sync && !NamedUserServiceClient.GetClient().RemoveChild(processId).Result)
		{
			synchNeeded = true;
		}
	}

	private void ClearNamedUserProcessIds()
	{
		lock (welvidexNamedUserProcessIds)
		{
			welvidexNamedUserProcessIds.Clear();
		}
	}

	#region PInvoke definitions

	// https://learn.microsoft.com/en-us/windows/win32/api/psapi/nf-psapi-enumprocessmodules
	[DllImport("psapi.dll", SetLastError = true)]
	private static extern bool EnumProcessModules(
		IntPtr      hProcess,
		[Out] IntPtr[] lphModule,
		uint        cb,                     // It gets a byte count allocated response, not a count count allocated response.
		[MarshalAs(UnmanagedType.U4)] out uint lpcbNeeded
	);

	[DllImport("psapi.dll", CharSet = CharSet.Auto, SetLastError = true)]
	private static extern uint GetModuleFileNameEx(
		IntPtr               hProcess,      // Handle to process
		IntPtr               hModule,       // Handle to module
		[Out] StringBuilder  lpBaseName,    // Path buffer
		[In][MarshalAs(UnmanagedType.U4)] int nSize // Length of path buffer
	);

	[DllImport("kernel32.dll", SetLastError = true)]
	private static extern IntPtr OpenProcess(
		uint processAccess,
		bool bInheritHandle,
		int processId
	);

	[DllImport("kernel32.dll", SetLastError = true)]
	private static extern bool CloseHandle(
		IntPtr hObject
	);

	// https://stackoverflow.com/questions/1318022/what-access-is-required-to-read-process-memory-from-user-mode
	const uint PROCESS_QUERY_INFORMATION = 0x0400u;
	const uint PROCESS_VM_READ           = 0x0010u;

	#endregion
}
