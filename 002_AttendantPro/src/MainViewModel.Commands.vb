' Exposes the main window's toolbar, menu and shortcut actions as ICommand properties. Each
' property wraps an Execute method and a Can...Execute predicate in a RelayCommand. Call-control
' commands act on CurrentConversation, or on the first entry of the holding or incoming call
' lists, and hand the work to ConversationViewModel methods. Other commands change My.Settings,
' build a sample lookup URL, start calls to voicemail or test endpoints through
' StartCall_NoTransfer, drive recording through RecordingManager, request licence keys through
' AuthKeyViewModel, or show, hide and resize Application.Current.MainWindow. The tooltip
' properties join localized labels with hotkey settings.
Imports System.Windows
Imports System.Windows.Input
Imports TalsaRen
Imports AttendantPro.Application

Imports AttendantPro.ContextMenuTreeViewItem
Imports Microsoft.Lync.Model.Conversation
Imports MicroMvvm
Imports CredentialManagement
Imports System.DirectoryServices.AccountManagement
Imports LocalizedResources.LocalizedStrings


Imports Newtonsoft.Json
Imports Microsoft.Graph
Imports InplaceEditBoxLib
Imports EwsHelpers

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Properties"


#End Region

#Region "Commands"

#Region "Top Window"
#Region "Top Window - ToolBar"

#Region "ToolBar - Conversation"

#Region "Park Current Call"
    ''' <summary>
    ''' Parking needs a conversation to act on, so the command stays disabled while
    ''' CurrentConversation is Nothing.
    ''' </summary>
    Private Function CanParkCurrentExecute() As Boolean
        If CurrentConversation IsNot Nothing Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each read of this property builds a new RelayCommand that pairs the execute and can-execute
    ''' delegates. Every command property below follows the same pattern, so no command instance is
    ''' kept between reads.
    ''' </summary>
    Public ReadOnly Property ParkCurrent As ICommand
        Get
            Return New RelayCommand(AddressOf ParkCurrentExecute, AddressOf CanParkCurrentExecute)
        End Get
    End Property
#End Region

#Region "Retrieve Hold"
    ''' <summary>
    ''' Acts on the first entry of HoldingCallsSafeList. An empty list gives Nothing, and nothing
    ''' happens. An entry that is not a ConversationViewModel also gives Nothing from TryCast, and
    ''' the ?. operator then skips the retrieve call.
    ''' </summary>
    Private Sub RetrieveHoldExecute()
        Dim c = HoldingCallsSafeList.FirstOrDefault()
        If c IsNot Nothing Then
            Dim ca = TryCast(c, ConversationViewModel)
            ca?.InvokeRetrieve()
        End If
    End Sub

    Private Function CanRetrieveHoldExecute() As Boolean

        ' The command is enabled only while at least one call is in the holding list; with zero
        ' held calls the button is disabled.
        If HoldingCallsSafeList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property RetrieveHold As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RetrieveHoldExecute, AddressOf CanRetrieveHoldExecute)
        End Get
    End Property

#End Region

#Region "Answer Incoming"
    ''' <summary>
    ''' Answers the first entry of IncomingCallsSafeList, with the same guards as retrieve: an empty
    ''' list or an item of another type does nothing.
    ''' </summary>
    Private Sub AnswerIncomingExecute()
        Dim c = IncomingCallsSafeList.FirstOrDefault()
        If c IsNot Nothing Then
            Dim ca = TryCast(c, ConversationViewModel)
            ca?.InvokeAccept()
        End If
    End Sub

    Private Function CanAnswerIncomingExecute() As Boolean

        ' Both conditions must hold. For example, with two ringing calls and CanAnswerCalls False,
        ' the command stays disabled.
        If IncomingCallsSafeList.Count > 0 AndAlso Me.CanAnswerCalls Then
            Return True
        Else
            Return False
        End If
    End Function

    Public ReadOnly Property AnswerIncoming As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf AnswerIncomingExecute, AddressOf CanAnswerIncomingExecute)
        End Get
    End Property

#End Region

