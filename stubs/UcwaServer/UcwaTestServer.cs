// Stand-in for the UCWA side of a Lync / Skype for Business server (autodiscover, OAuth token service,
// application, me, call forwarding settings and event channel), for tests only: it listens on
// 127.0.0.1 (LoopbackServer) and keeps its state in memory.
namespace UcwaServer
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Threading.Tasks;
    using Newtonsoft.Json.Linq;

    public class UcwaTestServer : LoopbackServer
    {
        private const string Root = "/Autodiscover/AutodiscoverService.svc/root", Apps = "/ucwa/oauth/v1/applications";
        private readonly Dictionary<string, string> tokens = new Dictionary<string, string>();
        private readonly Dictionary<string, List<JObject>> events = new Dictionary<string, List<JObject>>();
        private readonly HashSet<string> available = new HashSet<string>();
        private readonly object sync = new object();
        private int lastApp;

        /// <summary>Discovery address for UcwaApp.DiscoveryUrls ({0} is the SIP domain).</summary>
        public string DiscoveryUrl => BaseUrl + Root + "?originalDomain={0}";
        /// <summary>User name to password, for the password grant.</summary>
        public Dictionary<string, string> Users { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public bool AcceptWindowsGrant { get; set; } = true;
        public int TokenLifetimeSeconds { get; set; } = 28800;
        public TimeSpan EventWait { get; set; } = TimeSpan.FromSeconds(5);
        public string ActiveSetting { get; private set; } = "Off";
        public string ImmediateForwardTarget { get; private set; }
        public string ForwardTo { get; private set; }
        public string UnansweredCallHandling { get; set; } = "Voicemail";

        protected override async Task Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string path = request.Url.AbsolutePath.TrimEnd('/'), verb = request.HttpMethod;
            int status = 200;
            JObject body = null;
            try
            {
                string text = new StreamReader(request.InputStream).ReadToEnd();
                string user = UserOf(request.Headers["Authorization"]);
                if (path == Root)
                {
                    body = Links(null, ("self", BaseUrl + Root), ("user", BaseUrl + Root + "/oauth/user"));
                }
                else if (path == "/WebTicket/oauthtoken" && verb == "POST")
                {
                    (status, body) = Token(Form(text));
                }
                else if (user == null)
                {
                    status = 401;
                    context.Response.AddHeader("WWW-Authenticate", $"MsRtcOAuth href=\"{BaseUrl}/WebTicket/oauthtoken\",grant_type=\"urn:microsoft.rtc:windows,urn:microsoft.rtc:anonmeeting,password\"");
                }
                else if (path == Root + "/oauth/user")
                {
                    body = Links(null, ("self", BaseUrl + path), ("applications", BaseUrl + Apps));
                }
                else if (path == Apps && verb == "POST")
                {
                    string id;
                    lock (sync) events[id = (++lastApp).ToString()] = new List<JObject>();
                    status = 201;
                    body = Application(id, user, JObject.Parse(text));
                }
                else if (path.StartsWith(Apps + "/"))
                {
                    string[] parts = path.Substring(Apps.Length + 1).Split(new[] { '/' }, 2);
                    (status, body) = await Resource(parts[0], user, verb + " " + (parts.Length > 1 ? parts[1] : ""), request);
                }
                else
                {
                    status = 404;
                }
            }
            catch (Exception ex)
            {
                status = 500;
                body = new JObject { ["code"] = "ServiceFailure", ["message"] = ex.Message };
            }
            Reply(context, status, body);
        }

        /// <summary>
        /// A request body is never read here: makeMeAvailable only marks the application available,
        /// although UCWA takes the modalities and presence to sign in with in that body.
        /// </summary>
        private async Task<(int, JObject)> Resource(string app, string user, string call, HttpListenerRequest request)
        {
            string me = $"{Apps}/{app}/me", settings = me + "/callForwardingSettings", immediate = settings + "/immediateForwardSettings";
            switch (call)
            {
                case "GET ":
                    return (200, Application(app, user, null));
                case "GET me":
                    return (200, Me(app, user));
                case "POST me/makeMeAvailable":
                    lock (sync) available.Add(app);
                    return (204, null);
                case "GET me/callForwardingSettings":
                    if (!IsAvailable(app)) return (404, null);
                    return (200, Links(new JObject { ["activePeriod"] = "Always", ["activeSetting"] = ActiveSetting, ["unansweredCallHandling"] = UnansweredCallHandling },
                        ("self", settings), ("turnOffCallForwarding", settings + "/turnOffCallForwarding"), ("immediateForwardSettings", immediate)));
                case "GET me/callForwardingSettings/immediateForwardSettings":
                    return (200, Links(new JObject { ["target"] = ImmediateForwardTarget }, ("self", immediate),
                        ("immediateForwardToContact", immediate + "/immediateForwardToContact"), ("immediateForwardToVoicemail", immediate + "/immediateForwardToVoicemail")));
                case "POST me/callForwardingSettings/turnOffCallForwarding":
                    return Forward("Off", null, null, settings);
                case "POST me/callForwardingSettings/immediateForwardSettings/immediateForwardToVoicemail":
                    return Forward("ImmediateForward", "Voicemail", null, settings);
                case "POST me/callForwardingSettings/immediateForwardSettings/immediateForwardToContact":
                    string target = request.QueryString["target"];
                    return string.IsNullOrEmpty(target) ? (400, null) : Forward("ImmediateForward", "Contact", target, settings);
                // The ack number is only echoed into the self and next links, and queued events
                // are cleared once handed out, so asking again with the same ack does not repeat a
                // batch as a UCWA event channel does.
                case "GET events":
                    int ack = int.Parse(request.QueryString["ack"] ?? "1");
                    var waited = DateTime.UtcNow;
                    List<JObject> sent;
                    while (true)
                    {
                        lock (sync) { sent = events[app].ToList(); events[app].Clear(); }
                        if (sent.Count > 0 || DateTime.UtcNow - waited > EventWait) break;
                        await Task.Delay(50);
                    }
                    string channel = $"{Apps}/{app}/events";
                    var reply = Links(null, ("self", $"{channel}?ack={ack}"), ("next", $"{channel}?ack={ack + 1}"));
                    if (sent.Count > 0) reply["sender"] = new JArray(new JObject { ["rel"] = "me", ["href"] = me, ["events"] = new JArray(sent) });
                    return (200, reply);
                default:
                    return (404, null);
            }
        }

        private (int, JObject) Forward(string active, string immediateTarget, string forwardTo, string settings)
        {
            lock (sync)
            {
                ActiveSetting = active;
                ImmediateForwardTarget = immediateTarget;
                ForwardTo = forwardTo;
                foreach (var queue in events.Values)
                    queue.Add(new JObject { ["link"] = new JObject { ["rel"] = "callForwardingSettings", ["href"] = settings }, ["type"] = "updated" });
            }
            return (204, null);
        }

        /// <summary>
        /// The password grant is checked against Users. While AcceptWindowsGrant is true, the
        /// Windows grant gives Environment.UserName with no integrated Windows authentication,
        /// which a real UCWA token service performs. The anonmeeting grant named in the 401
        /// challenge gets invalid_grant here.
        /// </summary>
        private (int, JObject) Token(Dictionary<string, string> form)
        {
            form.TryGetValue("grant_type", out string grant);
            form.TryGetValue("username", out string name);
            string user = null;
            if (grant == "password" && name != null && Users.TryGetValue(name, out string password) && form.TryGetValue("password", out string given) && given == password)
                user = name;
            else if (grant == "urn:microsoft.rtc:windows" && AcceptWindowsGrant)
                user = Environment.UserName;
            if (user == null) return (400, new JObject { ["error"] = "invalid_grant" });
            string token = "cwt=" + Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            lock (sync) tokens[token] = user;
            return (200, new JObject { ["access_token"] = token, ["expires_in"] = TokenLifetimeSeconds, ["ms_rtc_identityscope"] = "local", ["token_type"] = "Bearer" });
        }

        private JObject Application(string app, string user, JObject created) =>
            Links(new JObject { ["culture"] = (string)created?["Culture"] ?? "en-US", ["userAgent"] = (string)created?["UserAgent"], ["_embedded"] = new JObject { ["me"] = Me(app, user) } },
                ("self", $"{Apps}/{app}"), ("events", $"{Apps}/{app}/events?ack=1"));

        private JObject Me(string app, string user)
        {
            string me = $"{Apps}/{app}/me";
            return Links(new JObject { ["name"] = user, ["uri"] = "sip:" + user }, ("self", me),
                IsAvailable(app) ? ("callForwardingSettings", me + "/callForwardingSettings") : ("makeMeAvailable", me + "/makeMeAvailable"));
        }

        private bool IsAvailable(string app)
        {
            lock (sync) return available.Contains(app);
        }

        /// <summary>
        /// A token stays valid for as long as this server runs: expires_in is only reported and
        /// never enforced, unlike a real token service.
        /// </summary>
        private string UserOf(string authorization)
        {
            if (authorization == null || !authorization.StartsWith("Bearer ")) return null;
            lock (sync) return tokens.TryGetValue(authorization.Substring(7), out string user) ? user : null;
        }

        private static Dictionary<string, string> Form(string text) =>
            text.Split('&').Select(p => p.Split(new[] { '=' }, 2)).Where(p => p.Length == 2)
                .ToDictionary(p => WebUtility.UrlDecode(p[0]), p => WebUtility.UrlDecode(p[1]));

        private static JObject Links(JObject resource, params (string rel, string href)[] links)
        {
            resource = resource ?? new JObject();
            var all = new JObject();
            foreach (var (rel, href) in links) all[rel] = new JObject { ["href"] = href };
            resource["_links"] = all;
            return resource;
        }
    }
}
