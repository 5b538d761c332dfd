using System.IO;
using System.Security.Cryptography;
using Microsoft.Identity.Client;

namespace DalvoVex.NamedUser
{
	/// <summary>
	/// Persists an MSAL token cache to one file, encrypted with DPAPI for the current Windows user.
	/// </summary>
	internal class TokenCacheHelper
	{
		private string cacheFilePath = string.Empty;

		private string clientId = string.Empty;

		/// <summary>
		/// One lock per helper instance, so it serializes only reads and writes made through this
		/// object.
		/// </summary>
		private readonly object FileLock = new object();

		/// <summary>
		/// Initializes a new instance of the <see cref="TokenCacheHelper"/> class.
		/// </summary>
		/// <param name="clientId">The client identifier.</param>
		/// <param name="cacheFilePath">The cache file path.</param>
		internal TokenCacheHelper(string clientId, string cacheFilePath)
		{
			this.clientId = clientId;
			this.cacheFilePath = cacheFilePath;
		}

		private void BeforeAccessNotification(TokenCacheNotificationArgs args)
		{
			lock (FileLock)
			{
				// Reflect changes in the persistent store
				byte[] array = File.Exists(cacheFilePath) ? ProtectedData.Unprotect(File.ReadAllBytes(cacheFilePath), null, DataProtectionScope.CurrentUser) : null;

				args.TokenCache.DeserializeMsalV3(array);
			}
		}

		/// <summary>
		/// Called after access is attempted
		/// </summary>
		/// <param name="args"></param>
		private void AfterAccessNotification(TokenCacheNotificationArgs args)
		{
			// if the access operation resulted in a cache update
			if (args.HasStateChanged)
			{
				lock (FileLock)
				{
					// reflect changes in the persistent store
					File.WriteAllBytes(cacheFilePath, ProtectedData.Protect(args.TokenCache.SerializeMsalV3(), null, DataProtectionScope.CurrentUser));
				}
			}
		}

		/// <summary>
		/// Binds the cache.
		/// </summary>
		/// <param name="tokenCache">The token cache.</param>
		internal void Bind(ITokenCache tokenCache)
		{
			// Both hooks are needed: before loads the file into memory, after saves changes back.
			tokenCache.SetBeforeAccess(BeforeAccessNotification);
			tokenCache.SetAfterAccess(AfterAccessNotification);
		}
	}
}
