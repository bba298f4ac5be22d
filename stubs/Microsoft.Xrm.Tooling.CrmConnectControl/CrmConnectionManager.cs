// Stand-in for the Dynamics CRM tooling connection control (Microsoft.Xrm.Tooling.CrmConnectControl):
// CrmConnectionManager and ServerConnectStatusEventArgs. CRM is a server that is not rebuilt: a login
// made through CrmLogin names the server, and the connection check then opens the in-memory
// CrmServiceClient. No login is stored, so a new manager requires one again.
using System;
using Microsoft.Xrm.Sdk.Discovery;
using Microsoft.Xrm.Tooling.Connector;

namespace Microsoft.Xrm.Tooling.CrmConnectControl
{
    public class ServerConnectStatusEventArgs : EventArgs
    {
        public ServerConnectStatusEventArgs(string statusMessage, bool connected) { StatusMessage = statusMessage; Connected = connected; }
        public string StatusMessage { get; }
        public bool Connected { get; }
    }

    public class CrmConnectionManager
    {
        internal string ServerAddress;

        public bool UseUserLocalDirectoryForConfigStore { get; set; }
        public string HostApplicatioNameOveride { get; set; }
        public CrmServiceClient CrmSvc { get; private set; }
        public string ConnectedOrgFriendlyName { get; private set; }
        public EndpointCollection ConnectedOrgPublishedEndpoints { get; private set; }

        public event EventHandler<ServerConnectStatusEventArgs> ServerConnectionStatusUpdate;
        public event EventHandler<ServerConnectStatusEventArgs> ConnectionCheckComplete;

        public bool RequireUserLogin() => ServerAddress == null;

        public void ConnectToServerCheck()
        {
            if (ServerAddress == null)
            {
                ConnectionCheckComplete?.Invoke(this, new ServerConnectStatusEventArgs("No CRM login is stored.", false));
                return;
            }
            ServerConnectionStatusUpdate?.Invoke(this, new ServerConnectStatusEventArgs("Connecting to " + ServerAddress, false));
            ConnectedOrgFriendlyName = ServerAddress;
            ConnectedOrgPublishedEndpoints = new EndpointCollection { { EndpointType.WebApplication, ServerAddress } };
            CrmSvc = new CrmServiceClient();
            ConnectionCheckComplete?.Invoke(this, new ServerConnectStatusEventArgs("Connected", true));
        }
    }
}
