' Handles a call's transfer, park, merge and recording actions, plus window focus and logging
' helpers, for the conversation view model. Each Begin call (BeginPark, BeginTransfer,
' BeginConsultativeTransfer, BeginMerge) packs the objects its callback needs into an Object array
' passed as async state. The matching callback unpacks that array by position and calls the End
' method to finish the operation. Before starting, each action writes its name and target to cdr.
' Finished transfers and park-for requests call _mvm.TransferIsComplete, and
' KeepCallVisibleToShowBanner with AllowedToCloseCallback delays a conversation's removal so a
' banner can still show.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports MicroMvvm
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Lync.Controls
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports Microsoft.Lync.Model.Extensibility
Imports Nito.AsyncEx
Imports NLog
Imports Xceed.Wpf.Toolkit.Core.Converters


Partial Public Class ConversationViewModel
    Inherits ObservableObject

    ''' <summary>
    ''' True when the video channel can either start or receive video. With no VideoChannel both
    ''' null-conditional calls yield Nothing, which the If treats as False, so the property returns
    ''' False instead of throwing.
    ''' </summary>
    Public ReadOnly Property CanStartVideo() As Boolean
        Get
            Dim canexec As Boolean = False
            If VideoChannel?.CanInvoke(ChannelAction.Start) OrElse VideoChannel?.CanInvoke(ChannelAction_Extension.ReceiveVideo) Then
                canexec = True
            End If
            Return canexec
        End Get
    End Property

#Region "Start Stop Video"
    ''' <summary>
    ''' A new RelayCommand is built on every read, with CanStartStopVideoExecute as its guard. A
    ''' binding that reads the property once keeps that one instance.
    ''' </summary>
    Public ReadOnly Property StartStopVideo As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf StartStopVideoExecute, AddressOf CanStartStopVideoExecute)
        End Get
    End Property


#End Region

#Region "Callbacks"
    ''' <summary>
    ''' Completes whichever AVModality operation was started with this callback. The async state
    ''' must be a two-item array: the AVModality at index 0, and at index 1 a tag compared as a
    ''' string with the STR_ constants to pick the End call. A tag matching none of them leaves the
    ''' operation unended. Any exception, including one rethrown by an End call for a failed
    ''' operation, goes to LoggingHelper and is not propagated.
    ''' </summary>
    Private Sub ModalityCallback(ByVal ar As IAsyncResult)
        Try
            logger.Trace(String.Format("{0}: Enter", NameOf(ModalityCallback)))

            ' If a caller passed state that is not an Object array, this cast throws and the catch
            ' below logs it.
            Dim qobj = CType(ar.AsyncState, Object())

            If ar.IsCompleted Then
                If qobj(1).ToString = STR_RETRIEVE Then
                    logger.Trace("EndRetrieve")
                    CType(qobj(0), AVModality).EndRetrieve(ar)
                End If
                If qobj(1).ToString = STR_HOLD Then
                    CType(qobj(0), AVModality).EndHold(ar)
                End If
                If qobj(1).ToString = STR_CONNECT Then
                    CType(qobj(0), AVModality).EndConnect(ar)
                End If
                If qobj(1).ToString = STR_FORWARD Then
                    CType(qobj(0), AVModality).EndForward(ar)
                End If
                If qobj(1).ToString = STR_DISCONNECT Then
                    CType(qobj(0), AVModality).EndDisconnect(ar)
                End If
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(ModalityCallback))
        Finally
            logger.Trace(String.Format("{0}: Exit", NameOf(ModalityCallback)))
        End Try

    End Sub
    ''' <summary>
    ''' asynchronous callback for the merge operation
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub MergeCallCallback(ByVal ar As IAsyncResult)
        Try
            logger.Trace(String.Format("{0}: Enter", NameOf(MergeCallCallback)))
            ' State is the one-item array built in MergeCall, holding the conversation the merge
            ' was started on, so EndMerge runs on that same conversation.
            If ar.IsCompleted Then
                Dim qobj = CType(ar.AsyncState, Object())
                Dim conv = CType(qobj(0), Microsoft.Lync.Model.Conversation.Conversation)
                conv.EndMerge(ar)
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(MergeCallCallback))
        Finally
            logger.Trace(String.Format("{0}: Exit", NameOf(MergeCallCallback)))
        End Try
    End Sub

    ''' <summary>
    ''' asnychronous callback for all async transfer methods (e.g. blind transfer, consulting transfer, but not safe transfer)
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub TransferModalityCallback(ByVal ar As IAsyncResult)
        Try
            logger.Trace(String.Format("{0}: Enter", NameOf(TransferModalityCallback)))
            If ar.IsCompleted Then
                Dim qobj = CType(ar.AsyncState, Object())
                ' The array order {ModalityState, actions list, AVModality} must match the arrays
                ' built in TransferCall, SafeTransferCall and ConsultTransferCall. A reordered
                ' array makes these casts fail, and the failure ends in the catch.
                Dim newstate As ModalityState = CType(qobj(0), ModalityState)
                ' Cast to the concrete List(Of String) the callers create, then held as an IList
                ' for EndTransfer.
                Dim actions As IList(Of String) = CType(qobj(1), List(Of String))
                Dim xfermodality = CType(qobj(2), AVModality)
                xfermodality.EndTransfer(newstate, actions, ar)
                ' Reached only when EndTransfer did not throw, so a failed transfer never reports
                ' completion.
                _mvm.TransferIsComplete()
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(TransferModalityCallback))
        Finally
            logger.Trace(String.Format("{0}: Exit", NameOf(TransferModalityCallback)))
        End Try

    End Sub
