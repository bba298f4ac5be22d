' Handles the main view model's call requests and the commands the UI binds to. StartCall either
' opens a new audio call, optionally under a selected delegate, or consumes a conversation's
' pending transfer state to run a blind, safe or add-participant transfer. HandleConsultTransfer
' joins a checked held call with the current one. Callback reminders fill a settings template and
' hand it to the e-mail helper, and contact-group edits use the ContactManager's Begin/End async
' pairs. Update download and install events feed a status string and the UpdatingApp and
' UpdateAvailable flags, and each command property returns a new RelayCommand over an
' Execute/CanExecute pair.
Option Explicit On

Imports Microsoft.Lync.Model.Conversation
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports Microsoft.Lync.Model
Imports MicroMvvm
Imports System.Text

Imports System.Security
Imports System.Security.Permissions
Imports Humanizer
Imports Infralution.Localization.Wpf
Imports System.Configuration
Imports System.Windows
Imports System.Windows.Input

Imports System.Windows.Markup
Imports System.Windows.Media.Animation

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Handle Call Requests"
    ''' <summary>
    ''' Dials the given endpoints, or transfers a conversation to the first endpoint when
    ''' TransferCallIfChecked is set and a conversation is in a transfer state; the other endpoints
    ''' are used only for a new call. Each tuple pairs an endpoint with its contact view model,
    ''' which may be Nothing. DTMF is stored on the new conversation so it can be sent once the call
    ''' connects. Every failure ends in the logged catch, including an empty list when a transfer
    ''' reads its first item.
    ''' </summary>
    Public Sub StartCall(endpoints As List(Of Tuple(Of ContactEndpoint, ContactViewModel)),
                         TransferCallIfChecked As Boolean,
                         DTMF As String)

        logger.Trace("StartCall ContactEndpoint")

        Try
            ' prevent rapid dialing
            If Math.Round((Now.Ticks - Me._LastOutboundCallTime) / 100000, 0) < 500 Then 'A tick = 1 / 10000000 second for a datetime value.
                logger.Trace("Call Debounce. Too many calls too close together.")
                Exit Sub
            End If


            ' handle blind and safe transfers
            Dim TransferCVM As ConversationViewModel
            If TransferCallIfChecked Then
                Dim TransferToEndpoint As ContactEndpoint = endpoints(0).Item1
                ' Runs before the state lookup below, so a pending transfer aimed at a voicemail
                ' endpoint has already been switched to blind when its state is read.
                ForceTransferToVoicemailToBlind(TransferToEndpoint)
                ' If no conversation qualifies this is Nothing, and the request falls through to a
                ' new outbound call even though a transfer was asked for.
                TransferCVM = Me(ConsultState.OtherThanConsult)
            Else
                TransferCVM = Nothing
            End If

            If TransferCVM Is Nothing Then
                ' Calls go under the signed-in user's conversation manager unless a delegate is
                ' selected.
                Dim dg As ConversationManager = client.ConversationManager
                If Me.SelectedDG IsNot Nothing Then
                    ' start the conversation under a delegate
                    dg = Me.SelectedDG

                    ' once start the conversation under a delegate, re-select back myself
                    If My.Settings.RevertToMyselfAfterCall Then
                        ' The delegate's manager is already held in dg, so reverting the selection
                        ' here doesn't move this call back to the user.
                        SetDefaultDelegateClient()
                    End If

                End If

                Dim newConv As Microsoft.Lync.Model.Conversation.Conversation = dg.AddConversation()


                ' Wraps the new conversation in a view model before any participants are added.
                Dim pendingMainVM As ConversationViewModel = CreateConversationAndRegisterEvents(newConv)

                ' If adding participants isn't allowed, the conversation is left as created, with
                ' no participants and no connect.
                If pendingMainVM.LyncConversation.CanInvoke(Microsoft.Lync.Model.Conversation.ConversationAction.AddParticipant) Then

                    For Each tup As Tuple(Of ContactEndpoint, ContactViewModel) In endpoints
                        pendingMainVM.LyncConversation.AddParticipant(tup.Item1)
                    Next

                    pendingMainVM.DTMF_SendOnConnect = DTMF

                    ' Connect is invoked only when the audio/video modality allows it, and the
                    ' debounce stamp is taken just before.
                    If pendingMainVM.LyncConversation.Modalities(ModalityTypes.AudioVideo).CanInvoke(ModalityAction.Connect) Then
                        Me._LastOutboundCallTime = Now.Ticks
                        pendingMainVM.ConnectCall()
                    End If

                End If
            Else
                Dim TransferToEndpoint As ContactEndpoint = endpoints(0).Item1
                Dim TransferToCVM As ContactViewModel = endpoints(0).Item2
                ' The pending state is read and then reset to None before anything acts on it, so
                ' each request consumes it once. A state other than the three handled below is
                ' simply cleared.
                Dim newstate As ConversationTransferStateEnum = TransferCVM.ConversationTransferState
                TransferCVM.ConversationTransferState = ConversationTransferStateEnum.None

                Select Case newstate

                    Case ConversationTransferStateEnum.BlindTransfer, ConversationTransferStateEnum.SafeTransfer
                        Me._LastOutboundCallTime = Now.Ticks
                        ' handle blind and safe transfers
                        If TransferToCVM IsNot Nothing Then
                            ' The transferor is recorded from the conversation's main participant
                            ' and the target's URI, and only when the target has a contact view
                            ' model.
                            SetTransferor(TransferCVM.MainParticipant.CVM, TransferToCVM.LyncContact?.Uri)
                        End If

                        Select Case newstate

                            Case ConversationTransferStateEnum.BlindTransfer
                                TransferCVM.TransferCall(TransferToEndpoint)
                            Case ConversationTransferStateEnum.SafeTransfer
                                If TransferToEndpoint.Type = ContactEndpointType.Voicemail Then
                                    ' safe transfer to voicemail doesn't work. Just do blind
                                    TransferCVM.TransferCall(TransferToEndpoint)
                                Else
                                    TransferCVM.SafeTransferCall(TransferToEndpoint)
                                End If


                        End Select

                    Case ConversationTransferStateEnum.AddParticipant
                        ' The transferor is recorded only when there are exactly two participants
                        ' before the new one joins. A missing conversation or participant list
                        ' compares as Nothing, so the block is skipped.
                        If TransferCVM.LyncConversation?.Participants?.Count = 2 Then
                            If TransferToCVM IsNot Nothing Then
                                SetTransferor(TransferCVM.MainParticipant?.CVM, TransferToCVM.LyncContact?.Uri)
                            End If

                        End If
                        ' The participant is added whatever the count.
                        TransferCVM.AddParticipant(TransferToEndpoint)


                End Select

            End If
        Catch ex As Exception
            LoggingHelper.HandleConversationExceptions(ex, logger, "StartCall")
        End Try

    End Sub

