// For the test-only server stand-ins (UCWA, Graph): an HTTP server on 127.0.0.1 with HttpListener on a free port, which
// hands each request to its subclass on a pool thread and writes the JSON reply.
namespace UcwaServer
{
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;
    using System.Threading.Tasks;
    using Newtonsoft.Json.Linq;

    public abstract class LoopbackServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();

        protected LoopbackServer()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUrl = $"http://127.0.0.1:{port}";
            listener.Prefixes.Add(BaseUrl + "/");
            listener.Start();
            Task.Run(Listen);
        }

        public string BaseUrl { get; }

        public void Dispose() => listener.Close();

        protected abstract Task Handle(HttpListenerContext context);

        private async Task Listen()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await listener.GetContextAsync(); }
                catch (Exception) { return; }
                _ = Task.Run(() => Handle(context));
            }
        }

        protected static void Reply(HttpListenerContext context, int status, JObject body)
        {
            try
            {
                context.Response.StatusCode = status;
                byte[] bytes = body == null ? new byte[0] : Encoding.UTF8.GetBytes(body.ToString());
                if (body != null) context.Response.ContentType = "application/json";
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
            catch (Exception)
            {
                // The listener was closed while the reply was written.
            }
        }
    }
}
