Option Strict On
Option Explicit On


Namespace RGS
    
    ''' <summary>
    ''' Contract for the agent side of the response-group service. The namespace must match the
    ''' service's, and ConfigurationName is the name a configured endpoint would use to find this
    ''' contract.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://schemas.microsoft.com/acd/2007/12", ConfigurationName:="RGS.RgsAgentService")>  _
    Public Interface RgsAgentService
        
        ''' <summary>
        ''' AsyncPattern makes each Begin/End pair a single GetGroups operation on the wire. The End
        ''' method carries no attribute and must be given the IAsyncResult its Begin returned,
        ''' usually inside the callback, to obtain the groups or the service's fault.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true)>  _
        Function BeginGetGroups(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndGetGroups(ByVal result As System.IAsyncResult) As AcdGroup()
        
        ''' <summary>
        ''' Signs the agent into one group, named by its Guid; EndSignIn returns the Boolean result
        ''' the service sends back.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true)>  _
        Function BeginSignIn(ByVal groupId As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndSignIn(ByVal result As System.IAsyncResult) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true)>  _
        Function BeginSignOut(ByVal groupId As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndSignOut(ByVal result As System.IAsyncResult) As Boolean
        
        ''' <summary>
        ''' Signs into every group in the array with one request instead of one request per Guid,
        ''' and yields a single Boolean for the whole batch.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true)>  _
        Function BeginSignInMultiple(ByVal groupIds() As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndSignInMultiple(ByVal result As System.IAsyncResult) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true)>  _
        Function BeginSignOutMultiple(ByVal groupIds() As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndSignOutMultiple(ByVal result As System.IAsyncResult) As Boolean
        
        ''' <summary>
        ''' Returns the response groups as ResponseGroupEntry items, each with a display name, a URI
        ''' and the anonymized and outbound flags.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true)>  _
        Function BeginGetActiveResponseGroups(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndGetActiveResponseGroups(ByVal result As System.IAsyncResult) As ResponseGroupEntry()
    End Interface
    
    ''' <summary>
    ''' Built by the web-ticket provider with a binding and the agent service address; every call
    ''' goes to that service through the channel.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class RgsAgentServiceClient
        Inherits System.ServiceModel.ClientBase(Of RgsAgentService)
        Implements RgsAgentService
        
        ''' <summary>
        ''' The binding and address are passed straight to ClientBase, so no endpoint is read from
        ''' configuration for this client.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Public Function BeginGetGroups(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements RgsAgentService.BeginGetGroups
            ' Channel is the ClientBase proxy for the contract. Every method here forwards its
            ' arguments to it unchanged and adds no handling of its own.
            Return MyBase.Channel.BeginGetGroups(callback, asyncState)
        End Function
        
        Public Function EndGetGroups(ByVal result As System.IAsyncResult) As AcdGroup() Implements RgsAgentService.EndGetGroups
            ' The result passed in must come from BeginGetGroups on this same client; a service
            ' fault or a communication failure surfaces here as an exception, not in Begin.
            Return MyBase.Channel.EndGetGroups(result)
        End Function
        
        Public Function BeginSignIn(ByVal groupId As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements RgsAgentService.BeginSignIn
            ' The Guid goes to the service as given; EndSignIn then returns whatever Boolean the
            ' service replies with.
            Return MyBase.Channel.BeginSignIn(groupId, callback, asyncState)
        End Function
        
        Public Function EndSignIn(ByVal result As System.IAsyncResult) As Boolean Implements RgsAgentService.EndSignIn
            Return MyBase.Channel.EndSignIn(result)
        End Function
        
        Public Function BeginSignOut(ByVal groupId As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements RgsAgentService.BeginSignOut
            Return MyBase.Channel.BeginSignOut(groupId, callback, asyncState)
        End Function
        
        Public Function EndSignOut(ByVal result As System.IAsyncResult) As Boolean Implements RgsAgentService.EndSignOut
            Return MyBase.Channel.EndSignOut(result)
        End Function
        
        Public Function BeginSignInMultiple(ByVal groupIds() As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements RgsAgentService.BeginSignInMultiple
            ' The whole Guid array is sent in one request, and its matching End call returns a
            ' single Boolean for the batch.
            Return MyBase.Channel.BeginSignInMultiple(groupIds, callback, asyncState)
        End Function
        
        Public Function EndSignInMultiple(ByVal result As System.IAsyncResult) As Boolean Implements RgsAgentService.EndSignInMultiple
            Return MyBase.Channel.EndSignInMultiple(result)
        End Function
        
        Public Function BeginSignOutMultiple(ByVal groupIds() As System.Guid, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements RgsAgentService.BeginSignOutMultiple
            Return MyBase.Channel.BeginSignOutMultiple(groupIds, callback, asyncState)
        End Function
        
        Public Function EndSignOutMultiple(ByVal result As System.IAsyncResult) As Boolean Implements RgsAgentService.EndSignOutMultiple
            Return MyBase.Channel.EndSignOutMultiple(result)
        End Function
        
        Public Function BeginGetActiveResponseGroups(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements RgsAgentService.BeginGetActiveResponseGroups
            ' EndGetActiveResponseGroups, below, unwraps this call's result into the
            ' ResponseGroupEntry array.
            Return MyBase.Channel.BeginGetActiveResponseGroups(callback, asyncState)
        End Function
        
        Public Function EndGetActiveResponseGroups(ByVal result As System.IAsyncResult) As ResponseGroupEntry() Implements RgsAgentService.EndGetActiveResponseGroups
            Return MyBase.Channel.EndGetActiveResponseGroups(result)
        End Function
    End Class
End Namespace