#Region "Hold Current"
    ''' <summary>
    ''' The can-execute predicate always returns True, so these guards are what make the command a
    ''' no-op. Hold is invoked only when there is a conversation and its AVModality is Connected; in
    ''' any other modality state nothing happens.
    ''' </summary>
    Private Sub HoldCurrentExecute()
        Dim c = CurrentConversation
        If c IsNot Nothing Then
            If c.AVModality.State = ModalityState.Connected Then
                c.InvokeHold()
            End If
        End If
    End Sub

    Private Function CanHoldCurrentExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property HoldCurrent As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf HoldCurrentExecute, AddressOf CanHoldCurrentExecute)
        End Get
    End Property

#End Region

#Region "Mute Current"
    Private Sub MuteCurrentExecute()
        Dim c = CurrentConversation
        If c IsNot Nothing Then
            ' Same rule as hold: muting is attempted only on a Connected audio/video modality. A
            ' conversation in another state is ignored even though the command is enabled.
            If c.AVModality.State = ModalityState.Connected Then
                c.InvokeMute()
            End If
        End If
    End Sub

    Private Function CanMuteCurrentExecute() As Boolean
        If CurrentConversation IsNot Nothing Then
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property MuteCurrent As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf MuteCurrentExecute, AddressOf CanMuteCurrentExecute)
        End Get
    End Property

#End Region

#Region "LyncTransfer Current"
    Private Sub LyncTransferCurrentExecute()
        Dim c = CurrentConversation
        If c IsNot Nothing Then
            ' Runs the conversation's own LyncTransfer command with a Nothing parameter, so that
            ' command's logic decides how the transfer proceeds.
            c.LyncTransfer.Execute(Nothing)
        End If
    End Sub

    Private Function CanLyncTransferCurrentExecute() As Boolean
        If CurrentConversation IsNot Nothing Then
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property LyncTransferCurrent As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf LyncTransferCurrentExecute, AddressOf CanLyncTransferCurrentExecute)
        End Get
    End Property

#End Region

#End Region

#End Region

#Region "LookupURL"

    Private Sub ClearLookupURLExecute()
        ' Clears the field to String.Empty rather than Nothing, so bindings and later string
        ' handling see an empty, non-null value.
        LookupURL = String.Empty
    End Sub

    Private Function CanClearLookupURLExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ClearLookupURL As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ClearLookupURLExecute, AddressOf CanClearLookupURLExecute)
        End Get
    End Property

    ''' <summary>
    ''' Builds a preview of the BaseLookupURL template from the test values saved in settings. The
    ''' test phone number first passes through ApplyPhonePattern, so the preview shows the number in
    ''' the same pattern used for real lookups. The {phoneno}, {displayname} and {rgsname} tokens
    ''' are then replaced with those values.
    ''' </summary>
    Private Sub DemoLookupURLExecute()

        Dim tp = HelperFunctions.ApplyPhonePattern(My.Settings.PhoneNumberTest)

        ' Dictionary.Add throws on a duplicate key. The three literal keys are distinct, so adding
        ' them cannot fail.
        Dim replacements = New Dictionary(Of String, String)
        replacements.Add("{phoneno}", tp)
        replacements.Add("{displayname}", My.Settings.DisplayNameTest)
        replacements.Add("{rgsname}", My.Settings.RGSNameTest)

        ' Writing LookupURL replaces whatever the user had typed with the expanded template.
        LookupURL = HelperFunctions.ReplacePlaceholdersInString(My.Settings.BaseLookupURL, replacements)

    End Sub

    Private Function CanDemoLookupURLExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property DemoLookupURL As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf DemoLookupURLExecute, AddressOf CanDemoLookupURLExecute)
        End Get
    End Property

#End Region
#End Region

#Region "Test"

    ''' <summary>
    ''' Shows two sample alerts. The first cannot be dismissed and goes through
    ''' AddAlertMessage_MaintainSingleByID. The generic error goes through plain AddAlertMessage, so
    ''' the two take different paths in AlertMessageManager.
    ''' </summary>
    Private Sub AddTestAlertExecute()

        Dim msg As New LyncNotRegisteredAlertMessage
        msg.CanDismiss = False

        AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(msg)

        Dim emsg As New GenericAlertMessage("This is a test error", String.Empty, True)
        AlertMessageManager.Current.AddAlertMessage(emsg)

    End Sub

    Private Function CanAddTestAlertExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property AddTestAlert As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf AddTestAlertExecute, AddressOf CanAddTestAlertExecute)
        End Get
    End Property

    Private Sub RemoveTestAlertExecute()
        ' A freshly created instance cannot be reference-equal to any stored alert, so this
        ' removal depends on RemoveAlertMessageType matching on something other than object
        ' identity.
        AlertMessageManager.Current.RemoveAlertMessageType(New LyncNotRegisteredAlertMessage)
    End Sub

    Private Function CanRemoveTestAlertExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property RemoveTestAlert As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveTestAlertExecute, AddressOf CanRemoveTestAlertExecute)
        End Get
    End Property

    Private Sub Test1Execute()
    End Sub

    Private Function CanTest1Execute() As Boolean
        Return True
    End Function

    Public ReadOnly Property Test1 As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf Test1Execute, AddressOf CanTest1Execute)
        End Get
    End Property