#End Region

#Region "Email CallBack Reminder"

    ''' <summary>
    ''' Takes effect only when some conversation is in a transfer state and the target is voicemail;
    ''' in every other case the existing state stays.
    ''' </summary>
    Private Sub ForceTransferToVoicemailToBlind(TransferToEndpoint As ContactEndpoint)
        Dim TransferCVM As ConversationViewModel = Me(ConsultState.AnyTransferState)
        If TransferCVM IsNot Nothing Then
            If TransferToEndpoint.Type = ContactEndpointType.Voicemail Then
                TransferCVM.ConversationTransferState = ConversationTransferStateEnum.BlindTransfer
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the reminder from the current call on the Person panel, or from the selected history
    ''' entry on the ConversationHistory panel; any other panel does nothing. Dates and times use
    ''' the UI culture's short date ("d") and short time ("t") patterns.
    ''' </summary>
    Public Sub EmailCallBackReminder(contactvm As ContactViewModel, panel As APPanel)
        If panel = APPanel.Person Then
            Dim vm As ConversationViewModel = Me.CurrentConversation
            Dim message As New EmailMessageReminder() With {.CallDate = Now.ToString("d", CultureManager.UICulture),
                 .CallerName = vm.MainParticipantDisplayName,
                 .CallerNumber = vm.MainParticipantEndpointLive,
                 .CallTime = Now.ToString("t", CultureManager.UICulture),
                 .ContactEmailToBeReminded = contactvm?.PrimaryEmail,
                 .ContactNameToBeReminded = contactvm.DisplayName,
                 .ExchangeNote = vm.ExchangeNote,
                 .MyName = Me.CurrentUserDisplayName}
            EmailCallBackReminder(message)
        ElseIf panel = APPanel.ConversationHistory Then
            Dim vm As ConversationHistoryViewModel = Me.MySelectedContactHistory
            Dim message As New EmailMessageReminder() With {.CallDate = vm.CallTime.ToString("d", CultureManager.UICulture),
                 .CallerName = vm.CallDetail.CallerName,
                 .CallerNumber = vm.CallDetail.CallerUri,
                 .CallTime = vm.CallTime.ToString("t", CultureManager.UICulture),
                 .ContactEmailToBeReminded = "",
                 .ContactNameToBeReminded = "",
                 .ExchangeNote = vm.CVM?.EWSContactDBVM?.Result?.ContactNote,
                 .MyName = Me.CurrentUserDisplayName}
            EmailCallBackReminder(message)
        End If
    End Sub

    ''' <summary>
    ''' Person needs a non-blank primary e-mail and a current conversation, and ConversationHistory
    ''' needs a selected entry. Any other panel falls off the end and returns False, the Boolean
    ''' default.
    ''' </summary>
    Public Function CanEmailCallBackReminderExecute(contactVm As ContactViewModel, panel As APPanel) As Boolean

        If panel = APPanel.Person Then
            Return Not String.IsNullOrWhiteSpace(contactVm.PrimaryEmail) AndAlso Me.CurrentConversation IsNot Nothing
        ElseIf panel = APPanel.ConversationHistory Then
            Return Me.MySelectedContactHistory IsNot Nothing
        End If

    End Function


    ''' <summary>
    ''' Placeholders are replaced in both the subject and body templates taken from settings.
    ''' StringBuilder.Replace matches case-sensitively, so a placeholder typed as {CallerName} stays
    ''' in the text as typed.
    ''' </summary>
    Private Sub EmailCallBackReminder(message As EmailMessageReminder)
        Try
            Dim subject As New System.Text.StringBuilder(My.Settings.CallbackEmailSubject)
            Dim body As New System.Text.StringBuilder(My.Settings.CallbackEmailBody)
            Dim replacedictionary As New Dictionary(Of String, String) From
                {
                    {"{contactname}", message.ContactNameToBeReminded},
                    {"{callername}", message.CallerName},
                    {"{callernumber}", message.CallerNumber},
                    {"{calldate}", message.CallDate},
                    {"{calltime}", message.CallTime},
                    {"{myname}", message.MyName},
                    {"{exchangenote}", message.ExchangeNote}
                }

            For Each kvp As KeyValuePair(Of String, String) In replacedictionary
                subject = subject.Replace(kvp.Key, kvp.Value)
                body = body.Replace(kvp.Key, kvp.Value)
            Next
            ' Runs after substitution, so line breaks inside inserted values such as the Exchange
            ' note are encoded too. %0A is the percent-encoded line feed, and only full
            ' Environment.NewLine sequences are converted.
            body = body.Replace(Environment.NewLine, "%0A")

            HelperFunctions.GenerateEmail(message.ContactEmailToBeReminded, subject.ToString, body.ToString)
        Catch ex As Exception
            logger.Error(ex, $"{NameOf(EmailCallBackReminder)} Exception.")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Finds the first held call with consult transfer checked and consult-transfers between it and
    ''' the current conversation; any later checked calls are ignored. By default the held call
    ''' receives the current conversation, and the SwitchConsultTransferDirection setting reverses
    ''' this. Returns True only when a transfer was started.
    ''' </summary>
    Public Function HandleConsultTransfer(currentConversation As ConversationViewModel) As Boolean
        Dim result As Boolean = False
        For Each heldCVM As ConversationViewModel In Me.HoldingCallsSafeList
            If heldCVM.ConsultTransferIsChecked Then
                Dim convTransferTo As ConversationViewModel
                Dim convTransferFrom As ConversationViewModel

                If My.Settings.SwitchConsultTransferDirection Then
                    convTransferTo = currentConversation
                    convTransferFrom = heldCVM
                    ' In either direction, ConsultTransferToConversation is set to the
                    ' conversation passed in as the source.
                    ConsultTransferToConversation = heldCVM
                Else
                    convTransferTo = heldCVM
                    convTransferFrom = currentConversation
                    ConsultTransferToConversation = currentConversation
                End If
                ' The transferor uses the held call's participant and the current call's contact
                ' URI whichever direction is used.
                SetTransferor(heldCVM?.MainParticipant?.CVM, currentConversation?.MainParticipant?.CVM?.LyncContact?.Uri)
                convTransferTo.ConsultTransferCall(convTransferFrom.LyncConversation)
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

    Private Sub OnSelfInformationChanged(sender As Object, e As ContactInformationChangedEventArgs)
        ChangeSelfInfo()

    End Sub

    Private Sub _conversations_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    End Sub

    Friend Sub TransferIsComplete()
        ContactSearch = String.Empty
    End Sub

#Region "dial pad touch tone, depress key on blur"

    ''' <summary>
    ''' Tones are sent only while the keypad is in DTMF mode and a call is current; otherwise the
    ''' keys are ignored here.
    ''' </summary>
    Public Sub Send_DTMF_ToCurrentConversation(ByVal dtmf As String)
        If KeypadMode = KeypadModeEnum.DTMF Then
            Dim cvm As ConversationViewModel = Me.CurrentConversation
            If cvm IsNot Nothing Then
                cvm.SendDTMF(dtmf)
            End If

        End If
    End Sub

#End Region


    ''' <summary>
    ''' Publishes asynchronously. The Self object travels as the async state and is cast back in the
    ''' callback to end the operation.
    ''' </summary>
    Friend Sub SendPublishRequest(publishData As Dictionary(Of PublishableContactInformationType, Object))
        Dim state As Object = client.Self
        Try
            client.Self.BeginPublishContactInformation(publishData,
               Sub(ar As IAsyncResult)
                   If ar.IsCompleted Then
                       CType(ar.AsyncState, Microsoft.Lync.Model.Self).EndPublishContactInformation(ar)
                   End If
               End Sub,
               state
            )
        Catch ex As Exception
        End Try
    End Sub


    Public Sub RemoveContactFromAllGroups(contact As Contact)
        Try
            Dim cm As ContactManager = client.ContactManager

            If cm IsNot Nothing Then

                ' The ContactManager goes in as the async state and is cast back in the callback
                ' to end the call. Callback errors are logged.
                cm.BeginRemoveContactFromAllGroups(
                        contact,
                        Sub(ar As IAsyncResult)
                            Try
                                If ar.IsCompleted Then
                                    Dim cmState As Object = ar.AsyncState
                                    If cmState IsNot Nothing Then
                                        CType(cmState, ContactManager).EndRemoveContactFromAllGroups(ar)
                                    End If
                                End If
                            Catch callbackEx As Exception
                                logger.Error(callbackEx, $"{NameOf(RemoveContactFromAllGroups)} Exception.")
                            End Try
                        End Sub,
                        cm
                    )

            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Picks the first free name among New Group, New Group 1 and so on up to New Group 100. With
    ''' New Group and New Group 1 taken, postfix reaches 2 and New Group 2 is requested. If all 101
    ''' names are taken, the loop ends and the plain base name is sent.
    ''' </summary>
    Public Sub AddCustomGroup()
        Try
            Dim cm As ContactManager = client.ContactManager

            If cm IsNot Nothing Then
                Dim basename As String = "New Group"
                Dim postfix As Integer = 0
                Dim newname As String
                Do
                    newname = If(postfix = 0, basename, $"{basename} {postfix}")
                    If client.ContactManager.Groups.Where(Function(group) group.Name = newname).Count = 0 Then
                        basename = newname
                        Exit Do
                    Else
                        postfix = postfix + 1
                    End If
                Loop While postfix <= 100

                AddingNewGroup = True

                ' The ContactManager is passed as async state and cast back to end the request;
                ' errors raised in the callback are discarded.
                cm.BeginAddGroup(
                        basename,
                        Sub(ar As IAsyncResult)
                            Try
                                If ar.IsCompleted Then
                                    Dim cmState As Object = ar.AsyncState
                                    If cmState IsNot Nothing Then
                                        CType(cmState, ContactManager).EndAddGroup(ar)
                                    End If
                                End If
                            Catch callbackEx As Exception
                            End Try
                        End Sub,
                        cm
                    )
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same Begin/End pattern as AddCustomGroup, ending the removal on the ContactManager
    ''' passed as state.
    ''' </summary>
    Public Sub RemoveGroup(group As Microsoft.Lync.Model.Group.Group)
        Try
            Dim cm As ContactManager = client.ContactManager

            If cm IsNot Nothing Then

                cm.BeginRemoveGroup(
                        group,
                        Sub(ar As IAsyncResult)
                            Try
                                If ar.IsCompleted Then
                                    Dim cmState As Object = ar.AsyncState
                                    If cmState IsNot Nothing Then
                                        CType(cmState, ContactManager).EndRemoveGroup(ar)
                                    End If
                                End If
                            Catch callbackEx As Exception
                            End Try
                        End Sub,
                        cm
                    )

            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The private setter raises change notification so bound views refresh, and only this class
    ''' can set the value.
    ''' </summary>
    Public Property UpdateAvailable As Boolean
        Get

            Return _updateAvailable

        End Get

        Private Set(value As Boolean)

            _updateAvailable = value
            RaisePropertyChanged(NameOf(UpdateAvailable))

        End Set

    End Property


    ''' <summary>
    ''' While this is True, the UpdateApplication command cannot execute.
    ''' </summary>
    Public Property UpdatingApp As Boolean
        Get

            Return _updatingApp

        End Get

        Private Set(value As Boolean)

            _updatingApp = value
            RaisePropertyChanged(NameOf(UpdatingApp))

        End Set

    End Property


    ''' <summary>
    ''' Chooses the ClickOnce or MSI update path according to how the app was deployed; the state
    ''' argument isn't read.
    ''' </summary>
    Private Sub CheckForUpdates(state As Object)

        logger.Info("Checking for updates.")

        If IsClickOnceDeployed Then

            CheckForNewClickOnceReleases()

        Else

            CheckForNewMSIReleases()

        End If

    End Sub


    Private Function CanUpdateApplicationExecute() As Boolean

        Return Not UpdatingApp

    End Function


    ''' <summary>
    ''' Each read builds a new RelayCommand, and its CanExecute blocks a second update while
    ''' UpdatingApp is set.
    ''' </summary>
    Public ReadOnly Property UpdateApplication As ICommand

        Get

            Return New RelayCommand(
            AddressOf UpdateApplicationExecute,
            AddressOf CanUpdateApplicationExecute
            )

        End Get

    End Property


    ''' <summary>
    ''' Humanizer's Bytes() turns byte counts into sizes with units, shown to one decimal. For
    ''' example, 1572864 of 3145728 bytes at 50 reads "1.5 MB out of 3 MB downloaded - 50%
    ''' complete". Exceptions raised while formatting are swallowed here.
    ''' </summary>
    Private Sub DisplayDownloadStatus(ByVal bytesdownloaded As Long, ByVal bytestotal As Long, ByVal progresspercent As Integer)

        Try

            Dim downloadedstring = bytesdownloaded.Bytes()
            Dim totalbytesstring = bytestotal.Bytes()
            Dim s = String.Format("{0} out of {1} downloaded - {2:0}% complete", downloadedstring.ToString("#.#"), totalbytesstring.ToString("#.#"), progresspercent)

            logger.Trace(s)
            StatusString = s

        Catch ex As Exception
            'ignore
        End Try

    End Sub
    ''' <summary>
    ''' Passes the download's progress arguments to the shared status display.
    ''' </summary>
    Private Sub MSI_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        DisplayDownloadStatus(e.BytesReceived, e.TotalBytesToReceive, e.ProgressPercentage)
    End Sub


    ''' <summary>
    ''' Passes the deployment's progress arguments to the shared status display.
    ''' </summary>
    Private Sub AD_UpdateProgressChanged(ByVal sender As Object, ByVal e As System.Deployment.Application.DeploymentProgressChangedEventArgs)
        DisplayDownloadStatus(e.BytesCompleted, e.BytesTotal, e.ProgressPercentage)
    End Sub


    ''' <summary>
    ''' UserState is read late-bound as a pair: Item1 is the source named in the error log and Item2
    ''' is the text handed to the alert. On error the method returns with UpdatingApp and
    ''' UpdateAvailable left unchanged.
    ''' </summary>
    Private Sub MSI_DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        logger.Debug("MSI Download completed.")
        StatusString = String.Empty

        If e.Error IsNot Nothing Then

            logger.Error(e.Error, "Could not download the installer from {1}. Reason: {0}", e.Error.Message, e.UserState.Item1)
            Return

        End If

        UpdatingApp = False
        UpdateAvailable = False
        ' The first argument is False on this MSI path and True on the ClickOnce path below.
        Dim UpdateInstalledMessage As New LyncUpdateInstalledAlertMessage(False, CStr(e.UserState.Item2))
        AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(UpdateInstalledMessage)
    End Sub


    ''' <summary>
    ''' ClickOnce counterpart of the MSI handler: on success it clears both flags and posts the
    ''' alert with True and no text; on error it only logs.
    ''' </summary>
    Private Sub AD_UpdateCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

        logger.Debug("ClickOnce update completed.")
        StatusString = String.Empty

        If e.Error IsNot Nothing Then

            logger.Error(e.Error, "Could not install the latest version of the application. Reason: {0}", e.Error.Message)
            Return

        End If

        UpdatingApp = False
        UpdateAvailable = False
        Dim UpdateInstalledMessage As New LyncUpdateInstalledAlertMessage(True, "")
        AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(UpdateInstalledMessage)

    End Sub

    Private Sub OpenSettingsExecute()
        OpenSettingsWindow()
    End Sub

    Private Function CanOpenSettingsExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenSettings As ICommand

        Get

            Return New RelayCommand(
            AddressOf OpenSettingsExecute,
            AddressOf CanOpenSettingsExecute
            )

        End Get

    End Property

    ''' <summary>
    ''' Pads the event name to 50 characters so messages line up in the log; a missing level
    ''' defaults to Info.
    ''' </summary>
    Private Sub LogEvent(
                ByVal eventname As String,
                ByVal message As String,
                Optional ll As NLog.LogLevel = Nothing)

        LogMVMToNLog(
            $"{eventname.PadRight(50)} {message}",
            If(ll, NLog.LogLevel.Info),
            LoggingHelper.LogSource.Event)

    End Sub

    Private Sub LogUserAction(
            ByVal message As String)

        LogMVMToNLog(
            message,
            NLog.LogLevel.Info,
            LoggingHelper.LogSource.User)

    End Sub

    ''' <summary>
    ''' LogEvent and LogUserAction both end here, passing an empty second text argument.
    ''' </summary>
    Private Sub LogMVMToNLog(
                    message As String,
                    ll As NLog.LogLevel,
                    ls As LoggingHelper.LogSource)


        LoggingHelper.LogToNLog(logger, message, String.Empty, ll, ls)

    End Sub

    ''' <summary>
    ''' Only a visible window named SettingsWindow is reused and brought forward. A hidden one is
    ''' ignored, and a new window with a fresh view model is shown instead. Returns whichever window
    ''' ends up in use.
    ''' </summary>
    Private Shared Function OpenSettingsWindow() As SettingsWindow

        ' Open the Settings window if it is not already.
        Dim es As Boolean = False
        Dim value As SettingsWindow = Nothing

        For Each Window As Window In Application.Current.Windows()
            If Window.Name = "SettingsWindow" AndAlso Window.IsVisible Then
                value = Window
                value.Activate()
                es = True
                Exit For

            End If
        Next
        If Not es Then
            value = New SettingsWindow() With {.DataContext = New SettingsWindowViewModel()}
            value.Show()
        End If

        Return value

    End Function

    Friend Sub SetFocusOnSearchBox()

        ' Dispatcher.Invoke runs the block synchronously on the UI thread, so callers on other
        ' threads wait until it finishes.
        Application.Current.Dispatcher.Invoke(
        Sub()
            ActivateWindow()
            ' With the transfer adviser enabled and the box empty, the search is seeded with the
            ' _transferadviser:() query, unless the selected group is already a saved search
            ' containing that term.
            If My.Settings.EnableTransferAdviser AndAlso String.IsNullOrWhiteSpace(ContactSearch) Then
                If SelectedGroup Is Nothing OrElse
                        TypeOf SelectedGroup IsNot SavedSearchContactGroup OrElse
                        (TypeOf SelectedGroup Is SavedSearchContactGroup AndAlso CType(SelectedGroup, SavedSearchContactGroup).SearchString.IndexOf("_transferadviser") = -1) Then
                    ContactSearch = $"{"_transferadviser"}:()"
                End If
            End If
            ' Setting False first makes the property change even when it was already True, so a
            ' repeated request still registers.
            IsSearchTextBoxFocused = False
            IsSearchTextBoxFocused = True

        End Sub)

    End Sub


    Friend Sub SetFocusOnEndOfSearchBox()
        Application.Current.Dispatcher.Invoke(
        Sub()
            ActivateWindow()
            ' Uses the same False-then-True toggle as SetFocusOnSearchBox, this time for focus
            ' with the caret at the end.
            IsSearchTextBoxFocusedAtEnd = False
            IsSearchTextBoxFocusedAtEnd = True

        End Sub)

    End Sub

    ''' <summary>
    ''' A new About window opens on every call; unlike the settings window, an existing one isn't
    ''' reused.
    ''' </summary>
    Private Sub OpenAboutExecute()

        Dim AboutWindow As New AboutWindow
        AboutWindow.Show()

    End Sub

    Private Function CanOpenAboutExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenAbout As ICommand

        Get

            Return New RelayCommand(
            AddressOf OpenAboutExecute,
            AddressOf CanOpenAboutExecute
            )

        End Get

    End Property


    Private Sub ClearDialExecute()

        ContactSearch = String.Empty

    End Sub

    Private Function CanClearDialExecute() As Boolean

        Return True

    End Function


    Public ReadOnly Property ClearDial As ICommand

        Get

            Return New RelayCommand(
            AddressOf ClearDialExecute,
            AddressOf CanClearDialExecute
            )

        End Get

    End Property

    ''' <summary>
    ''' Toggles between DTMF and Dial while a call is current, and any other mode switches to DTMF.
    ''' Without a call nothing happens, even though the command stays enabled.
    ''' </summary>
    Private Sub ChangeSearchBoxModeExecute()
        If CurrentConversation IsNot Nothing Then
            Dim newmode As KeypadModeEnum = KeypadModeEnum.DTMF
            If Me.KeypadMode = KeypadModeEnum.DTMF Then
                newmode = KeypadModeEnum.Dial
            End If
            LogUserAction($"{NameOf(ChangeSearchBoxModeExecute)} - Set {NameOf(KeypadMode)} to {newmode.ToString}")
            SetKeypadMode(newmode)
        End If

    End Sub

    Private Function CanChangeSearchBoxModeExecute() As Boolean

        Return True

    End Function


    Public ReadOnly Property ChangeSearchBoxMode As ICommand

        Get

            Return New RelayCommand(
            AddressOf ChangeSearchBoxModeExecute,
            AddressOf CanChangeSearchBoxModeExecute
            )

        End Get

    End Property

    ''' <summary>
    ''' Activates the main window and restores it if it is minimized.
    ''' </summary>
    Private Sub ActivateWindow()
        Application.Current.MainWindow.Activate()
        If Application.Current.MainWindow.WindowState = WindowState.Minimized Then
            Application.Current.MainWindow.WindowState = WindowState.Normal
        End If
    End Sub

    ''' <summary>
    ''' Sets the matching transfer flag on the current call and brings the window forward only if
    ''' the flag was off. The log line is written before that check, even when the flag was already
    ''' set. IMConsult alone acts as a toggle and clears its flag on a second request; the other
    ''' flags stay set.
    ''' </summary>
    Private Sub TransferCurrentCall(TransType As TransferTypeEnum)
        Dim cvm As ConversationViewModel = Me.CurrentConversation
        If cvm IsNot Nothing Then
            Select Case TransType
                Case TransferTypeEnum.Blind
                    LogUserAction($"{NameOf(TransferCurrentCall)} Now Setting {NameOf(cvm.TransferIsChecked)} to True")
                    If Not cvm.TransferIsChecked Then
                        cvm.TransferIsChecked = True
                        ActivateWindow()
                    End If
                Case TransferTypeEnum.Safe
                    LogUserAction($"GLOBAL-TRANSFER-HOTKEY {NameOf(TransferCurrentCall)} Now Setting {NameOf(cvm.SafeTransferIsChecked)} to True")
                    If Not cvm.SafeTransferIsChecked Then
                        cvm.SafeTransferIsChecked = True
                        ActivateWindow()
                    End If
                Case TransferTypeEnum.Consult
                    LogUserAction($"GLOBAL-TRANSFER-HOTKEY {NameOf(TransferCurrentCall)} Now Setting {NameOf(cvm.ConsultTransferIsChecked)} to True")
                    If Not cvm.ConsultTransferIsChecked Then
                        cvm.ConsultTransferIsChecked = True
                        ActivateWindow()
                    End If
                Case TransferTypeEnum.IMConsult
                    LogUserAction($"GLOBAL-TRANSFER-HOTKEY {NameOf(TransferCurrentCall)} Now Setting {NameOf(cvm.IMConsultTransferIsChecked)} to True")
                    If Not cvm.IMConsultTransferIsChecked Then
                        cvm.IMConsultTransferIsChecked = True
                        ActivateWindow()
                    Else
                        cvm.IMConsultTransferIsChecked = False
                    End If
                Case TransferTypeEnum.Add
                    LogUserAction($"GLOBAL-TRANSFER-HOTKEY {NameOf(TransferCurrentCall)} Now Setting {NameOf(cvm.AddParticipantIsChecked)} to True")
                    If Not cvm.AddParticipantIsChecked Then
                        cvm.AddParticipantIsChecked = True
                        ActivateWindow()
                    End If
                Case TransferTypeEnum.ParkFor
                    LogUserAction($"GLOBAL-TRANSFER-HOTKEY {NameOf(TransferCurrentCall)} Now Setting {NameOf(cvm.ParkForIsChecked)} to True")
                    If Not cvm.ParkForIsChecked Then
                        cvm.ParkForIsChecked = True
                        ActivateWindow()
                    End If
            End Select
        End If
    End Sub

    Private Function CanTransferCurrentExecute() As Boolean

        If CurrentConversation Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' Behaves the same as TransferCurrent_Blind: both start a blind transfer.
    ''' </summary>
    Private Sub TransferCurrentExecute()
        TransferCurrentCall(TransferTypeEnum.Blind)
    End Sub

    Public ReadOnly Property TransferCurrent As ICommand

        Get

            Return New RelayCommand(
            AddressOf TransferCurrentExecute,
            AddressOf CanTransferCurrentExecute
            )

        End Get

    End Property

    Private Sub TransferCurrent_Blind_Execute()
        TransferCurrentCall(TransferTypeEnum.Blind)
    End Sub

    Public ReadOnly Property TransferCurrent_Blind As ICommand

        Get

            Return New RelayCommand(
            AddressOf TransferCurrent_Blind_Execute,
            AddressOf CanTransferCurrentExecute
            )

        End Get

    End Property

    Private Sub TransferCurrent_Safe_Execute()
        TransferCurrentCall(TransferTypeEnum.Safe)
    End Sub

    Public ReadOnly Property TransferCurrent_Safe As ICommand

        Get

            Return New RelayCommand(
            AddressOf TransferCurrent_Safe_Execute,
            AddressOf CanTransferCurrentExecute
            )

        End Get

    End Property

    Private Sub TransferCurrent_Consult_Execute()
        TransferCurrentCall(TransferTypeEnum.Consult)

    End Sub

    Public ReadOnly Property TransferCurrent_Consult As ICommand

        Get

            Return New RelayCommand(
            AddressOf TransferCurrent_Consult_Execute,
            AddressOf CanTransferCurrentExecute
            )

        End Get

    End Property

    Private Sub TransferCurrent_IMConsult_Execute()
        TransferCurrentCall(TransferTypeEnum.IMConsult)

    End Sub

    Public ReadOnly Property TransferCurrent_IMConsult As ICommand

        Get

            Return New RelayCommand(
            AddressOf TransferCurrent_IMConsult_Execute,
            AddressOf CanTransferCurrentExecute
            )

        End Get

    End Property

    Private Sub TransferCurrent_Add_Execute()
        TransferCurrentCall(TransferTypeEnum.Add)
    End Sub

    Public ReadOnly Property TransferCurrent_Add As ICommand

        Get

            Return New RelayCommand(
            AddressOf TransferCurrent_Add_Execute,
            AddressOf CanTransferCurrentExecute
            )

        End Get

    End Property

    Private Sub TransferCurrent_ParkForExecute()
        TransferCurrentCall(TransferTypeEnum.ParkFor)
    End Sub

    Public ReadOnly Property TransferCurrent_ParkFor As ICommand

        Get

            Return New RelayCommand(AddressOf TransferCurrent_ParkForExecute, AddressOf CanTransferCurrentExecute)

        End Get

    End Property

    ''' <summary>
    ''' Disconnect and park act on the current conversation and do nothing when there isn't one.
    ''' </summary>
    Private Sub DisconnectCurrentExecute()
        Dim cvm As ConversationViewModel = Me.CurrentConversation
        If cvm IsNot Nothing Then
            cvm.InvokeDisconnect()
        End If
    End Sub

    Private Function CanDisconnectCurrentExecute() As Boolean

        If CurrentConversation Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Public ReadOnly Property DisconnectCurrent As ICommand

        Get

            Return New RelayCommand(
            AddressOf DisconnectCurrentExecute,
            AddressOf CanDisconnectCurrentExecute
            )

        End Get

    End Property

    Private Sub ParkCurrentExecute()
        Dim cvm As ConversationViewModel = Me.CurrentConversation
        If cvm IsNot Nothing Then
            cvm.InvokePark()
        End If
    End Sub


End Class
