/*
 * Tests for Watcher's pipe commands and its process watcher, which create a Watcher without
 * running its constructor, set the one field the handlers use and call private members through
 * reflection. Parsing is checked on its own, the handlers are checked through the state they
 * change, and the watcher loop is checked to stop when its token is cancelled. A last test runs
 * Program.Main with /RELOADER and counts the fields of the line it prints.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using WelbeRa;
using Xunit;

namespace WelbeRa.Tests
{
	// The Watcher constructor needs Windows (psapi, WindowsIdentity): the pipe commands are driven on an instance made
	// without it, through the private handlers the pipe server calls.
	public class WatcherTests
	{
		/// <summary>
		/// These flags find private instance and static members alike, so Get and Handle work for
		/// either kind.
		/// </summary>
		private const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

		private static T Get<T>(Watcher w, string field) => (T)typeof(Watcher).GetField(field, Private).GetValue(w);

		/// <summary>
		/// Every command sent here is expected to return no reply, that is null.
		/// </summary>
		private static string Handle(Watcher w, string line) => (string)typeof(Watcher).GetMethod("HandlePipeMessage", Private).Invoke(w, new object[] { line });

		[Theory]
		[InlineData("Ping", true, Watcher.PipeMessage.Ping, null)]
		[InlineData("namedUserProcessId=1234", true, Watcher.PipeMessage.NamedUserProcessId, "1234")]
		[InlineData("SYNC", true, Watcher.PipeMessage.Sync, null)]
		[InlineData("Init=", true, Watcher.PipeMessage.Init, "")]
		[InlineData("Hello=1", false, Watcher.PipeMessage.Invalid, "1")]
		[InlineData("", false, Watcher.PipeMessage.Invalid, null)]
		public void PipeLineParsesIntoCommandAndValue(string line, bool ok, Watcher.PipeMessage key, string value)
		{
			// ParsePipeMessage is static and has two out parameters, which reflection writes back
			// into args[1] and args[2]. The rows show that keys match whatever their case, that an
			// unknown key still yields its value and that a line without '=' yields a null value.
			var args = new object[] { line, null, null };
			Assert.Equal(ok, (bool)typeof(Watcher).GetMethod("ParsePipeMessage", Private).Invoke(null, args));
			Assert.Equal(key, (Watcher.PipeMessage)args[1]);
			Assert.Equal(value, (string)args[2]);
		}

		[Fact]
		public void PipeCommandsTrackProcessesAndScheduleSync()
		{
			var w = (Watcher)RuntimeHelpers.GetUninitializedObject(typeof(Watcher));
			// GetUninitializedObject runs neither the constructor nor any field initializer, so
			// the set the handlers use has to be supplied by hand.
			typeof(Watcher).GetField("welvidexNamedUserProcessIds", Private).SetValue(w, new HashSet<int>());
			var client = NamedUserServiceClient.GetClient();
			(client.UserId, client.Sid, client.Uuid) = ("u", "s", "i");

			Assert.Null(Handle(w, "NamedUserProcessId=42"));
			// A process id that is not a number is ignored and does not throw.
			Assert.Null(Handle(w, "NamedUserProcessId=x"));
			Assert.Null(Handle(w, "Ping"));
			Assert.Equal(new[] { 42 }, Get<HashSet<int>>(w, "welvidexNamedUserProcessIds"));
			Assert.False(Get<bool>(w, "synchNeeded"));

			Assert.Null(Handle(w, "Sync"));
			Assert.True(Get<bool>(w, "synchNeeded"));
			// Destroy drops the shared client, so the ids set above do not reach the reloader
			// test.
			NamedUserServiceClient.Destroy();
		}

		[Fact]
		public async Task ProcessWatcherStopsWhenCancelled()
		{
			var w = (Watcher)RuntimeHelpers.GetUninitializedObject(typeof(Watcher));
			typeof(Watcher).GetField("welvidexNamedUserProcessIds", Private).SetValue(w, new HashSet<int>());
			// The token cancels after 100 ms, and the watcher must then return before the 5-second
			// delay wins the race.
			using var cts = new CancellationTokenSource(100);
			var run = Task.Run(() => typeof(Watcher).GetMethod("StartProcessWatcher", Private).Invoke(w, new object[] { cts.Token }));
			Assert.Same(run, await Task.WhenAny(run, Task.Delay(5000)));
		}

		[Fact]
		public async Task ReloaderPrintsTheLogonLineTheWatcherReads()
		{
			// Destroy clears any client left by an earlier test before Main runs.
			NamedUserServiceClient.Destroy();
			var output = new StringWriter();
			var console = Console.Out;
			Console.SetOut(output);
			try
			{
				await Program.Main(new[] { "/RELOADER" });
			}
			finally
			{
				// The console is restored in finally, even if Main throws.
				Console.SetOut(console);
			}

			// The reloader prints one line of three ';'-separated fields.
			Assert.Equal(3, output.ToString().Trim().Split(';').Length);
		}
	}
}
