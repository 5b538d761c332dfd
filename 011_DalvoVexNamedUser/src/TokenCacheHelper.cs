/*
 * Keeps an MSAL token cache in one file per instance. Before each cache access, data taken from
 * the cache path is deserialized into the cache. After an access that changed the cache, the cache
 * is serialized and written back to the same path. Both steps use DataProtectionScope.CurrentUser
 * with null entropy and share one lock. Neither step runs until Bind is called on a cache.
 */
using Microsoft.Identity.Client;
using System.Security.Cryptography;

namespace DalvoVex.NamedUser
{
    internal class TokenCacheHelper
    {
        private string cacheFilePath = string.Empty;
        private readonly object FileLock = new object();
        private string clientId = string.Empty;

        internal TokenCacheHelper(string clientId, string cacheFilePath)
        {
            this.clientId = clientId;
            this.cacheFilePath = cacheFilePath;
        }

        private void BeforeAccessNotification(TokenCacheNotificationArgs args)
        {
            lock (FileLock)
            {
                // If the check on the path fails, null is passed in. The false argument keeps
                // existing in-memory entries instead of clearing them first.
                byte[] protectedData = InstanceHolder236.v(this.cacheFilePath) ?
                    InstanceHolder101.v(InstanceHolder017.v(this.cacheFilePath), null, DataProtectionScope.CurrentUser) : null;
                args.TokenCache.DeserializeMsalV3(protectedData, false);
            }
        }

        private void AfterAccessNotification(TokenCacheNotificationArgs args)
        {
            // Skipping accesses that changed nothing avoids rewriting the file on every token
            // lookup.
            if (args.HasStateChanged)
            {
                // This is the same lock as the read path, so this instance never writes the file
                // while it is loading it.
                lock (FileLock)
                {
                    InstanceHolder022.v(cacheFilePath, InstanceHolder094.v(args.TokenCache.SerializeMsalV3(), null, DataProtectionScope.CurrentUser));
                }
            }
        }

        internal void Bind(ITokenCache tokenCache)
        {
            tokenCache.SetBeforeAccess(BeforeAccessNotification);
            tokenCache.SetAfterAccess(AfterAccessNotification);
        }
    }
}
