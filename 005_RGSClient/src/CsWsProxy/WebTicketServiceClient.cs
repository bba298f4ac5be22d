/*
 * Defines the WCF proxy types for a web ticket token service. A data contract carries the
 * service's fault detail only as extension data. A ClientBase client forwards each operation
 * unchanged to its channel, in both synchronous and Begin/End asynchronous form.
 */
namespace RGSClient.CsWsProxy {
    using System.Runtime.Serialization;
    using System.ServiceModel;
    using System.ServiceModel.Channels;

    /// <summary>Fault detail the web ticket service returns with a failed issue request.</summary>
    [DataContract(Name = "OCSDiagnosticsFault", Namespace = "urn:component:Microsoft.Rtc.WebAuthentication.2010")]
    public class OCSDiagnosticsFault : IExtensibleDataObject {
        /// <summary>
        /// Holds the fault's received elements as they arrived, because the contract declares no
        /// members of its own.
        /// </summary>
        public ExtensionDataObject ExtensionData { get; set; }
    }

    /// <summary>Client of the web ticket service contract.</summary>
    public class WebTicketServiceClient : ClientBase<IWebTicketService>, IWebTicketService {
        public WebTicketServiceClient(Binding binding, EndpointAddress remoteAddress) : base(binding, remoteAddress) { }

        public Message IssueToken(Message request) => Channel.IssueToken(request);

        public System.IAsyncResult BeginIssueToken(Message request, System.AsyncCallback callback, object asyncState) =>
            Channel.BeginIssueToken(request, callback, asyncState);

        public Message EndIssueToken(System.IAsyncResult result) => Channel.EndIssueToken(result);
    }
}