#End Region

#Region "Manage Settings"

#Region "Call forwarding"

    ''' <summary>
    ''' The call-forwarding commands pass straight to LyncHelpers with no confirmation step, and
    ''' they are always enabled.
    ''' </summary>
    Private Sub CallForwardingOffExecute()
        LyncHelpers.CallForwarding_TurnOff()
    End Sub

    Private Function CanCallForwardingOffExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property CallForwardingOff As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf CallForwardingOffExecute, AddressOf CanCallForwardingOffExecute)
        End Get
    End Property

    Private Sub CallForwardingToVoicemailExecute()
        LyncHelpers.CallForwarding_ToVoicemail()
    End Sub

    Private Function CanCallForwardingToVoiceMailExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property CallForwardingToVoiceMail As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf CallForwardingToVoicemailExecute, AddressOf CanCallForwardingToVoiceMailExecute)
        End Get
    End Property


    Private Sub CallForwardingToContactExecute()
        ' The forwarding target is whatever text is on the clipboard, passed on unchecked. When
        ' the clipboard holds no text, GetText returns an empty string and that is what
        ' CallForwarding_ToCustom receives.
        Dim s = My.Computer.Clipboard.GetText()
        LyncHelpers.CallForwarding_ToCustom(s)

    End Sub

    Private Function CanCallForwardingToContactExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property CallForwardingToContact As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf CallForwardingToContactExecute, AddressOf CanCallForwardingToContactExecute)
        End Get
    End Property


#End Region

#End Region

#Region "Set Contact Layout"
    ''' <summary>
    ''' The CommandParameter arrives as Object. A non-string parameter becomes Nothing through
    ''' TryCast, and Nothing is then stored as DefaultContactLayout.
    ''' </summary>
    Private Sub SetContactLayoutExecute(contactlayout As Object)
        Dim s = TryCast(contactlayout, String)
        My.Settings.DefaultContactLayout = s
    End Sub

    Private Function CanSetContactLayoutExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property SetContactLayout As System.Windows.Input.ICommand
        Get
            ' RelayCommand(Of Object) is used so that the layout name bound as CommandParameter
            ' reaches the execute method.
            Return New RelayCommand(Of Object)(AddressOf SetContactLayoutExecute, AddressOf CanSetContactLayoutExecute)
        End Get
    End Property

#End Region

#Region "QualityCheckTestCallExecute"
    ''' <summary>
    ''' Places a call to the client's built-in test-call endpoint through StartCall_NoTransfer,
    ''' passing an empty second argument. Any exception is logged and swallowed, so a failure never
    ''' reaches the UI.
    ''' </summary>
    Private Sub QualityCheckTestCallExecute()
        LogUserAction("QualityCheckTestCallExecute")
        Try
            Dim e As Microsoft.Lync.Model.ContactEndpoint = client.Self.TestCallEndpoint
            StartCall_NoTransfer(e, String.Empty)


        Catch ex As Exception
            logger.Error(String.Format("{0} Exception: ", "QualityCheckTestCallExecute"))
        End Try
    End Sub

    Private Function CanQualityCheckTestCallExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' XAML binds to this property name, and it runs the test-call command defined above.
    ''' </summary>
    Public ReadOnly Property OpenBadFeedbackQualityCheckTestCall As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf QualityCheckTestCallExecute, AddressOf CanQualityCheckTestCallExecute)
        End Get
    End Property
#End Region

