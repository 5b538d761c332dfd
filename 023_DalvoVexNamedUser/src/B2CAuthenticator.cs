using System;
using System.Configuration;
using System.IO;
using Microsoft.Identity.Client;

namespace DalvoVex.NamedUser
{
	/// <summary>
	/// Signs a named user in through the B2C sign-in service with MSAL; the token cache is kept in one
	/// protected file per client id (see <see cref="TokenCacheHelper"/>).
	/// The service address is the setting NamedUserB2CAuthority (appSettings of the host program),
	/// e.g. https://host/tfp/tenant/ ; the policy name is appended to it.
	/// </summary>
	public class B2CAuthenticator
	{
		/// <summary>The setting naming the sign-in service's authority, without the policy.</summary>
		public const string AuthoritySetting = "NamedUserB2CAuthority";

		private const string DefaultAuthority = "https://localhost/tfp/named-user/";

		protected IPublicClientApplication clientApp;

		protected string[] scopes;

		protected string resetPasswordAuthority;

		private static string GetAuthority(string policy)
		{
			string authority = ConfigurationManager.AppSettings[AuthoritySetting];
			if (string.IsNullOrEmpty(authority))
			{
				authority = DefaultAuthority;
			}

			return authority.TrimEnd('/') + "/" + policy;
		}

		/// <summary>
		/// Builds the client application for the sign-in policy and binds its token cache file.
		/// </summary>
		protected IPublicClientApplication CreateClientApplication(string clientId, string policy)
		{
			IPublicClientApplication app = PublicClientApplicationBuilder.Create(clientId)
				.WithB2CAuthority(GetAuthority(policy))
				.Build();

			string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Welvidex", "NamedUser");
			Directory.CreateDirectory(folder);
			new TokenCacheHelper(clientId, Path.Combine(folder, clientId + ".msalcache.bin")).Bind(app.UserTokenCache);
			return app;
		}

		/// <summary>
		/// Keeps the reset-password policy of the client application: sign-in runs it when the user asks to
		/// reset the password.
		/// </summary>
		protected void RegisterResetPasswordPolicy(IPublicClientApplication app, string policy)
		{
			resetPasswordAuthority = string.IsNullOrEmpty(policy) ? null : GetAuthority(policy);
		}
	}
}
