' Reacts to audio/video state changes of a conversation by hiding call toasts, minimizing the
' conversation window, filling the call detail record and running timers, and it lets the user
' toggle video. Each state event first runs the optional window suppression, then
' SetConversationState, then a branch on the new state, and last raises ViewStatusChanged. Flags
' such as call_toast_suppressed, call_window_suppressed, callconnected and
' mainwindowalreadyfocused persist between events, so some actions happen only once. The ringing,
' holding and forwarding stopwatches are shared with the rest of the class and are stopped or
' summed here.
Imports System.Text.RegularExpressions
Imports TalsaRen
Imports TalsaRen.Model
Imports AttendantPro.LyncHelper
Imports Norratra.Office365.Calendar
Imports MicroMvvm
Imports Microsoft.Graph
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports Microsoft.Win32
Imports NLog

Partial Public Class ConversationViewModel
    Inherits ObservableObject

#Region "Automation and calling Methods"

    ''' <summary>
    ''' Being Async Sub, the handler returns to the event source at the first Await in the Notified
    ''' branch, and the closing RaiseEvent runs only after the forwarding awaits resume.
    ''' </summary>
    Private Async Sub AVModality_ModalityStateChanged(sender As Object, e As ModalityStateChangedEventArgs)
        ' States are padded to 20 characters so successive log lines align in columns.
        LogEvent("AVModality_ModalityStateChanged", $"OldState: {e.OldState.ToString.PadRight(20)} NewState: {e.NewState.ToString.PadRight(20)} StatusCode: {e.StatusCode} {Date.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff")}")
        If (Not call_toast_suppressed) Then
            If My.Settings.SuppressCallToast Then
                Try
                    ' Every top-level window whose class matches the pattern is hidden. The flag
                    ' is set only when at least one handle is found, so later events retry if the
                    ' toast does not exist yet. Errors are ignored.
                    Dim toastWindows As New FindWindow(IntPtr.Zero, 0, New Regex("LyncToastWindowClass"), Nothing)
                    For Each handle In toastWindows.Handles
                        Call ShowWindow(handle, Win32Interop.ShowWindowEnum.Hide)
                        call_toast_suppressed = True
                    Next
                Catch ex As Exception
                End Try
            End If
        End If
        If (Not call_window_suppressed) Then
            If My.Settings.SuppressCallWindow Then
                Try
                    ' Only audio-only calls are minimized. The flag is set only on Connected, so
                    ' the window is minimized again on each earlier event until the call connects.
                    If IsItOnlyAudioCall(LyncConversation) Then
                        Dim cw As Extensibility.ConversationWindow = _mvm.GetConversationWindowFromConversation(LyncConversation)
                        If Not cw Is Nothing Then
                            Dim ch As IntPtr = cw.Handle
                            If ch <> IntPtr.Zero Then
                                Call ShowWindow(ch, Win32Interop.ShowWindowEnum.Minimize)
                                If e.NewState = ModalityState.Connected Then call_window_suppressed = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        SetConversationState()
        Select Case e.NewState
            Case ModalityState.Notified
                incomingcall = True
                ' Notified sets the direction to inbound and Connecting sets it to outbound, but
                ' only while it is still NotSet, so whichever state arrives first decides.
                If Direction = CallDirection.NotSet Then Direction = CallDirection.Inbound : cdr.CallDirection = "IN"
                Dim d As New ConversationDetails(Me)
                cdr.CallerUri = d.FromNumber
                ' The call is forwarded only if the setting is on, forwarding is allowed, a
                ' routing rule exists and the call is represented as Delegate. Otherwise the CRM
                ' lookup and main window focusing run instead.
                If My.Settings.IntelligentCallRouting_Enabled AndAlso AVModality.CanInvoke(ModalityAction.InviteParticipants) AndAlso (MyCallRoutingRule IsNot Nothing) AndAlso (RepresentedByType = RepresentationEnum.Delegate) Then
                    ' Only the first entry of ForwardToList is used as the forward target.
                    Dim fu = MyCallRoutingRule.ForwardToList(0)
                    logger.Trace($"Call Router: ForwardToUser uri: {fu?.Uri}, endpoint type: {fu?.EndpointType}")
                    Dim cv = Await MainViewModel.Current.GetContact(fu?.Uri)
                    If cv Is Nothing Then
                        ' If the contact is not known, a search is tried and its first result is
                        ' used. If neither yields a contact, or no endpoint is found, the call is
                        ' not forwarded and no CRM lookup runs.
                        Dim lcv = Await MainViewModel.Current.SearchForUnknownSourceContacts(fu?.Uri, Threading.CancellationToken.None)
                        cv = lcv?(0)
                    End If
                    If cv IsNot Nothing Then
                        Await cv.Initialization
                        Dim ce = Await cv.GetContactEndpointAsync(fu.EndpointType)
                        If ce IsNot Nothing Then
                            logger.Trace("Call Router: Retrieved contact endpoint. Starting to foward.")
                            Await AVModality.ForwardAsync(ce)
                            ' ForwardingStopWatch is started elsewhere. Its elapsed time is logged
                            ' before it is stopped.
                            logger.Debug("Call Router: Time elapsed till foward: {0}", ForwardingStopWatch.Elapsed)
                            ForwardingStopWatch.Stop()
                        End If
                    End If
                Else
                    GetCRMContacts()
                    If Not mainwindowalreadyfocused Then
                        If My.Settings.FocusOnIncomingCall Then
                            ' The flag is set before focusing so that later Notified events do not
                            ' steal focus again.
                            mainwindowalreadyfocused = True
                            ' Dispatcher.Invoke runs the UI work synchronously on the UI thread,
                            ' because the event may arrive on another thread.
                            Application.Current.Dispatcher.Invoke(Sub() SetFocusToMainWindow())
                        End If
                    End If
                End If


            Case ModalityState.Disconnected
                ' The window is reactivated only for an audio-only call that never connected and
                ' during which the main window was active when the call came in.
                If mainWindowActiveOnIncomingCall AndAlso IsItOnlyAudioCall(LyncConversation) AndAlso (Not callWasConnected) Then Application.Current.Dispatcher.Invoke(Sub() ActivateWindow())
                If incomingcall Then _mvm.ClearConsultTransfers_AllCalls()

            Case ModalityState.Connecting
                If Direction = CallDirection.NotSet Then Direction = CallDirection.Outbound : cdr.CallDirection = "OUT"
                Dim d As New ConversationDetails(Me)
                cdr.CallerUri = d.FromNumber
                cdr.CallerName = d.FromName
                cdr.CalleeName = d.ToName
                cdr.CalleeUri = d.ToNumber
                ' Ring time is captured here without stopping the stopwatch. Connected later
                ' overwrites it with the final value.
                cdr.RingTime = RingingStopWatch.Elapsed
                GetCRMContacts()
            Case ModalityState.Notifying
                If IsRepresentedCall Then
                    If RepresentedByType = RepresentationEnum.ACD Then
                        ' RGSisConnecting marks an ACD-routed call that is ringing. Connected
                        ' clears it.
                        RGSisConnecting = True
                    End If
                End If
            Case ModalityState.Connected
                ConversationTransferState = ConversationTransferStateEnum.None
                RGSisConnecting = False
                callWasConnected = True
                ' The start time is set only on the first connection, so returning from hold
                ' (OnHold to Connected) does not reset it.
                If Not callconnected Then
                    callconnected = True
                    _TimeStartCall = Now
                End If
                Dim d = New ConversationDetails(Me)
                cdr.CalleeName = d.ToName
                cdr.CalleeUri = d.ToNumber
                cdr.CallerName = d.FromName
                cdr.CallerUri = d.FromNumber

                cdr.TransferredByType = RepresentedByType.ToString
                cdr.TransferredBy = RepresentedByURI
                cdr.Connected = True
                ' A null stopwatch makes the condition Nothing, which If treats as False. For
                ' example, a 10-second hold followed by resuming adds 10 seconds to HoldTime.
                If RingingStopWatch?.IsRunning Then
                    cdr.RingTime = RingingStopWatch.Elapsed
                    RingingStopWatch.Stop()
                End If
                If HoldingStopWatch?.IsRunning Then
                    cdr.HoldTime += HoldingStopWatch.Elapsed
                    HoldingStopWatch.Stop()
                End If
                Application.Current.Dispatcher.Invoke(Sub() PlayTimeSound(True))
                ' A queued DTMF string is sent once on connect and then cleared, so a later
                ' reconnect does not resend it.
                If Not String.IsNullOrEmpty(DTMF_SendOnConnect) Then
                    LogUserAction($"Send DTMF on Connect   {DTMF_SendOnConnect}")
                    SendDTMF(DTMF_SendOnConnect)
                    DTMF_SendOnConnect = String.Empty
                End If
            Case ModalityState.OnHold
                ' When the setting is on, hold clears the transfer mode unless a consultative
                ' transfer is in progress.
                If My.Settings.ClearTransferModeOnHold Then If Not ConversationTransferState = ConversationTransferStateEnum.ConsultativeTransfer Then ConversationTransferState = ConversationTransferStateEnum.None
                ' Each hold gets a fresh stopwatch, and its time is added to HoldTime at Connected
                ' or Disconnecting.
                HoldingStopWatch = Stopwatch.StartNew()
                _TimeStartHold = Date.Now
                HoldBrush = Brushes.White
                HoldTimerStatus = HoldTimerStates.Normal
                Application.Current.Dispatcher.Invoke(Sub() StartHoldWarningTimer())


            Case ModalityState.Disconnecting

                ' When a represented call goes straight from Notified to Disconnecting, reflection
                ' reads a private event data field. A property under a fixed numeric key is passed
                ' on as the user who retrieved the call. Failures are only logged.
                If (e.OldState = ModalityState.Notified) AndAlso (Me.IsRepresentedCall) Then
                    Try
                        Dim ht As Object = e?.GetPrivateFieldValue(Of Object)("m_inn_ModalityStateChangedEventData")?.Properties
                        If ht?.ContainsKey(1074528258) Then
                            Dim val As String = ht.Item(1074528258)
                            SetCallRetrievedBy(CallRetrieveTypeEnum.ForkedCallAnsweredbyAnotherUser, val)
                        End If
                    Catch ex As Exception
                        logger.Error(ex, "Error getting who call was answered by.")
                    End Try
                End If
                If e.OldState = ModalityState.Notified Then
                    ' One specific status code is reported to CallerEndedCall. Any other code goes
                    ' on without it.
                    If e.StatusCode = 15910716 Then CallerEndedCall(e.StatusCode)
                    Dim d As New ConversationDetails(Me)
                    cdr.Connected = False
                    cdr.CalleeName = d.ToName
                    cdr.CalleeUri = d.ToNumber
                    cdr.CallerName = d.FromName
                    ' A CallerUri already filled at Notified is kept, and the details are used
                    ' only when it is blank.
                    If String.IsNullOrWhiteSpace(cdr.CallerUri) Then cdr.CallerUri = d.FromNumber
                    If RingingStopWatch?.IsRunning Then
                        cdr.RingTime = RingingStopWatch.Elapsed
                        RingingStopWatch.Stop()
                    End If
                End If

                ' Any hold still running is added before DisconnectCall, whatever the previous
                ' state was.
                If HoldingStopWatch?.IsRunning Then
                    cdr.HoldTime += HoldingStopWatch.Elapsed
                    HoldingStopWatch.Stop()
                End If
                DisconnectCall()

        End Select
        ' This is raised after every state event, including after the forwarding awaits finish.
        RaiseEvent ViewStatusChanged(Me, New ConversationViewStatusChangedEventArgs)
    End Sub

    ''' <summary>
    ''' The first permitted action wins, in the order resume, start, pause, stop. So a paused
    ''' channel is resumed rather than stopped, and a null VideoChannel does nothing.
    ''' </summary>
    Private Async Sub StartStopVideoExecute()
        LogUserAction("StartStopVideoExecute")
        Try
            If VideoChannel?.CanInvoke(ChannelAction.Resume) Then
                Await VideoChannel.ResumeAsync()
            ElseIf VideoChannel?.CanInvoke(ChannelAction.Start) Then
                Await VideoChannel.StartAsync()
            ElseIf VideoChannel?.CanInvoke(ChannelAction.Pause) Then
                Await VideoChannel.PauseAsync()
            ElseIf VideoChannel?.CanInvoke(ChannelAction.Stop) Then
                Await VideoChannel.StopAsync()
            End If
        Catch ex As Exception
            logger.Error(ex, "Error starting, resuming, pausing or stopping the video channel.")
        End Try
    End Sub

#End Region

End Class
