/*
 * Checks the named-user client against the service's JSON replies, the MSAL token cache file and
 * the B2C authenticator setup. The reply tests deserialize literal JSON into each response type
 * with Newtonsoft. The cache test writes a DPAPI-protected file, binds it to a real public client
 * application, and reads the file back after removing the account. A small subclass exposes the
 * authenticator's protected fields.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using DalvoVex.NamedUser;
using Microsoft.Identity.Client;
using Newtonsoft.Json;
using Xunit;

namespace NamedUser.Tests
{
	public class NamedUserTests
	{
		[Fact]
		public void RepliesParseAsTheServiceSendsThem()
		{
			// The camelCase keys fill the PascalCase properties, and a successful reply leaves
			// Error null.
			var licenses = JsonConvert.DeserializeObject<LicensesResponse>(
				"{\"success\":true,\"result\":[{\"activationKey\":\"K\",\"serialNumber\":\"S\",\"licenseIsActive\":true,\"userLicenseIsActive\":false}]}");
			Assert.True(licenses.Success);
			Assert.Null(licenses.Error);
			var license = Assert.Single(licenses.Result);
			Assert.Equal(new object[] { "K", "S", true, false }, new object[] { license.ActivationKey, license.SerialNumber, license.LicenseIsActive, license.UserLicenseIsActive });

			var timing = JsonConvert.DeserializeObject<SessionTimingResponse>(
				"{\"success\":true,\"result\":{\"sessionTimeoutInSeconds\":900,\"heartbeatIntervalInSeconds\":60}}");
			Assert.Equal(900, timing.Result.SessionTimeoutInSeconds);
			Assert.Equal(60, timing.Result.HeartbeatIntervalInSeconds);
			Assert.True(JsonConvert.DeserializeObject<SessionSignInResponse>("{\"success\":true,\"result\":{\"removeOldProcessesIsRequired\":true}}").Result.RemoveOldProcessesIsRequired);
			// These replies carry a bare scalar as their result rather than an object: a number
			// here and a boolean below.
			Assert.Equal(5, JsonConvert.DeserializeObject<MaxNumberOfDevicesResponse>("{\"success\":true,\"result\":5}").Result);
			Assert.False(JsonConvert.DeserializeObject<CheckSessionResponse>("{\"success\":true,\"result\":false}").Result);
		}

		[Fact]
		public void ErrorReplyCarriesItsErrorAndNoResult()
		{
			var reply = JsonConvert.DeserializeObject<DevicesFlushIntervalResponse>(
				"{\"success\":false,\"error\":{\"errorType\":\"Validation\",\"code\":7,\"message\":\"m\",\"data\":{\"daysLeft\":12}}}");
			Assert.False(reply.Success);
			// A failure reply has no result key, so Result stays null while Error carries every
			// field.
			Assert.Null(reply.Result);
			Assert.Equal("Validation", reply.Error.ErrorType);
			Assert.Equal(7, reply.Error.Code);
			Assert.Equal("m", reply.Error.Message);
			// Data is free-form JSON, so only its text is checked for the daysLeft value of 12.
			Assert.Contains("12", reply.Error.Data.ToString());
		}

		[Fact]
		public async Task TokenCacheFileRoundTripsThroughMsal()
		{
			// A fresh client id keeps the cache file name and the MSAL client apart from any other
			// run.
			string clientId = Guid.NewGuid().ToString();
			string path = Path.Combine(Path.GetTempPath(), clientId + ".bin");
			// Single quotes are swapped for double quotes, and CID becomes the client id so the
			// refresh token belongs to this app.
			string json = ("{'Account':{'a':{'home_account_id':'uid.utid','environment':'localhost','realm':'utid','local_account_id':'uid','username':'user@example.test','authority_type':'MSSTS'}},"
				+ "'RefreshToken':{'r':{'home_account_id':'uid.utid','environment':'localhost','client_id':'CID','credential_type':'RefreshToken','secret':'rt-secret'}},"
				+ "'IdToken':{},'AccessToken':{},'AppMetadata':{}}").Replace('\'', '"').Replace("CID", clientId);
			// The cache is stored encrypted with DPAPI for the current user, and the saved file is
			// decrypted the same way further down.
			File.WriteAllBytes(path, ProtectedData.Protect(Encoding.UTF8.GetBytes(json), null, DataProtectionScope.CurrentUser));
			try
			{
				var app = PublicClientApplicationBuilder.Create(clientId).WithB2CAuthority("https://localhost/tfp/named-user/B2C_1_signin").Build();
				// Binding loads the file into the app's user token cache, so the account appears
				// without any sign-in.
				new TokenCacheHelper(clientId, path).Bind(app.UserTokenCache);

				var account = Assert.Single(await app.GetAccountsAsync());
				Assert.Equal("user@example.test", account.Username);

				// Removing the account makes MSAL write the cache back through the helper, and the
				// refresh token secret must then be gone from the decrypted file.
				await app.RemoveAsync(account);
				string saved = Encoding.UTF8.GetString(ProtectedData.Unprotect(File.ReadAllBytes(path), null, DataProtectionScope.CurrentUser));
				Assert.DoesNotContain("rt-secret", saved);
				Assert.Empty(await app.GetAccountsAsync());
			}
			finally
			{
				// Runs even when an assertion fails, so no cache file is left in the temp folder.
				File.Delete(path);
			}
		}

		/// <summary>
		/// Exposes the client, scopes and reset authority that the base constructor derives from
		/// its four arguments.
		/// </summary>
		private class Probe : NamedUserB2CAuthenticator
		{
			public Probe() : base(Guid.NewGuid().ToString(), "B2C_1_signin", "B2C_1_reset", "https://named-user.test/api/access") { }
			public IPublicClientApplication App => clientApp;
			public string[] Scopes => scopes;
			public string ResetAuthority => resetPasswordAuthority;
		}

		[Fact]
		public void AuthenticatorBuildsItsClientWithItsPoliciesAndScope()
		{
			var authenticator = new Probe();
			// The client authority ends with the sign-in policy and a trailing slash, and case is
			// ignored in the comparison.
			Assert.EndsWith("/B2C_1_signin/", authenticator.App.Authority, StringComparison.OrdinalIgnoreCase);
			Assert.EndsWith("/B2C_1_reset", authenticator.ResetAuthority);
			// The last constructor argument becomes the only scope.
			Assert.Equal(new[] { "https://named-user.test/api/access" }, authenticator.Scopes);
		}
	}
}
