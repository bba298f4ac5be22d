// Stand-in for Azure AD sign-in (ADAL 2.x, Microsoft.IdentityModel.Clients.ActiveDirectory): AuthenticationContext
// with the synchronous AcquireToken forms, PromptBehavior, UserIdentifier and the result types. The sign-in
// service is not rebuilt: every sign-in is refused as when the user cancels it (AdalException
// "authentication_canceled"; "user_interaction_required" when no prompt is allowed).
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
            // The cache is consulted as a sign-in would, so a file-backed cache loads and saves around it.
            TokenCache?.Access(clientId, resource, userId);
            if (promptBehavior == PromptBehavior.Never)
                throw new AdalException("user_interaction_required", "No cached token was found and the sign-in prompt is not allowed.");
            throw new AdalException("authentication_canceled", "User canceled authentication.");
        }
    }
}
