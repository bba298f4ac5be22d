/*
 * Implements a UCWA client over HTTP. SignIn drives the sequence: discovery against each
 * DiscoveryUrls entry, a GET on the user link that draws an OAuth challenge, a token request
 * through RequestToken, redirects to the home pool, creation of the application resource, and a
 * background long-poll on its events link. UcwaTransport sends every request, adds the shared
 * Token as the Authorization header and reports each status through the owning UcwaApp.
 * UcwaResponse parses each reply into JSON and resolves its _links against the request address.
 * Failures reach callers as returned status codes and OnErrorReported events.
 */
namespace RGSClient
{
    using System;
    using System.Collections.Generic;
    using System.Net;
    using System.Net.Http;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Threading.Tasks;
    using Newtonsoft.Json.Linq;

    public enum UcwaAppAuthenticationTypes { Windows, Password }

    public enum ForwardingTypeEnum { Off, Voicemail, Custom }

    public static class Enums
    {
        public enum ConnectionStatus { Success, Errored, Connecting, NotConfigured }
    }

    /// <summary>
    /// UCWA client: discovers the pool from the SIP domain, signs in (Windows or password grant),
    /// creates the application resource, listens on its event channel and exposes the user (Me).
    /// </summary>
    public class UcwaApp
    {
        /// <summary>
        /// Stops the current event listener. SignIn creates a new source on each successful sign-in
        /// and cancels the previous one when the next sign-in starts.
        /// </summary>
        private CancellationTokenSource events;

        public event Action<UcwaEventsData> OnEventNotificationsReceived;
        public event Action<Exception> OnErrorReported;
        public event Action<string, HttpStatusCode> OnProgressReported;

        /// <param name="internalFirst">true to try the internal discovery address before the external one</param>
        public UcwaApp(bool internalFirst)
        {
            const string internalUrl = "https://lyncdiscoverinternal.{0}", externalUrl = "https://lyncdiscover.{0}";
            DiscoveryUrls = internalFirst ? new[] { internalUrl, externalUrl } : new[] { externalUrl, internalUrl };
            // The transport holds this instance so that it can report progress for each request it
            // sends.
            Transport = new UcwaTransport(this);
        }

        /// <summary>Discovery addresses tried in turn; {0} is the SIP domain.</summary>
        public string[] DiscoveryUrls { get; set; }
        public UcwaTransport Transport { get; }
        public UcwaMe Me { get; private set; }
        public bool IsSignedIn { get; private set; }
        public bool IsSfBOnline { get; private set; }
        /// <summary>When to sign in again: five minutes before the OAuth token expires, at least one minute.</summary>
        public TimeSpan RefreshTime { get; private set; }

        public Task<HttpStatusCode> SignIn(string sipAddress) => SignIn(sipAddress, null);

