using System;
using System.Configuration;
using System.IO;
using DalvoVex.NamedUser;
using Newtonsoft.Json;

namespace NamedUserExample
{
	// NamedUserExample.exe [reply.json] : shows who is signed in (from the token cache; it never signs in)
	// and reads a session-timing reply of the named-user service.
	internal static class Program
	{
		private static void Main(string[] args)
		{
			var settings = ConfigurationManager.AppSettings;
			var authenticator = new NamedUserB2CAuthenticator(settings["NamedUserClientId"], settings["NamedUserPolicy"],
				settings["NamedUserResetPasswordPolicy"], settings["NamedUserScope"]);
			var account = authenticator.GetSignedInAccountAsync().Result;
			Console.WriteLine(account == null ? "No signed-in user." : "Signed in: " + account.Username);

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
