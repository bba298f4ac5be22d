namespace RGSClient.WebTicketAuthLib
{
    using System.ServiceModel;

    /// <summary>
    /// Builds a WCF client of type T for contract U at one service address, authenticated with the
    /// web ticket of the given provider (with proof key).
    /// </summary>
    public class ServiceClient<T, U> where T : ClientBase<U> where U : class
    {
        private readonly string serviceUri;
        private readonly WebTicketAuthProvider provider;

        public ServiceClient(string serviceUri, WebTicketAuthProvider provider)
        {
            this.serviceUri = serviceUri;
            this.provider = provider;
        }

        public T GetWcfClient()
        {
            return provider.GetWcfClient<T, U>(serviceUri, true);
        }
    }
}
