Imports System.Reflection
Imports AttendantPro
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation

''' <summary>A ringing call's view model, made as MainViewModel makes it once signed in (its own contact taken up as RefreshApp does).</summary>
Friend NotInheritable Class IncomingCall
    Implements IDisposable
    Private Shared ReadOnly Self As FieldInfo = GetType(MainViewModel).GetField("_self", BindingFlags.Instance Or BindingFlags.NonPublic)
    Private ReadOnly _main As MainViewModel
    Public ReadOnly Call_ As ConversationViewModel

    Sub New(store As TempStore, caller As String)
        Dim client = LyncClient.GetClient()
        _main = store.Main
        Self.SetValue(_main, client.Self.Contact)
        Call_ = New ConversationViewModel(client.ConversationManager.AddIncomingConversation(caller), client, _main)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Call_.AVModality.BeginDisconnect(ModalityDisconnectReason.None, Nothing, Nothing).AsyncWaitHandle.WaitOne()
        Call_.DisposeTimers()
        Self.SetValue(_main, Nothing)
    End Sub
End Class

<Collection("AttendantPro.Application")>
Public Class CallRoutingTests
    ' A call's routing rule is worked out when its view model is made: the first rule whose regex matches the caller,
    ' whose ForwardToList the ringing call is forwarded to.
    <Theory>
    <InlineData("sip:+15550100@sales.example.test", "desk")>
    <InlineData("sip:sales.lead@example.test", "sales")>
    <InlineData("sip:other@example.test", Nothing)>
    Public Sub IncomingCaller_TakesTheFirstMatchingRulesList(caller As String, forwardedTo As String)
        Dim s = AttendantPro.My.Settings, enabled = s.IntelligentCallRouting_Enabled, rules = s.IntellgentCallRouting_Rules
        Dim Rule = Function(regex As String, user As String) New IntelligentCallRoutingRule With {.CallerMatchRegex = regex,
            .ForwardToList = New List(Of ForwardToUser) From {New ForwardToUser With {.Uri = $"sip:{user}@example.test", .EndpointType = ContactCallType.Work}}}
        Using store As New TempStore()
            Try
                s.IntelligentCallRouting_Enabled = True
                s.IntellgentCallRouting_Rules = New List(Of IntelligentCallRoutingRule) From {Rule("^sip:\+1555", "desk"), Rule("sales", "sales")}
                Using c As New IncomingCall(store, caller)
                    Assert.Equal(If(forwardedTo Is Nothing, Nothing, $"sip:{forwardedTo}@example.test"), c.Call_.MyCallRoutingRule?.ForwardToList(0).Uri)
                End Using
            Finally
                s.IntelligentCallRouting_Enabled = enabled
                s.IntellgentCallRouting_Rules = rules
            End Try
        End Using
    End Sub
End Class