#Region "Call Park"
    ''' <summary>
    ''' Finishes a park started by ParkCall. State is {conversation, list of park-for URIs or
    ''' Nothing}.
    ''' </summary>
    Private Sub CallParkCallback(ByVal ar As IAsyncResult)
        Try
            logger.Trace(String.Format("{0}: Enter", NameOf(CallParkCallback)))
            If ar.IsCompleted Then
                Dim qobj = CType(ar.AsyncState, Object())
                Dim conv = CType(qobj(0), Microsoft.Lync.Model.Conversation.Conversation)
                ' The orbit property is read before EndPark but stored in _callparkorbit only
                ' afterwards, so if EndPark throws, the field keeps its old value.
                Dim cpo = conv.Properties(ConversationProperty.CallParkOrbit)
                conv.EndPark(ar)
                _callparkorbit = CType(cpo, Microsoft.Lync.Model.Conversation.AudioVideo.CallParkOrbit)
                Dim parkfor As List(Of String) = CType(qobj(1), List(Of String))
                ' A Nothing list means a plain park, so nobody is notified. With a list, the
                ' transfer is reported complete, the targets are written to cdr comma-joined
                ' (targets X and Y give "X,Y"), and an IM is sent to them.
                If parkfor IsNot Nothing Then
                    _mvm.TransferIsComplete()
                    cdr.ActionTargetUri = String.Join(",", parkfor)
                    Call SendParkForMessage(parkfor)
                End If
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(CallParkCallback))
        Finally
            logger.Trace(String.Format("{0}: Exit", NameOf(CallParkCallback)))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the subject and body from the ParkFor templates in My.Settings, filled with this
    ''' conversation's caller details, and sends them as one HTML IM addressed to every park-for
    ''' URI. A Nothing list sends nothing.
    ''' </summary>
    Private Sub SendParkForMessage(ByVal ParkForUris As List(Of String))
        Try
            logger.Trace(String.Format("{0}: Enter", NameOf(SendParkForMessage)))
            If ParkForUris IsNot Nothing Then
                Dim msgsubject As String = HelperFunctions.GenerateCallerInfoMessage(HelperFunctions.CallerInfoMessageType.ParkFor, My.Settings.ParkForSubject, Me)
                Dim msgMessage As String = HelperFunctions.GenerateCallerInfoMessage(HelperFunctions.CallerInfoMessageType.ParkFor, My.Settings.ParkForMessage, Me)
                Call _mvm.StartHtmlIMAsync(ParkForUris, msgMessage, msgsubject, False, False)
            End If

        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(SendParkForMessage))
        Finally
            logger.Trace(String.Format("{0}: Exit", NameOf(SendParkForMessage)))
        End Try
    End Sub
#End Region '"Call Park"

#End Region '"Callbacks"

    ''' <summary>
    ''' Blocks this conversation's removal for the given time (2200 ms by default), after which
    ''' AllowedToCloseCallback completes the removal. ViewStatusChanged is raised after the flag
    ''' changes, so listeners see AllowedToBeRemoved as False.
    ''' </summary>
    Public Sub KeepCallVisibleToShowBanner(Optional ByVal milliseconds As Integer = 2200)
        AllowedToBeRemoved = False
        ' A period of 0 makes the timer fire only once.
        allowedToCloseTimer = New Threading.Timer(AddressOf AllowedToCloseCallback, Nothing, milliseconds, 0)
        RaiseEvent ViewStatusChanged(Me, New ConversationViewStatusChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool timer thread, so FinishRemoveConversation is marshalled to the WPF UI
    ''' thread with Dispatcher.Invoke. Invoke blocks until that has run, and only then are the
    ''' banner state reset and the timer disposed.
    ''' </summary>
    Private Sub AllowedToCloseCallback(state As Object)
        AllowedToBeRemoved = True
        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                             MainViewModel.Current.FinishRemoveConversation(Me)
                                                         End Sub))
        Call ResetBannerProperties()
        allowedToCloseTimer?.Dispose()
        allowedToCloseTimer = Nothing
    End Sub
    ''' <summary>
    ''' Detaches the retrieving contact's event handlers before dropping the reference, then returns
    ''' the banner flags to their idle values (False and CallState.Invalid).
    ''' </summary>
    Private Sub ResetBannerProperties()
        CallRetrievedByContact?.RemoveEventHandlers()
        CallRetrievedByContact = Nothing
        CallerEndedCall_Result = False
        KeepOpenCallState = CallState.Invalid
    End Sub

    ''' <summary>
    ''' Recording starts only for the current call, when its audio/video modality is connected and
    ''' RecordingManager allows it; otherwise nothing happens and no flag changes. The
    ''' ConversationDetails carries the current cdr id, and the file name it holds after
    ''' StartRecording is kept on this view model.
    ''' </summary>
    Friend Sub StartRecordingThisCall()
        If ConversationState = CallState.Current Then
            If AVModality?.State = ModalityState.Connected AndAlso RecordingManager.Current.CanStartRecording Then
                Dim cd As New ConversationDetails(Me)
                cd.LocalCallDetailId = cdr.CallDetailRecordId  'should be whatever is current.
                RecordingManager.Current.StartRecording(cd)
                RecordingFileName = cd.RecordingFileName
                ShouldStartRecordingAgain = True
                ActivelyRecordingCall = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' ActivelyRecordingCall is passed before it is cleared, so RecordingManager learns whether a
    ''' recording was running. Only a user stop clears ShouldStartRecordingAgain; a stop with
    ''' UserStopped False leaves the call marked to record again.
    ''' </summary>
    Friend Sub StopRecordingThisCall(ByVal UserStopped As Boolean, ByVal callDisconnected As Boolean, cdrLocalId As Integer)
        RecordingManager.Current.StopRecording(ActivelyRecordingCall, callDisconnected, RecordingConversationID, cdrLocalId)
        ActivelyRecordingCall = False
        If UserStopped Then
            ShouldStartRecordingAgain = False
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if the main window is already in the foreground. Otherwise it first tries
    ''' directly. It then attaches the foreground window's input thread to this window's thread and
    ''' tries again, because Windows can refuse SetForegroundWindow to a process that does not own
    ''' the foreground. The attachment is undone at the end.
    ''' </summary>
    Private Sub SetMeAsForeground()
        Dim forehandle As IntPtr = Win32Interop.GetForegroundWindow()
        Dim myhandle = New System.Windows.Interop.WindowInteropHelper(Application.Current.MainWindow).Handle
        If forehandle <> myhandle Then
            Win32Interop.SetForegroundWindow(myhandle)
            Win32Interop.SetActiveWindow(myhandle)
            Win32Interop.BringWindowToTop(myhandle)
            Dim highThreadID As IntPtr = Win32Interop.GetWindowThreadProcessId(forehandle, Nothing)
            Dim appThreadID As IntPtr = Win32Interop.GetWindowThreadProcessId(myhandle, Nothing)
            Win32Interop.AttachThreadInput(highThreadID, appThreadID, True)
            Win32Interop.SetForegroundWindow(myhandle)
            Win32Interop.SetActiveWindow(myhandle)
            Win32Interop.BringWindowToTop(myhandle)
            Win32Interop.AttachThreadInput(highThreadID, appThreadID, False)
        End If
    End Sub

    ''' <summary>
    ''' Event names are padded to 50 characters so messages line up in the log: "Hold" becomes
    ''' "Hold" plus 46 spaces, followed by the message.
    ''' </summary>
    Private Sub LogEvent(ByVal eventname As String, ByVal message As String)
        LogConversationToNLog(String.Format("{0} {1}", eventname.PadRight(50), message), LogLevel.Info, LoggingHelper.LogSource.Event)
    End Sub
    Private Sub LogUserAction(ByVal message As String)
        LogConversationToNLog(message, LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    ''' <summary>
    ''' Tags each entry with ConversationID. When that is null, empty or whitespace, it uses
    ''' ConversationID_Persisted instead, so entries still carry an id when the live one is blank.
    ''' </summary>
    Private Sub LogConversationToNLog(ByVal message As String, ll As LogLevel, ByVal ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger,
                                message,
                                If(Not String.IsNullOrWhiteSpace(ConversationID), ConversationID, ConversationID_Persisted),
                                ll,
                                ls)
    End Sub

    ''' <summary>
    ''' Returns True once a conversation window was found and the show and foreground calls were
    ''' made. It does not check whether Windows actually granted focus.
    ''' </summary>
    Friend Function BringConvWindowToForeground() As Boolean
        Dim ret As Boolean = False
        If LyncConversation IsNot Nothing Then
            Dim cw As ConversationWindow = _mvm.GetConversationWindowFromConversation(LyncConversation)
            If cw IsNot Nothing Then
                Dim handle = cw.Handle
                ' ShowNormal (SW_SHOWNORMAL) restores a minimised window before it is brought
                ' forward.
                Win32Interop.ShowWindow(CInt(handle), Win32Interop.ShowWindowEnum.ShowNormal)
                Win32Interop.SetForegroundWindow(handle)
                ret = True
            Else
                logger.Warn("No window handle")
            End If
        Else
            logger.Warn("No current call.")
        End If
        Return ret
    End Function

    Private Sub SetOneclickTransfer()
        Dim xfertype As ConversationTransferStateEnum
        ' An unparsable setting or None leaves ConversationTransferState unchanged. Numeric
        ' strings also parse, through the enum's underlying values.
        If System.Enum.TryParse(My.Settings.OneClickTransferType, xfertype) AndAlso (xfertype <> ConversationTransferStateEnum.None) Then
            ' The state is also left alone while _mvm(ConsultState.JustConsult) returns something.
            If _mvm(ConsultState.JustConsult) Is Nothing Then
                LogEvent(NameOf(SetOneclickTransfer), String.Format(" to {0}", xfertype.ToString))
                ConversationTransferState = xfertype
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the contact as transferor with the ParkFor failure type, then parks for that single
    ''' URI.
    ''' </summary>
    Friend Sub ParkCall(ByVal ParkForURI As String, ByVal contact As ContactViewModel)
        Call SetTransferor(contact, TransferFailedType.ParkFor)
        Call ParkCall(New List(Of String) From {ParkForURI})
    End Sub
    Friend Sub ParkCall(ByVal ParkForURIs As List(Of String))
        Try
            ' In the CallMonitorPro app mode, parking needs a valid feature key. A missing key
            ' view model counts as invalid because GetValueOrDefault turns Nothing into False.
            If Application.AppIs(Application.Apps.CallMonitorPro) Then
                If Not (_mvm.AuthKeyVM_CallControlsPro?.IsFeatureValid()).GetValueOrDefault Then
                    MsgBox("Please purchase Call Monitor Pro Enterprise to use this feature.")
                    Exit Sub
                End If
            End If
            If LyncConversation Is Nothing Then
                Exit Sub
            End If
            ' If the conversation cannot park, the method returns without any state change.
            If LyncConversation.CanInvoke(ConversationAction.Park) Then
                If RetrieveIsChecked Then
                    RetrieveIsChecked = False
                End If
                ' The order {conversation, URIs} must match CallParkCallback. ParkForURIs is
                ' Nothing for a plain park.
                Dim asyncState = New Object() {LyncConversation, ParkForURIs}
                cdr.ActionTaken = "Park"
                LyncConversation.BeginPark(New AsyncCallback(AddressOf CallParkCallback), asyncState)

                Call logger.Trace(String.Format("{0} now adding timer.", NameOf(ParkExecute)))
                ' Hold timing starts as soon as BeginPark is issued, not when the park completes,
                ' so a park that later fails has still started the timer and set the hold display.
                HoldingStopWatch = Stopwatch.StartNew()
                _TimeStartHold = Now
                HoldTimerStatus = HoldTimerStates.Normal
                HoldBrush = System.Windows.Media.Brushes.White
                ' Clearing the transfer state ends any pending one-click transfer mode for this
                ' call.
                ConversationTransferState = ConversationTransferStateEnum.None
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(ParkCall))
        End Try
    End Sub
    Friend Sub ParkCall()
        ' Plain park: with a Nothing list, CallParkCallback sends no IM and reports no transfer.
        Call ParkCall(Nothing)
    End Sub


    Public Sub ConnectCall()
        ConnectExecute()
    End Sub

    Private Sub UpdateRepresentationInfo()
        Call UpdateRepresentationInfo(Nothing)
    End Sub
    ''' <summary>
    ''' A RepresentationInfo on the conversation takes precedence; only when that property is absent
    ''' does a TransferredBy URI mark the call as a transfer. A delegate call that was also
    ''' transferred therefore shows as Delegate, with the delegate's URI, not as Transfer.
    ''' </summary>
    Private Sub UpdateRepresentationInfo(ByVal TransferredByURI As String)
        Try
            ' If LyncConversation is Nothing, this throws, the catch logs it, and the
            ' representation fields keep their previous values.
            Dim repinfo As Object = LyncConversation.Properties(ConversationProperty.RepresentationInfo)
            If Not repinfo Is Nothing Then
                Dim ri = CType(repinfo, RepresentationInfo)
                ' A known type other than ACD, Delegate or TeamCall first sets IsRepresentedCall,
                ' then is cleared by Case Else, so the trace lines log None and Nothing.
                If ri.Type <> RepresentationType.Unknown Then
                    IsRepresentedCall = True
                    RepresentedByURI = ri.Uri
                    Select Case ri.Type
                        Case RepresentationType.ACD
                            RepresentedByType = RepresentationEnum.ACD
                        Case RepresentationType.Delegate
                            RepresentedByType = RepresentationEnum.Delegate
                        Case RepresentationType.TeamCall
                            RepresentedByType = RepresentationEnum.TeamCall
                        Case Else
                            Call ClearRepresentedByInfo()
                    End Select
                    logger.Trace(String.Format("{0}: " & " {1}", NameOf(RepresentedByType), RepresentedByType.ToString))
                    logger.Trace(String.Format("{0}: " & " {1}", NameOf(RepresentedByURI), RepresentedByURI))
                Else
                    Call ClearRepresentedByInfo()
                End If
            Else
                If TransferredByURI IsNot Nothing Then
                    IsRepresentedCall = True
                    RepresentedByType = RepresentationEnum.Transfer
                    RepresentedByURI = TransferredByURI
                Else
                    Call ClearRepresentedByInfo()
                End If
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(UpdateRepresentationInfo))
        End Try
    End Sub
    Private Sub ClearRepresentedByInfo()
        IsRepresentedCall = False
        RepresentedByType = RepresentationEnum.None
        RepresentedByURI = Nothing
    End Sub

    ''' <summary>
    ''' A single remote participant gives a real main contact. With several, MainParticipant becomes
    ''' an empty ConversationContact. With none, it is left as it was.
    ''' </summary>
    Private Sub UpdateMainParticipant()
        Dim remoteParticipants = From p In LyncConversation.Participants Where p.IsSelf = False
        If remoteParticipants IsNot Nothing Then
            If remoteParticipants.Count > 0 Then
                If remoteParticipants.Count > 1 Then
                    MainParticipant = New ConversationContact
                Else
                    Try
                        Dim remoteParticipant As Participant = remoteParticipants.FirstOrDefault()
                        If remoteParticipant IsNot Nothing Then
                            ' The TransferredBy value feeds UpdateRepresentationInfo, so a
                            ' transferred call with no RepresentationInfo is marked as a transfer.
                            Dim transferredByUri As Object = remoteParticipant.Properties(ParticipantProperty.TransferredBy)
                            UpdateRepresentationInfo(transferredByUri)
                            logger.Trace("TransferredBy:  {0}", transferredByUri)

                            IsAnonymous = remoteParticipant.Properties(ParticipantProperty.IsAnonymous)
                            Dim mycontact As Contact = remoteParticipant.Contact
                            ' Handlers on the previous contact's view model are removed before it
                            ' is replaced, so the old contact no longer raises events into this
                            ' view model.
                            MainParticipant?.CVM?.RemoveEventHandlers()
                            MainParticipant = New ConversationContact(mycontact, _mvm)

                            ' The null-conditionals make the endpoint Nothing when the participant
                            ' has no audio/video modality or endpoint.
                            MainParticipantEndpoint = remoteParticipant?.Modalities?(ModalityTypes.AudioVideo)?.Endpoint?.Uri
                            Call UpdateTransferAdvisorContacts()
                        End If
                    Catch ex As Exception
                        ' Only logs the exception, so MainParticipant and related fields may be
                        ' left partly updated.
                        Call LoggingHelper.LogException(ConversationViewModel.logger, String.Format("{0}: Generic Exception.", NameOf(UpdateMainParticipant)), ex, _mvm.GetSipDomainOfCurrentUser())
                    End Try


                End If
            End If
        End If
    End Sub

    Private Sub RegisterSelfMuteChangeEvent(p As Participant)
        Try
            ' For a null p, IsSelf is Nothing, which counts as False, so only the local user's
            ' participant gets the handler.
            If p?.IsSelf Then
                AddHandler p.IsMutedChanged, AddressOf SelfMutedChanged
            End If
        Catch ex As Exception
            logger.Error(ex, "Cannot register self mute change event.")
        End Try
    End Sub

    Private Sub UnRegisterSelfMuteChangeEvent(p As Participant)
        Try
            ' Must receive the same participant registered earlier. RemoveHandler for a handler
            ' that was never added does nothing.
            If p?.IsSelf Then
                RemoveHandler p.IsMutedChanged, AddressOf SelfMutedChanged
            End If
        Catch ex As Exception
            logger.Error(ex, "Cannot unregister self mute change event.")
        End Try
    End Sub

    Public Sub TransferCall(ByVal contact As Microsoft.Lync.Model.Contact)
        Try
            LogUserAction(String.Format("{0} to Contact - {1}",
                                        NameOf(TransferCall),
                                       contact?.Uri))
            cdr.ActionTaken = "BlindTransfer"
            cdr.ActionTargetUri = contact.Uri
            Dim actions As New List(Of String)
            Dim asyncState = New Object() {ModalityState.Notified, actions, Me.AVModality}
            ' TransferOptions.None means a blind transfer. If contact is Nothing, the log line still
            ' runs but the next line throws; the catch logs this and no transfer starts.
            Me.AVModality.BeginTransfer(contact, TransferOptions.None, AddressOf TransferModalityCallback, asyncState)
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(TransferCall))
        End Try
    End Sub
    ''' <summary>
    ''' Same blind transfer as the Contact overload, but to a specific endpoint. A null endpoint
    ''' throws when Uri is read, and the catch logs it.
    ''' </summary>
    Public Sub TransferCall(ByVal contactep As Microsoft.Lync.Model.ContactEndpoint)
        Try
            LogUserAction(String.Format("{0} to Contact - {1}",
                                       NameOf(TransferCall),
                                       contactep?.Uri))
            cdr.ActionTaken = "BlindTransfer"
            cdr.ActionTargetUri = contactep.Uri
            Dim actions As New List(Of String)
            Dim asyncState = New Object() {ModalityState.Notified, actions, Me.AVModality}
            Me.AVModality.BeginTransfer(contactep, TransferOptions.None, AddressOf TransferModalityCallback, asyncState)
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(TransferCall))
        End Try
    End Sub
    ''' <summary>
    ''' Differs from TransferCall only in TransferOptions.AttendedTransfer and the cdr action name.
    ''' Completion also runs through TransferModalityCallback.
    ''' </summary>
    Public Sub SafeTransferCall(ByVal contactep As Microsoft.Lync.Model.ContactEndpoint)
        Try
            LogUserAction(String.Format("{0} to Contact - {1}",
                                       NameOf(SafeTransferCall),
                                       contactep?.Uri))
            cdr.ActionTaken = "SafeTransfer"
            cdr.ActionTargetUri = contactep.Uri
            Dim actions As New List(Of String)
            Dim asyncState = New Object() {ModalityState.Notified, actions, Me.AVModality}
            Me.AVModality.BeginTransfer(contactep, TransferOptions.AttendedTransfer, AddressOf TransferModalityCallback, asyncState)
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(SafeTransferCall))
        End Try
    End Sub

    ''' <summary>
    ''' Transfers this call into another existing conversation. cdr.ActionTargetUri receives the
    ''' target's ConversationId, not a URI; for a null conv the id is Nothing in both the log and
    ''' cdr.
    ''' </summary>
    Public Sub ConsultTransferCall(ByVal conv As Microsoft.Lync.Model.Conversation.Conversation)
        Try
            Dim tgt As Object = conv?.Properties?(ConversationProperty.ConversationId)
            LogUserAction(String.Format("{0} to Conversation {1}",
                                        NameOf(ConsultTransferCall),
                                        tgt))
            cdr.ActionTaken = "ConsultTransfer"
            cdr.ActionTargetUri = tgt
            Dim actions As New List(Of String)
            Dim asyncState = New Object() {ModalityState.Notified, actions, Me.AVModality}
            Me.AVModality.BeginConsultativeTransfer(conv, TransferOptions.None, AddressOf TransferModalityCallback, asyncState)
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(ConsultTransferCall))
        End Try
    End Sub

    Public Sub MergeCall(ByVal conv As Microsoft.Lync.Model.Conversation.Conversation)
        Try
            ' Both conversations must allow Merge. Otherwise only the log line is written, showing
            ' False, and nothing is started.
            Dim mergeavailable As Boolean = (LyncConversation IsNot Nothing AndAlso LyncConversation.CanInvoke(ConversationAction.Merge)) _
                AndAlso (conv IsNot Nothing AndAlso conv.CanInvoke(ConversationAction.Merge))
            Dim tgt As Object = conv?.Properties?(ConversationProperty.ConversationId)
            LogUserAction(String.Format("{0} to Conversation {1}; Is Merge Available: {2}",
                                        NameOf(MergeCall),
                                        tgt,
                                        mergeavailable))
            If mergeavailable Then
                cdr.ActionTaken = "MergeCall"
                cdr.ActionTargetUri = tgt
                ' Holds this conversation, which MergeCallCallback uses to call EndMerge.
                Dim asyncState = New Object() {LyncConversation}
                LyncConversation.BeginMerge(conv, ModalityTypes.AudioVideo, AddressOf MergeCallCallback, asyncState)
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(MergeCall))
        End Try
    End Sub
    ''' <summary>
    ''' Adds the endpoint directly to this conversation, with no Begin/End pair or callback. A null
    ''' LyncConversation throws at CanInvoke, and the catch logs it.
    ''' </summary>
    Friend Sub AddParticipant(ByVal contactep As Microsoft.Lync.Model.ContactEndpoint)
        Try
            Dim mergeavailable As Boolean = LyncConversation.CanInvoke(ConversationAction.AddParticipant)
            LogUserAction(String.Format("{0} to Contact - {1}; Is Merge Available: {2}",
                                        NameOf(AddParticipant),
                                        contactep?.Uri,
                                        mergeavailable))
            If mergeavailable Then
                cdr.ActionTaken = "AddParticipant"
                cdr.ActionTargetUri = contactep.Uri
                LyncConversation.AddParticipant(contactep)
            End If
        Catch ex As Exception
            Call LoggingHelper.HandleConversationExceptions(ex, ConversationViewModel.logger, NameOf(AddParticipant))
        End Try
    End Sub


    Friend Sub IMConsultTransferCall()
        ' With a positive delay, completion is deferred by a one-shot timer, but only if the call
        ' is holding now; otherwise nothing is scheduled. With 0 or less,
        ' CompleteIMConsultTransfer runs at once and checks holding itself. For example, a delay
        ' of 5 fires ConvTransferTimer_Callback once after 5 seconds, and it re-checks holding
        ' before transferring.
        If My.Settings.IMConsult_AutomaticTransferDelaySeconds > 0 Then
            If CanIMConsultAutomaticallyCompleteTransfer() Then
                ' A period of -1 ms disables repeats, so the timer fires once.
                convTransferTimer = New System.Threading.Timer(Sub()
                                                                   ConvTransferTimer_Callback()
                                                               End Sub,
                                                               Nothing, TimeSpan.FromSeconds(My.Settings.IMConsult_AutomaticTransferDelaySeconds), TimeSpan.FromMilliseconds(-1))
            End If
        Else
            CompleteIMConsultTransfer()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. The timer is disposed after the transfer attempt, whether that
    ''' started a transfer or returned False.
    ''' </summary>
    Private Sub ConvTransferTimer_Callback()
        CompleteIMConsultTransfer()
        convTransferTimer?.Dispose()
        convTransferTimer = Nothing
    End Sub

    ''' <summary>
    ''' Returns True once the transfer has been started, not when it finishes. With CheckConditions
    ''' True the call must still be holding; passing False skips only that check, while
    ''' CanIMConsultCompleteTransfer always applies. The retrieve banner is set up and the
    ''' conversation kept visible for DefaultBannerVisibleTime before a blind transfer to
    ''' IMConsultTransferorEndpoint.
    ''' </summary>
    Friend Function CompleteIMConsultTransfer(Optional CheckConditions As Boolean = True) As Boolean
        Try
            If CheckConditions AndAlso Not CanIMConsultAutomaticallyCompleteTransfer() Then
                Return False
            End If

            If CanIMConsultCompleteTransfer() Then
                Call SetCallRetrievedBy(CallRetrieveTypeEnum.IMConsultRetrieve, ContactTransferringTo)
                Call KeepCallVisibleToShowBanner(DefaultBannerVisibleTime)
                ' TransferCall catches its own exceptions, so True is returned even when the
                ' transfer fails to start. Only failures in the banner setup reach the catch below
                ' and return False.
                Call TransferCall(IMConsultTransferorEndpoint)
                Return True
            End If
        Catch ex As Exception
            logger.Error(ex, "Failed to complete IM Consult Transfer.")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Holding is the only condition for automatic completion.
    ''' </summary>
    Private Function CanIMConsultAutomaticallyCompleteTransfer() As Boolean
        Return CurrentCallState = CallState.Holding
    End Function

End Class