        /// <summary>
        /// Signs in with the password grant when credentials are given, otherwise with the Windows grant.
        /// Returns OK when signed in, else the status of the step that failed (0 when no reply came).
        /// </summary>
        public async Task<HttpStatusCode> SignIn(string sipAddress, NetworkCredential credential)
        {
            // Marks the app signed out and stops the earlier event loop first, so a failed attempt
            // leaves no listener from the previous session running.
            IsSignedIn = false;
            events?.Cancel();
            try
            {
                string sip = Regex.Replace(sipAddress ?? "", "^sip:", "", RegexOptions.IgnoreCase);
                string domain = sip.Substring(sip.IndexOf('@') + 1);
                UcwaResponse root = null;
                foreach (string url in DiscoveryUrls)
                {
                    try
                    {
                        // The first address that answers OK ends the loop. A non-OK reply moves on
                        // to the next address, but that reply is kept if no later address
                        // succeeds.
                        root = await Transport.Send(HttpMethod.Get, new Uri(string.Format(url, domain)), null);
                        if (root.Status == HttpStatusCode.OK) break;
                    }
                    catch (HttpRequestException ex)
                    {
                        // Network failures are reported with status 0 and clear root, so an
                        // earlier address's reply is not mistaken for this one's.
                        OnProgressReported?.Invoke($"Discovery {string.Format(url, domain)} failed: {ex.Message}", 0);
                        root = null;
                    }
                }
                // Returns the last discovery status, or 0 when the last address threw or the list
                // was empty.
                if (root?.Status != HttpStatusCode.OK) return root?.Status ?? 0;

                Uri user = root.Link("user");
                IsSfBOnline = user.Host.EndsWith("online.lync.com", StringComparison.OrdinalIgnoreCase);
                // Clears any token from an earlier session, so the first GET on the user resource
                // goes out without Authorization and draws the 401 challenge.
                Transport.Token = null;
                Uri applications = null;
                // Each pass GETs the user resource. A first 401 gets a token and retries. A
                // redirect link moves to the pool's user resource. The loop ends once an OK reply
                // carries an applications link.
                while (applications == null)
                {
                    var reply = await Transport.Send(HttpMethod.Get, user, null);
                    // A token is requested only while none is held. A 401 that arrives while a
                    // token is held falls through to the non-OK return below.
                    if (reply.Status == HttpStatusCode.Unauthorized && Transport.Token == null)
                    {
                        var token = await RequestToken(reply, credential);
                        if (token.Status != HttpStatusCode.OK) return token.Status;
                        // Stored as "<token_type> <access_token>", which is the exact
                        // Authorization value that Send adds.
                        Transport.Token = $"{token.Json["token_type"]} {token.Json["access_token"]}";
                        // An expires_in of 3600 gives 3300 seconds. An expires_in of 200 gives 60,
                        // because of the one-minute floor.
                        RefreshTime = TimeSpan.FromSeconds(Math.Max(60, (double)token.Json["expires_in"] - 300));
                        continue;
                    }
                    if (reply.Status != HttpStatusCode.OK) return reply.Status;
                    Uri redirect = reply.Link("redirect");
                    if (redirect != null)
                    {
                        var pool = await Transport.Send(HttpMethod.Get, redirect, null);
                        if (pool.Status != HttpStatusCode.OK) return pool.Status;
                        user = pool.Link("user");
                        // Dropping the token makes the next GET, on the new pool's user resource,
                        // draw a fresh challenge and a fresh token.
                        Transport.Token = null;
                        continue;
                    }
                    applications = reply.Link("applications");
                }

                // Each sign-in registers a new application with a freshly generated EndpointId.
                var body = new JObject { ["UserAgent"] = "RGSClient", ["EndpointId"] = Guid.NewGuid().ToString(), ["Culture"] = "en-US" };
                var app = await Transport.Send(HttpMethod.Post, applications, body);
                // Both 201 and 200 are accepted as a successful application create.
                if (app.Status != HttpStatusCode.Created && app.Status != HttpStatusCode.OK) return app.Status;
                // The me resource comes embedded in the application reply. Wrapping it with the
                // application address lets its links resolve like those of a fetched resource.
                var me = new UcwaResponse(app.Uri, HttpStatusCode.OK, app.Json["_embedded"]?["me"]?.ToString());
                Uri available = me.Link("makeMeAvailable");
                if (available != null)
                {
                    // Offers Messaging as the only modality. Any non-2xx reply fails the sign-in
                    // with that status.
                    var made = await Transport.Send(HttpMethod.Post, available, new JObject { ["SupportedModalities"] = new JArray("Messaging") });
                    if (!made.IsSuccess) return made.Status;
                }
                Me = new UcwaMe(this, me.Link("self"));
                events = new CancellationTokenSource();
                // Started without awaiting. The loop runs until the next SignIn cancels its token
                // or the channel stops.
                _ = ListenForEvents(app.Link("events"), events.Token);
                IsSignedIn = true;
                OnProgressReported?.Invoke($"Signed in as {sip}", HttpStatusCode.OK);
                return HttpStatusCode.OK;
            }
            catch (Exception ex)
            {
                // Any exception from the steps above is reported through OnErrorReported and
                // returned as status 0.
                ReportError(ex);
                return 0;
            }
        }

        /// <summary>Answers the MsRtcOAuth challenge at the token service it names.</summary>
        private Task<UcwaResponse> RequestToken(UcwaResponse challenge, NetworkCredential credential)
        {
            Match href = Regex.Match(challenge.Challenge ?? "", "MsRtcOAuth\\s+href=\"?([^\",]+)");
            // Without an MsRtcOAuth challenge the 401 reply itself is returned, so SignIn returns
            // Unauthorized.
            if (!href.Success) return Task.FromResult(challenge);
            var form = new Dictionary<string, string>();
            if (credential == null)
            {
                // No credential selects the Windows grant, which relies on the handler's default
                // credentials.
                form["grant_type"] = "urn:microsoft.rtc:windows";
            }
            else
            {
                form["grant_type"] = "password";
                form["username"] = string.IsNullOrEmpty(credential.Domain) ? credential.UserName : $"{credential.Domain}\\{credential.UserName}";
                form["password"] = credential.Password;
            }
            // The href may be relative, so it is resolved against the address that issued the
            // challenge.
            return Transport.Send(HttpMethod.Post, new Uri(challenge.Uri, href.Groups[1].Value), new FormUrlEncodedContent(form));
        }

