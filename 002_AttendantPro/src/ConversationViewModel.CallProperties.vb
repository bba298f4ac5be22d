' Handles the instant-message events of a conversation and exposes the per-call properties that
' the call views bind to. A received IM is offered in turn to the remote command manager, the main
' view model's IM consult transfer handler, and the private consult list, and reaches IMMessages
' only if none of them consumes it. All transfer and park checkboxes read and write one stored
' mode, _convTransferState. The ConversationTransferState getter masks that mode with what Lync
' currently allows, and its setter re-raises change notifications for every dependent property.
' ConversationState is a cached value that changes only when SetConversationState is called.
Imports System.ComponentModel
Imports System.Collections.Immutable
Imports System.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports System.Text.RegularExpressions
Imports NLog
Imports Humanizer
Imports Infralution.Localization.Wpf


Partial Public Class ConversationViewModel
    Inherits MicroMvvm.ObservableObject

#Region "METHODS"

    ' Handles IM modality state changes
    Private Sub IMModality_ModalityStateChanged(sender As Object, e As ModalityStateChangedEventArgs)
        ' Each state-change handler here only writes a Trace entry. The event name is padded to 50
        ' characters so the details line up in the log.
        LogConversationToNLog("IMModality_ModalityStateChanged".PadRight(50) & " " & $"IsSelf: {sender?.Participant?.IsSelf} NewState: {e?.NewState}  OldState: {e?.OldState}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    ' Handles IM modality typing events
    Private Sub IMModality_IsTypingChanged(sender As Object, e As IsTypingChangedEventArgs)
        LogConversationToNLog("IMModality_IsTypingChanged".PadRight(50) & " " & $"IsSelf: {sender?.Participant?.IsSelf} IsTyping: {e?.IsTyping}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    ''' <summary>
    ''' A message from the other side is first offered as a remote command. If that does not consume
    ''' it, it goes to the consult transfer handler, which decides whether to show it and what text
    ''' to show. A message from self is hidden when it matches a pending private consult text. That
    ''' entry is then removed, so only the first matching echo is hidden.
    ''' </summary>
    Private Sub IMModality_InstantMessageReceived(sender As Object, e As MessageSentEventArgs)
        LogConversationToNLog("IMModality_InstantMessageReceived".PadRight(50) & " " & $"IsSelf: {sender?.Participant?.IsSelf} Message: {e?.Text}", LogLevel.Trace, LoggingHelper.LogSource.Event)

        Dim processedRC = False
        ' If Participant cannot be resolved, the nullable comparison is Nothing, which If treats
        ' as false. Such a message then falls through to the self branch at the Else below.
        If sender?.Participant?.IsSelf = False Then
            processedRC = RemoteCommandManager.Current.ProcessRemoteCommand(e.Text, sender?.Participant?.Contact?.Uri)
        End If
        If processedRC = False Then
            If sender?.Participant?.IsSelf = False Then
                ' Item1 says whether the message should appear in the conversation, and Item2 is
                ' the text to display. That text can differ from the raw text that was received.
                Dim HandleTransferTuple As Tuple(Of Boolean, String) = MainViewModel.Current.HandleIMConsultTransferResponse(CType(sender, InstantMessageModality), e.Text)
                If HandleTransferTuple.Item1 = True Then
                    Me.IMMessages.Add(New InstantMessage(HandleTransferTuple.Item2, sender?.Participant))
                End If
            Else
                ' Entries are matched against the dehumanized text, which Humanizer turns into
                ' Pascal case, for example "hello world" becomes "HelloWorld". Remove returns the
                ' updated collection, which is assigned back to the property.
                If Me.IMConsultPrivateIM.Any(
                    Function(str2)
                        ' The comparison uses invariant culture on an English OS and the current
                        ' culture otherwise. In both cases it is case-sensitive.
                        Dim stringComp = If(L10N.IsEnglishOS, StringComparison.InvariantCulture, StringComparison.CurrentCulture)
                        Return String.Compare(str2, e.Text.Dehumanize, stringComp) = 0
                    End Function) Then
                    Me.IMConsultPrivateIM = Me.IMConsultPrivateIM.Remove(e.Text.Dehumanize)
                Else
                    Me.IMMessages.Add(New InstantMessage(e.Text, sender?.Participant))
                End If
            End If
        End If

    End Sub

    Private Sub IMModality_InstantMessagePropertyChanged(sender As Object, e As ModalityPropertyChangedEventArgs)
        LogConversationToNLog("IMModality_InstantMessagePropertyChanged".PadRight(50) & " " & $"IsSelf: {sender?.Participant?.IsSelf} Property - {e?.Property}; Value - {e?.Value}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    Private Sub IMModality_ActionAvailabilityChanged(sender As Object, e As ModalityActionAvailabilityChangedEventArgs)
        LogConversationToNLog("IMModality_ActionAvailabilityChanged".PadRight(50) & " " & $"IsSelf: {sender?.Participant?.IsSelf} Action: {e?.Action.ToString()}  Available: {e?.IsAvailable.ToString()}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    ''' <summary>
    ''' Derives the call state from the AV modality, the Lync conversation and the retrieve flag,
    ''' and the first matching branch wins. For example, Connected gives Current even while a
    ''' retrieve is checked, and Connecting with a retrieve checked gives Holding. Notified gives
    ''' Incoming only when no routing rule is attached. Any other case stays Invalid.
    ''' PropertyChanged is raised even when the value is unchanged, and only for ConversationState.
    ''' </summary>
    Friend Sub SetConversationState()
        Dim newState As CallState = CallState.Invalid
        ' A disconnected AV modality still counts when the conversation is parked. A parked call
        ' then reaches the Holding branch below.
        If AVModality.State <> ModalityState.Disconnected OrElse LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Parked Then
            If AVModality.State = ModalityState.Connected Then
                newState = CallState.Current
            ElseIf AVModality.State = ModalityState.OnHold OrElse LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Parked Then
                newState = CallState.Holding
            ElseIf Me.RetrieveIsChecked = True Then
                newState = CallState.Holding
            ElseIf AVModality.State = ModalityState.Connecting Then
                newState = CallState.Current
            ElseIf AVModality.State = ModalityState.Notified AndAlso
                Me.MyCallRoutingRule Is Nothing Then
                newState = CallState.Incoming
            End If
        End If
        ' The field is written directly because ConversationState has no setter.
        _convState = newState
        Me.RaisePropertyChanged(NameOf(ConversationState))
    End Sub
#End Region

#Region "PROPERTIES"

    Public Property Direction As CallDirection
        Get
            Return Me._direction
        End Get
        Private Set(ByVal value As CallDirection)
            Me._direction = value
            Me.RaisePropertyChanged(NameOf(Direction))
        End Set
    End Property

    Private _ConversationID_Persisted As String
    Private Property ConversationID_Persisted As String
        Get
            Return _ConversationID_Persisted
        End Get
        Set(value As String)
            _ConversationID_Persisted = value
        End Set
    End Property

    ''' <summary>
    ''' Read live from the Lync conversation on every access. It is Nothing when no conversation is
    ''' attached.
    ''' </summary>
    Public ReadOnly Property ConversationID As String
        Get
            Return Me.LyncConversation?.Properties?(ConversationProperty.Id)
        End Get

    End Property

    ''' <summary>
    ''' Null or empty values are ignored without affecting the stored ID. PropertyChanged is still
    ''' raised on every set, even when the value was rejected.
    ''' </summary>
    Public Property RecordingConversationID As String
        Get
            Return Me._recordingConversationID
        End Get
        Private Set(ByVal value As String)
            ' Normally, you cannot modify the ConversationID of a Call, but older versions of unsanctioned recording returned the wrong
            ' ConversationID from the Recording App.  ONly the first value set will work.
            If Not String.IsNullOrEmpty(value) AndAlso String.IsNullOrEmpty(Me._recordingConversationID) Then
                Me._recordingConversationID = value
            End If
            Me.RaisePropertyChanged(NameOf(RecordingConversationID))
        End Set
    End Property

    ''' <summary>
    ''' Read live, like ConversationID, and Nothing when there is no conversation or the property is
    ''' absent.
    ''' </summary>
    Public ReadOnly Property ConversationReplacedID As String
        Get
            Return Me.LyncConversation?.Properties?(ConversationProperty.ReplacesConversationID)
        End Get

    End Property

    ''' <summary>
    ''' Stored only; setting it raises no change notification.
    ''' </summary>
    Friend Property DTMF_SendOnConnect As String
        Get
            Return _DTMF_SendOnConnect
        End Get
        Set(value As String)
            _DTMF_SendOnConnect = value
        End Set
    End Property

    Private _CurrentCallState As CallState
    ''' <summary>
    ''' Separate from ConversationState, which SetConversationState computes. This value is only
    ''' stored when assigned and raises no notification.
    ''' </summary>
    Public Property CurrentCallState As CallState
        Get
            Return _CurrentCallState
        End Get
        Set(value As CallState)
            _CurrentCallState = value
        End Set
    End Property

    ''' <summary>
    ''' An Inactive conversation whose Direction is anything other than Inbound is shown as
    ''' "Calling". Every other case shows the localized name of the Lync conversation state.
    ''' </summary>
    Public ReadOnly Property State As String
        Get
            Dim stateText = If((Direction <> CallDirection.Inbound AndAlso Me.LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Inactive), LocalizedResources.LocalizedStrings.ConversationState_Calling, ResourceEnumConverter.ConvertToString(Me.LyncConversation.State))
            Return stateText
        End Get
    End Property

    ''' <summary>
    ''' The setter is private and raises no notification.
    ''' </summary>
    Public Property LocalLyncConversationState As Microsoft.Lync.Model.Conversation.ConversationState
        Get
            Return _localLyncConversationState
        End Get
        Private Set(ByVal value As Microsoft.Lync.Model.Conversation.ConversationState)
            _localLyncConversationState = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the first participant that is not self down to its audio/video endpoint URI. It
    ''' returns Nothing at the first missing link in that chain. MainParticipantEndpoint below is a
    ''' stored value and is not kept in step with this live one.
    ''' </summary>
    Public ReadOnly Property MainParticipantEndpointLive As String
        Get
            Return Me.LyncConversation?.Participants?.Where(Function(x)
                                                                Return Not x.IsSelf
                                                            End Function)?.FirstOrDefault?.Modalities?(ModalityTypes.AudioVideo)?.Endpoint?.Uri ' This one is for getting the Endpoint from an Audio/Video modality
        End Get
    End Property

    Private _MainParticipantEndpoint As String
    Public Property MainParticipantEndpoint As String
        Get
            Return Me._MainParticipantEndpoint
        End Get
        Set(ByVal value As String)
            ' VB string equality treats Nothing and "" as equal, so changing between them raises
            ' nothing. Setting this never notifies the _Cleaned or _Display properties.
            If Me._MainParticipantEndpoint = value Then Return
            Me._MainParticipantEndpoint = value
            Me.RaisePropertyChanged(NameOf(MainParticipantEndpoint))
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string unless the stored endpoint is a tel: URI. The result is lowercased
    ''' and every "tel:" is removed, but parameters are kept: "TEL:+1234;ext=5" gives "+1234;ext=5".
    ''' A sip: endpoint gives "".
    ''' </summary>
    Public ReadOnly Property MainParticipantEndpoint_Cleaned As String
        Get
            Dim phone = String.Empty
            If Not Me.MainParticipantEndpoint Is Nothing AndAlso Left(Me.MainParticipantEndpoint.ToLower, 4) = "tel:" Then
                phone = Replace(Me.MainParticipantEndpoint.ToLower, "tel:", String.Empty, , , CompareMethod.Text)
            End If
            Return phone
        End Get
    End Property

    Public ReadOnly Property MainParticipantEndpoint_Display As String
        Get
            Dim phone = String.Empty
            ' The number is shown only when the display name is not already numeric once non-word
            ' characters are stripped. For example, "+1 (234) 567" strips to "1234567", which is
            ' numeric, so the result is "". IsNumeric("") is False, so a name with only symbols
            ' still shows the number.
            If Not Me.MainParticipant Is Nothing AndAlso Not IsNumeric(Regex.Replace(Me.MainParticipant.DisplayName, "[^\w]", String.Empty)) AndAlso Not Me.MainParticipantEndpoint Is Nothing AndAlso Left(Me.MainParticipantEndpoint.ToLower, 4) = "tel:" Then
                ' After removing "tel:", everything from the first semicolon on is dropped. For
                ' example, "tel:+1234;phone-context=x" gives "+1234".
                phone = Regex.Replace(Replace(Me.MainParticipantEndpoint.ToLower, "tel:", String.Empty, , , CompareMethod.Text), ";[\S\s]*", String.Empty)
            End If
            Return phone
        End Get
    End Property

    Public Property MainParticipant As ConversationContact
        Get
            Return Me._MainParticipant
        End Get
        Private Set(ByVal value As ConversationContact)
            Me._MainParticipant = value
            Me.MainParticipantDisplayName = value.DisplayName
            Me.RaisePropertyChanged(NameOf(MainParticipant))
        End Set
    End Property

    Public Property MainParticipantDisplayName As String
        Get
            Return Me._MainParticipantDisplayName
        End Get
        Set(ByVal value As String)
            Me._MainParticipantDisplayName = value
            Me.RaisePropertyChanged(NameOf(MainParticipantDisplayName))
        End Set
    End Property

    Public ReadOnly Property Inviter As Contact
        Get
            Dim inviterContact As Contact = Nothing
            ' The raw property is cast to Contact only when present; otherwise the result is
            ' Nothing.
            If Me.LyncConversation?.Properties(ConversationProperty.Inviter) IsNot Nothing Then
                inviterContact = CType(Me.LyncConversation.Properties(ConversationProperty.Inviter), Contact)
            End If
            Return inviterContact
            ' Use this to determine if the call is an incoming ad-hoc multiparty call.  The inviter will be the inviter of the
            ' other party.  If the other party was on another call then the inviter will be an old call from the attendant
        End Get
    End Property

    ''' <summary>
    ''' The stored mode is masked with None while Lync cannot perform the matching action. Blind,
    ''' safe and IM consult transfers need Transfer, AddParticipant needs its action, consult
    ''' transfer needs ConsultativeTransfer, and the park modes need ParkOrbit. The stored field is
    ''' left untouched, so the mode shows again once the action returns. For example, a stored
    ''' SafeTransfer with Transfer unavailable reads as None, and every checkbox reads false.
    ''' </summary>
    Public Property ConversationTransferState As ConversationTransferStateEnum
        Get
            ' After pull states, check to make sure we have the modalities/actions from lync
            If (_convTransferState = ConversationTransferStateEnum.BlindTransfer) OrElse (_convTransferState = ConversationTransferStateEnum.SafeTransfer) OrElse (_convTransferState = ConversationTransferStateEnum.IMConsult) Then
                If IsTransferAvailable = False Then Return ConversationTransferStateEnum.None
            End If
            If (_convTransferState = ConversationTransferStateEnum.AddParticipant) AndAlso (IsAddParticipantAvailable = False) Then
                Return ConversationTransferStateEnum.None
            ElseIf (_convTransferState = ConversationTransferStateEnum.ConsultativeTransfer) AndAlso (IsConsultTransferAvailable = False) Then
                Return ConversationTransferStateEnum.None
            End If
            If (_convTransferState = ConversationTransferStateEnum.ParkFor) OrElse (_convTransferState = ConversationTransferStateEnum.ParkForGroup) OrElse (_convTransferState = ConversationTransferStateEnum.ParkForIndividual) Then
                If IsParkAvailable = False Then Return ConversationTransferStateEnum.None
            End If
            Return _convTransferState
        End Get
        Set(ByVal value As ConversationTransferStateEnum)
            ' Stored without any capability check. TransferModeChanged fires before the property
            ' notifications, and any mode other than None moves focus to the search box.
            _convTransferState = value
            RaiseEvent TransferModeChanged(Me, New TransferModeChangedEventArgs)
            RaiseConvTransStatesChanged()
            If value <> ConversationTransferStateEnum.None Then
                Me._mvm.SetFocusOnSearchBox()
            End If
        End Set
    End Property

    Public ReadOnly Property ConversationTransferState_Display As String
        Get
            ' Reads the masked getter, so a mode that Lync no longer allows is shown as Off.
            Select Case Me.ConversationTransferState
                Case ConversationTransferStateEnum.None
                    Return LocalizedResources.LocalizedStrings._Off
                Case ConversationTransferStateEnum.BlindTransfer
                    Return LocalizedResources.LocalizedStrings._BlindTransfer
                Case ConversationTransferStateEnum.SafeTransfer
                    Return LocalizedResources.LocalizedStrings._SafeTransfer
                Case ConversationTransferStateEnum.ConsultativeTransfer
                    Return LocalizedResources.LocalizedStrings._ConsultTransfer
                Case ConversationTransferStateEnum.IMConsult
                    Return LocalizedResources.LocalizedStrings._IMConsultTransfer
                Case ConversationTransferStateEnum.AddParticipant
                    Return LocalizedResources.LocalizedStrings._AddParticipant
                Case ConversationTransferStateEnum.ParkForIndividual
                    Return LocalizedResources.LocalizedStrings._ParkForIndividual
                Case ConversationTransferStateEnum.ParkForGroup
                    Return LocalizedResources.LocalizedStrings._ParkForGroup
                Case ConversationTransferStateEnum.ParkFor
                    Return LocalizedResources.LocalizedStrings._ParkFor
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Holds the call only when a mode is being switched on and the HoldOnBeginTransfer setting is
    ''' enabled. Switching a mode off does not resume the call.
    ''' </summary>
    Private Sub HoldOnTransfer(TransferIsSet As Boolean)


        If TransferIsSet = True AndAlso My.Settings.HoldOnBeginTransfer = True Then
            LogConversationToNLog($"Invoke Hold on Transfer", LogLevel.Info, LoggingHelper.LogSource.Sub)

            InvokeHold()
        End If

    End Sub

    ''' <summary>
    ''' Every checkbox writes the one shared mode, so checking one replaces whichever mode was
    ''' active. Unchecking any checkbox sets None whichever mode was active. For example, with
    ''' SafeTransfer active, setting this to False clears SafeTransfer.
    ''' </summary>
    Public Property TransferIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.BlindTransfer
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(TransferIsChecked)} : {value}")
            SetConversationTransferState(value, ConversationTransferStateEnum.BlindTransfer)
            HoldOnTransfer(value)
        End Set
    End Property

    Public Property ConsultTransferIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.ConsultativeTransfer
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(ConsultTransferIsChecked)}: {value}")
            ' Only perform the 2-step Consult Transfer when the Lync Conversation is not Nothing
            If value = True AndAlso Me.LyncConversation IsNot Nothing AndAlso _mvm.HandleConsultTransfer(Me) Then Exit Property
            SetConversationTransferState(value, ConversationTransferStateEnum.ConsultativeTransfer)
            HoldOnTransfer(value)
        End Set
    End Property

    Public Property IMConsultTransferIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.IMConsult
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(IMConsultTransferIsChecked)}: {value}")
            ' When unchecking and CompleteIMConsultTransfer(False) returns True, the mode is left
            ' as it was and no hold or notification follows.
            If value = False AndAlso Me.LyncConversation IsNot Nothing AndAlso CompleteIMConsultTransfer(False) Then Exit Property
            SetConversationTransferState(value, ConversationTransferStateEnum.IMConsult)
            HoldOnTransfer(value)
        End Set
    End Property

    Public Property SafeTransferIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.SafeTransfer
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(SafeTransferIsChecked)}: {value}")
            SetConversationTransferState(value, ConversationTransferStateEnum.SafeTransfer)
            HoldOnTransfer(value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other modes, this one never triggers HoldOnTransfer.
    ''' </summary>
    Public Property AddParticipantIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.AddParticipant
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(AddParticipantIsChecked)}: {value}")
            SetConversationTransferState(value, ConversationTransferStateEnum.AddParticipant)
        End Set
    End Property

    ''' <summary>
    ''' The three park modes differ only in the enum value. All of them are masked by
    ''' IsParkAvailable in the ConversationTransferState getter.
    ''' </summary>
    Public Property ParkForIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.ParkFor
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(ParkForIsChecked)}: {value}")
            SetConversationTransferState(value, ConversationTransferStateEnum.ParkFor)

            HoldOnTransfer(value)
        End Set
    End Property

    Public Property ParkForIndividualIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.ParkForIndividual
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(ParkForIndividualIsChecked)}: {value}")
            SetConversationTransferState(value, ConversationTransferStateEnum.ParkForIndividual)
            HoldOnTransfer(value)
        End Set
    End Property

    Public Property ParkForGroupIsChecked As Boolean
        Get
            Return Me.ConversationTransferState = ConversationTransferStateEnum.ParkForGroup
        End Get
        Set(ByVal value As Boolean)
            LogUserAction($"Set {NameOf(ParkForGroupIsChecked)}: {value}")
            SetConversationTransferState(value, ConversationTransferStateEnum.ParkForGroup)
            HoldOnTransfer(value)
        End Set
    End Property

    ''' <summary>
    ''' Raises all ten properties that derive from the single transfer mode field. Bindings re-read
    ''' the masked values only when these fire, so a property added for a new mode must also be
    ''' raised here.
    ''' </summary>
    Private Sub RaiseConvTransStatesChanged()
        Me.RaisePropertyChanged(NameOf(ConversationTransferState))
        Me.RaisePropertyChanged(NameOf(ConversationTransferState_Display))
        Me.RaisePropertyChanged(NameOf(TransferIsChecked))
        Me.RaisePropertyChanged(NameOf(SafeTransferIsChecked))
        Me.RaisePropertyChanged(NameOf(ConsultTransferIsChecked))
        Me.RaisePropertyChanged(NameOf(AddParticipantIsChecked))
        Me.RaisePropertyChanged(NameOf(ParkForIndividualIsChecked))
        Me.RaisePropertyChanged(NameOf(ParkForGroupIsChecked))
        Me.RaisePropertyChanged(NameOf(ParkForIsChecked))
        Me.RaisePropertyChanged(NameOf(IMConsultTransferIsChecked))
    End Sub

    ''' <summary>
    ''' A false value always gives None, whichever mode is passed in.
    ''' </summary>
    Private Sub SetConversationTransferState(value As Boolean, state As ConversationTransferStateEnum)
        Dim newTransMODE = ConversationTransferStateEnum.None
        If value Then newTransMODE = state
        Me.ConversationTransferState = newTransMODE
    End Sub

    ''' <summary>
    ''' Returns the value last cached by SetConversationState. It stays Invalid until that method
    ''' has been called.
    ''' </summary>
    Public ReadOnly Property ConversationState As CallState
        Get
            Return _convState
        End Get
    End Property

    ''' <summary>
    ''' SetConversationState notifies only ConversationState, not this property or
    ''' ConversationState_Holding.
    ''' </summary>
    Public ReadOnly Property ConversationState_Current As Boolean
        Get
            Return Me.ConversationState = CallState.Current
        End Get
    End Property

    Public ReadOnly Property ConversationState_Holding As Boolean
        Get
            Return Me.ConversationState = CallState.Holding
        End Get
    End Property
    Public Property IsRepresentedCall As Boolean
        Get
            Return Me._isRepresentedCall
        End Get
        Set(ByVal value As Boolean)
            Me._isRepresentedCall = value
            Me.RaisePropertyChanged(NameOf(IsRepresentedCall))
        End Set
    End Property

    ''' <summary>
    ''' None maps to Off and Transfer maps to "Transferred by". Every other value maps to "Call
    ''' for". The RepresentedByType setter does not raise a notification for this text.
    ''' </summary>
    Public ReadOnly Property RepresentedByTypeText As String
        Get
            Dim ret As String = String.Empty
            Select Case Me.RepresentedByType
                Case RepresentationEnum.None
                    ret = LocalizedResources.LocalizedStrings._Off
                Case RepresentationEnum.Transfer
                    ret = LocalizedResources.LocalizedStrings._TransferredBy
                Case Else
                    ret = LocalizedResources.LocalizedStrings._CallFor
            End Select
            Return ret
        End Get
    End Property
    Public Property RepresentedByType As RepresentationEnum
        Get
            Return _representedByType
        End Get
        Set(ByVal value As RepresentationEnum)
            Me._representedByType = value

            Me.RaisePropertyChanged(NameOf(RepresentedByType))
        End Set
    End Property

    Public Property RepresentedByURI As String
        Get
            Return Me._representedByURI
        End Get
        Set(ByVal value As String)
            ' The contact is looked up and wrapped before the URI notification is raised, so
            ' RepresentedByContact is notified first. An empty string is not Nothing, so it still
            ' goes to the lookup.
            Me._representedByURI = value
            If Not value Is Nothing Then
                Me.RepresentedByContact = New ConversationContact(Me.Client.ContactManager.GetContactByUri(value), Me._mvm)
            Else
                Me.RepresentedByContact = Nothing
            End If

            Me.RaisePropertyChanged(NameOf(RepresentedByURI))
        End Set
    End Property

    Public Property RepresentedByContact As ConversationContact
        Get
            Return Me._representedByContact
        End Get
        Set(ByVal value As ConversationContact)
            Me._representedByContact = value
            Me.RaisePropertyChanged(NameOf(RepresentedByContact))
        End Set
    End Property

    Public Property OnHold_MainParticipant As Boolean
        Get
            Return Me._onHold_mainparticipant
        End Get
        Set(ByVal value As Boolean)
            Me._onHold_mainparticipant = value
            Me.RaisePropertyChanged(NameOf(OnHold_MainParticipant))
        End Set
    End Property

    ''' <summary>
    ''' Stored only, with no change notification.
    ''' </summary>
    Public Property IsAnonymous As Boolean
        Get
            Return Me._isAnonymous
        End Get
        Set(ByVal value As Boolean)
            Me._isAnonymous = value
        End Set
    End Property

    Public Property RetrieveIsChecked As Boolean
        Get
            Return _RetrieveIsChecked
        End Get
        Set(ByVal value As Boolean)
            ' The notification is raised before RetrieveExecute runs. While this is true,
            ' SetConversationState reports Holding unless the call is already Connected or OnHold.
            ' Setting false only stores the value.
            _RetrieveIsChecked = value
            Me.RaisePropertyChanged(NameOf(RetrieveIsChecked))
            If value = True Then Me.RetrieveExecute()
        End Set
    End Property

    Public Property TransferFailedType As TransferFailedType
        Get
            Return Me._transferFailType
        End Get
        Set(ByVal value As TransferFailedType)
            Me._transferFailType = value
            Me.RaisePropertyChanged(NameOf(TransferFailedType))
        End Set
    End Property


    Public ReadOnly Property CallParkOrbit As CallParkOrbit
        Get
            ' TryCast gives Nothing when the property is absent or is not a CallParkOrbit. The two
            ' orbit properties below are then Nothing as well.
            Return TryCast(Me.LyncConversation?.Properties?(ConversationProperty.CallParkOrbit), CallParkOrbit)
        End Get
    End Property

    Public ReadOnly Property FriendlyOrbit As String
        Get
            Return Me.CallParkOrbit?.FriendlyOrbit
        End Get
    End Property


    Public ReadOnly Property SafeRetrieveOrbitUri As String
        Get
            Return Me.CallParkOrbit?.SafeRetrieveUri
        End Get
    End Property

    ''' <summary>
    ''' Setting it raises no PropertyChanged, unlike the caption properties below.
    ''' </summary>
    Public Property SecondsElapsed As Integer
        Get
            Return Me._HoldSecondsElapsed
        End Get
        Set(ByVal value As Integer)
            ' We want to use a single source of truth for this timer to avoid unpredictable behavior locally,
            ' and both My Calls & Active Calls can both change SecondsElapsed.
            _HoldSecondsElapsed = value
        End Set
    End Property


    Public Property CallTimeCaption As String
        Get
            Return _CallTimeCaption
        End Get
        Set(ByVal value As String)
            _CallTimeCaption = value
            Me.RaisePropertyChanged(NameOf(CallTimeCaption))
        End Set
    End Property

    Public Property HoldingCaption As String
        Get
            Return _HoldingCaption
        End Get
        Set(ByVal value As String)
            _HoldingCaption = value
            Me.RaisePropertyChanged(NameOf(HoldingCaption))
        End Set
    End Property

    Public Property HoldBrush As System.Windows.Media.Brush
        Get
            Return _holdBrush
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            _holdBrush = value
            Me.RaisePropertyChanged(NameOf(HoldBrush))
        End Set
    End Property


    ''' <summary>
    ''' Like SecondsElapsed, it is only stored and raises no notification.
    ''' </summary>
    Public Property TotalCallSecondsElapsed As Integer
        Get
            Return _TotalCallSecondsElapsed
        End Get
        Set(ByVal value As Integer)
            _TotalCallSecondsElapsed = value
        End Set
    End Property

    Public Property InCallTimeCaption As String
        Get
            Return _InCallTimeCaption
        End Get
        Set(ByVal value As String)
            ' With no conversation attached, the new caption is dropped and no notification is
            ' raised.
            If Me.LyncConversation Is Nothing Then Exit Property
            _InCallTimeCaption = value
            Me.RaisePropertyChanged(NameOf(InCallTimeCaption))
        End Set
    End Property

    ''' <summary>
    ''' False when there is no conversation or no self participant.
    ''' </summary>
    Public ReadOnly Property SelfMuted As Boolean
        Get
            Dim sm = False
            If Me.LyncConversation IsNot Nothing AndAlso Me.LyncConversation.SelfParticipant IsNot Nothing Then
                sm = Me.LyncConversation.SelfParticipant.IsMuted
            End If
            Return sm
        End Get
    End Property

    ''' <summary>
    ''' Recomputed from SelfMuted on every read. It raises no notification of its own.
    ''' </summary>
    Public ReadOnly Property SelfMutedImageUri As Uri
        Get
            Dim uri As Uri
            If Me.SelfMuted = True Then
                uri = New Uri("/images/muted.png", UriKind.RelativeOrAbsolute)
            Else
                uri = New Uri("/images/mute.png", UriKind.RelativeOrAbsolute)
            End If
            Return uri
        End Get
    End Property

    Public ReadOnly Property IsPrivateCall As Boolean
        Get
            ' The raw property may be Nothing, which gives False. Only a value equal to True gives
            ' True.
            Dim prvStatus = Me.AVModality.Properties(ModalityProperty.IsPrivateConversation)
            If prvStatus IsNot Nothing AndAlso prvStatus = True Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property ConversationAudioQuality As Integer
        Get
            Dim signalQuality As Integer = 0
            ' 0 when there is no AV modality; otherwise the raw signal quality value converted to
            ' Integer.
            If Me.AVModality IsNot Nothing Then signalQuality = CInt(Me.AVModality.Properties(ModalityProperty.SignalQuality))
            Return signalQuality
        End Get
    End Property

    Public ReadOnly Property IsTransferAvailable As Boolean
        Get
            ' The null-conditional call yields Nothing when there is no modality, and If turns
            ' that into False.
            Return If(Me.AVModality?.CanInvoke(ModalityAction.Transfer), False)
        End Get
    End Property

    Public ReadOnly Property IsConsultTransferAvailable As Boolean
        Get
            Return If(Me.AVModality?.CanInvoke(ModalityAction.ConsultativeTransfer), False)
        End Get
    End Property

    Public ReadOnly Property IsAddParticipantAvailable As Boolean
        Get
            ' Also false while the conversation has a friendly park orbit. This keeps
            ' AddParticipant masked in ConversationTransferState while a call is parked.
            Return If(Me.LyncConversation?.CanInvoke(ConversationAction.AddParticipant), False) AndAlso (String.IsNullOrEmpty(Me.FriendlyOrbit))
        End Get
    End Property

    Public ReadOnly Property IsParkAvailable As Boolean
        Get
            ' Any exception from the Lync call is logged and reported as unavailable. As a result,
            ' the ConversationTransferState getter, which reads this, does not throw.
            Try
                Return If(Me.LyncConversation?.CanInvoke(ConversationAction.ParkOrbit), False)
            Catch ex As Exception
                LoggingHelper.HandleConversationExceptions(ex, logger, NameOf(IsParkAvailable))
                Return False
            End Try
        End Get
    End Property

    Public Property ContactTransferringTo As ContactViewModel
        Get
            Return _contactTransferringTo
        End Get
        Private Set(ByVal value As ContactViewModel)
            _contactTransferringTo = value
            Me.RaisePropertyChanged(NameOf(ContactTransferringTo))
        End Set
    End Property

    Public ReadOnly Property ContactTransferringTo_DisplayName As String
        Get
            Return Me.ContactTransferringTo?.DisplayName
        End Get
    End Property

#End Region
End Class
