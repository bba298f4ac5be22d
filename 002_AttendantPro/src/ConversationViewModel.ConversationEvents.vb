' Turns Lync conversation, participant and modality events for one call into property-change
' notifications, "retrieved by" banners, a delayed close of inactive windows and a final call
' detail record. Conversation_StateChanged is the main entry point. When a call goes from Parked
' to Active, it records who picked the call up through SetCallRetrievedBy and starts a one-shot
' close timer. When a call goes from Inactive to Terminated, it runs DisconnectCall, which stamps
' the record and hands a copy of it on. Participant add and remove events subscribe and
' unsubscribe per-participant handlers, and an immutable list tracks which participants are
' already wired. KeepOpenCallState, KeepOpenTillConvEnds, CountDownToClose and convclosetimer are
' shared between these handlers and the banner logic.
Imports AttendantPro.ConversationManager
Imports AttendantPro.LoggingHelper
Imports TalsaRen.Model
Imports System.Net.Mail
Imports Microsoft.Lync.Model.Conversation
Imports System.ComponentModel
Imports Microsoft.Lync.Model
Imports System.Windows.Threading
Imports System.ServiceModel
Imports AttendantPro.HelperFunctions
Imports NLog
Imports AttendantPro.ContactManager
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Input
Imports System.Reflection
Imports Microsoft.Xrm.Sdk
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Collections.Immutable
Imports LocalizedResources

Partial Public Class ConversationViewModel
    Inherits MicroMvvm.ObservableObject

    Private _MarkedForRemoval As Boolean
    ''' <summary>
    ''' Starts True, so a conversation can be removed unless some other code clears this flag.
    ''' </summary>
    Private _AllowedToBeRemoved As Boolean = True
    ''' <summary>
    ''' The call state shown while the window is held open for a banner.
    ''' ParkedCallRetrievedByAnotherUser, IMConsultRetrieve and CallerEndedCall set it here.
    ''' </summary>
    Private _KeepOpenCallState As CallState

#Region "CallerWasRetrieved"

    Public Property CallRetrieveType As CallRetrieveTypeEnum
        Get
            Return _CallRetrieveType
        End Get
        Set(value As CallRetrieveTypeEnum)
            _CallRetrieveType = value

        End Set
    End Property

    Public Property CallRetrievedByContact As ContactViewModel
        Get
            Return _callRetrievedByContact
        End Get
        Private Set(value As ContactViewModel)
            _callRetrievedByContact = value
            RaisePropertyChanged(NameOf(CallRetrievedByContact))
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read from the retriever's display name and CallRetrieveType. It returns
    ''' Nothing when there is no contact, when the contact has no display name, or when the type
    ''' matches none of the three cases. For example, a parked call retrieved by a contact named
    ''' "Desk 2" yields _CallRetrievedBy formatted with "Desk 2".
    ''' </summary>
    Public ReadOnly Property CallRetrievedBy_Verbiage As String
        Get
            Dim RetrievedByString As String = CallRetrievedByContact?.DisplayName
            If RetrievedByString Is Nothing Then
                Return Nothing
            Else
                ' IMConsultRetrieve uses the "transferring to" wording rather than "retrieved by",
                ' because here the named contact is the transfer target.
                Select Case CallRetrieveType
                    Case CallRetrieveTypeEnum.ForkedCallAnsweredbyAnotherUser
                        Return String.Format(LocalizedStrings._CallAnsweredBy, RetrievedByString)
                    Case CallRetrieveTypeEnum.ParkedCallRetrievedByAnotherUser
                        Return String.Format(LocalizedStrings._CallRetrievedBy, RetrievedByString)
                    Case CallRetrieveTypeEnum.IMConsultRetrieve
                        Return String.Format(LocalizedStrings._CallTransferringTo, RetrievedByString)
                End Select
            End If
            Return Nothing
        End Get
    End Property

    Public Property CallerEndedCall_Result As Boolean
        Get
            Return callerEndedBool
        End Get
        Set(value As Boolean)
            callerEndedBool = value
            RaisePropertyChanged(NameOf(CallerEndedCall_Result))
        End Set
    End Property
    Public Property CallPopFiredForCall As Boolean
        Get
            Return _callPopFiredForCall
        End Get
        Set(value As Boolean)
            _callPopFiredForCall = value
            RaisePropertyChanged(NameOf(CallPopFiredForCall))
        End Set
    End Property

    ''' <summary>
    ''' Looks up the colour for the URI this user is representing, in the dictionary that
    ''' MainViewModel.Current holds.
    ''' </summary>
    Public ReadOnly Property RepresentedByColor As String
        Get
            Return GetCallColors(MainViewModel.Current.RepresentedByColors, RepresentedByURI)
        End Get
    End Property

    Public ReadOnly Property CallerColor As String
        Get
            Return GetCallColors(MainViewModel.Current.CallerColors, MainParticipantEndpoint)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an empty URI or a null or empty dictionary. Otherwise it matches the key
    ''' by exact, case-sensitive string equality. With no match, FirstOrDefault yields a default
    ''' KeyValuePair whose Value is Nothing, so "sip:a@x" will not match a key "SIP:a@x".
    ''' </summary>
    Private Function GetCallColors(colordict As Dictionary(Of String, String), CallerUri As String) As String
        If String.IsNullOrEmpty(CallerUri) OrElse If(colordict?.Count, 0) = 0 Then
            Return Nothing
        End If
        Return colordict.FirstOrDefault(Function(d) d.Key = CallerUri).Value
    End Function

    Friend ReadOnly Property OtherPartyPhoneNumber As String
        Get
            Return GetOtherPartyPhoneNumber(MainParticipantEndpoint)
        End Get
    End Property

