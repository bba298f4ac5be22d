Imports AttendantPro
Imports Microsoft.Lync.Model.Conversation

<Collection("AttendantPro.Application")>
Public Class CallRoutingTests
    ' A delegate call that rings in takes the first rule whose regex matches the caller and is forwarded to the first of that
    ' rule's ForwardToList; a call no rule matches rings in the incoming list.
    <Theory>
    <InlineData("sip:+15550100@sales.example.test", "desk")>
    <InlineData("sip:sales.lead@example.test", "sales")>
    <InlineData("sip:other@example.test", Nothing)>
    Public Async Function IncomingDelegateCall_IsForwardedByTheFirstMatchingRule(caller As String, forwardedTo As String) As Task
        Dim Rule = Function(regex As String, user As String) New IntelligentCallRoutingRule With {.CallerMatchRegex = regex,
            .ForwardToList = New List(Of ForwardToUser) From {New ForwardToUser With {.Uri = $"sip:{user}@example.test", .EndpointType = ContactCallType.Lync}}}
        Using calls As New Calls(), kept As New KeptSettings("IntelligentCallRouting_Enabled", "IntellgentCallRouting_Rules"), log As New LogCapture(GetType(ConversationViewModel))
            Dim s = AttendantPro.My.Settings
            s.IntelligentCallRouting_Enabled = True
            s.IntellgentCallRouting_Rules = New List(Of IntelligentCallRoutingRule) From {Rule("^sip:\+1555", "desk"), Rule("sales", "sales")}
            Dim conv = calls.Client.ConversationManager.AddIncomingConversation(caller, "sip:manager@example.test")
            If forwardedTo Is Nothing Then
                Assert.Equal(ModalityState.Notified, calls.Listed.Single().AVModality.State)
            Else
                ' A call being routed is not listed; the program's log names where it goes.
                Await TempStore.WaitFor(Function() conv.State = ConversationState.Terminated)
                Assert.Contains($"Call Router: ForwardToUser uri: sip:{forwardedTo}@example.test, endpoint type: Lync", log.Lines)
                Assert.Empty(calls.Listed)
            End If
        End Using
    End Function
End Class
