' Drives a conversation's live timers and the IM consult transfer flow, and exposes them as
' bindable properties and commands. ThreadTask starts a one-shot System.Threading.Timer, and
' Timer_Callback re-arms it after each run, so ticks come about every 500 ms and never overlap.
' Each tick recomputes hold and call seconds from _TimeStartHold and _TimeStartCall, updates the
' captions, flashes the hold brush and moves IMConsultState to Timeout when a consult waits too
' long. SetIMConsultProperties must run before any consult response arrives: it stamps the start
' time, the transferor and the Waiting state that the timer and HandleIMConsultTransferResponse
' read. Transfer completes either automatically from a response or through the
' IMConsultTransferManual command.
Option Explicit On

Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Media
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports MicroMvvm
Imports NLog
Imports Humanizer
Imports System.Threading.Tasks
Imports LocalizedResources
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports MahApps.Metro.Controls.Dialogs

Partial Public Class ConversationViewModel
    Inherits ObservableObject

#Region "TopLevelConvProperties"

#Region "Fields"

#End Region


#Region "Private Methods"
    ''' <summary>
    ''' Both the target contact and its chosen endpoint must be set, so the command stays disabled
    ''' until a consult has started and has not been denied.
    ''' </summary>
    Private Function CanIMConsultCompleteTransfer() As Boolean
        Return ContactTransferringTo IsNot Nothing AndAlso IMConsultTransferorEndpoint IsNot Nothing
    End Function

    ''' <summary>
    ''' Seeds the elapsed counters at once so bindings show values before the first tick, then
    ''' creates a timer whose period of -1 makes it fire only once, after 500 ms.
    ''' </summary>
    Private Sub ThreadTask()
        SecondsElapsed = DateDiff(DateInterval.Second, _TimeStartHold, Now)
        TotalCallSecondsElapsed = DateDiff(DateInterval.Second, _TimeStartCall, Now)
        trd_timer = New Timer(AddressOf Timer_Callback, Nothing, 500, -1)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so UI-bound work such as brush changes goes through the
    ''' dispatcher. Any exception is logged and swallowed, and then the timer is not re-armed.
    ''' </summary>
    Private Sub Timer_Callback(ByVal timerState As Object)

        Try
            ' DateDiff with DateInterval.Second counts second boundaries crossed, so 10:00:00.9 to
            ' 10:00:01.1 gives 1.
            SecondsElapsed = DateDiff(DateInterval.Second, _TimeStartHold, Now)
            TotalCallSecondsElapsed = DateDiff(DateInterval.Second, _TimeStartCall, Now)

            ' Hold alerts are evaluated only while audio is connected or the conversation is
            ' parked.
            If (AVModality.State = ModalityState.Connected OrElse LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Parked) Then
                'Fire Hold Warning Timer
                If SecondsElapsed = My.Settings.HoldTimeAlertWarningSeconds Then
                    ' The warning uses equality, so it fires only on the ticks where the count
                    ' equals the setting exactly. With two ticks per second, it usually fires
                    ' twice in a row.
                    If My.Settings.HoldTimeAlertEnabled Then
                        If MainViewModel.Current.Duration.TimeSpan.Seconds > 0 Then
                            Me.HoldTimerStatus = HoldTimerStates.Warn
                        End If
                    End If
                End If


                'Fire Hold Critical flashing warning
                If SecondsElapsed > My.Settings.HoldTimeAlertCriticalSeconds Then
                    ' Past the critical threshold every tick toggles the brush, so it alternates
                    ' red and white about every 500 ms. The status is also forced back to Normal,
                    ' which clears the Warn state.
                    If My.Settings.HoldTimeAlertEnabled Then
                        Application.Current.Dispatcher.Invoke(Sub()
                                                                  Me.InvertBrush()
                                                              End Sub)
                        If Me.HoldTimerStatus <> HoldTimerStates.Normal Then
                            Me.HoldTimerStatus = HoldTimerStates.Normal
                        End If
                    End If
                End If

            End If


            ' The consult timeout only applies to a consult that is still Waiting. For example,
            ' with a warning setting of 30 and a consult started at 10:00:00, the tick at 10:00:30
            ' moves the state to Timeout.
            If (Me.TransferFailedType = AttendantPro.TransferFailedType.IMConsult AndAlso
                Me.IMConsultState = IMConsultStates.Waiting) Then
                If (DateDiff(DateInterval.Second, _TimeStartIMConsult, Now) >= My.Settings.IMConsult_WarningTimeSeconds) Then
                    Me.IMConsultState = IMConsultStates.Timeout
                End If
            End If

            Dim lholdingcaptionTimeSpan As TimeSpan = TimeSpan.FromSeconds(SecondsElapsed)
                ' Ended or invalid conversations keep only the hold caption and flashing up to
                ' date. They re-arm the timer and leave early, skipping the in-call caption and
                ' the call-length check below.
                Select Case LyncConversation.State
                    Case Microsoft.Lync.Model.Conversation.ConversationState.Invalid, Microsoft.Lync.Model.Conversation.ConversationState.Inactive, Microsoft.Lync.Model.Conversation.ConversationState.Terminated
                        Try
                            ' A non-empty FriendlyOrbit marks a call that was parked, so its
                            ' caption stays Parked even after the conversation ends.
                            If Not String.IsNullOrWhiteSpace(Me.FriendlyOrbit) Then
                                Me.CallTimeCaption = LocalizedResources.LocalizedStrings._CallStatus_Parked
                            End If
                            Me.HoldingCaption = ParseTimespanToMinuteSecond(lholdingcaptionTimeSpan)
                            If SecondsElapsed > My.Settings.HoldTimeAlertCriticalSeconds Then
                                'Fire Hold Critical flashing warning
                                If My.Settings.HoldTimeAlertEnabled Then
                                    If Application.Current IsNot Nothing Then
                                        Application.Current.Dispatcher.Invoke(Sub()
                                                                                  Me.InvertBrush()
                                                                              End Sub)
                                        If Me.HoldTimerStatus <> HoldTimerStates.Normal Then
                                            Me.HoldTimerStatus = HoldTimerStates.Normal
                                        End If
                                    End If
                                End If
                            End If
                            ' The null-conditional covers a timer field already cleared. The catch
                            ' covers one already disposed.
                            trd_timer?.Change(500, -1)
                        Catch ex As ObjectDisposedException
                            ' When the user hangs up the timer may already be disposed and Timer.Change throws an ObjectDisposedException.
                        End Try

                        Exit Sub
                    ' Live conversations show Parked or Holding depending on whether the
                    ' conversation is parked.
                    Case Else

                        Dim callState As String = String.Empty
                        If Me.LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Parked Then
                            callState = LocalizedResources.LocalizedStrings._CallStatus_Parked
                        Else
                            callState = LocalizedResources.LocalizedStrings._CallStatus_Holding
                        End If


                        Me.CallTimeCaption = callState
                        Application.Current.Dispatcher.Invoke(
                        Sub()
                            ' Nothing for a TimeSpan is TimeSpan.Zero, so the caption is not
                            ' rewritten while zero seconds have elapsed.
                            If lholdingcaptionTimeSpan <> Nothing Then
                                Me.HoldingCaption = ParseTimespanToMinuteSecond(lholdingcaptionTimeSpan)
                            End If

                        End Sub)

                End Select



            ' The call duration caption and the restricted-length disconnect are only handled once
            ' the conversation has a self participant.
            If Me.LyncConversation.SelfParticipant IsNot Nothing Then

                Dim linCallTimeSpan As TimeSpan = TimeSpan.FromSeconds(TotalCallSecondsElapsed)


                Me.InCallTimeCaption = ParseTimespanToMinuteSecond(linCallTimeSpan)

                'the following code handles trial versioning and will hold off. Almost all development effort was focused on call controls. Not trial protection.
                If linCallTimeSpan.Seconds > 30 AndAlso Not Me.AVModality.State = ModalityState.NotAvailable AndAlso Me.RestrictCallLength Then
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Try
                                                                  LogUserAction("Invoke Disconnect because of expired trial or invalid key.")
                                                                  Me.InvokeDisconnect()
                                                              Catch ex As Exception

                                                              End Try
                                                          End Sub)
                End If

            End If


            ' Re-arming last means the next 500 ms is counted after this tick's work, whatever its
            ' length.
            Try
                trd_timer?.Change(500, -1)
            Catch ex As ObjectDisposedException
                ' When the user hangs up the timer may already be disposed and Timer.Change throws an ObjectDisposedException.
            End Try
        Catch ex As Exception
            logger.Error(ex, $"An error in {NameOf(Timer_Callback)}")
        End Try
    End Sub

