// Stand-in for the Microsoft Graph service (groups, the signed-in user's joined teams and a group's members), for tests
// only: it listens on 127.0.0.1 (UcwaServer's LoopbackServer) and keeps the teams the test sets in memory. The bearer
// token names its user in plain text, as the sign-in stand-in gives it.
namespace GraphServer
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Threading.Tasks;
    using Newtonsoft.Json.Linq;
    using UcwaServer;

    public class GraphTestServer : LoopbackServer
    {
        private readonly List<(string Id, string DisplayName, string[] Members)> teams = new List<(string, string, string[])>();

        /// <summary>A team (a group) whose members are the users of these addresses.</summary>
        public void AddTeam(string id, string displayName, params string[] memberAddresses)
        {
            lock (teams) teams.Add((id, displayName, memberAddresses));
        }

        public void ClearTeams()
        {
            lock (teams) teams.Clear();
        }

        protected override Task Handle(HttpListenerContext context)
        {
            string[] path = context.Request.Url.AbsolutePath.Trim('/').Split('/');
            string authorization = context.Request.Headers["Authorization"] ?? "";
            string user = authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) ? Address(authorization.Substring(7)) : "";
            List<(string Id, string DisplayName, string[] Members)> all;
            lock (teams) all = teams.ToList();
            int status = 200;
            JArray value = null;
            if (user.Length == 0)
                status = 401;
            else if (path.Length == 2 && path[1] == "groups")
                value = new JArray(all.Select(t => new JObject { ["id"] = t.Id, ["displayName"] = t.DisplayName }));
            else if (path.Length == 3 && path[0] == "beta" && path[1] == "me" && path[2] == "joinedTeams")
                value = new JArray(all.Where(t => t.Members.Any(m => Address(m) == user)).Select(t => new JObject { ["id"] = t.Id, ["displayName"] = t.DisplayName }));
            else if (path.Length == 4 && path[0] == "beta" && path[1] == "groups" && path[3] == "members" && all.Any(t => t.Id == path[2]))
                value = new JArray(all.First(t => t.Id == path[2]).Members.Select(m => new JObject { ["id"] = m, ["mail"] = m, ["imAddresses"] = new JArray(m) }));
            else
                status = 404;
            Reply(context, status, value == null ? null : new JObject { ["value"] = value });
            return Task.CompletedTask;
        }

        private static string Address(string text) => text.Trim().ToLowerInvariant().Replace("sip:", "");
    }
}