        /// <summary>Long-polls the event channel, following each reply's next link, until the next sign-in.</summary>
        private async Task ListenForEvents(Uri next, CancellationToken cancel)
        {
            while (next != null && !cancel.IsCancellationRequested)
            {
                try
                {
                    var reply = await Transport.Send(HttpMethod.Get, next, null);
                    // Checks again after the poll returns, so a reply that arrives after
                    // cancellation is not raised as an event.
                    if (cancel.IsCancellationRequested) return;
                    if (!reply.IsSuccess) return;
                    // Only replies that carry a sender member are raised as notifications.
                    if (reply.Json["sender"] != null) OnEventNotificationsReceived?.Invoke(new UcwaEventsData(reply.Body));
                    // Follows next, or resync when next is missing. With neither link, the loop
                    // ends.
                    next = reply.Link("next") ?? reply.Link("resync");
                }
                catch (Exception ex)
                {
                    // Errors after cancellation belong to a replaced session and are not reported.
                    if (!cancel.IsCancellationRequested) ReportError(ex);
                    return;
                }
            }
        }

        internal void ReportProgress(string message, HttpStatusCode status) => OnProgressReported?.Invoke(message, status);

        internal void ReportError(Exception ex) => OnErrorReported?.Invoke(ex);
    }

    /// <summary>The HTTP side of the UCWA client: JSON requests with the OAuth token.</summary>
    public class UcwaTransport
    {
        private readonly UcwaApp app;

        internal UcwaTransport(UcwaApp app)
        {
            this.app = app;
            // Default credentials answer Negotiate for the Windows grant; the event channel
            // long-polls, so requests may take minutes.
            Client = new HttpClient(new HttpClientHandler { UseDefaultCredentials = true }) { Timeout = TimeSpan.FromMinutes(5) };
        }

        public HttpClient Client { get; }
        internal string Token { get; set; }

        internal async Task<UcwaResponse> Send(HttpMethod method, Uri uri, object body)
        {
            using (var request = new HttpRequestMessage(method, uri))
            {
                request.Headers.Accept.ParseAdd("application/json");
                // The header takes the stored "type token" string unparsed.
                if (Token != null) request.Headers.TryAddWithoutValidation("Authorization", Token);
                // JSON tokens are sent as UTF-8 JSON. Prebuilt HttpContent, such as the token
                // form, is sent as is. Any other body, including null, sends no content.
                if (body is JToken json) request.Content = new StringContent(json.ToString(), Encoding.UTF8, "application/json");
                else if (body is HttpContent content) request.Content = content;
                using (var response = await Client.SendAsync(request).ConfigureAwait(false))
                {
                    // The body is read for every status, so error replies still expose their JSON
                    // and links.
                    string text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    app.ReportProgress($"{method} {uri}", response.StatusCode);
                    // Several WWW-Authenticate values are joined with commas, which the
                    // RequestToken pattern treats as a separator.
                    response.Headers.TryGetValues("WWW-Authenticate", out IEnumerable<string> challenge);
                    return new UcwaResponse(uri, response.StatusCode, text) { Challenge = challenge == null ? null : string.Join(",", challenge) };
                }
            }
        }
    }

    internal class UcwaResponse
    {
        public UcwaResponse(Uri uri, HttpStatusCode status, string body)
        {
            Uri = uri;
            Status = status;
            Body = body;
            // Only a body that starts with { after leading whitespace is parsed. Null or other
            // bodies get an empty object, so lookups on Json return null instead of throwing.
            Json = body != null && body.TrimStart().StartsWith("{") ? JObject.Parse(body) : new JObject();
        }

        public Uri Uri { get; }
        public HttpStatusCode Status { get; }
        public string Body { get; }
        public JObject Json { get; }
        public string Challenge { get; set; }
        public bool IsSuccess => (int)Status >= 200 && (int)Status < 300;

        /// <summary>The link of that relation, resolved against the address the resource came from.</summary>
        public Uri Link(string rel)
        {
            // Reads _links.<rel>.href. A missing level at any point gives null.
            string href = (string)Json["_links"]?[rel]?["href"];
            // Relative hrefs resolve against the address the resource was fetched from, keeping
            // its scheme and host.
            return href == null ? null : new Uri(Uri, href);
        }
    }

    /// <summary>The result of a UCWA operation: the HTTP status of its last request (0 when no reply came).</summary>
    public class UcwaAppOperationResult
    {
        public UcwaAppOperationResult(HttpStatusCode statusCode) { StatusCode = statusCode; }

        public HttpStatusCode StatusCode { get; }
        public bool IsSuccessStatus => (int)StatusCode >= 200 && (int)StatusCode < 300;
    }

    /// <summary>One reply of the event channel, as XML.</summary>
    public class UcwaEventsData
    {
        public UcwaEventsData(string json)
        {
            // Converts the JSON reply to XML under a root element named events.
            OuterXml = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(json, "events").OuterXml;
        }

        public string OuterXml { get; }
    }
}