#Region "RetrieveVoicemail"
    Private Sub RetrieveVoicemailExecute()
        LogUserAction("RetrieveVoicemailExecute")
        Try
            ' Builds the voicemail endpoint by appending an opaque parameter to the user's own
            ' URI. For example, a self URI U becomes "U;opaque=app:voicemail".
            Dim voicemailUri As String = client.Self.Contact.Uri & ";opaque=app:voicemail"
            Dim e As Microsoft.Lync.Model.ContactEndpoint = client.Self.Contact.CreateContactEndpoint(voicemailUri)
            StartCall_NoTransfer(e, String.Empty)

        Catch ex As Exception
            logger.Error(String.Format("{0} Exception: ", "RetrieveVoicemailExecute"))
        End Try
    End Sub

    Private Function CanRetrieveVoicemailExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property RetrieveVoicemail As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RetrieveVoicemailExecute, AddressOf CanRetrieveVoicemailExecute)
        End Get
    End Property
#End Region

#Region "ChangeVoicemailGreeting"
    Private Sub ChangeVoicemailGreetingExecute()
        LogUserAction("ChangeVoicemailGreetingExecute")
        Try
            Dim selfUri As String = client.Self.Contact.Uri
            ' Same idea as voicemail retrieval, with an extra local-resource-path=greeting
            ' parameter. For a self URI U this gives
            ' "U;opaque=app:voicemail;local-resource-path=greeting", which targets the greeting
            ' rather than the mailbox.
            Dim greetingUri As String = String.Format("{0};opaque=app:voicemail;local-resource-path=greeting", selfUri)
            Dim e As Microsoft.Lync.Model.ContactEndpoint = client.Self.Contact.CreateContactEndpoint(greetingUri)
            StartCall_NoTransfer(e, String.Empty)

        Catch ex As Exception
            logger.Error(ex, String.Format("{0} Exception: ", "ChangeVoicemailGreetingExecute"))
        End Try
    End Sub

    Private Function CanChangeVoicemailGreetingExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ChangeVoicemailGreeting As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ChangeVoicemailGreetingExecute, AddressOf CanChangeVoicemailGreetingExecute)
        End Get
    End Property
#End Region

#End Region

#Region "Redial"
    ''' <summary>
    ''' Dispatcher.Invoke runs the notification synchronously on the UI thread. A background-thread
    ''' caller therefore blocks until the UI has handled the property change, and bindings are
    ''' updated on the thread that owns them.
    ''' </summary>
    Friend Sub RefreshRedialTooltip()
        Application.Current.Dispatcher.Invoke(Sub()
                                                  RaisePropertyChanged("RedialButtonToolTip")
                                              End Sub)


    End Sub

    Public ReadOnly Property RedialButtonToolTip() As String
        Get
            Try
                ' Joins the localized redial label with the last dialed number. With label L and
                ' number 1234 the tooltip reads "L: 1234"; an empty number leaves "L: ".
                Return $"{_Redial}: {LastDialedNumber}"

            Catch ex As Exception
                logger.Error(ex, String.Format("{0} Exception: ", "RedialButtonToolTip"))
                Return Nothing
            End Try

        End Get
    End Property

#Region "RedialLastNumberCall"
    ''' <summary>
    ''' Redials only when LastDialedNumber has text. The same string serves first to look up the
    ''' contact and then to create its endpoint. A lookup or endpoint failure is caught and logged,
    ''' and no call starts.
    ''' </summary>
    Private Sub RedialLastNumberCallExecute()
        Try
            LogUserAction("RedialLastNumberCallExecute")
            Dim lastnumber As String = LastDialedNumber
            If Not String.IsNullOrEmpty(lastnumber) Then
                Dim e As Microsoft.Lync.Model.ContactEndpoint = client.ContactManager.GetContactByUri(lastnumber).CreateContactEndpoint(lastnumber)
                StartCall_NoTransfer(e, String.Empty)
            End If

        Catch ex As Exception
            logger.Error(ex, String.Format("{0} Exception: ", "RedialLastNumberCallExecute"))
        End Try

    End Sub

    Private Function CanRedialLastNumberCallExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property RedialLastNumberCall As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RedialLastNumberCallExecute, AddressOf CanRedialLastNumberCallExecute)
        End Get
    End Property
#End Region

#End Region


#Region "Connect to Outlook"
    Private Sub ConnectToOutlookExecute()

    End Sub

    Private Function CanConnectToOutlookExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ConnectToOutlook As ICommand
        Get
            Return New RelayCommand(AddressOf ConnectToOutlookExecute, AddressOf CanConnectToOutlookExecute)
        End Get
    End Property

