namespace RGSClient.CsWsProxy {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="CsWsProxy.IWebTicketService")]
    public interface IWebTicketService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://docs.oasis-open.org/ws-sx/ws-trust/200512/RST/Issue", ReplyAction="http://docs.oasis-open.org/ws-sx/ws-trust/200512/RSTRC/IssueFinal")]
        [System.ServiceModel.FaultContractAttribute(typeof(RGSClient.CsWsProxy.OCSDiagnosticsFault), Action="http://tempuri.org/IWebTicketService/IssueTokenOCSDiagnosticsFaultFault", Name="OCSDiagnosticsFault", Namespace="urn:component:Microsoft.Rtc.WebAuthentication.2010")]
        System.ServiceModel.Channels.Message IssueToken(System.ServiceModel.Channels.Message request);
        
        [System.ServiceModel.OperationContractAttribute(AsyncPattern=true, Action="http://docs.oasis-open.org/ws-sx/ws-trust/200512/RST/Issue", ReplyAction="http://docs.oasis-open.org/ws-sx/ws-trust/200512/RSTRC/IssueFinal")]
        System.IAsyncResult BeginIssueToken(System.ServiceModel.Channels.Message request, System.AsyncCallback callback, object asyncState);
        
        System.ServiceModel.Channels.Message EndIssueToken(System.IAsyncResult result);
    }
}