#End Region


#Region "RGS"

    Public Property RGSisConnecting As Boolean
        Get
            Return _rgsIsConnecting
        End Get
        Private Set(value As Boolean)
            _rgsIsConnecting = value
            RaisePropertyChanged(NameOf(RGSisConnecting))
        End Set
    End Property

    Public Property ShouldStartRecordingAgain As Boolean
        Get
            Return _ShouldStartRecordingAgain
        End Get
        Private Set(value As Boolean)
            _ShouldStartRecordingAgain = value
            RaisePropertyChanged(NameOf(ShouldStartRecordingAgain))
        End Set
    End Property

    ''' <summary>
    ''' Unlike the properties above, the setters from here to KeepOpenTillConvEnds only store the
    ''' value and raise no PropertyChanged, so bindings to them are not refreshed by a change.
    ''' </summary>
    Public Property ActivelyRecordingCall As Boolean
        Get
            Return _ActivelyRecordingCall
        End Get
        Set(value As Boolean)
            _ActivelyRecordingCall = value
        End Set
    End Property

    Public Property MarkedForRemoval As Boolean
        Get
            Return _MarkedForRemoval
        End Get
        Set(value As Boolean)
            _MarkedForRemoval = value
        End Set
    End Property
    Public Property AllowedToBeRemoved As Boolean
        Get
            Return _AllowedToBeRemoved
        End Get
        Set(value As Boolean)
            _AllowedToBeRemoved = value
        End Set
    End Property
    Public Property RecordingFileName As String
        Get
            Return _RecordingFileName
        End Get
        Set(value As String)
            _RecordingFileName = value
        End Set
    End Property

    ''' <summary>
    ''' ParkedCallRetrievedByAnotherUser and IMConsultRetrieve set Holding;
    ''' ForkedCallAnsweredbyAnotherUser and CallerEndedCall set Incoming.
    ''' </summary>
    Public Property KeepOpenCallState As CallState
        Get
            Return _KeepOpenCallState
        End Get
        Set(value As CallState)
            _KeepOpenCallState = value
        End Set
    End Property

    ''' <summary>
    ''' Only the ForkedCallAnsweredbyAnotherUser case sets this to True in this code; the other
    ''' banner cases use a timed KeepCallVisibleToShowBanner instead.
    ''' </summary>
    Public Property KeepOpenTillConvEnds As Boolean
        Get
            Return _KeepOpenTillConvEnds
        End Get
        Set(value As Boolean)
            _KeepOpenTillConvEnds = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' LocalLyncConversationState is updated before the branches, so the ParkedCallOrbit check in
    ''' Conversation_PropertyChanged sees the newest state. After either branch, or neither, State
    ''' is re-raised and SetConversationState recomputes the derived state.
    ''' </summary>
    Private Sub Conversation_StateChanged(sender As Object, e As ConversationStateChangedEventArgs)
        LogEvent(System.Reflection.MethodInfo.GetCurrentMethod().Name, $"OldState: {e.OldState.ToString.PadRight(20)} NewState: {e.NewState.ToString.PadRight(20)} Reason: {e.Properties(ConversationStateChangeProperty.StateChangeReason)} Target: {e.Properties(ConversationStateChangeProperty.TransferTargetUri)} StatusCode: {e.StatusCode}")
        LocalLyncConversationState = e.NewState
        ' Parked to Active means someone else unparked the call. TransferTargetUri carries the URI
        ' of that user, which becomes the banner subject.
        If e.OldState = Microsoft.Lync.Model.Conversation.ConversationState.Parked AndAlso e.NewState = Microsoft.Lync.Model.Conversation.ConversationState.Active Then
            Dim retriever As String = e?.Properties?(ConversationStateChangeProperty.TransferTargetUri)
            SetCallRetrievedBy(CallRetrieveTypeEnum.ParkedCallRetrievedByAnotherUser, retriever)
            StartInactiveWindowClosingCountdown()
        ElseIf e.OldState = Microsoft.Lync.Model.Conversation.ConversationState.Inactive AndAlso e.NewState = Microsoft.Lync.Model.Conversation.ConversationState.Terminated Then
            DisconnectCall()
        End If
        RaisePropertyChanged(NameOf(State))
        SetConversationState()
    End Sub

    ''' <summary>
    ''' Lower-cases the URI so it compares with the lower-cased self URI in the other overload, then
    ''' wraps it in a ContactViewModel. A null or empty URI changes nothing, and any exception
    ''' raised here is caught and ignored.
    ''' </summary>
    Private Sub SetCallRetrievedBy(retrievetype As CallRetrieveTypeEnum, retriever As String)
        Try
            Dim retrieverUri As String = retriever?.ToLower
            If Not String.IsNullOrEmpty(retrieverUri) Then
                SetCallRetrievedBy(retrievetype, New ContactViewModel(retrieverUri, _mvm))
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Skips the case where the retriever is the local user, so picking up one's own call shows no
    ''' banner. For another user, it stores the type and contact and then chooses how long the
    ''' window stays visible. Parked retrieval and IM consult get a banner for
    ''' DefaultBannerVisibleTime. A forked call answered elsewhere stays open until the conversation
    ''' ends.
    ''' </summary>
    Private Sub SetCallRetrievedBy(retrievetype As CallRetrieveTypeEnum, retriever As ContactViewModel)
        Try
            If retriever?.Uri <> LyncConversation.SelfParticipant.Contact.Uri.ToLower Then
                CallRetrieveType = retrievetype
                CallRetrievedByContact = retriever
                Select Case CallRetrieveType
                    Case CallRetrieveTypeEnum.ParkedCallRetrievedByAnotherUser
                        KeepOpenCallState = CallState.Holding
                        KeepCallVisibleToShowBanner(DefaultBannerVisibleTime)
                    Case CallRetrieveTypeEnum.ForkedCallAnsweredbyAnotherUser
                        KeepOpenCallState = CallState.Incoming
                        KeepOpenTillConvEnds = True
                    Case CallRetrieveTypeEnum.IMConsultRetrieve
                        KeepOpenCallState = CallState.Holding
                        KeepCallVisibleToShowBanner(DefaultBannerVisibleTime)
                End Select
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Acts only when SuppressInactiveCallWindows is on. Any pending timer is disposed first, so at
    ''' most one countdown is armed at a time. A period of -1 ms makes the timer one-shot, so with
    ''' InactiveWindowCloseSeconds = 30 the callback fires once, 30 seconds later.
    ''' </summary>
    Private Sub StartInactiveWindowClosingCountdown()
        If My.Settings.SuppressInactiveCallWindows Then
            LogEvent(System.Reflection.MethodInfo.GetCurrentMethod().Name, $"This call was retrieved or answered by somebody else. If inactive, this conversation will be terminated in {My.Settings.InactiveWindowCloseSeconds} seconds.")
            CountDownToClose = True
            convclosetimer?.Dispose()
            convclosetimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ConvCloseTimer_Callback), Nothing, TimeSpan.FromSeconds(My.Settings.InactiveWindowCloseSeconds), TimeSpan.FromMilliseconds(-1))
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so UI work goes through Application.Current.Dispatcher. That
    ''' work runs only if the setting is still on, the conversation is still Active and
    ''' CountDownToClose was not cleared meanwhile. The timer is disposed and cleared afterwards in
    ''' every case, so the next countdown starts fresh.
    ''' </summary>
    Private Sub ConvCloseTimer_Callback(ByVal state As Object)
        If My.Settings.SuppressInactiveCallWindows AndAlso LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Active AndAlso CountDownToClose Then
            Application.Current.Dispatcher.Invoke(Sub()

                                                  End Sub)

        End If
        convclosetimer?.Dispose()
        convclosetimer = Nothing
    End Sub

    ''' <summary>
    ''' Only logs, and builds the message only when Trace is enabled, to avoid formatting costs
    ''' otherwise. For the Modality property the value is a RepresentationInfo and is logged as its
    ''' type and URI. Other values are converted to a string.
    ''' </summary>
    Private Sub Participant_PropertyChanged(sender As Object, e As ParticipantPropertyChangedEventArgs)
        Dim thiscalllevel = LogLevel.Trace
        If logger.IsEnabled(thiscalllevel) Then
            Dim part As Participant = CType(sender, Participant)
            Dim value As String = String.Empty
            If e.Property = ParticipantProperty.Modality Then
                Dim RepInfo As RepresentationInfo = e.Value
                value = $" Type: {RepInfo?.Type}  Uri: {RepInfo?.Uri}"
            Else
                value = e.Value
            End If
            LogConversationToNLog(
                $"{System.Reflection.MethodInfo.GetCurrentMethod().Name.PadRight(50)} { $" {part.Contact.Uri};  prop: {e.Property}; Value:" } {value}", thiscalllevel, LoggingHelper.LogSource.Event)
        End If
    End Sub

    ''' <summary>
    ''' The AV modality state handler is attached only for a remote participant whose IsUsingVM
    ''' property is False and who has an AudioVideo modality. Every added participant then gets its
    ''' general and self-mute handlers, and the main participant is recalculated.
    ''' </summary>
    Private Sub Conversation_ParticipantAdded(sender As Object, e As ParticipantCollectionChangedEventArgs)
        LogEvent(
            System.Reflection.MethodInfo.GetCurrentMethod().Name, $"Participant: {e.Participant?.Properties?(ParticipantProperty.Uri)} StatusCode: {e.StatusCode}")
        If Not e.Participant?.IsSelf Then
            If e.Participant?.Properties?(ParticipantProperty.IsUsingVM) = False Then
                If (e.Participant?.Modalities?(ModalityTypes.AudioVideo) IsNot Nothing) Then
                    AddHandler e.Participant.Modalities(ModalityTypes.AudioVideo).ModalityStateChanged, AddressOf ParticipantModality_ModalityStateChanged
                End If
            End If
        End If
        RegisterParticipantEvents(e.Participant)
        RegisterSelfMuteChangeEvent(e.Participant)
        UpdateMainParticipant()
    End Sub

    ''' <summary>
    ''' Mirrors the add handler: it detaches the general and self-mute handlers and recalculates the
    ''' main participant, which may now be someone else.
    ''' </summary>
    Private Sub Conversation_ParticipantRemoved(sender As Object, e As ParticipantCollectionChangedEventArgs)
        LogEvent(
            System.Reflection.MethodInfo.GetCurrentMethod().Name, $"Participant: {e.Participant?.Properties?(ParticipantProperty.Uri)} StatusCode: {e.StatusCode}")
        UnregisterParticipantEvents(e.Participant)
        UnRegisterSelfMuteChangeEvent(e.Participant)
        UpdateMainParticipant()
    End Sub
    ''' <summary>
    ''' _participantList is immutable, so Add returns a new list that must be assigned back. The
    ''' Contains guard keeps a repeated call for the same participant from subscribing its handlers
    ''' twice. IM handlers are attached only when the participant has an InstantMessage modality.
    ''' </summary>
    Public Sub RegisterParticipantEvents(part As Participant)
        If Not _participantList.Contains(part) Then
            AddHandler part.PropertyChanged, AddressOf Participant_PropertyChanged
            _participantList = _participantList.Add(part)
            Dim imMod As InstantMessageModality = part.Modalities?(ModalityTypes.InstantMessage)
            If imMod IsNot Nothing Then
                AddHandler imMod.InstantMessageReceived, AddressOf IMModality_InstantMessageReceived
                AddHandler imMod.IsTypingChanged, AddressOf IMModality_IsTypingChanged
                AddHandler imMod.ActionAvailabilityChanged, AddressOf IMModality_ActionAvailabilityChanged
                AddHandler imMod.InstantMessagePropertyChanged, AddressOf IMModality_InstantMessagePropertyChanged
                AddHandler imMod.ModalityStateChanged, AddressOf IMModality_ModalityStateChanged
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handlers are removed whether or not the participant is in the list; removing a delegate that
    ''' was never attached does nothing in .NET.
    ''' </summary>
    Public Sub UnregisterParticipantEvents(part As Participant)
        RemoveHandler part.PropertyChanged, AddressOf Participant_PropertyChanged
        If _participantList.Contains(part) Then
            _participantList = _participantList.Remove(part)
        End If

        Dim imMod As InstantMessageModality = part.Modalities?(ModalityTypes.InstantMessage)
        If imMod IsNot Nothing Then
            RemoveHandler imMod.InstantMessageReceived, AddressOf IMModality_InstantMessageReceived
            RemoveHandler imMod.IsTypingChanged, AddressOf IMModality_IsTypingChanged
            RemoveHandler imMod.ActionAvailabilityChanged, AddressOf IMModality_ActionAvailabilityChanged
            RemoveHandler imMod.InstantMessagePropertyChanged, AddressOf IMModality_InstantMessagePropertyChanged
            RemoveHandler imMod.ModalityStateChanged, AddressOf IMModality_ModalityStateChanged
        End If
    End Sub

    ''' <summary>
    ''' Both loops iterate a ToList snapshot because removing items from a collection while
    ''' enumerating it would throw. Each CRM entity is disposed before it is removed, and the main
    ''' participant's contact view model drops its event handlers.
    ''' </summary>
    Public Sub DisposeTimers()
        trd_timer?.Dispose()
        trd_timer = Nothing

        Dim contlist = _transferAdviserContacts?.ToList
        If contlist IsNot Nothing Then
            For Each cont As ContactViewModel In contlist
                _transferAdviserContacts.Remove(cont)
            Next
        End If

        MainParticipant?.CVM?.RemoveEventHandlers()

        Dim crmlist = _crmContacts?.ToList
        If _crmContacts IsNot Nothing Then
            For Each crm As CRMEntityViewModel In crmlist
                crm.Dispose()
                _crmContacts.Remove(crm)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Maps each conversation action whose availability changed to the property that bound controls
    ''' read, so those controls re-query it. Other actions are only logged.
    ''' </summary>
    Private Sub Conversation_ActionAvailabilityChanged(sender As Object, e As ConversationActionAvailabilityEventArgs)
        LogConversationToNLog(
            $"{System.Reflection.MethodInfo.GetCurrentMethod().Name.PadRight(50)} {String.Format("Action: {0}  Available: {1}", e.Action.ToString, e.IsAvailable.ToString)}", LogLevel.Trace, LogSource.Event)
        Select Case e.Action
            Case ConversationAction.ParkCall
                RaisePropertyChanged(NameOf(IsParkAvailable))
            Case ConversationAction.MergeToAnotherConversation
                RaisePropertyChanged(NameOf(MergeToCurrent))
            Case ConversationAction.AddParticipant
                RaisePropertyChanged(NameOf(IsAddParticipantAvailable))
        End Select
    End Sub

    ''' <summary>
    ''' RecordingConversationID takes every Id value, even a blank one, but ConversationID_Persisted
    ''' keeps only non-blank values, so it retains the last real id after the conversation clears
    ''' its own.
    ''' </summary>
    Private Sub Conversation_PropertyChanged(sender As Object, e As ConversationPropertyChangedEventArgs)
        LogConversationToNLog(
            $"{System.Reflection.MethodInfo.GetCurrentMethod().Name.PadRight(50)} {$"Property - {e.Property}; Value - {e.Value}"}", LogLevel.Trace, LogSource.Event)
        Select Case e.Property
            Case ConversationProperty.Id
                RecordingConversationID = e.Value
                If Not String.IsNullOrWhiteSpace(e.Value) Then
                    ConversationID_Persisted = e.Value
                End If
                RaisePropertyChanged(NameOf(ConversationID))
            Case ConversationProperty.ReplacesConversation
                RaisePropertyChanged(NameOf(ConversationReplacedID))
            Case ConversationProperty.Inviter
                RaisePropertyChanged(NameOf(Inviter))
            Case ConversationProperty.SelfRepresentedBy
                UpdateRepresentationInfo()
            ' A null orbit while the conversation is Active means the call was taken out of park,
            ' so the same close countdown as the Parked-to-Active transition starts. The orbit
            ' display and view status are refreshed in both cases.
            Case ConversationProperty.ParkedCallOrbit
                If LocalLyncConversationState = Microsoft.Lync.Model.Conversation.ConversationState.Active AndAlso e.Value Is Nothing Then
                    StartInactiveWindowClosingCountdown()
                End If
                RaisePropertyChanged(NameOf(CallParkOrbit))
                RaiseEvent ViewStatusChanged(Me, New ConversationViewStatusChangedEventArgs)
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' AVTransfer and AVStartForwardCall both feed IsTransferAvailable, because either one makes a
    ''' blind transfer possible.
    ''' </summary>
    Private Sub AVModality_ActionAvailabilityChanged(sender As Object, e As ModalityActionAvailabilityChangedEventArgs)
        LogConversationToNLog(
            $"{System.Reflection.MethodInfo.GetCurrentMethod().Name.PadRight(50)} {String.Format("Action: {0}  Available: {1}", e.Action.ToString, e.IsAvailable.ToString)}", LogLevel.Trace, LogSource.Event)
        Select Case e.Action
            Case ModalityAction.AVTransferToUser
                RaisePropertyChanged(NameOf(IsConsultTransferAvailable))
            Case ModalityAction.HoldCurrentModality
                RaisePropertyChanged(NameOf(Hold))
            Case ModalityAction.AVTransfer, ModalityAction.AVStartForwardCall
                RaisePropertyChanged(NameOf(IsTransferAvailable))
            Case Else
        End Select
    End Sub


    ''' <summary>
    ''' True only when IM, application sharing and content sharing are each absent or Disconnected,
    ''' video is absent or None, and no conference escalation is in progress. For example, a
    ''' connected IM modality alongside audio makes it False.
    ''' </summary>
    Private Function IsItOnlyAudioCall(lyncConverstaion As Conversation) As Boolean
        Dim OnlyAudioCall As Boolean = (EqualsNothingOrValue(lyncConverstaion.Modalities(ModalityTypes.InstantMessage)?.State, ModalityState.Disconnected) AndAlso EqualsNothingOrValue(lyncConverstaion.Modalities(ModalityTypes.ApplicationSharing)?.State, ModalityState.Disconnected) AndAlso EqualsNothingOrValue(lyncConverstaion.Modalities(ModalityTypes.ContentSharing)?.State, ModalityState.Disconnected) AndAlso EqualsNothingOrValue(VideoChannel?.State, Microsoft.Lync.Model.Conversation.AudioVideo.ChannelState.None) AndAlso EqualsNothingOrValue(lyncConverstaion.Properties(ConversationProperty.ConferenceEscalationProgress), ConferenceEscalationProgress.None))
        logger.Trace($"{ NameOf(IsItOnlyAudioCall)}: {OnlyAudioCall}")
        Return OnlyAudioCall
    End Function

    ''' <summary>
    ''' A missing value counts as a match. Otherwise the two Objects are compared with late-bound
    ''' equality, so enum values of the same type compare by value.
    ''' </summary>
    Private Function EqualsNothingOrValue(objToCheck As Object, val As Object) As Boolean
        Return objToCheck Is Nothing OrElse objToCheck = val
    End Function

    ''' <summary>
    ''' The CallerEndedCall_Result guard makes the banner show once per call. That flag is set only
    ''' when the animation setting is on, so with it off the transferor reset and the log entry run
    ''' on every call to this method.
    ''' </summary>
    Private Sub CallerEndedCall(statusCode As String)
        If CallerEndedCall_Result = False Then
            If My.Settings.EnableCallerEndedCallAnimation Then
                CallerEndedCall_Result = True
                KeepOpenCallState = CallState.Incoming
                KeepCallVisibleToShowBanner(DefaultBannerVisibleTime)
            End If
            SetTransferor(Nothing, TransferFailedType.None)
            LogEvent(
                "Caller hung up", $"Status Code: {statusCode}")
        End If
    End Sub

    ''' <summary>
    ''' Resets the retrieve toggle and the elapsed counter, then stamps the end time. CallLength is
    ''' the difference from StartDateTime; a start at 10:00:00 and an end at 10:02:30 give 00:02:30.
    ''' </summary>
    Private Sub DisconnectCall()
        Me.RetrieveIsChecked = False
        TotalCallSecondsElapsed = 0

        Me.cdr.EndDateTime = Now
        Me.cdr.CallLength = Me.cdr.EndDateTime - Me.cdr.StartDateTime

        ' A recording of this call ends with it.
        StopRecordingThisCall(False, True, cdr.CallDetailRecordId)
        ' The recording is stopped first, so the file name copied here is the final one for this
        ' call.
        Me.cdr.RecordingFileName = Me.RecordingFileName
        ' A separate record is built so that what is handed to CallReportingManager no longer
        ' shares this view model's cdr object.
        Dim cdr_copy As New CallDetailRecord With {
                .ActionTaken = cdr.ActionTaken,
                .ActionTargetUri = cdr.ActionTargetUri,
                .AttendantUser = cdr.AttendantUser,
                .CallDirection = cdr.CallDirection,
                .CalleeName = cdr.CalleeName,
                .CalleeUri = cdr.CalleeUri,
                .CallerName = cdr.CallerName,
                .CallerUri = cdr.CallerUri,
                .CallIdentification = cdr.CallIdentification,
                .CallLength = cdr.CallLength,
                .Connected = cdr.Connected,
                .EndDateTime = cdr.EndDateTime,
                .HoldTime = cdr.HoldTime,
                .RecordingFileName = cdr.RecordingFileName,
                .RingTime = cdr.RingTime,
                .StartDateTime = cdr.StartDateTime,
                .TenantDomain = cdr.TenantDomain,
                .TransferredBy = cdr.TransferredBy,
                .TransferredByType = cdr.TransferredByType,
                .WrittenToDatabase = cdr.WrittenToDatabase,
                .WrittenToLocalCsv = cdr.WrittenToLocalCsv,
                .WrittenToNetworkCsv = cdr.WrittenToNetworkCsv
                }
        ' Handed on once, by whichever of the audio's disconnect and the conversation's end comes first.
        If System.Threading.Interlocked.Exchange(cdrLogged, 1) = 0 Then CallReportingManager.LogCall(cdr_copy)
        Application.Current.Dispatcher.Invoke(Sub()
                                              End Sub)
    End Sub


    ''' <summary>
    ''' Activation alone does not restore a minimized window, so the state is set to Normal before
    ''' SetMeAsForeground brings the window forward.
    ''' </summary>
    Private Sub BringMainWindowToFrontAlways()
        Application.Current.MainWindow.Activate()
        If Application.Current.MainWindow.WindowState = WindowState.Minimized Then
            Application.Current.MainWindow.WindowState = WindowState.Normal
        End If
        SetMeAsForeground()
    End Sub

    ''' <summary>
    ''' The three encryption properties all feed the single ConversationAudioQuality value, so a
    ''' change to any of them refreshes it.
    ''' </summary>
    Private Sub AVModality_AVModalityPropertyChanged(sender As Object, e As ModalityPropertyChangedEventArgs)
        LogConversationToNLog(
            $"{System.Reflection.MethodInfo.GetCurrentMethod().Name.PadRight(50)} {$"Property - {e.Property}; Value - {e.Value}"}", LogLevel.Trace, LogSource.Event)
        Select Case e.Property
            Case ModalityProperty.IsPrivateCall
                RaisePropertyChanged(NameOf(IsPrivateCall))
            Case ModalityProperty.AudioEncryptionAlgorithm,
                ModalityProperty.AudioEncryption,
                ModalityProperty.AudioEncryptionKeyLength
                RaisePropertyChanged(NameOf(ConversationAudioQuality))
        End Select
    End Sub


End Class