#End Region

#Region "Open RGS Clients webpage"

    Private Sub OpenRGSClientsPageExecute()
        ' Opens the web page in the default browser through the shell. The can-execute predicate
        ' keeps this disabled while the host name is empty, so the URL is never built with an
        ' empty host.
        Process.Start($"https://{Me.SfBWebServicesHostName}/RgsClients/Tab.aspx")

    End Sub

    Private Function CanOpenRGSClientsPageExecute() As Boolean
        Return Not String.IsNullOrEmpty(Me.SfBWebServicesHostName)
    End Function

    Public ReadOnly Property OpenRGSClientsPage As ICommand
        Get
            Return New RelayCommand(AddressOf OpenRGSClientsPageExecute, AddressOf CanOpenRGSClientsPageExecute)
        End Get
    End Property

    Private Sub OpenRGSConfigPageExecute()
        ' Uses the same host-name rule as the clients page, but for the configuration path.
        Process.Start($"https://{Me.SfBWebServicesHostName}/RGSConfig")

    End Sub

    Private Function CanOpenRGSConfigPageExecute() As Boolean
        Return Not String.IsNullOrEmpty(Me.SfBWebServicesHostName)
    End Function

    Public ReadOnly Property OpenRGSConfigPage As ICommand
        Get
            Return New RelayCommand(AddressOf OpenRGSConfigPageExecute, AddressOf CanOpenRGSConfigPageExecute)
        End Get
    End Property

#End Region

#Region "Test Style Change"

    Private Sub TestStyleChangeExecute()


    End Sub

    Private Function CanTestStyleChangeExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property TestStyleChange As ICommand
        Get
            Return New RelayCommand(AddressOf TestStyleChangeExecute, AddressOf CanTestStyleChangeExecute)
        End Get
    End Property
#End Region

#Region "Show Outlook Voicemail Folder"

    Private Sub ShowOutlookVoicemailFolderExecute()

    End Sub

    Private Function CanShowOutlookVoicemailFolderExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ShowOutlookVoicemailFolder As ICommand
        Get
            Return New RelayCommand(AddressOf ShowOutlookVoicemailFolderExecute, AddressOf CanShowOutlookVoicemailFolderExecute)
        End Get
    End Property

#End Region


#Region "Settings"

#Region "Register"

    ''' <summary>
    ''' Collects the key view models for the running app flavour. CallMonitorPro contributes two and
    ''' AttendantPro one, so the list holds three only if both checks pass.
    ''' </summary>
    Friend Sub RegisterApplication()
        Try
            Dim l As List(Of AuthKeyViewModel) = New List(Of AuthKeyViewModel)

            If AppIs(Apps.CallMonitorPro) Then
                l.Add(Me.AuthKeyVM_CallControlsPro)
                l.Add(Me.AuthKeyVM_CallRecordingPro)
            End If

            If AppIs(Apps.AttendantPro) Then
                l.Add(Me.AuthKeyVM_AttendantPro)
            End If

            ' When neither flavour matches, the list is empty and no key request or email is made.
            If (l.Count > 0) Then

                ' Keys are requested for the whole list first. The email step afterwards reads
                ' SendKeyRequestAsEmail as it stands after GetAuthorizationKey has run, and sends
                ' only for entries where it is True.
                AuthKeyViewModel.GetAuthorizationKey(l)

                AuthKeyViewModel.SendKeyRequestEmail(l.Where(Function(akvm) akvm.SendKeyRequestAsEmail).ToList)
            End If


        Catch ex As Exception
            logger.Error(ex, "Error retrieving key.")
        End Try

    End Sub

    Private Sub RegisterExecute()
        Me.RegisterApplication()
    End Sub

    ''' <summary>
    ''' CallMonitorPro builds can always register. Other builds can register only when the settings
    ''' property named by the AttendantPro key view model is writable.
    ''' </summary>
    Friend Function CanRegisterExecute() As Boolean
        If Not AppIs(Apps.CallMonitorPro) Then
            Return My.Settings.IsPropertyWritable(AuthKeyVM_AttendantPro?.GetAuthKeyPropertyName)
        Else
            Return True
        End If
    End Function

    Public ReadOnly Property Register As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RegisterExecute, AddressOf CanRegisterExecute)
        End Get
    End Property
#End Region

