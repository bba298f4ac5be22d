// Stand-in for the ADAL 2.x token cache (Microsoft.IdentityModel.Clients.ActiveDirectory.TokenCache): items,
// the access notifications a subclass hooks to keep the cache in a file, and Serialize/Deserialize of its state.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Microsoft.IdentityModel.Clients.ActiveDirectory
{
    public delegate void TokenCacheNotification(TokenCacheNotificationArgs args);

    public sealed class TokenCacheNotificationArgs
    {
        public TokenCache TokenCache { get; internal set; }
        public string ClientId { get; internal set; }
        public string Resource { get; internal set; }
        public string UniqueId { get; internal set; }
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

        public virtual void Clear()
        {
            var args = Args(null, null, null);
            BeforeAccess?.Invoke(args);
            items.Clear();
            HasStateChanged = true;
            AfterAccess?.Invoke(args);
        }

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

        internal void Access(string clientId, string resource, UserIdentifier user)
        {
            var args = Args(clientId, resource, user);
            BeforeAccess?.Invoke(args);
            AfterAccess?.Invoke(args);
        }

        TokenCacheNotificationArgs Args(string clientId, string resource, UserIdentifier user) => new TokenCacheNotificationArgs
        {
            TokenCache = this, ClientId = clientId, Resource = resource,
            DisplayableId = user?.Type == UserIdentifierType.OptionalDisplayableId || user?.Type == UserIdentifierType.RequiredDisplayableId ? user.Id : null,
            UniqueId = user?.Type == UserIdentifierType.UniqueId && user != UserIdentifier.AnyUser ? user.Id : null
        };
    }
}
