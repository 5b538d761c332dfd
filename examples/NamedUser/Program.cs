using System;
using System.Configuration;
using System.IO;
using DalvoVex.NamedUser;
using Newtonsoft.Json;

namespace NamedUserExample
{
	// NamedUserExample.exe [reply.json] : builds the named-user authenticator from the settings (binding its token
	// cache file) and reads a session-timing reply of the named-user service.
	internal static class Program
	{
		private static void Main(string[] args)
		{
			var settings = ConfigurationManager.AppSettings;
			var authenticator = new NamedUserB2CAuthenticator(settings["NamedUserClientId"], settings["NamedUserPolicy"],
				settings["NamedUserResetPasswordPolicy"], settings["NamedUserScope"]);
			Console.WriteLine("Named-user authenticator built for client " + settings["NamedUserClientId"] + ", its token cache bound.");

			if (args.Length > 0)
			{
				var reply = JsonConvert.DeserializeObject<SessionTimingResponse>(File.ReadAllText(args[0]));
				Console.WriteLine(reply.Success
					? $"Session timeout {reply.Result?.SessionTimeoutInSeconds} s, heartbeat every {reply.Result?.HeartbeatIntervalInSeconds} s"
					: $"Error {reply.Error?.Code} ({reply.Error?.ErrorType}): {reply.Error?.Message}");
			}
		}
	}
}