#Region "OpenWindowsExplorer_Recordings"
    Private Sub OpenWindowsExplorer_RecordingsExecute()
        ' Opens the recordings folder through the shell. A Nothing or empty path is skipped rather
        ' than passed to Process.Start.
        Dim p = LyncHelpers.GetFolderPath_Recordings

        If Not String.IsNullOrEmpty(p) Then Process.Start(p)

    End Sub

    Private Function CanOpenWindowsExplorer_RecordingsExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenWindowsExplorer_Recordings As ICommand
        Get
            Return New RelayCommand(AddressOf OpenWindowsExplorer_RecordingsExecute, AddressOf CanOpenWindowsExplorer_RecordingsExecute)
        End Get
    End Property

#End Region

#Region "StartStopRecording"
    ''' <summary>
    ''' Toggles recording on the current call. In CallMonitorPro a valid Call Recording Pro feature
    ''' is required: a Nothing view model or a Nothing IsFeatureValid counts as False through
    ''' GetValueOrDefault(False), which shows the purchase message and stops.
    ''' </summary>
    Private Sub StartStopRecordingExecute()

        Try
            LogUserAction("StartStopRecordingExecute")
            If AppIs(Apps.CallMonitorPro) Then
                If Not (Me.AuthKeyVM_CallRecordingPro?.IsFeatureValid).GetValueOrDefault(False) Then
                    MsgBox("Please purchase Call Recording Pro to use this feature.")
                    Exit Sub
                Else
                    ' App is configured for Call Recording features.
                End If
            End If

            ' Starting takes precedence over stopping. If RecordingManager allows a start,
            ' recording starts. Otherwise it stops if a stop is allowed. If neither is allowed, or
            ' there is no current conversation, nothing happens.
            If RecordingManager.Current.CanStartRecording Then
                CurrentConversation?.StartRecordingThisCall()
            ElseIf RecordingManager.Current.CanStopRecording Then
                CurrentConversation?.StopRecordingThisCall(True, False, 0)
            End If

        Catch ex As Exception
            logger.Error(ex, String.Format("{0} Exception: ", "StartStopRecordingExecute"))
        End Try
    End Sub

    Private Function CanStartStopRecordingExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property StartStopRecording As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf StartStopRecordingExecute, AddressOf CanStartStopRecordingExecute)
        End Get
    End Property

    ''' <summary>
    ''' The shortcut path first checks RecordingMode_IsAllowedANDCanStop. It then goes through the
    ''' same execute method, so the licence check and the start-before-stop order still apply.
    ''' </summary>
    Friend Sub StartStopRecordingFromShortcut()
        If RecordingManager.Current.RecordingMode_IsAllowedANDCanStop Then
                StartStopRecordingExecute()
        End If


    End Sub
#End Region

#End Region

#Region "Application"

#Region "Exit Application"

    ''' <summary>
    ''' Any exception raised during shutdown is swallowed, so the exit command never surfaces an
    ''' error.
    ''' </summary>
    Private Sub ExitApplicationExecute()
        Try
            ShutdownApp()
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanExitApplicationExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ExitApplication As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ExitApplicationExecute, AddressOf CanExitApplicationExecute)
        End Get
    End Property
#End Region

#End Region

#Region "Window"
    ''' <summary>
    ''' The window commands all act on Application.Current.MainWindow. Their predicates disable them
    ''' while it is Nothing, and each body is also wrapped in Try so that a failure is ignored.
    ''' </summary>
    Private Sub ShowMainWindowExecute()
        Try
            Application.Current.MainWindow.Show()
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanShowMainWindowExecute() As Boolean
        Return Application.Current.MainWindow IsNot Nothing

    End Function

    Public ReadOnly Property ShowMainWindow As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ShowMainWindowExecute, AddressOf CanShowMainWindowExecute)
        End Get
    End Property

    Private Sub HideMainWindowExecute()
        Try
            Application.Current.MainWindow.Hide()
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanHideMainWindowExecute() As Boolean
        Return Application.Current.MainWindow IsNot Nothing

    End Function

    Public ReadOnly Property HideMainWindow As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf HideMainWindowExecute, AddressOf CanHideMainWindowExecute)
        End Get
    End Property


    Private Sub MinimizeMainWindowExecute()
        Try
            Application.Current.MainWindow.WindowState = WindowState.Minimized
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanMinimizeMainWindowExecute() As Boolean
        Return Application.Current.MainWindow IsNot Nothing
    End Function

    Public ReadOnly Property MinimizeMainWindow As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf MinimizeMainWindowExecute, AddressOf CanMinimizeMainWindowExecute)
        End Get
    End Property


    Private Sub MaximizeMainWindowExecute()
        Try
            ' Activate follows the state change so that the maximized window also comes to the
            ' foreground.
            Application.Current.MainWindow.WindowState = WindowState.Maximized
            Application.Current.MainWindow.Activate()
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanMaximizeMainWindowExecute() As Boolean
        Return Application.Current.MainWindow IsNot Nothing

    End Function

    Public ReadOnly Property MaximizeMainWindow As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf MaximizeMainWindowExecute, AddressOf CanMaximizeMainWindowExecute)
        End Get
    End Property


    ''' <summary>
    ''' In HiddenToTray mode the restore is skipped entirely. Otherwise a hidden window is shown
    ''' first, because setting WindowState on a hidden window does not make it visible. The window
    ''' is then set to Normal and activated.
    ''' </summary>
    Private Sub RestoreMainWindowExecute()
        Try
            If My.Settings.CallControlWindowVisibility <> CallControlWindowVisibilityEnum.HiddenToTray Then
                If Not Application.Current.MainWindow.IsVisible Then
                    Application.Current.MainWindow.Show()
                End If

                Application.Current.MainWindow.WindowState = WindowState.Normal
                Application.Current.MainWindow.Activate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanRestoreMainWindowExecute() As Boolean
        ' Uses the same tray rule as the execute method, so the restore button is disabled rather
        ' than silently doing nothing in HiddenToTray mode.
        Return Application.Current.MainWindow IsNot Nothing AndAlso My.Settings.CallControlWindowVisibility <> CallControlWindowVisibilityEnum.HiddenToTray
    End Function


    Public ReadOnly Property RestoreMainWindow As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RestoreMainWindowExecute, AddressOf CanRestoreMainWindowExecute)
        End Get
    End Property

