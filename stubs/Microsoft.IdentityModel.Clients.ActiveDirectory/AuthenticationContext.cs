// Stand-in for Azure AD sign-in (ADAL 2.x, Microsoft.IdentityModel.Clients.ActiveDirectory): AuthenticationContext
// with the synchronous AcquireToken forms, PromptBehavior, UserIdentifier and the result types. The sign-in
// service is not rebuilt: a token the context's cache holds for the resource and user is given back; else, where
// a prompt is allowed, the user signs in at once as the user asked for (the machine's user for AnyUser), and the
// token, which is that user's address in plain text, is kept in the cache; with no prompt allowed the sign-in
// fails with "user_interaction_required".
using System;

namespace Microsoft.IdentityModel.Clients.ActiveDirectory
{
    public enum PromptBehavior { Auto, Always, Never, RefreshSession }

    public enum UserIdentifierType { UniqueId, OptionalDisplayableId, RequiredDisplayableId }

    public sealed class UserIdentifier
    {
        public UserIdentifier(string id, UserIdentifierType type) { Id = id; Type = type; }
        public string Id { get; }
        public UserIdentifierType Type { get; }
        public static UserIdentifier AnyUser { get; } = new UserIdentifier("AnyUser", UserIdentifierType.UniqueId);
    }

    public sealed class UserInfo
    {
        public string DisplayableId { get; internal set; }
        public string UniqueId { get; internal set; }
    }

    public sealed class AuthenticationResult
    {
        public string AccessToken { get; internal set; }
        public DateTimeOffset ExpiresOn { get; internal set; }
        public string TenantId { get; internal set; }
        public UserInfo UserInfo { get; internal set; }
    }

    public class AdalException : Exception
    {
        public AdalException(string errorCode, string message) : base(message) { ErrorCode = errorCode; }
        public string ErrorCode { get; }
    }

    public sealed class AuthenticationContext
    {
        public AuthenticationContext(string authority) : this(authority, new TokenCache()) { }
        public AuthenticationContext(string authority, TokenCache tokenCache) { Authority = authority; TokenCache = tokenCache; }

        public string Authority { get; }
        public TokenCache TokenCache { get; }

        public AuthenticationResult AcquireToken(string resource, string clientId, Uri redirectUri, PromptBehavior promptBehavior) =>
            AcquireToken(resource, clientId, redirectUri, promptBehavior, UserIdentifier.AnyUser, null);

        public AuthenticationResult AcquireToken(string resource, string clientId, Uri redirectUri, PromptBehavior promptBehavior, UserIdentifier userId) =>
            AcquireToken(resource, clientId, redirectUri, promptBehavior, userId, null);

        public AuthenticationResult AcquireToken(string resource, string clientId, Uri redirectUri, PromptBehavior promptBehavior, UserIdentifier userId, string extraQueryParameters)
        {
            var user = userId == null || userId == UserIdentifier.AnyUser ? null : userId.Id;
            var cached = promptBehavior == PromptBehavior.Always ? null : TokenCache?.Find(resource, user);
            if (cached == null && promptBehavior == PromptBehavior.Never)
                throw new AdalException("user_interaction_required", "No cached token was found and the sign-in prompt is not allowed.");
            if (cached == null)
            {
                // The user signs in as the one asked for, or as the machine's user; the token names that user in plain text.
                user = user ?? $"{Environment.UserName}@{Environment.UserDomainName}".ToLowerInvariant();
                cached = new TokenCacheItem
                {
                    Authority = Authority, ClientId = clientId, Resource = resource, DisplayableId = user, UniqueId = user,
                    AccessToken = user, ExpiresOn = DateTimeOffset.UtcNow.AddHours(1)
                };
                TokenCache?.Store(cached);
            }
            return new AuthenticationResult
            {
                AccessToken = cached.AccessToken, ExpiresOn = cached.ExpiresOn, TenantId = cached.TenantId,
                UserInfo = new UserInfo { DisplayableId = cached.DisplayableId, UniqueId = cached.UniqueId }
            };
        }
    }
}
