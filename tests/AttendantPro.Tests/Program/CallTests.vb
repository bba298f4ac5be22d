Imports System.Reflection
Imports System.Windows.Input
Imports AttendantPro
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports TalsaRen.Model

''' <summary>
''' Calls as the started program has them: MainViewModel takes up the stand-in client's conversations through the handlers
''' RegisterLyncClientEvents joined at sign-in, in a temp store. Dispose ends the calls left (on the own and delegators' lines) and
''' waits until the program has taken them off its lists and its writer has finished with their records.
''' </summary>
Friend NotInheritable Class Calls
    Implements IDisposable
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private Shared ReadOnly Writer As FieldInfo = GetType(CallReportingManager).GetField("writeToNetwork", BindingFlags.Static Or BindingFlags.NonPublic)
    Public ReadOnly Store As New TempStore()
    Public ReadOnly Client As LyncClient = LyncClient.GetClient()
    Private ReadOnly _focus As Boolean = AttendantPro.My.Settings.FocusOnIncomingCall

    Sub New()
        Store.Repo.LoadDbCallRecordsAsync(Function(r) False).Wait() ' the store's tables made before calls write to it at once
        GetType(MainViewModel).GetField("_LastOutboundCallTime", Flags).SetValue(Main, 0L) ' an earlier call within the 5-second redial guard
        AttendantPro.My.Settings.FocusOnIncomingCall = False ' bringing the window to the front is Win32's
    End Sub

    Public ReadOnly Property Main As MainViewModel
        Get
            Return Store.Main
        End Get
    End Property

    ''' <summary>A call ringing in, as the program lists it.</summary>
    Public Function Ring(Optional caller As String = "sip:caller@example.test") As ConversationViewModel
        Dim conv = Client.ConversationManager.AddIncomingConversation(caller)
        Return Main.IncomingCalls.Single(Function(c) c.LyncConversation Is conv)
    End Function

    Public Function Answer(Optional caller As String = "sip:caller@example.test") As ConversationViewModel
        Dim c = Ring(caller)
        c.Accept.Execute(Nothing)
        Return c
    End Function

    Public Async Function HoldAsync(c As ConversationViewModel) As Task
        c.Hold.Execute(Nothing)
        Await TempStore.WaitFor(Function() Main.HoldingCalls.Contains(c))
    End Function

    Public Async Function Contact(uri As String) As Task(Of ContactViewModel)
        Dim cv = Await Main.GetContact(uri)
        Await cv.Initialization
        Return cv
    End Function

    ''' <summary>The call's record as the program handed it to the store (once the call has ended).</summary>
    Public Async Function RecordOf(c As ConversationViewModel) As Task(Of CallDetailRecord)
        Dim id = CStr(c.LyncConversation.Properties(ConversationProperty.Id))
        Dim found = Function() Store.Repo.LoadDbCallRecordsAsync(Function(r) r.CallIdentification.Equals(id)).Result
        Await TempStore.WaitFor(Function() found().Any())
        Return found().OrderBy(Function(r) r.CallDetailRecordId).First()
    End Function

    Public ReadOnly Property Listed As IEnumerable(Of ConversationViewModel)
        Get
            Return Main.IncomingCalls.Concat(Main.CurrentCalls).Concat(Main.HoldingCalls).ToList()
        End Get
    End Property

    Private Function Written() As Boolean
        Dim task = CType(Writer.GetValue(Nothing), Task)
        Return (task Is Nothing OrElse task.IsCompleted) AndAlso
            Not Store.Repo.LoadDbCallRecordsAsync(Function(r) Not (r.WrittenToLocalCsv AndAlso r.WrittenToNetworkCsv)).Result.Any()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            For Each conv In Client.ConversationManager.Conversations.Concat(Client.DelegatorClients.SelectMany(Function(d) d.ConversationManager.Conversations))
                For Each m In conv.Modalities.Values.Where(Function(x) x.CanInvoke(ModalityAction.Disconnect))
                    m.BeginDisconnect(ModalityDisconnectReason.None, Nothing, Nothing).AsyncWaitHandle.WaitOne(5000)
                Next
            Next
            Task.Run(Function() TempStore.WaitFor(Function() Not Listed.Any())).Wait()
            Task.Run(Function() TempStore.WaitFor(AddressOf Written, AddressOf CallReportingManager.StartWriteCallRecord)).Wait()
        Finally
            AttendantPro.My.Settings.FocusOnIncomingCall = _focus
            Store.Dispose()
        End Try
    End Sub
End Class

' The call jobs through ConversationViewModel's commands, as the program's call panel and contact buttons run them.
<Collection("AttendantPro.Application")>
Public Class CallTests
    <Fact>
    Public Async Function RingingCall_IsListedIncoming_AcceptMakesItCurrent() As Task
        Using calls As New Calls()
            Dim c = calls.Ring()
            Assert.Equal(CallDirection.Inbound, c.Direction)
            Assert.True(c.Accept.CanExecute(Nothing))
            c.Accept.Execute(Nothing)
            Await TempStore.WaitFor(Function() calls.Main.CurrentCalls.Contains(c))
            Assert.Equal({c}, calls.Listed)
        End Using
    End Function

    <Fact>
    Public Async Function Hold_ListsTheCallHolding_RetrieveMakesItCurrentAgain() As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            Await calls.HoldAsync(c)
            Assert.Equal({c}, calls.Listed)
            c.Retrieve.Execute(Nothing)
            Await TempStore.WaitFor(Function() calls.Main.CurrentCalls.Contains(c))
            Assert.Equal({c}, calls.Listed)
        End Using
    End Function

    <Fact>
    Public Async Function Disconnect_TakesTheCallOffTheLists_AndHandsOnItsRecord() As Task
        Using calls As New Calls()
            Dim c = calls.Answer("sip:caller@example.test")
            c.Disconnect.Execute(Nothing)
            Dim r = Await calls.RecordOf(c)
            Assert.Equal({"IN", "sip:caller@example.test", "True"}, {r.CallDirection, r.CallerUri, r.Connected.ToString()})
            Assert.True(r.EndDateTime >= r.StartDateTime)
            Await TempStore.WaitFor(Function() Not calls.Listed.Any())
            Assert.Null(calls.Main.CurrentConversation)
            ' The audio's disconnect and the conversation's end both run once the call has left the client: one record.
            Await TempStore.WaitFor(Function() Not calls.Client.ConversationManager.Conversations.Contains(c.LyncConversation))
            Assert.Single(Await calls.Store.Repo.LoadDbCallRecordsAsync(Function(x) x.CallIdentification.Equals(r.CallIdentification)))
        End Using
    End Function

    ' A ringing call turned away (rejected, or forwarded to the hold station) leaves the incoming list and is logged unanswered.
    <Theory>
    <InlineData("Reject")>
    <InlineData("Forward")>
    Public Async Function RingingCall_TurnedAway_LeavesTheList_LoggedUnanswered(command As String) As Task
        Using calls As New Calls()
            Dim c = calls.Ring()
            CType(CallByName(c, command, CallType.Get), ICommand).Execute(Nothing)
            Assert.False((Await calls.RecordOf(c)).Connected)
            Await TempStore.WaitFor(Function() Not calls.Listed.Any())
        End Using
    End Function

    <Fact>
    Public Async Function CallingAContact_StartsAnOutgoingCurrentCall() As Task
        Using calls As New Calls()
            Dim colleague = Await calls.Contact("sip:colleague@example.test")
            colleague.StartCall(ContactCallType.Lync)
            Await TempStore.WaitFor(Function() calls.Main.CurrentCalls.Any(Function(x) x.AVModality.State = ModalityState.Connected))
            Dim c = calls.Main.CurrentConversation
            Assert.Equal(CallDirection.Outbound, c.Direction)
            c.Disconnect.Execute(Nothing)
            Dim r = Await calls.RecordOf(c)
            Assert.Equal({"OUT", "sip:colleague@example.test"}, {r.CallDirection, r.CalleeUri})
        End Using
    End Function

    ' A delegator's line, as the Lync client adds it or has it at sign-in, is listed in the delegate choosers after the user's
    ' own (the names they read when told of a change); chosen, the next call goes out on it and the choice goes back to the
    ' own line; a call rung on it is listed incoming; taken away, the line leaves the list and the own line stays chosen.
    <Fact>
    Public Async Function DelegatorLine_IsListed_CarriesCallsOutAndIn_UntilRemoved() As Task
        Dim client = LyncClient.GetClient(), main = TheProgram.Main, own = client.ConversationManager, name = $"boss{Guid.NewGuid():N}"
        Dim notified As String() = Nothing
        Dim onChange As ComponentModel.PropertyChangedEventHandler =
            Sub(o, e) If e.PropertyName = NameOf(main.DelegatorClientList_String) Then notified = main.DelegatorClientList_String.Select(Function(l) l.Name).ToArray()
        AddHandler main.PropertyChanged, onChange
        Dim boss = client.AddDelegatorClient($"sip:{name}@example.test"), line = boss.ConversationManager
        Try
            Dim listed = Function() notified IsNot Nothing AndAlso notified.Length = 2 AndAlso notified(1).EndsWith(" as " & name)
            Await TempStore.WaitFor(listed)
            Assert.Equal({own, line}, main.DelegatorClientList_String.Select(Function(l) l.ConvMgr))
            Await TheProgram.SignOutAndInAsync()
            Await TempStore.WaitFor(listed)
            Using calls As New Calls()
                main.SelectedDG = line
                Dim colleague = Await calls.Contact("sip:colleague@example.test")
                colleague.StartCall(ContactCallType.Lync)
                Await TempStore.WaitFor(Function() main.CurrentCalls.Any(Function(c) line.Conversations.Contains(c.LyncConversation) AndAlso c.AVModality.State = ModalityState.Connected))
                Assert.Empty(own.Conversations)
                Assert.Same(own, main.SelectedDG)
                main.CurrentConversation.Disconnect.Execute(Nothing)
                Await TempStore.WaitFor(Function() Not calls.Listed.Any())
                Dim ringing = line.AddIncomingConversation("sip:caller@example.test")
                Assert.Contains(main.IncomingCalls, Function(c) c.LyncConversation Is ringing)
            End Using
            client.RemoveDelegatorClient(boss)
            Await TempStore.WaitFor(Function() notified.Length = 0)
            Assert.Same(own, main.SelectedDG)
        Finally
            RemoveHandler main.PropertyChanged, onChange
            client.RemoveDelegatorClient(boss)
        End Try
    End Function

    ' A call put in a transfer mode goes to the contact called next (the contact's call button, through MainViewModel.StartCall).
    <Theory>
    <InlineData(NameOf(ConversationViewModel.TransferIsChecked), "BlindTransfer")>
    <InlineData(NameOf(ConversationViewModel.SafeTransferIsChecked), "SafeTransfer")>
    <InlineData(NameOf(ConversationViewModel.AddParticipantIsChecked), "AddParticipant")>
    Public Async Function CallInTransferMode_GoesToTheContactCalledNext(mode As String, action As String) As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            Dim colleague = Await calls.Contact("sip:colleague@example.test")
            CallByName(c, mode, CallType.Let, True)
            Assert.True(CallByName(c, mode, CallType.Get))
            colleague.StartCall(ContactCallType.Lync)
            If action = "AddParticipant" Then
                Await TempStore.WaitFor(Function() c.LyncConversation.Participants.Count = 3)
                Assert.Equal({c}, calls.Listed)
                c.Disconnect.Execute(Nothing)
            End If
            Dim r = Await calls.RecordOf(c)
            Assert.Equal({action, "sip:colleague@example.test"}, {r.ActionTaken, r.ActionTargetUri})
            Assert.Equal(ConversationTransferStateEnum.None, c.ConversationTransferState)
            Await TempStore.WaitFor(Function() Not calls.Listed.Any())
        End Using
    End Function

    <Fact>
    Public Async Function Park_HoldsTheCallOnAnOrbit_RetrieveCallsTheOrbitBack() As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            c.Park.Execute(Nothing)
            Await TempStore.WaitFor(Function() calls.Main.HoldingCalls.Contains(c) AndAlso c.CopyCallParkNumber.CanExecute(Nothing))
            Dim orbit = c.SafeRetrieveOrbitUri
            Assert.Equal("Park", (Await calls.RecordOf(c)).ActionTaken)
            c.Retrieve.Execute(Nothing)
            Await TempStore.WaitFor(Function() Not calls.Main.HoldingCalls.Contains(c) AndAlso calls.Main.CurrentConversation IsNot Nothing)
            Assert.Equal(orbit, calls.Main.CurrentConversation.MainParticipantEndpoint)
            Assert.Equal(ConversationState.Terminated, c.LyncConversation.State)
        End Using
    End Function

    ' Answering to hold waits for the earlier call to allow Retrieve; that call ending unheld ends the wait.
    <Fact>
    Public Async Function AnswerToHold_EndsWhenTheEarlierCallEndsUnheld() As Task
        Using calls As New Calls()
            Dim earlier = calls.Answer("sip:first@example.test")
            Await TempStore.WaitFor(Function() calls.Main.CurrentConversation Is earlier)
            Dim ringing = calls.Ring("sip:second@example.test")
            Dim answering = Task.Run(Sub() ringing.InvokeAnswerToHold())
            Await TempStore.WaitFor(Function() ringing.LyncConversation.State = ConversationState.Active)
            earlier.Disconnect.Execute(Nothing)
            Assert.Same(answering, Await Task.WhenAny(answering, Task.Delay(5000)))
            Await answering ' an error while answering fails the test
        End Using
    End Function

    ' The held call joins the current one: merged into one call with both callers, or transferred to it (both calls leave).
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Async Function HeldCall_JoinsTheCurrentCall(merge As Boolean) As Task
        Using calls As New Calls()
            Dim held = calls.Answer("sip:first@example.test")
            Await calls.HoldAsync(held)
            Dim current = calls.Answer("sip:second@example.test")
            Assert.Same(current, calls.Main.CurrentConversation)
            If merge Then
                Assert.True(held.MergeToCurrent.CanExecute(Nothing))
                held.MergeToCurrent.Execute(Nothing)
                Await TempStore.WaitFor(Function() current.LyncConversation.State = ConversationState.Terminated)
                Assert.Equal({"sip:first@example.test", "sip:second@example.test"}, held.LyncConversation.Participants.Where(Function(p) Not p.IsSelf).Select(Function(p) p.Contact.Uri))
            Else
                Assert.True(held.TransferToCurrent.CanExecute(Nothing))
                held.TransferToCurrent.Execute(Nothing)
                Assert.Equal("ConsultTransfer", (Await calls.RecordOf(held)).ActionTaken)
                Await TempStore.WaitFor(Function() Not calls.Listed.Any())
            End If
        End Using
    End Function

    ' A consult transfer: the caller waits on hold in consult mode while the colleague is called, and consult mode on the
    ' colleague's call joins the two (both calls leave).
    <Fact>
    Public Async Function ConsultTransfer_HoldsTheCallerWhileTheColleagueIsCalled_ThenJoinsThem() As Task
        Using calls As New Calls()
            Dim caller = calls.Answer("sip:first@example.test")
            caller.ConsultTransferIsChecked = True
            Await calls.HoldAsync(caller)
            Dim colleague = Await calls.Contact("sip:colleague@example.test")
            colleague.StartCall(ContactCallType.Lync)
            Await TempStore.WaitFor(Function() calls.Main.CurrentCalls.Any(Function(x) x.AVModality.State = ModalityState.Connected))
            Assert.True(caller.ConsultTransferIsChecked)
            calls.Main.CurrentConversation.ConsultTransferIsChecked = True
            Assert.Equal("ConsultTransfer", (Await calls.RecordOf(caller)).ActionTaken)
            Await TempStore.WaitFor(Function() Not calls.Listed.Any())
        End Using
    End Function

    <Fact>
    Public Async Function Mute_TurnsTheOwnMicrophoneOffAndOn() As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            c.Mute.Execute(Nothing)
            Await TempStore.WaitFor(Function() c.SelfMuted)
            c.Mute.Execute(Nothing)
            Await TempStore.WaitFor(Function() Not c.SelfMuted)
        End Using
    End Function

    ' Video starts, then pauses and resumes (a running video is paused rather than stopped).
    <Fact>
    Public Async Function StartStopVideo_StartsThenPausesAndResumes() As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            For Each state In {ChannelState.SendReceive, ChannelState.Receive, ChannelState.SendReceive}
                Assert.True(c.StartStopVideo.CanExecute(Nothing))
                c.StartStopVideo.Execute(Nothing)
                Await TempStore.WaitFor(Function() c.VideoChannel.State = state)
            Next
        End Using
    End Function

    <Fact>
    Public Async Function SendIMMessage_SendsTheTypedText_InTheCall() As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            c.NextIMMessage = "Transferring you now"
            c.SendIMMessage.Execute(Nothing)
            Assert.Empty(c.NextIMMessage)
            Await TempStore.WaitFor(Function() c.IMMessages.Any())
            Assert.Equal("Transferring you now", c.IMMessages.Single().Message)
            Assert.Equal(ModalityState.Connected, c.IMModality.State)
            ' The caller's reply shows in the call's chat as sent.
            Dim caller = c.LyncConversation.Participants.Single(Function(p) Not p.IsSelf)
            CType(caller.Modalities(ModalityTypes.InstantMessage), InstantMessageModality).ReceiveFromParticipant("Thank you")
            Assert.Equal({"Transferring you now", "Thank you"}, c.IMMessages.Select(Function(m) m.Message))
            Assert.Same(caller, c.IMMessages.Last().Participant)
        End Using
    End Function

    ' The consulted colleague's IM reply: 1 (yes) lets the attendant complete the transfer to them, 2 to their voice mail,
    ' 0 (no) does not.
    <Theory>
    <InlineData("1", IMConsultStates.Accepted, "sip:colleague@example.test")>
    <InlineData("2", IMConsultStates.Voicemail, "sip:colleague@example.test;opaque=app:voicemail")>
    <InlineData("0", IMConsultStates.Denied, Nothing)>
    Public Async Function IMConsultReply_DecidesWhetherTheTransferCanBeCompleted(reply As String, state As IMConsultStates, target As String) As Task
        Dim s = AttendantPro.My.Settings, automatic = s.IMConsult_EnableAutomaticTransfer
        Using calls As New Calls()
            Try
                s.IMConsult_EnableAutomaticTransfer = False
                Dim c = calls.Answer()
                Await calls.HoldAsync(c)
                c.SetIMConsultProperties(Await calls.Contact("sip:colleague@example.test"), TransferFailedType.IMConsult, 1)
                c.HandleIMConsultTransferResponse(reply)
                Assert.Equal(state, c.IMConsultState)
                Assert.Equal(target IsNot Nothing, c.IMConsultTransferManual.CanExecute(Nothing))
                If target IsNot Nothing Then
                    c.IMConsultTransferManual.Execute(Nothing)
                    Dim r = Await calls.RecordOf(c)
                    Assert.Equal({"BlindTransfer", target}, {r.ActionTaken, r.ActionTargetUri})
                    Await TempStore.WaitFor(Function() Not calls.Listed.Any())
                End If
            Finally
                s.IMConsult_EnableAutomaticTransfer = automatic
            End Try
        End Using
    End Function

    ' With two calls in IM consult to one colleague, a bare 1 names no call and accepts neither (the consult message then
    ' offers 1 and 3 only after a call number); "21" accepts call 2.
    <Fact>
    Public Async Function IMConsultReply_WithSeveralConsults_NeedsTheCallNumber() As Task
        Dim s = AttendantPro.My.Settings, automatic = s.IMConsult_EnableAutomaticTransfer
        Using calls As New Calls()
            Try
                s.IMConsult_EnableAutomaticTransfer = False
                Dim colleague = Await calls.Contact("sip:colleague@example.test")
                Dim held As New List(Of ConversationViewModel)
                For Each caller In {"sip:first@example.test", "sip:second@example.test"}
                    Dim c = calls.Answer(caller)
                    Await calls.HoldAsync(c)
                    c.IMConsultTransferIsChecked = True
                    calls.Main.ContactDblClickOREnter(colleague)
                    held.Add(c)
                Next
                Assert.Equal({1, 2}, held.Select(Function(c) c.IMConsultNumber))
                Dim chats = Function() calls.Main._conversations.Where(Function(c) c.LyncConversation.Participants.Any(Function(p) p.Contact Is colleague.LyncContact)).ToList()
                Await TempStore.WaitFor(Function() chats().Count = 2)
                Dim reply = CType(chats().Last().LyncConversation.Participants.Single(Function(p) Not p.IsSelf).Modalities(ModalityTypes.InstantMessage), InstantMessageModality)
                reply.ReceiveFromParticipant("1")
                Assert.Equal({"Waiting", "Waiting"}, held.Select(Function(c) c.IMConsultState.ToString()))
                reply.ReceiveFromParticipant("21")
                Assert.Equal({"Waiting", "Accepted"}, held.Select(Function(c) c.IMConsultState.ToString()))
            Finally
                s.IMConsult_EnableAutomaticTransfer = automatic
            End Try
        End Using
    End Function

    ' What the call panel offers follows the call's state; a parked call is retrieved from its orbit, and a transfer mode
    ' reads as off where the call cannot be transferred.
    <Theory>
    <InlineData("Ringing", False, False, False, False)>
    <InlineData("Connected", True, False, True, True)>
    <InlineData("OnHold", False, True, True, True)>
    <InlineData("Parked", False, True, False, False)>
    Public Async Function CallPanel_OffersWhatTheCallStateAllows(stage As String, hold As Boolean, retrieve As Boolean, park As Boolean, transfer As Boolean) As Task
        Using calls As New Calls()
            Dim c = If(stage = "Ringing", calls.Ring(), calls.Answer())
            If stage = "OnHold" Then Await calls.HoldAsync(c)
            If stage = "Parked" Then
                c.Park.Execute(Nothing)
                Await TempStore.WaitFor(Function() c.LyncConversation.State = ConversationState.Parked AndAlso c.AVModality.State = ModalityState.Disconnected)
            End If
            c.TransferIsChecked = True
            Assert.Equal({hold, retrieve, park, transfer}, {c.Hold.CanExecute(Nothing), c.Retrieve.CanExecute(Nothing), c.Park.CanExecute(Nothing), c.TransferIsChecked})
        End Using
    End Function

    <Fact>
    Public Async Function TransferMode_IsKeptByOneCallAtATime() As Task
        Using calls As New Calls()
            Dim held = calls.Answer("sip:first@example.test")
            Await calls.HoldAsync(held)
            Dim current = calls.Answer("sip:second@example.test")
            held.TransferIsChecked = True
            Assert.True(held.TransferIsChecked)
            current.SafeTransferIsChecked = True
            Assert.Equal({ConversationTransferStateEnum.None, ConversationTransferStateEnum.SafeTransfer}, {held.ConversationTransferState, current.ConversationTransferState})
        End Using
    End Function

    ' The licence check stays in force: while the program is unregistered (as in every test) a call is ended past 30 seconds.
    <Fact>
    Public Async Function UnregisteredProgram_EndsACallPastThirtySeconds() As Task
        Using calls As New Calls()
            Dim c = calls.Answer()
            GetType(ConversationViewModel).GetField("_TimeStartCall", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(c, Date.Now.AddSeconds(-40))
            Await TempStore.WaitFor(Function() c.LyncConversation.State = ConversationState.Terminated)
            Await TempStore.WaitFor(Function() Not calls.Listed.Any())
        End Using
    End Function
End Class