#Region "ContactSearch"

    ''' <summary>
    ''' Help is always enabled.
    ''' </summary>
    Private Function CanOpenHelpExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenHelp As ICommand
        Get
            Return New RelayCommand(AddressOf OpenHelpExecute, AddressOf CanOpenHelpExecute)
        End Get
    End Property


#End Region

#End Region

#Region "Display Name Filter"

#Region "Add Saved Search"
    ''' <summary>
    ''' Turns the current contact search into a saved-search shortcut. For a search text of "sales",
    ''' the name is the localized search-type label followed by " - sales".
    ''' </summary>
    Private Sub AddSavedSearchExecute()
        Try
            Dim n = $"{LocalizedResources.LocalizedStrings._Search_SearchType} - {ContactSearch}"

            Dim qas As New LyncShortcut_ShortcutMenu
            qas.Name = n
            qas.Action = New SavedSearch With {.SearchString = Me.ContactSearch}
            ' The shortcut is added to QASCollection before the settings window opens, so the
            ' editor works on the stored entry. If OpenSettingsWindow returns Nothing, the entry
            ' stays added without being edited.
            My.Settings.QASCollection.Add(qas)
            Dim sw = OpenSettingsWindow()
            sw?.EditQASMShortcut(qas)

        Catch ex As Exception
        End Try
    End Sub

    Private Function CanAddSavedSearchExecute() As Boolean
        ' An empty or Nothing search cannot be saved, so the command is disabled until text is
        ' entered.
        Return Not String.IsNullOrEmpty(Me.ContactSearch)
    End Function

    Public ReadOnly Property AddSavedSearch As ICommand
        Get
            Return New RelayCommand(AddressOf AddSavedSearchExecute, AddressOf CanAddSavedSearchExecute)
        End Get
    End Property

#End Region

#End Region

#Region "Bot/Remote User Messaging"

    ''' <summary>
    ''' Opens the remote-user settings dialog for the globally selected contact. ShowDialog is
    ''' modal, so the command returns only after the dialog closes. Without a selection, nothing
    ''' happens.
    ''' </summary>
    Private Sub TestSendIMToBotExecute()
        Try
            If SelectedContact_Global IsNot Nothing Then
                Dim crus As New ChangeRemoteUserSetting()

                crus.Contact = SelectedContact_Global
                crus.ShowDialog()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanTestSendIMToBotExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property TestSendIMToBot As ICommand
        Get
            Return New RelayCommand(AddressOf TestSendIMToBotExecute, AddressOf CanTestSendIMToBotExecute)
        End Get
    End Property

