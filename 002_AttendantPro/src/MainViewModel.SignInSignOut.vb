' Rebuilds or tears down the main view model's state as the Lync client signs in or out, and
' refreshes unread voicemail counts from Exchange. On sign-in, RefreshApp builds the self contact,
' layouts, auth keys and colours, and starts the EWS connection without awaiting it. That task is
' shared with external contact import and with a continuation that runs GetUnreadVoicemailCount.
' On sign-out, RefreshApp clears the lists and unregisters client events.
Imports Microsoft.Lync.Model

Partial Public NotInheritable Class MainViewModel
    Inherits MicroMvvm.ObservableObject

#Region "Private Methods"

#Region "UnreadMsgCount"
    ''' <summary>
    ''' Async Sub, so callers cannot await it; it runs only as the continuation set up in
    ''' RefreshApp.
    ''' </summary>
    Private Async Sub GetUnreadVoicemailCount()
        Me.UnreadVoicemailCount = Await EWSManager.Current.GetUnreadVoicemailCount(Me.CurrentUserPrimaryEmail)
        ' Each group voicemail shortcut is queried in turn, one awaited request at a time.
        For Each gv In ShortcutManager.Current.CustomShortcutsList.Where(Function(x) TypeOf x.Action Is GroupVoicemail)
            Dim currentGroupvoicemail = CType(gv.Action, GroupVoicemail)
            currentGroupvoicemail.UnreadVoicemailCount = Await EWSManager.Current.GetUnreadVoicemailCount(currentGroupvoicemail.GroupVoicemail_EmailAddress)
            ' Assigns the updated action back so the shortcut's Action setter runs with the new
            ' count.
            gv.Action = currentGroupvoicemail
        Next
    End Sub
#End Region ' UnreadMsgCount

#Region "RefreshApplication"
    ''' <summary>
    ''' Any client state other than SignedIn or SignedOut leaves the view model unchanged.
    ''' </summary>
    Private Async Sub RefreshApp(ByVal lClientState As ClientState)

        If lClientState = ClientState.SignedIn Then
            Me._self = Me.client.Self.Contact

            If Me._self IsNot Nothing Then
                Dim selfVM = New ContactViewModel(Me._self, Me)
                ' The self view model is published only after its initialization completes.
                Await selfVM.Initialization
                Me.SelfContactVM = selfVM
                ' SipDomain is stored only when a self contact exists.
                Application.Current.Properties("SipDomain") = Me.GetSipDomainOfCurrentUser
            End If

            'set this here so it can be used during the splash screen
            AppTimeLineManager.Current.AddAppStartTime(Me.GetSipAddress, DateTime.Now)

            'Configure any custom user contact layout options based on config file settings
            Me.ConfigureCustomContactLayoutTemplate(My.Settings.ConfigurableContactLayout_TextLine1, Me.ConfigurableContactLayoutTextLineTemplate1)
            Me.ConfigureCustomContactLayoutTemplate(My.Settings.ConfigurableContactLayout_TextLine2, Me.ConfigurableContactLayoutTextLineTemplate2)
            Me.ConfigureCustomContactLayoutTemplate(My.Settings.ConfigurableContactLayout_TextLine3, Me.ConfigurableContactLayoutTextLineTemplate3)
            Me.ParseConfigurableContactLayoutButtons()

            ' The selector is a fixed string, so the only case that runs is the Apps member whose
            ' name matches it.
            Select Case "AttendantPro"

                Case Application.Apps.AttendantPro.ToString
                    Me.AuthKeyVM_AttendantPro = New AuthKeyViewModel(AuthKeyViewModel.AppsFeaturesEnum.AttendantPro, Me.GetSipAddress, Me.GetSipDomainOfCurrentUser)
                Case Application.Apps.CallMonitorPro.ToString
                    Me.AuthKeyVM_CallControlsPro = New AuthKeyViewModel(AuthKeyViewModel.AppsFeaturesEnum.CallMonitorPro, Me.GetSipAddress, Me.GetSipDomainOfCurrentUser)
                    Me.AuthKeyVM_CallRecordingPro = New AuthKeyViewModel(AuthKeyViewModel.AppsFeaturesEnum.CallRecordingPro, Me.GetSipAddress, Me.GetSipDomainOfCurrentUser)

            End Select

            ' Stored as ticks from the current time.
            Me._LastOutboundCallTime = DateAndTime.Now.Ticks

            'set up tab colors
            Me._RepresentedByColors = Me.BuildColorList(My.Settings.RepresentedByColorSettings)
            Me._CallerColors = Me.BuildColorList(My.Settings.CallerColorSettings)

            'setup connection to Exchange server
            Dim EWSConnectionTask = Me.InitializeEWSConnection
            Me.InitializeRGSClient()
            Me.InitializeUCWAConnection()
            Me.InitializeCallPopConnection()

            Me.RegisterLyncClientEvents()
            Me.InitializeContactSubscription()

            Me.ChangeSelfInfo()

            Me.FillContactGroupsList()

            Me.SetDefaultDelegateClient()

            Me.FillConversationHistoryList()

            If My.Settings.EnableTeamsGroups Then
                ' Kept in a field so other code can await the same build, and awaited here so the
                ' default group is chosen after Teams groups exist.
                Me.BuildTeamsContactGroupsTask = Me.BuildTeamsContactGroups()
                Await Me.BuildTeamsContactGroupsTask
            End If

            Me.SelectDefaultContactGroup()
            Me.InitializeAndImportExternalContacts(EWSConnectionTask)

            ' The default ContinueWith runs once the connection task finishes, whether it
            ' succeeded or faulted.
            EWSConnectionTask.ContinueWith(AddressOf Me.GetUnreadVoicemailCount)

            Me.RefreshConversationViews()

            'Remove the sign-out message if it was there previously
            AlertMessageManager.Current.RemoveAlertMessageType(New LyncSignedOutAlertMessage)

            'used for timed checkin message
            Select Case "AttendantPro"

                Case Application.Apps.AttendantPro.ToString

                    'start events if not in Offline mode
                    Me.LogActivity()

                ' Uses the auth key view models created by the matching case above, and both
                ' blocks switch on the same literal.
                Case Application.Apps.CallMonitorPro.ToString

                    'start events if not in Offline mode
                    Me.AuthKeyVM_CallControlsPro.GetAuthKeyBackground()
                    Me.AuthKeyVM_CallRecordingPro.GetAuthKeyBackground()

            End Select

        ElseIf lClientState = ClientState.SignedOut Then

            Me.ClearConversationHistory()
            Me.ClearDetailPanels()
            Me.ClearManagedContactList()
            Me._contactgroups.Clear()
            Me._delegatorclientlist.Clear()
            ' Called after the lists are cleared, so the self info is refreshed against the
            ' emptied state.
            Me.ChangeSelfInfo()

            Me.UnRegisterLyncClientEvents()
            Me.RefreshConversationViews()

            'Display Sign-out message on Top of Destinations List
            AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New LyncSignedOutAlertMessage)
        End If

    End Sub
#End Region ' RefreshApplication

#End Region ' Private Methods

End Class
