// Stand-in for the Microsoft Graph client library (Microsoft.Graph, the v4-style calls): GraphServiceClient
// with a DelegateAuthenticationProvider, an HttpProvider that sends the requests with HttpClient, a
// Newtonsoft.Json serializer, and the groups request. The default BaseUrl is the service's own, or the address in
// GRAPH_BASE_URL when it is set (a Graph server on this machine).
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Microsoft.Graph
{
    /// <summary>
    /// Imitates the Graph client: GetAsync builds the groups URL from BaseUrl, lets the
    /// authentication provider sign the request, sends it and reads one JSON page.
    /// </summary>
    public delegate Task AuthenticateRequestDelegate(HttpRequestMessage request);

    public interface IAuthenticationProvider
    {
        Task AuthenticateRequestAsync(HttpRequestMessage request);
    }

    public class DelegateAuthenticationProvider : IAuthenticationProvider
    {
        public DelegateAuthenticationProvider(AuthenticateRequestDelegate authenticateRequestAsyncDelegate) { AuthenticateRequestAsyncDelegate = authenticateRequestAsyncDelegate; }
        public AuthenticateRequestDelegate AuthenticateRequestAsyncDelegate { get; set; }
        public Task AuthenticateRequestAsync(HttpRequestMessage request) => AuthenticateRequestAsyncDelegate?.Invoke(request) ?? Task.FromResult(0);
    }

    public interface ISerializer
    {
        T DeserializeObject<T>(string inputString);
        string SerializeObject(object serializeableObject);
    }

    public class Serializer : ISerializer
    {
        public T DeserializeObject<T>(string inputString) => string.IsNullOrEmpty(inputString) ? default(T) : JsonConvert.DeserializeObject<T>(inputString);
        public string SerializeObject(object serializeableObject) => JsonConvert.SerializeObject(serializeableObject);
    }

    public interface IHttpProvider : IDisposable
    {
        ISerializer Serializer { get; }
        Task<HttpResponseMessage> SendAsync(HttpRequestMessage request);
    }

    public class HttpProvider : IHttpProvider
    {
        readonly HttpClient client = new HttpClient();
        public HttpProvider(ISerializer serializer = null) { Serializer = serializer ?? new Serializer(); }
        public ISerializer Serializer { get; }
        public Task<HttpResponseMessage> SendAsync(HttpRequestMessage request) => client.SendAsync(request);
        public void Dispose() => client.Dispose();
    }

    public class GraphServiceClient
    {
        public GraphServiceClient(IAuthenticationProvider authenticationProvider, IHttpProvider httpProvider = null)
        {
            AuthenticationProvider = authenticationProvider;
            HttpProvider = httpProvider ?? new HttpProvider();
        }

        public string BaseUrl { get; set; } = string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("GRAPH_BASE_URL"))
            ? "https://graph.microsoft.com/v1.0" : Environment.GetEnvironmentVariable("GRAPH_BASE_URL");
        public IAuthenticationProvider AuthenticationProvider { get; set; }
        public IHttpProvider HttpProvider { get; }
        public GraphServiceGroupsCollectionRequestBuilder Groups => new GraphServiceGroupsCollectionRequestBuilder(this);
    }

    public class GraphServiceGroupsCollectionRequestBuilder
    {
        readonly GraphServiceClient client;
        internal GraphServiceGroupsCollectionRequestBuilder(GraphServiceClient client) { this.client = client; }
        public GraphServiceGroupsCollectionRequest Request() => new GraphServiceGroupsCollectionRequest(client);
    }

    public class GraphServiceGroupsCollectionRequest
    {
        readonly GraphServiceClient client;
        internal GraphServiceGroupsCollectionRequest(GraphServiceClient client) { this.client = client; }

        public async Task<GraphServiceGroupsCollectionPage> GetAsync()
        {
            var request = new HttpRequestMessage(HttpMethod.Get, client.BaseUrl.TrimEnd('/') + "/groups");
            if (client.AuthenticationProvider != null) await client.AuthenticationProvider.AuthenticateRequestAsync(request);
            var response = await client.HttpProvider.SendAsync(request);
            // A failed call throws HttpRequestException here, where the Graph library throws its
            // own ServiceException.
            response.EnsureSuccessStatusCode();
            var page = client.HttpProvider.Serializer.DeserializeObject<GroupsResponse>(await response.Content.ReadAsStringAsync());
            var result = new GraphServiceGroupsCollectionPage();
            // Only the first page is returned and there is no NextPageRequest, unlike the Graph
            // library, which lets the caller fetch the pages that follow.
            if (page?.Value != null) result.AddRange(page.Value);
            return result;
        }

        class GroupsResponse { public List<Group> Value { get; set; } }
    }

    public class GraphServiceGroupsCollectionPage : List<Group> { }

    public class Group
    {
        public string Id { get; set; }
        public string DisplayName { get; set; }
    }
}