#End Region

#Region "Panels"

    ''' <summary>
    ''' The CommandParameter is the name of a Boolean setting, and the command flips it. For
    ''' example, a setting that is True becomes False. An unknown or non-Boolean setting throws, and
    ''' the error is logged along with the name.
    ''' </summary>
    Private Sub ShowHidePanelsExecute(PanelToToggle As String)
        Try
            My.Settings.Item(PanelToToggle) = Not My.Settings.Item(PanelToToggle)

        Catch ex As Exception
            logger.Error(ex, "Error hiding/showing panel: {0}", PanelToToggle)
        End Try
    End Sub

    Private Function CanShowHidePanelsExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ShowHidePanels As ICommand
        Get
            Return New RelayCommand(Of String)(AddressOf ShowHidePanelsExecute, AddressOf CanShowHidePanelsExecute)
        End Get
    End Property


#End Region

#Region "Feedback"

    ''' <summary>
    ''' Opens the feedback page in the default browser; a failure to launch is ignored.
    ''' </summary>
    Private Sub OpenGoodFeedbackExecute()
        Try
            Process.Start("https://feedback.example/good")
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanOpenGoodFeedbackExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenGoodFeedback As ICommand
        Get
            Return New RelayCommand(AddressOf OpenGoodFeedbackExecute, AddressOf CanOpenGoodFeedbackExecute)
        End Get
    End Property


    ''' <summary>
    ''' Same as the good-feedback command, but opens the community page.
    ''' </summary>
    Private Sub OpenBadFeedbackExecute()
        Try
            Process.Start("https://community.example/")
        Catch ex As Exception
        End Try
    End Sub

    Private Function CanOpenBadFeedbackExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenBadFeedback As ICommand
        Get
            Return New RelayCommand(AddressOf OpenBadFeedbackExecute, AddressOf CanOpenBadFeedbackExecute)
        End Get
    End Property

#End Region

#Region "Meet Now"

    ''' <summary>
    ''' Meet Now is always enabled.
    ''' </summary>
    Private Function CanMeetNowExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property MeetNow As ICommand
        Get
            Return New RelayCommand(AddressOf MeetNowExecute, AddressOf CanMeetNowExecute)
        End Get
    End Property

#End Region

#Region "Clear GAL Last Downloaded"

    Public ReadOnly Property ClearGalLastDownload As ICommand
        Get

            ' The command is built from inline lambdas. It sets EWSGALLastDownloaded to Nothing
            ' and is always enabled.
            Return New RelayCommand(Sub()
                                        My.Settings.EWSGALLastDownloaded = Nothing
                                    End Sub, Function() True)
        End Get
    End Property

#End Region

#Region "TopPanel"

    ''' <summary>
    ''' Backed by the panel field. Change notification is raised on every set, even when the value
    ''' is unchanged.
    ''' </summary>
    Public Property TopPanel() As APPanel
        Get
            Return panel

        End Get
        Set(ByVal Value As APPanel)
            panel = Value
            RaisePropertyChanged("TopPanel")
        End Set
    End Property

#End Region
#Region "TooltipMessage"

    ''' <summary>
    ''' Combines the localized label with the hotkey setting through BuildTooltipForButtons.
    ''' </summary>
    Public ReadOnly Property Answer_Tooltip() As String
        Get
            Return BuildTooltipForButtons(_Answer, My.Settings.HotkeyAnswer)

        End Get
    End Property

    Public ReadOnly Property Ignore_Tooltip() As String
        Get
            ' Ignore has no hotkey setting, so Nothing is passed in place of a hotkey.
            Return BuildTooltipForButtons(_Ignore, Nothing)

        End Get
    End Property


    Public ReadOnly Property Retrieve_Tooltip() As String
        Get
            Return BuildTooltipForButtons(_RetrieveHold, My.Settings.HotkeyRetrieve)

        End Get
    End Property

    Public ReadOnly Property Hold_Tooltip() As String
        Get
            Return BuildTooltipForButtons(_Hold, My.Settings.HotkeyHold)

        End Get
    End Property

#End Region

End Class
