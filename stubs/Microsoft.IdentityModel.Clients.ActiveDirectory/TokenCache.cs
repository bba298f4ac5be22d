// Stand-in for the ADAL 2.x token cache (Microsoft.IdentityModel.Clients.ActiveDirectory.TokenCache): items,
// the access notifications a subclass hooks to keep the cache in a file, and Serialize/Deserialize of its state. Sign-ins
// find and keep their tokens here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Microsoft.IdentityModel.Clients.ActiveDirectory
{
    /// <summary>
    /// Imitates ADAL's token cache; every read or change goes through Access, which wraps the work
    /// in the BeforeAccess and AfterAccess hooks so that a subclass can keep the cache in a file.
    /// </summary>
    public delegate void TokenCacheNotification(TokenCacheNotificationArgs args);

    public sealed class TokenCacheNotificationArgs
    {
        public TokenCache TokenCache { get; internal set; }
        public string Resource { get; internal set; }
        public string DisplayableId { get; internal set; }
    }

    public sealed class TokenCacheItem
    {
        public string Authority { get; internal set; }
        public string ClientId { get; internal set; }
        public string Resource { get; internal set; }
        public string DisplayableId { get; internal set; }
        public string UniqueId { get; internal set; }
        public string TenantId { get; internal set; }
        public string AccessToken { get; internal set; }
        public DateTimeOffset ExpiresOn { get; internal set; }
    }

    public class TokenCache
    {
        readonly List<TokenCacheItem> items = new List<TokenCacheItem>();

        public TokenCache() { }
        public TokenCache(byte[] state) { Deserialize(state); }

        public TokenCacheNotification BeforeAccess { get; set; }
        public TokenCacheNotification AfterAccess { get; set; }
        public bool HasStateChanged { get; set; }
        public int Count => items.Count;

        public virtual IEnumerable<TokenCacheItem> ReadItems()
        {
            Access(null, null, null);
            return items.ToList();
        }

        public virtual void Clear() => Access(null, null, () =>
        {
            items.Clear();
            HasStateChanged = true;
        });

        public byte[] Serialize()
        {
            using (var ms = new MemoryStream())
            using (var w = new BinaryWriter(ms))
            {
                w.Write(items.Count);
                foreach (var i in items)
                {
                    foreach (var s in new[] { i.Authority, i.ClientId, i.Resource, i.DisplayableId, i.UniqueId, i.TenantId, i.AccessToken }) w.Write(s ?? "");
                    w.Write(i.ExpiresOn.UtcTicks);
                }
                w.Flush();
                return ms.ToArray();
            }
        }

        public void Deserialize(byte[] state)
        {
            items.Clear();
            if (state == null || state.Length == 0) return;
            using (var r = new BinaryReader(new MemoryStream(state)))
                for (int n = r.ReadInt32(); n > 0; n--)
                    items.Add(new TokenCacheItem
                    {
                        Authority = r.ReadString(), ClientId = r.ReadString(), Resource = r.ReadString(), DisplayableId = r.ReadString(),
                        UniqueId = r.ReadString(), TenantId = r.ReadString(), AccessToken = r.ReadString(), ExpiresOn = new DateTimeOffset(r.ReadInt64(), TimeSpan.Zero)
                    });
        }

        void Access(string resource, string user, Action work)
        {
            var args = Args(resource, user);
            BeforeAccess?.Invoke(args);
            work?.Invoke();
            AfterAccess?.Invoke(args);
        }

        // A token for the resource and user (any user when none is named).
        static bool IsFor(TokenCacheItem item, string resource, string user) =>
            string.Equals(item.Resource, resource, StringComparison.OrdinalIgnoreCase) && (user == null || string.Equals(item.DisplayableId, user, StringComparison.OrdinalIgnoreCase));

        // An unexpired token for the resource and user.
        internal TokenCacheItem Find(string resource, string user)
        {
            TokenCacheItem found = null;
            // Expired items are passed over and no refresh token is stored, so the caller has to
            // sign in again, whereas ADAL redeems a refresh token to get a new access token
            // silently.
            Access(resource, user, () => found = items.FirstOrDefault(i => IsFor(i, resource, user) && i.ExpiresOn > DateTimeOffset.UtcNow));
            return found;
        }

        // Keeps a new token in place of the user's earlier one for the resource.
        internal void Store(TokenCacheItem item) => Access(item.Resource, item.DisplayableId, () =>
        {
            items.RemoveAll(i => IsFor(i, item.Resource, item.DisplayableId));
            items.Add(item);
            HasStateChanged = true;
        });

        TokenCacheNotificationArgs Args(string resource, string user) => new TokenCacheNotificationArgs
        {
            TokenCache = this, Resource = resource, DisplayableId = user
        };
    }
}
