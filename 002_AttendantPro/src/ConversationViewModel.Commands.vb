' Holds the conversation view model's handlers for events from the call's audio/video modality,
' its channels and its participants, along with the WPF commands an attendant uses on the call.
' Most handlers only write to the conversation log through LogConversationToNLog. A few update
' bound state such as hold, transfer state and mute, or raise ViewStatusChanged. Each command is a
' private Execute method paired with a Can...Execute guard, exposed as an ICommand property that
' builds a new RelayCommand on every read, and often also as a public Invoke method that runs the
' guard first. Asynchronous modality calls pass the shared ModalityCallback a two-slot state array
' holding the modality and an action name.
Imports NLog
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports Microsoft.Lync.Controls
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Lync.Model.Group
Imports System.Threading

Partial Public Class ConversationViewModel
    Inherits ObservableObject

#Region "Constants"


#End Region
#Region "Locals"



#End Region

#Region "Conversation, AVMod, and Channel setup and event handling"
    ''' <summary>
    ''' Only logs the changed property and its new value; no view state is updated from this event.
    ''' </summary>
    Private Sub ParticipantAVModality_AVModalityPropertyChanged(ByVal sender As Object, ByVal e As ModalityPropertyChangedEventArgs)
        LogConversationToNLog($"{"ParticipantAVModality_AVModalityPropertyChanged".PadRight(50)} {$"Property - {e.Property}; Value - {e.Value}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    ''' <summary>
    ''' Writes the same contribution flag twice: once straight to the class logger at Trace level,
    ''' and once through the conversation log with the Event source.
    ''' </summary>
    Private Sub AVModality_IsContributingChanged(sender As Object, e As IsContributingChangedEventArgs)
        logger.Trace("--{0}---{1}----{2}", "ConversationViewModel".PadRight(50), "AVModality_IsContributingChanged".PadRight(50), $"Contributing - {e.IsContributing}")
        LogConversationToNLog($"{"AVModality_IsContributingChanged".PadRight(50)} {$"Contributing - {e.IsContributing}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)

    End Sub

    Private Sub AVModality_StreamStateChanged(sender As Object, e As StreamStateChangedEventArgs)
        LogConversationToNLog($"{"AVModality_StreamStateChanged".PadRight(50)} {$"Channel: {e.Channel.ToString}; Direction: {e.Direction.ToString}; IsActive: {e.IsActive}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    Private Sub AudioChannel_ActionAvailabilityChanged(sender As Object, e As ChannelActionAvailabilityEventArgs)
        LogConversationToNLog($"{"AudioChannel_ActionAvailabilityChanged".PadRight(50)} {$"Action: {e.Action.ToString}  Available: {e.IsAvailable.ToString}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    ''' <summary>
    ''' The two Select blocks are independent. The first reacts to a call being notified (refreshing
    ''' the main participant) or returning to None (clearing transfer state and the retrieve
    ''' toggle). The second raises ViewStatusChanged whenever media flows in any direction, so one
    ''' state can take part in both.
    ''' </summary>
    Private Sub AudioChannel_StateChanged(ByVal sender As Object, ByVal e As ChannelStateChangedEventArgs)
        LogConversationToNLog($"{"AudioChannel_StateChanged".PadRight(50)} {$"NewState: {e.NewState}  OldState: {e.OldState}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)
        Select Case e.NewState
            Case ChannelState.Notified
                UpdateMainParticipant()
            Case ChannelState.None
                ConversationTransferState = ConversationTransferStateEnum.None
                RetrieveIsChecked = False
        End Select

        Select Case e.NewState
            Case ChannelState.Send, ChannelState.Receive, ChannelState.SendReceive
                RaiseEvent ViewStatusChanged(Me, New ConversationViewStatusChangedEventArgs)
        End Select
    End Sub

    ''' <summary>
    ''' Stores nothing itself; it only tells bindings to re-read the mute flag and its icon, both of
    ''' which are computed elsewhere.
    ''' </summary>
    Private Sub SelfMutedChanged(ByVal sender As Object, ByVal e As MutedChangedEventArgs)
        RaisePropertyChanged(NameOf(SelfMuted))
        RaisePropertyChanged(NameOf(SelfMutedImageUri))
    End Sub

    ''' <summary>
    ''' A change in video action availability can change whether the video toggle may run, so
    ''' StartStopVideo is raised so the view re-reads it.
    ''' </summary>
    Private Sub VideoChannel_ActionAvailabilityChanged(sender As Object, e As ChannelActionAvailabilityEventArgs)
        RaisePropertyChanged(NameOf(StartStopVideo))
    End Sub

    Private Sub VideoChannel_StateChanged(ByVal sender As Object, ByVal e As ChannelStateChangedEventArgs)
    End Sub
#End Region
#Region "Participant and Modality event handling"
    Private Sub Participant_ActionAvailabilityChanged(sender As Object, e As ParticipantActionAvailabilityChangedEventArgs)
        LogConversationToNLog($"{"Participant_ActionAvailabilityChanged".PadRight(50)} {$"Action: {e.Action.ToString}  Available: {e.IsAvailable.ToString}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    Private Sub ParticipantModality_ActionAvailabilityChanged(sender As Object, e As ModalityActionAvailabilityChangedEventArgs)
        LogConversationToNLog($"{"ParticipantModality_ActionAvailabilityChanged".PadRight(50)} {$"Action: {e.Action.ToString}  Available: {e.IsAvailable.ToString}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)
    End Sub

    Private Sub ParticipantModality_ModalityStateChanged(ByVal sender As Object, ByVal e As ModalityStateChangedEventArgs)
        ' sender is typed Object and its participant member is reached through late binding. The
        ' log line therefore needs a sender that exposes participant.Contact.Uri.
        LogConversationToNLog($"{"ParticipantModality_ModalityStateChanged".PadRight(50)} {$"{sender.participant.Contact.Uri}  NewState: {e.NewState}  OldState: {e.OldState} StatusCode: {e.StatusCode}"}", LogLevel.Trace, LoggingHelper.LogSource.Event)

        ' Any state other than OnHold clears the flag, so OnHold_MainParticipant follows the
        ' latest state reported by the modality that raised the event.
        Select Case e.NewState
            Case ModalityState.OnHold
                OnHold_MainParticipant = True
            Case Else
                OnHold_MainParticipant = False
        End Select

        ' Only a move from Disconnected to Invalid that carries one of these two status codes is
        ' passed to CallerEndedCall. Any other disconnect is just logged here.
        If e.OldState = ModalityState.Disconnected AndAlso e.NewState = ModalityState.Invalid Then
            If e.StatusCode = 15663591 OrElse e.StatusCode = 15910716 Then
                CallerEndedCall(e.StatusCode)
            End If
        End If
    End Sub

#End Region
#Region "Conversation Actions"


#Region "Start IM"

    ''' <summary>
    ''' For a peer-to-peer call, the loop only checks that the contact has at least one endpoint
    ''' whose Uri starts with "sip:". The IM itself goes to MainParticipantEndpointLive, and Exit
    ''' For makes sure it starts at most once. A conference opens the IM panel on this conversation.
    ''' Any other contact type does nothing.
    ''' </summary>
    Private Sub StartIMExecute()
        If LyncConversation Is Nothing OrElse MainParticipant Is Nothing Then Exit Sub
        Select Case MainParticipant.ContactType

            Case ConversationContactType.PeerToPeer
                For Each ep As Microsoft.Lync.Model.ContactEndpoint In MainParticipant.Contact.GetContactInformation(ContactInformationType.ContactEndpoints)
                    If Left(ep.Uri, 4) = "sip:" Then
                        LogUserAction($"{"StartIMExecute"} - {MainParticipantEndpointLive}")

                        _mvm.StartIMAsync(MainParticipantEndpointLive, True)
                        Exit For
                    End If
                Next

            Case ConversationContactType.Conference
                LogUserAction($"{"StartIMExecute"} - Open Conference IM Panel.")
                _mvm.OpenIMPanel(LyncConversation, True)

        End Select
    End Sub

    Private Function CanStartIMExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each read returns a new RelayCommand built on the same Execute/Can pair. The same pattern
    ''' holds for every command property below.
    ''' </summary>
    Public ReadOnly Property StartIM() As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf StartIMExecute, AddressOf CanStartIMExecute)
        End Get
    End Property

#End Region
#Region "Mute"
    Private Sub MuteExecute()
        Try
            If LyncConversation Is Nothing Then Exit Sub

            ' Toggles mute. aMute becomes True only when IsMuted is exactly False. For example, a
            ' muted call has IsMuted True, so aMute stays False and an unmute is requested. With
            ' no SelfParticipant, the null-conditional call below does nothing. The outcome comes
            ' back through SelfMutedChanged.
            Dim aMute As Boolean = False
            If LyncConversation?.SelfParticipant?.IsMuted = False Then
                aMute = True
            End If
            LogUserAction($"{"MuteExecute"} - Set Mute: {aMute}")
            LyncConversation?.SelfParticipant?.BeginSetMute(aMute, Nothing, Nothing)
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger)
        End Try
    End Sub

    Private Function CanMuteExecute() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Lets other code trigger mute through the same guard the command uses.
    ''' </summary>
    Public Sub InvokeMute()
        If CanMuteExecute() Then
            MuteExecute()
        End If
    End Sub

    Public ReadOnly Property Mute() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf MuteExecute, AddressOf CanMuteExecute)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Clears the retrieve toggle before holding, so the view does not show Retrieve checked while
    ''' the hold is in progress. The state array puts the modality in slot 0 and STR_HOLD in slot 1,
    ''' which is the layout ModalityCallback receives.
    ''' </summary>
    Private Sub HoldExecute()
        Try
            LogUserAction($"{"HoldExecute"}")
            If LyncConversation Is Nothing Then Exit Sub

            ' Hold availability is checked again here because the command can run this method
            ' without going through CanHoldExecute. If Hold is not available, nothing is sent.
            If AVModality.CanInvoke(ModalityAction.Hold) Then

                If RetrieveIsChecked Then
                    RetrieveIsChecked = False
                End If

                Dim asyncState(1) As Object
                asyncState.SetValue(AVModality, 0)
                asyncState.SetValue(STR_HOLD, 1)

                AVModality.BeginHold(New AsyncCallback(AddressOf ModalityCallback), asyncState)
            End If
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "HoldExecute")
        End Try
    End Sub

    Private Function CanHoldExecute() As Boolean
        ' If AVModality is Nothing, the comparison yields Nothing rather than True, so the guard
        ' returns False.
        If AVModality?.CanInvoke(ModalityAction.Hold) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub InvokeHold()
        If CanHoldExecute() Then
            HoldExecute()
        End If
    End Sub

    Public ReadOnly Property Hold() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf HoldExecute, AddressOf CanHoldExecute)
        End Get

    End Property

    ''' <summary>
    ''' Takes one of two paths. If an orbit URI is recorded, the parked call is fetched by calling
    ''' the orbit's automata endpoint as a new call. Otherwise a normal retrieve from hold is
    ''' started. In both cases the transferor is then cleared, unless the failure type is IMConsult.
    ''' </summary>
    Private Sub RetrieveExecute()
        LogUserAction($"{"RetrieveExecute"}")
        If LyncConversation Is Nothing Then
            logger.Trace($"{"LyncConversation"} is nothing. Exited {"RetrieveExecute"}")
            Exit Sub
        End If

        Try
            If RetrieveIsChecked Then
                RetrieveIsChecked = False
            End If

            logger.Trace("Checking if this call was parked and needs to be retrieved from park.")

            If Not String.IsNullOrEmpty(SafeRetrieveOrbitUri) Then
                logger.Trace($"{"SafeRetrieveOrbitUri"} apparently is NOT null/empty. Trying to call the {"SafeRetrieveOrbitUri"}.")
                ' Looks up the orbit contact and dials the first automata endpoint it finds. If
                ' the contact has no automata endpoint, nothing is dialed, but the method still
                ' goes on to the transferor step.
                Dim c As Microsoft.Lync.Model.Contact = Client.ContactManager.GetContactByUri(SafeRetrieveOrbitUri)

                For Each ep As ContactEndpoint In c.GetContactInformation(ContactInformationType.ContactEndpoints)

                    If ep.Type = ContactEndpointType.Automata Then
                        LogUserAction($"{"RetrieveExecute"} - Retrieve Parked Call At {SafeRetrieveOrbitUri}.")
                        _mvm.StartCall_NoTransfer(ep, String.Empty)
                        Exit For
                    End If
                Next
            Else

                logger.Trace($"{"SafeRetrieveOrbitUri"} apparently is null/empty. Will attempt a standard retrieve from hold")

                ' Uses an array literal with the same modality/action layout as the hold request.
                AVModality.BeginRetrieve(New AsyncCallback(AddressOf ModalityCallback), {AVModality, STR_RETRIEVE})
            End If

            ' Transferor details are kept after an IM consult failure, so that case survives a
            ' retrieve. Any other failure type is reset to None.
            If Me.TransferFailedType <> TransferFailedType.IMConsult Then
                SetTransferor(Nothing, TransferFailedType.None)
            End If
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "RetrieveExecute")
        Finally
            logger.Trace($"{"RetrieveExecute"}: Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a park orbit URI is known or the modality allows Retrieve. A missing
    ''' conversation leaves retVal False through Exit Try, and any exception is logged and also
    ''' gives False.
    ''' </summary>
    Private Function CanRetrieveExecute() As Boolean
        Dim retVal As Boolean = False
        Try
            If LyncConversation Is Nothing Then Exit Try

            If Not (String.IsNullOrEmpty(SafeRetrieveOrbitUri)) OrElse AVModality.CanInvoke(ModalityAction.Retrieve) Then
                retVal = True
            End If

        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "CanRetrieveExecute")
        End Try
        Return retVal
    End Function

    Public Sub InvokeRetrieve()

        If CanRetrieveExecute() Then
            RetrieveExecute()
        End If
    End Sub

    Public ReadOnly Property Retrieve() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf RetrieveExecute, AddressOf CanRetrieveExecute)
        End Get
    End Property

    ''' <summary>
    ''' Starts an asynchronous connect without checking whether Connect can be invoked. The result
    ''' goes to ModalityCallback tagged with STR_CONNECT.
    ''' </summary>
    Private Sub ConnectExecute()
        If LyncConversation Is Nothing Then Exit Sub

        AVModality.BeginConnect(AddressOf ModalityCallback, {AVModality, STR_CONNECT})
    End Sub

    Private Function CanConnectExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property Connect() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf ConnectExecute, AddressOf CanConnectExecute)
        End Get
    End Property


    ''' <summary>
    ''' The transfer state is reset as soon as the disconnect request is sent, without waiting for
    ''' ModalityCallback to report the result.
    ''' </summary>
    Private Sub DisconnectExecute()
        Try
            LogUserAction($"{"DisconnectExecute"}")
            If LyncConversation Is Nothing Then Exit Sub

            AVModality.BeginDisconnect(ModalityDisconnectReason.None, AddressOf ModalityCallback, {AVModality, STR_DISCONNECT})
            ConversationTransferState = ConversationTransferStateEnum.None
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "DisconnectExecute")
        End Try
    End Sub


    ''' <summary>
    ''' False when there is no conversation, when AVModality is Nothing, when Disconnect is not
    ''' available, or when the check throws.
    ''' </summary>
    Private Function CanDisconnectExecute() As Boolean
        Dim retVal As Boolean = False
        Try
            If LyncConversation Is Nothing Then Exit Try
            If AVModality?.CanInvoke(ModalityAction.Disconnect) = True Then retVal = True
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger)
        End Try
        Return retVal
    End Function

    Public Sub InvokeDisconnect()
        If CanDisconnectExecute() Then
            DisconnectExecute()
        End If
    End Sub
    Public ReadOnly Property Disconnect() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf DisconnectExecute, AddressOf CanDisconnectExecute)
        End Get
    End Property

    ''' <summary>
    ''' Answers this incoming call while another call is current, then retrieves that earlier call
    ''' once it becomes retrievable. Accept is synchronous, and the waits below sleep on the calling
    ''' thread until each condition is met.
    ''' </summary>
    Private Sub AnswerToHoldExecute()
        If LyncConversation Is Nothing Then Exit Sub

        ' The current conversation is captured before Accept, so tmpCurrentConv refers to the call
        ' that was current before this one was answered.
        Dim tmpCurrentConv As ConversationViewModel = _mvm.CurrentConversation
        logger.Trace("CurrentConv = {0}", tmpCurrentConv?.MainParticipantDisplayName)
        AVModality.Accept()

        If tmpCurrentConv Is Nothing Then Exit Sub
        logger.Trace("CurrentConv = {0}", tmpCurrentConv.MainParticipantDisplayName)
        ' Polls every 50 ms and goes on only once this conversation is Active. The previous call
        ' is not touched until then, nor at all when this call ends first.
        While LyncConversation.State <> Microsoft.Lync.Model.Conversation.ConversationState.Active AndAlso LyncConversation.State <> Microsoft.Lync.Model.Conversation.ConversationState.Terminated
            System.Threading.Thread.Sleep(50)
        End While
        If LyncConversation.State <> Microsoft.Lync.Model.Conversation.ConversationState.Active Then Exit Sub
        logger.Trace("CurrentConv = {0}", tmpCurrentConv.MainParticipantDisplayName)
        ' Polls every 50 ms until the earlier call reports that Retrieve is possible, either from
        ' a park orbit or through the modality's Retrieve action, or until that call ends.
        While tmpCurrentConv?.CanRetrieveExecute = False AndAlso tmpCurrentConv.LyncConversation.State <> Microsoft.Lync.Model.Conversation.ConversationState.Terminated
            System.Threading.Thread.Sleep(50)
        End While
        ' The wait loop also ends when the earlier call terminates, so the check below decides
        ' whether to retrieve. Along with the second pause, a retrieve happens at least 400 ms
        ' after the earlier call becomes retrievable.
        System.Threading.Thread.Sleep(200)
        If tmpCurrentConv?.CanRetrieveExecute = True Then
            logger.Trace("CurrentConv = {0}", tmpCurrentConv.MainParticipantDisplayName)
            System.Threading.Thread.Sleep(200)
            tmpCurrentConv?.InvokeRetrieve()
        End If
    End Sub

    Private Function CanAnswerToHoldExecute() As Boolean
        Return True
    End Function

    Public Sub InvokeAnswerToHold()
        If CanAnswerToHoldExecute() Then
            AnswerToHoldExecute()
        End If
    End Sub

    Public ReadOnly Property AnswerToHold() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf AnswerToHoldExecute, AddressOf CanAnswerToHoldExecute)
        End Get
    End Property


    ''' <summary>
    ''' Logs whether the main window has focus, then accepts the call synchronously. Exceptions from
    ''' Accept are logged, not rethrown.
    ''' </summary>
    Private Sub AcceptExecute()
        LogUserAction($"{"AcceptExecute"}")
        If LyncConversation Is Nothing Then Exit Sub
        Try
            logger.Trace("Main Window IsActive: {0}", System.Windows.Application.Current.MainWindow.IsActive)
            AVModality.Accept()
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "AcceptExecute")
        End Try

    End Sub

    ''' <summary>
    ''' Whether calls may be answered is decided by the main view model, not by this conversation.
    ''' </summary>
    Private Function CanAcceptExecute() As Boolean
        Return _mvm.CanAnswerCalls
    End Function

    Public Sub InvokeAccept()
        If CanAcceptExecute() Then
            AcceptExecute()
        End If
    End Sub

    Public ReadOnly Property Accept() As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf AcceptExecute, AddressOf CanAcceptExecute)
        End Get
    End Property

    Private Sub RejectExecute()
        LogUserAction($"{"RejectExecute"}")
        If LyncConversation Is Nothing Then Exit Sub

        ' Rejects the incoming call with the Popup disconnect reason, synchronously and without a
        ' callback.
        AVModality.Reject(ModalityDisconnectReason.Popup)
    End Sub

    Private Function CanRejectExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property Reject() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf RejectExecute, AddressOf CanRejectExecute)
        End Get

    End Property

    ''' <summary>
    ''' Forwards the call to a contact looked up from a fixed SIP URI. The result goes to
    ''' ModalityCallback tagged with STR_FORWARD.
    ''' </summary>
    Private Sub ForwardExecute()
        If LyncConversation Is Nothing Then Exit Sub

        Dim personalHoldStation As Contact = _client.ContactManager.GetContactByUri("sip:holdstation@company.example")
        AVModality.BeginForward(personalHoldStation, AddressOf ModalityCallback, {AVModality, STR_FORWARD})
    End Sub

    Private Function CanForwardExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property Forward() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf ForwardExecute, AddressOf CanForwardExecute)
        End Get

    End Property

    ''' <summary>
    ''' Parking is delegated to ParkCall. The guard and InvokePark both depend on IsParkAvailable.
    ''' </summary>
    Private Sub ParkExecute()
        LogUserAction($"{"ParkExecute"}")
        ParkCall()
    End Sub

    Private Function CanParkExecute() As Boolean
        Return IsParkAvailable
    End Function

    Public ReadOnly Property Park() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf ParkExecute, AddressOf CanParkExecute)
        End Get
    End Property

    Public Sub InvokePark()
        If CanParkExecute() Then ParkExecute()
    End Sub

    Private Sub LyncTransferExecute()
    End Sub

    ''' <summary>
    ''' Any exception from the availability check, such as one caused by a missing AVModality, is
    ''' turned into False.
    ''' </summary>
    Private Function CanLyncTransferExecute() As Boolean

        Dim retVal As Boolean = False
        Try
            retVal = AVModality.CanInvoke(ModalityAction.Transfer)

        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    Public ReadOnly Property LyncTransfer() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf LyncTransferExecute, AddressOf CanLyncTransferExecute)
        End Get
    End Property

    ''' <summary>
    ''' Merges only when both the current conversation and this one allow MergeConference. This
    ''' repeats the guard's test, because the command can run Execute directly.
    ''' </summary>
    Private Sub MergeToCurrentExecute()
        LogUserAction($"{"MergeToCurrentExecute"} - Merge This Call to Current Call.")
        Dim tmpCurrentConv As ConversationViewModel = _mvm.CurrentConversation
        If tmpCurrentConv IsNot Nothing Then
            If tmpCurrentConv.LyncConversation.CanInvoke(ConversationAction.MergeConference) AndAlso LyncConversation IsNot Nothing AndAlso LyncConversation.CanInvoke(ConversationAction.MergeConference) Then
                MergeCall(tmpCurrentConv.LyncConversation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A current conversation without a Lync conversation throws inside the check, and the Catch
    ''' turns that into False.
    ''' </summary>
    Private Function CanMergeToCurrentExecute() As Boolean
        Dim retVal As Boolean = False
        Try
            Dim tmpCurrentConv As ConversationViewModel = _mvm.CurrentConversation
            If tmpCurrentConv IsNot Nothing Then
                If tmpCurrentConv.LyncConversation.CanInvoke(ConversationAction.MergeConference) AndAlso LyncConversation IsNot Nothing AndAlso LyncConversation.CanInvoke(ConversationAction.MergeConference) Then
                    retVal = True
                End If
            End If
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    Public ReadOnly Property MergeToCurrent() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf MergeToCurrentExecute, AddressOf CanMergeToCurrentExecute)
        End Get
    End Property

    ''' <summary>
    ''' Consult-transfers this call to the main view model's current conversation. The guard
    ''' requires both a current conversation and IsTransferAvailable.
    ''' </summary>
    Private Sub TransferToCurrentExecute()
        LogUserAction($"{"TransferToCurrentExecute"} - Transfer This Call to Current Call.")
        Dim tmpCurrentConv As ConversationViewModel = _mvm.CurrentConversation
        If tmpCurrentConv IsNot Nothing Then
            ConsultTransferCall(tmpCurrentConv.LyncConversation)
        End If
    End Sub

    Private Function CanTransferToCurrentExecute() As Boolean
        Dim retVal As Boolean = False
        Try
            Dim tmpCurrentConv As ConversationViewModel = _mvm.CurrentConversation
            If tmpCurrentConv IsNot Nothing AndAlso IsTransferAvailable = True Then
                retVal = True
            End If
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    Public ReadOnly Property TransferToCurrent() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf TransferToCurrentExecute, AddressOf CanTransferToCurrentExecute)
        End Get
    End Property

    ''' <summary>
    ''' The command parameter comes in as Object. Anything that is not a ContactEndpoint is ignored
    ''' without logging a transfer.
    ''' </summary>
    Private Sub TransferToEndpointExecute(ByVal ce As Object)
        Dim cEndpoint As ContactEndpoint = TryCast(ce, ContactEndpoint)

        If cEndpoint IsNot Nothing Then
            LogUserAction($"{"TransferToEndpointExecute"} - {cEndpoint.Uri}.")
            TransferCall(cEndpoint)
        End If
    End Sub

    Private Function CanTransferToEndpointExecute() As Boolean
        Return True
    End Function


    Public ReadOnly Property TransferToEndpoint() As System.Windows.Input.ICommand
        Get
            ' The generic RelayCommand(Of Object) lets a binding pass the target endpoint as the
            ' CommandParameter.
            Return New MicroMvvm.RelayCommand(Of Object)(AddressOf TransferToEndpointExecute, AddressOf CanTransferToEndpointExecute)

        End Get
    End Property

    ''' <summary>
    ''' Copies the friendly orbit number to the clipboard only when it is non-empty. Any exception
    ''' from the clipboard is discarded.
    ''' </summary>
    Private Sub CopyCallParkNumberExecute()
        LogUserAction($"{"CopyCallParkNumberExecute"}")
        Try
            If Not String.IsNullOrEmpty(FriendlyOrbit) Then
                My.Computer.Clipboard.SetText(FriendlyOrbit)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanCopyCallParkNumberExecute() As Boolean
        Dim retVal As Boolean = False
        Try
            If Not String.IsNullOrEmpty(FriendlyOrbit) Then retVal = True
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function

    Public ReadOnly Property CopyCallParkNumber() As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf CopyCallParkNumberExecute, AddressOf CanCopyCallParkNumberExecute)
        End Get
    End Property

    ''' <summary>
    ''' True if the video channel can start, connect, stop or disconnect. A missing VideoChannel
    ''' gives False for each check, and so does any exception.
    ''' </summary>
    Private Function CanStartStopVideoExecute() As Boolean
        Dim retVal As Boolean = False
        Try
            If VideoChannel?.CanInvoke(Microsoft.Lync.Model.Conversation.AudioVideo.ChannelAction.Start) = True _
                OrElse VideoChannel?.CanInvoke(Microsoft.Lync.Model.Conversation.AudioVideo.ChannelAction.Connect) = True _
                OrElse VideoChannel?.CanInvoke(Microsoft.Lync.Model.Conversation.AudioVideo.ChannelAction.Stop) = True _
                OrElse VideoChannel?.CanInvoke(Microsoft.Lync.Model.Conversation.AudioVideo.ChannelAction.Disconnect) = True Then

                retVal = True
            End If
        Catch ex As Exception
            retVal = False
        End Try
        Return retVal
    End Function
#End Region

End Class