#End Region

#Region "Bindings"

#Region "Conference Conversations"


    ''' <summary>
    ''' The setter is private, so only this class starts the countdown. Bindings learn of changes
    ''' through the raised notification.
    ''' </summary>
    Public Property CountDownToClose As Boolean
        Get
            Return _countdownToClose
        End Get
        Private Set(value As Boolean)


            _countdownToClose = value
            Me.RaisePropertyChanged("CountDownToClose")
        End Set
    End Property

    ''' <summary>
    ''' The conversation stays open if it is pinned until it ends, or if it may not be removed.
    ''' </summary>
    Public ReadOnly Property KeepOpen As Boolean
        Get
            Return Me.KeepOpenTillConvEnds OrElse Not Me.AllowedToBeRemoved
        End Get
    End Property

    ''' <summary>
    ''' The comparison is by reference against Brushes.White. Any other brush, including one never
    ''' set, becomes White on the first call, so the flash starts from white.
    ''' </summary>
    Public Sub InvertBrush()

        If Me.HoldBrush Is Brushes.White Then
            Me.HoldBrush = Brushes.Red
        Else
            Me.HoldBrush = Brushes.White
        End If

    End Sub

    ''' <summary>
    ''' Set to Warn by the warning check in Timer_Callback and reset to Normal during critical
    ''' flashing.
    ''' </summary>
    Public Property HoldTimerStatus As HoldTimerStates
        Get
            Return _holdTimerStatus
        End Get
        Set(value As HoldTimerStates)
            _holdTimerStatus = value
            Me.RaisePropertyChanged("HoldTimerStatus")
        End Set
    End Property
#End Region

#Region "dtmf"
    ''' <summary>
    ''' Sends each character as a tone, blocking the calling thread while it waits. A comma pauses 2
    ''' seconds, and tones after the first are spaced by 180 ms. For example, "1,23" sends 1, waits
    ''' 2000 ms, then waits 180 ms before 2 and again before 3.
    ''' </summary>
    Friend Sub SendDTMF(dtmf As String)
        Try
            logger.Trace($"{NameOf(SendDTMF)}-Enter")


            If Me.AudioChannel IsNot Nothing Then
                ' If the audio channel is missing or cannot send DTMF right now, the whole string
                ' is dropped without an error.
                Dim cansenddtnf As Boolean = Me.AudioChannel.CanInvoke(ChannelAction.BeginSendDtmf)
                logger.Trace("  Can Send DTMF: {0}", cansenddtnf)
                If cansenddtnf Then
                    LogConversationToNLog($"SendDTMF  DTMF string: {dtmf}", LogLevel.Info, LoggingHelper.LogSource.Sub)
                    Dim dtnfPosition As Integer = 0
                    For Each strdtnf As Char In dtmf
                        If strdtnf = "," Then
                            Threading.Thread.Sleep(2000)
                        Else

                            If dtnfPosition > 0 Then
                                System.Threading.Thread.Sleep(180)
                            End If
                            dtnfPosition = dtnfPosition + 1
                            ' Letters are mapped to keypad digits first. Characters that map to
                            ' nothing or whitespace are skipped, but they still count toward the
                            ' 180 ms spacing.
                            Dim translatedDTMFToneFromLetter As String = ConvertLetterToDTMF.ConvertLettersToDTMFString(strdtnf)
                            logger.Debug($"SendDTMF  From User: {strdtnf}  To Lync: {translatedDTMFToneFromLetter}")
                            If Not String.IsNullOrWhiteSpace(translatedDTMFToneFromLetter) Then Me.AudioChannel.BeginSendDtmf(translatedDTMFToneFromLetter, Nothing, vbNull)
                        End If

                    Next
                End If
            End If
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "SendDTMF")
        Finally
            logger.Trace($"{NameOf(SendDTMF)}-Exit")
        End Try
    End Sub
#End Region

#End Region

#Region "IMConsult"
#Region "Fields"
#End Region

#Region "Bindings"
    ''' <summary>
    ''' No change notification is raised, so bindings will not see updates after their first read.
    ''' </summary>
    Public Property IMConsultNumber As Integer
        Get
            Return _IMConsultNumber
        End Get
        Set(value As Integer)
            _IMConsultNumber = value
        End Set
    End Property

    Public Property IMConsultState As IMConsultStates
        Get
            Return _imConsultState
        End Get
        Set(value As IMConsultStates)
            _imConsultState = value
            Me.RaisePropertyChanged("IMConsultState")
        End Set
    End Property

    Public Property IMConsultStateColor As String
        Get
            Return _imConsultStateColor
        End Get
        Set(value As String)
            _imConsultStateColor = value
            Me.RaisePropertyChanged("IMConsultStateColor")
        End Set
    End Property

    ''' <summary>
    ''' Joins every IM message text with newlines, giving an empty string when there are none.
    ''' </summary>
    Public ReadOnly Property IMConsultTransferorMessages_All As String
        Get
            Return String.Join(vbNewLine, Me.IMMessages.Select(Function(m) m.Message))
        End Get
    End Property
    Public ReadOnly Property IMConsultTransferorMessages_Last As String
        Get
            ' Null when there are no IM messages.
            Return Me.IMMessages.LastOrDefault?.Message
        End Get
    End Property

    ''' <summary>
    ''' Null means no transfer target. CanIMConsultCompleteTransfer and the tooltip both depend on
    ''' it.
    ''' </summary>
    Public Property IMConsultTransferorEndpoint As ContactEndpoint
        Get
            Return _imConsultTransferorEndpoint
        End Get
        Private Set(value As ContactEndpoint)
            _imConsultTransferorEndpoint = value
            Me.RaisePropertyChanged("IMConsultTransferorEndpoint")
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Records what kind of transfer failed and to whom. Timer_Callback checks the type for the
    ''' IMConsult timeout.
    ''' </summary>
    Friend Sub SetTransferor(contact As ContactViewModel, failType As TransferFailedType)
        Me.TransferFailedType = failType
        Me.ContactTransferringTo = contact
    End Sub

    Friend Sub SetIMConsultProperties(lContactViewModel As ContactViewModel, iMConsult As TransferFailedType, consultNumber As Integer)
        ' The start time is stamped first because the timeout check in Timer_Callback measures
        ' from it. Waiting is set last, after the transferor and endpoint exist.
        Me._TimeStartIMConsult = Date.Now
        Me.IMConsultNumber = consultNumber
        Me.SetTransferor(lContactViewModel, TransferFailedType.IMConsult)
        Me.IMConsultTransferorEndpoint = lContactViewModel.GetContactEndpoint(GetContactDoubleClickCallType(lContactViewModel))
        Me.IMConsultState = IMConsultStates.Waiting
    End Sub

    ''' <summary>
    ''' The action must be numeric text of an IMConsultTransferResponse value, because it is
    ''' converted to a number before any branch. Denied clears the endpoint, which disables the
    ''' manual transfer command.
    ''' </summary>
    Friend Sub HandleIMConsultTransferResponse(action As String)
        If CType(action, Double) = AttendantPro.IMConsultTransferResponse.Denied Then
            Me.IMConsultState = IMConsultStates.Denied
            Me.IMConsultTransferorEndpoint = Nothing
        Else
            Dim consultContact As ContactViewModel = Me.ContactTransferringTo
            ' Accepted and Voicemail both need the consult target. Without one, the response is
            ' ignored.
            If consultContact Is Nothing Then Exit Sub
            Select Case action
                Case CType(AttendantPro.IMConsultTransferResponse.Accepted, Integer)
                    Me.IMConsultState = IMConsultStates.Accepted
                    Me.IMConsultTransferorEndpoint = consultContact.GetContactEndpoint(AttendantPro.HelperFunctions.GetContactDoubleClickCallType(consultContact))
                ' Voicemail targets the contact's voicemail endpoint instead of the double-click
                ' call type, which also makes the tooltip read as a voicemail transfer.
                Case CType(AttendantPro.IMConsultTransferResponse.Voicemail, Integer)
                    Me.IMConsultState = IMConsultStates.Voicemail
                    Me.IMConsultTransferorEndpoint = consultContact.GetContactEndpoint(ContactCallType.Voicemail)
            End Select

            ' Automatic transfer also runs for responses that match neither Accepted nor
            ' Voicemail. Those responses leave the state and endpoint unchanged.
            If My.Settings.IMConsult_EnableAutomaticTransfer Then
                Me.IMConsultTransferCall()
            End If
        End If



    End Sub

    ''' <summary>
    ''' The Dehumanize form of the text (PascalCase, without spaces) goes into IMConsultPrivateIM,
    ''' while the original text is sent. Add returns the collection that is stored back.
    ''' </summary>
    Friend Function SendInitialIMConsultMessage(message As String) As Task
        IMConsultPrivateIM = IMConsultPrivateIM.Add(message.Dehumanize)
        Return SendMessageAsync(message, False)
    End Function

    Friend Function SendInitialIMConsultMessage(contents As IDictionary(Of InstantMessageContentType, String)) As Task
        ' Null-conditionals cover a null dictionary or a missing plain-text value, but the indexer
        ' still throws if the PlainText key is absent.
        IMConsultPrivateIM = IMConsultPrivateIM.Add(contents?(InstantMessageContentType.PlainText)?.Dehumanize)
        Return SendMessageAsync(contents, False)
    End Function

    Public Property IMConsultTransferConvID As String
        Get
            Return _imConsultTransferConvID
        End Get
        Set(value As String)
            _imConsultTransferConvID = value
            Me.RaisePropertyChanged("IMConsultTransferConvID")
        End Set
    End Property

    Public Property IMConsultTransferConversation As ConversationViewModel
        Get
            Return _imConsultTransferConversation
        End Get
        Set(value As ConversationViewModel)
            _imConsultTransferConversation = value
            Me.RaisePropertyChanged("IMConsultTransferConversation")
        End Set
    End Property
#End Region


#Region "Transferor"

    ''' <summary>
    ''' Shows "Voicemail" for a voicemail endpoint, otherwise the target's display name, which may
    ''' be empty when no target is set.
    ''' </summary>
    Public ReadOnly Property IMConsultTransferTooltip As String
        Get
            If Me.IMConsultTransferorEndpoint?.Type = ContactEndpointType.VoiceMail Then
                Return String.Format(LocalizedResources.LocalizedStrings._TransferTo, LocalizedResources.LocalizedStrings._Voicemail)
            Else
                Return String.Format(LocalizedResources.LocalizedStrings._TransferTo, Me.ContactTransferringTo?.DisplayName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Errors from completing the transfer are logged here, not raised to the command caller.
    ''' </summary>
    Private Sub IMConsultTransferManualExecute()
        Try
            LogUserAction($"IMConsultTransferManualExecute")
            Me.CompleteIMConsultTransfer(False)
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "IMConsultTransferManualExecute")
        End Try

    End Sub

    Private Function CanIMConsultTransferManualExecute() As Boolean
        Return CanIMConsultCompleteTransfer()
    End Function

    ''' <summary>
    ''' A new RelayCommand is built on each read. Its CanExecute follows
    ''' CanIMConsultCompleteTransfer.
    ''' </summary>
    Public ReadOnly Property IMConsultTransferManual As ICommand
        Get
            Return New RelayCommand(AddressOf IMConsultTransferManualExecute, AddressOf CanIMConsultTransferManualExecute)
        End Get
    End Property


#End Region

#Region "Messaging"

    Public Property NextIMMessage As String
        Get
            Return _NextIMMessage
        End Get
        Set(value As String)
            _NextIMMessage = value
            Me.RaisePropertyChanged("NextIMMessage")
        End Set
    End Property

    ''' <summary>
    ''' The send is started but not awaited, so the input box clears at once. Errors inside the task
    ''' are not caught here. Empty text is not sent.
    ''' </summary>
    Private Sub SendIMMessageExecute()
        Try
            LogUserAction($"{NameOf(SendIMMessageExecute)}: Message: {Me.NextIMMessage}")
            If Not String.IsNullOrEmpty(Me.NextIMMessage) Then
                SendMessageAsync(Me.NextIMMessage, True)
                NextIMMessage = String.Empty
            End If
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, NameOf(SendIMMessageExecute))
        End Try
    End Sub

    Private Function CanSendIMMessageExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Always executable. Empty input is filtered inside the execute method instead.
    ''' </summary>
    Public ReadOnly Property SendIMMessage As ICommand
        Get
            Return New RelayCommand(AddressOf SendIMMessageExecute, AddressOf CanSendIMMessageExecute)
        End Get
    End Property
#End Region
#End Region

#End Region

End Class
