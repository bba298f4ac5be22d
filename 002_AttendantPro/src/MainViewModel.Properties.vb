' Holds binding-facing state for the main view model: the current user's presence icons, keypad
' mode, contact search, hotkey labels, counters and deployment paths, plus helpers that detach
' Lync client events and build database contact filters. Settable properties store a backing field
' and raise PropertyChanged. Computed properties such as KeypadModeText,
' ContactSearchWithPrefilter and the hotkey strings register their source properties with
' myNotificationChainManager inside their getters, and SetupPropertyChaining installs the default
' call that re-raises the dependent property. Typing into ContactSearch restarts a 350 ms timer
' whose tick cancels the previous search token and replaces ContactSearchListV2.
' BuildDbWhereExpression folds the saved database filters into one predicate through
' ExpressionAndAlso and ExpressionOrElse.
Imports System.Collections.ObjectModel
Imports System.Threading

Imports Polly

Imports TalsaRen

Imports System.Windows
Imports System.Windows.Threading

Imports NLog

Imports System.Timers

Imports System.Deployment.Application

Imports AttendantPro.LoggingHelper
Imports AttendantPro.HelperFunctions
Imports System.Collections.Immutable
Imports System.Diagnostics
Imports System.StringComparer
Imports System.Configuration
Imports System.Linq.Expressions

Imports System.Threading.Tasks


Partial Public NotInheritable Class MainViewModel
    Inherits MicroMvvm.ObservableObject



    Public Property CurrentUserAvailabilityImageURI As Uri
        Get

            ' Until ChangeSelfInfo stores a value, the icon is computed from _self on every read
            ' and not cached. Any failure gives the offline icon, for example _self being Nothing
            ' or the availability not casting.
            If IsNothing(_currentUserAvailabilityImageURI) Then
                Try
                    Dim ca As Microsoft.Lync.Model.ContactAvailability = DirectCast(_self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Availability), Microsoft.Lync.Model.ContactAvailability)
                    Dim email = _self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.EmailAddresses).ToString
                    Return LyncHelpers.GetLyncContAvailImageURI(ca, email, PresenceIconType.Square)

                Catch ex As Exception
                    Return New Uri("/images/AvailabilityIcons/offline-icon.png", System.UriKind.RelativeOrAbsolute)
                End Try
            Else
                Return _currentUserAvailabilityImageURI
            End If

        End Get
        Private Set(value As Uri)
            ' ChangeSelfInfo uses this private setter; once it is assigned, the getter returns
            ' this stored URI instead of querying _self.
            _currentUserAvailabilityImageURI = value
            RaisePropertyChanged("CurrentUserAvailabilityImageURI")
        End Set
    End Property

    Public Property CurrentUserAvailabilityImageURI_Photo As Uri
        Get
            ' Follows the same lazy rule as the square icon, but asks for the photo-style icon for
            ' the same availability and email.
            If IsNothing(_currentUserAvailabilityImageURI_Photo) Then
                Try
                    Dim ca As Microsoft.Lync.Model.ContactAvailability = DirectCast(_self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Availability), Microsoft.Lync.Model.ContactAvailability)
                    Dim email = _self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.EmailAddresses).ToString
                    Return LyncHelpers.GetLyncContAvailImageURI(ca, email, PresenceIconType.Photo)

                Catch ex As Exception
                    Return New Uri("/images/AvailabilityIcons/offline-icon.png", System.UriKind.RelativeOrAbsolute)
                End Try
            Else
                Return _currentUserAvailabilityImageURI_Photo
            End If

        End Get
        Private Set(value As Uri)
            _currentUserAvailabilityImageURI_Photo = value
            RaisePropertyChanged("CurrentUserAvailabilityImageURI_Photo")
        End Set
    End Property


    Public Property LookupURL As String
        Get
            Return _LookupURL
        End Get
        Set(value As String)
            ' VB string inequality treats Nothing and an empty string as equal, so switching
            ' between them neither logs nor notifies; only real changes are logged and raised.
            If _LookupURL <> value Then
                _LookupURL = value
                LogEvent(NameOf(LookupURL), $"Set {NameOf(LookupURL)} to {value}")
                RaisePropertyChanged(NameOf(LookupURL))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derives the mode from CurrentConversation: no conversation gives Dial, and an outbound call
    ''' always gives DTMF. An inbound call gives DTMF only when its transfer state is Source, so
    ''' inbound with state None gives Dial.
    ''' </summary>
    Private Sub SetKeypadMode()
        Dim myConv = CurrentConversation
        Dim myKeypadMode As KeypadModeEnum = KeypadModeEnum.Dial
        If Not IsNothing(myConv) Then
            Dim cTransferState As ConversationTransferStateEnum
            Dim direct As CallDirection
            cTransferState = myConv.ConversationTransferState
            direct = myConv.Direction

            If cTransferState = ConversationTransferStateEnum.Source Then
                myKeypadMode = KeypadModeEnum.DTMF
            Else
                myKeypadMode = KeypadModeEnum.Dial
            End If
            ' Checked after the transfer state so that an outbound direction overrides whatever
            ' the transfer state chose.
            If direct = CallDirection.Outbound Then
                myKeypadMode = KeypadModeEnum.DTMF
            End If
        End If
        SetKeypadMode(myKeypadMode)
    End Sub

    ''' <summary>
    ''' Writes the field directly because KeypadMode is read-only. Both notifications fire only on a
    ''' real change, so text bindings refresh together with the mode.
    ''' </summary>
    Private Sub SetKeypadMode(km As KeypadModeEnum)
        If KeypadMode <> km Then
            _KeypadMode = km
            RaisePropertyChanged(NameOf(KeypadMode))
            RaisePropertyChanged(NameOf(KeypadModeText))
        End If
    End Sub

    Public ReadOnly Property KeypadMode As KeypadModeEnum
        Get
            Return _KeypadMode
        End Get
    End Property

    Public ReadOnly Property KeypadModeText As String
        Get
            ' Declares this property's sources on each read; with the default call from
            ' SetupPropertyChaining, a change to a listed source re-raises KeypadModeText.
            myNotificationChainManager.CreateOrGet(NameOf(KeypadModeText)).
                Configure(Sub(p)
                              p.
                                    AddToChain(NameOf(CurrentConversation)).
                                    AddToChain(NameOf(_KeypadMode))
                          End Sub).Finish()
            ' Dial pairs the keypad label with the search-type string and DTMF pairs it with the
            ' dial string; any other enum value shows an empty string.
            Select Case KeypadMode
                Case KeypadModeEnum.Dial
                    Return $"{LocalizedResources.LocalizedStrings._KeypadMode} - {LocalizedResources.LocalizedStrings._Search_SearchType}"
                Case KeypadModeEnum.DTMF
                    Return $"{LocalizedResources.LocalizedStrings._KeypadMode} - {LocalizedResources.LocalizedStrings._Dial}"
                Case Else
                    Return String.Empty
            End Select

        End Get
    End Property

    Public ReadOnly Property TransferMode As ConversationTransferStateEnum
        Get
            ' Reads the conversation found under the AnyTransferState key. A missing conversation,
            ' or any exception during the lookup, reports None instead of throwing into a binding.
            Try
                Dim retval As ConversationTransferStateEnum = ConversationTransferStateEnum.None
                Dim myCVM = Me.Conversations(ConsultState.AnyTransferState)
                If myCVM IsNot Nothing Then retval = myCVM.ConversationTransferState
                Return retval
            Catch ex As Exception
                Return ConversationTransferStateEnum.None
            End Try
        End Get
    End Property


    Public Property GettingKey As Boolean
        Get
            Return _GettingKey
        End Get
        Set(value As Boolean)
            ' Raises on every assignment, even when the value is unchanged.
            _GettingKey = value
            RaisePropertyChanged(NameOf(GettingKey))
        End Set
    End Property

    Public Property ContactSearch As String
        Get
            Return _ContactSearch
        End Get
        Set(value As String)
            _ContactSearch = value
            RaisePropertyChanged(NameOf(ContactSearch))
            ' Debounce: each assignment stops and restarts the 350 ms timer, so OnSearchTimerTick
            ' runs only after typing pauses that long. Typing 'abc' quickly therefore triggers one
            ' search for 'abc', not three.
            _timerSearch.Stop()
            _timerSearch.Interval = TimeSpan.FromMilliseconds(350)
            _timerSearch.Start()

        End Set
    End Property

    Public ReadOnly Property ContactSearchWithPrefilter As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(ContactSearchWithPrefilter)).
                Configure(Sub(p)
                              p.AddToChain($"My.Settings.{NameOf(My.MySettings.Search_SearchPrefilter)}")
                          End Sub).Finish()
            ' The prefilter is appended after a space only when it and the search text are both
            ' non-blank. Search 'abc' with prefilter 'xyz' gives 'abc xyz'; a blank search returns
            ' ContactSearch unchanged, including Nothing.
            If Not String.IsNullOrWhiteSpace(My.Settings.Search_SearchPrefilter) AndAlso Not String.IsNullOrWhiteSpace(ContactSearch) Then
                Return $"{ContactSearch} {My.Settings.Search_SearchPrefilter}"
            Else
                Return ContactSearch
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stopping the timer first makes each tick one-shot; nothing runs again until ContactSearch is
    ''' set again.
    ''' </summary>
    Private Sub OnSearchTimerTick(sender As Object, e As EventArgs)
        _timerSearch.Stop()
        ' A Nothing search text starts no search and leaves the previous results in
        ' ContactSearchListV2.
        If ContactSearch IsNot Nothing Then
            Try

                'Tracks use of search.
                LoggingHelper.LogToNLog(logger, $"{NameOf(OnSearchTimerTick)}  {If(AdvancedSearch, "Advanced", "Basic")} Search for: {ContactSearchWithPrefilter}", String.Empty, LogLevel.Info, LoggingHelper.LogSource.User)


                ' Cancels the running search before disposing its token source so the old list can
                ' stop its work. Failures here are only logged, so the new search still starts.
                If searchCts IsNot Nothing Then
                    Try
                        searchCts.Cancel()
                        searchCts.Dispose()
                    Catch ex As Exception
                        logger.Error(ex, "Error cancelling search cancellation token source.")
                    End Try
                End If
                ' Each search gets a fresh token source whose token goes to the new list, so the
                ' next tick can cancel it. The list receives both the prefiltered and the raw
                ' text, plus the loading flag's value at this moment.
                searchCts = New CancellationTokenSource
                ContactSearchListV2 = New ContactSearchListViewModelV2(ContactSearchWithPrefilter, ContactSearch, searchCts.Token, IsLoadingDbContacts) 'start new async search

            Catch ex As Exception
                logger.Error(ex, $"Error Searching for Search String: {ContactSearchWithPrefilter}")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Replaced on every search tick; raising the change lets the results view bind to the new
    ''' list.
    ''' </summary>
    Public Property ContactSearchListV2 As ContactSearchListViewModelV2
        Get
            Return _contactSearchListV2
        End Get
        Set(value As ContactSearchListViewModelV2)
            _contactSearchListV2 = value
            RaisePropertyChanged(NameOf(ContactSearchListV2))
        End Set
    End Property

    Public Property ConsultTransferToConversation As ConversationViewModel
        Get
            Return _consultTransferToConversation
        End Get
        Set(value As ConversationViewModel)
            _consultTransferToConversation = value
            RaisePropertyChanged(NameOf(ConsultTransferToConversation))
        End Set
    End Property


#Region "User Settings"


    ''' <summary>
    ''' Returns ten labels in fixed order; an unset hotkey setting yields an empty string, which the
    ''' definition and tooltip properties drop. Mute uses fixed key text, so it always appears and
    ''' is absent from the notification chains below.
    ''' </summary>
    Public ReadOnly Property HotkeyStringArray As String()
        Get
            Return {BuildHotkeyStrings(My.Settings.HotkeyAnswer, LocalizedResources.LocalizedStrings._Answer),
                BuildHotkeyStrings(My.Settings.HotkeyHold, LocalizedResources.LocalizedStrings._Hold),
                BuildHotkeyStrings(My.Settings.HotkeyPark, LocalizedResources.LocalizedStrings._Park),
                BuildHotkeyStrings(My.Settings.HotkeyRetrieve, LocalizedResources.LocalizedStrings._RetrieveHold),
                BuildHotkeyStrings(My.Settings.HotkeyTransferBlind, LocalizedResources.LocalizedStrings._BlindTransfer),
                BuildHotkeyStrings(My.Settings.HotkeyTransferConsult, LocalizedResources.LocalizedStrings._ConsultTransfer),
                BuildHotkeyStrings(My.Settings.HotkeyTransferIMConsult, LocalizedResources.LocalizedStrings._IMConsultTransfer),
                BuildHotkeyStrings(My.Settings.HotkeyDisconnect, LocalizedResources.LocalizedStrings._Disconnect),
                BuildHotkeyStrings("Win+F4", LocalizedResources.LocalizedStrings._Mute),
                BuildHotkeyStrings(My.Settings.HotkeySelectDial, LocalizedResources.LocalizedStrings._SelectDial)}
        End Get
    End Property
    Public ReadOnly Property HotKeyDefinitionString As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(HotKeyDefinitionString)).Configure(Sub(p)
                                                                                                 p.AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyAnswer)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyHold)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyTransferBlind)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyTransferConsult)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyTransferIMConsult)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyDisconnect)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyPark)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyRetrieve)}").
                                                                                                       AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeySelectDial)}")

                                                                                             End Sub).Finish()
            ' Joins the non-empty labels with four spaces on one line; the tooltip below joins the
            ' same labels with line breaks instead.
            Return String.Join("    ", HotkeyStringArray.Where(Function(s) Not String.IsNullOrEmpty(s)))
        End Get
    End Property

    Public ReadOnly Property HotKeyDefinitionTooltip As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(HotKeyDefinitionTooltip)).Configure(Sub(p)
                                                                                                  p.AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyAnswer)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyHold)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyTransferBlind)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyTransferConsult)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyTransferIMConsult)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyDisconnect)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyPark)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeyRetrieve)}").
                                                                                                        AddToChain($"{NameOf(My)}.{NameOf(My.Settings)}.{NameOf(My.MySettings.HotkeySelectDial)}")

                                                                                              End Sub).Finish()

            Return String.Join(vbCrLf, HotkeyStringArray.Where(Function(s) Not String.IsNullOrEmpty(s)))
        End Get
    End Property

    ''' <summary>
    ''' Formats the upper-cased action with the key in parentheses: ('Ctrl+A', 'Answer') gives
    ''' 'ANSWER (Ctrl+A)'. An empty or Nothing hotkey gives an empty string for callers to filter;
    ''' ToUpper follows the current culture.
    ''' </summary>
    Private Function BuildHotkeyStrings(hotkey As String, action As String) As String
        If Not String.IsNullOrEmpty(hotkey) Then
            Return $"{action.ToUpper} ({hotkey})"
        Else
            Return String.Empty
        End If
    End Function

    Public Property UnreadVoicemailCount As Int32
        Get
            Return _unreadVoicemailCount
        End Get
        Set(value As Int32)
            ' Raises on every set without comparing against the old count;
            ' MissedConversationsCount below behaves the same.
            _unreadVoicemailCount = value
            RaisePropertyChanged(NameOf(UnreadVoicemailCount))
        End Set
    End Property

    Public Property MissedConversationsCount As Int32
        Get
            Return _missedCallCount
        End Get
        Set(value As Int32)
            _missedCallCount = value
            RaisePropertyChanged(NameOf(MissedConversationsCount))

        End Set
    End Property

    ''' <summary>
    ''' Stops the timer during the update and restarts it afterwards, so ticks do not queue behind a
    ''' slow update and each interval counts from the end of a pass.
    ''' </summary>
    Private Sub OnAwayTimeUpdateTimerTick(sender As Object, e As EventArgs)
        _timerAwayTimeUpdate.Stop()
        UpdateAwayTimerOnSelectedContacts()
        _timerAwayTimeUpdate.Start()
    End Sub

    ''' <summary>
    ''' Refreshes away times in the two visible lists, the selected tree group and the current
    ''' search results. Null-conditional access skips whichever one is absent, such as before any
    ''' search has run.
    ''' </summary>
    Private Sub UpdateAwayTimerOnSelectedContacts()
        'Update the selected group in the tree view Contacts based off current timer Tick time
        SelectedGroup?.ContactListNoRefresh?.UpdateAwayTimeForEachContact()

        ContactSearchListV2?.UpdateAwayTimeForEachContact()
    End Sub


    Friend ReadOnly Property RepresentedByColors As IDictionary(Of String, String)
        Get
            Return _RepresentedByColors
        End Get
    End Property

    Friend ReadOnly Property CallerColors As IDictionary(Of String, String)
        Get
            Return _CallerColors
        End Get
    End Property

    Private ReadOnly Property SfBWebServicesHostName As String
        Get
            Return _SfBWebServicesHostName
        End Get
    End Property


#End Region

#Region "Clickonce"

    Public ReadOnly Property IsClickOnceDeployed As Boolean
        Get
            ' Reading IsNetworkDeployed can throw outside a ClickOnce context, so any exception is
            ' reported as not deployed.
            Try
                Return ApplicationDeployment.IsNetworkDeployed
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property InstallLocation As String
        Get
            Return My.Application.Info.DirectoryPath
        End Get
    End Property

    Public ReadOnly Property UserConfigLocation As String
        Get
            Try
                Dim Config As Configuration
                ' Opens the per-user roaming-and-local configuration to locate the user settings
                ' file and returns only its folder; any failure gives an empty string.
                Config = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal)
                Return System.IO.Path.GetDirectoryName(Config?.FilePath)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
    End Property
#End Region

#Region "Contacts"
    Friend ReadOnly Property ConfigurableContactLayoutTextLineTemplate1 As ConfigurableContactLayoutTextLineTemplate
        Get
            Return _ConfigurableContactLayoutTextLineTemplate1
        End Get
    End Property

    Friend ReadOnly Property ConfigurableContactLayoutTextLineTemplate2 As ConfigurableContactLayoutTextLineTemplate
        Get
            Return _ConfigurableContactLayoutTextLineTemplate2
        End Get
    End Property

    Friend ReadOnly Property ConfigurableContactLayoutTextLineTemplate3 As ConfigurableContactLayoutTextLineTemplate
        Get
            Return _ConfigurableContactLayoutTextLineTemplate3
        End Get
    End Property

    Friend ReadOnly Property ConfigurableContactLayoutButtonListTemplate As List(Of ConfigurableContactLayoutButtonTypes)
        Get
            Return _ConfigurableContactLayoutButtonListTemplate
        End Get
    End Property

    Private Property BuildTeamsContactGroupsTask As System.Threading.Tasks.Task
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Must run before the computed getters are read. Observe hooks this object's notifications,
    ''' and the default call raises the dependent property name on this view model when a chain's
    ''' source changes.
    ''' </summary>
    Private Sub SetupPropertyChaining()
        myNotificationChainManager.Observe(Me)

        myNotificationChainManager.AddDefaultCall(Sub(sender As Object, notifyingProperty As String, dependentProperty As String)
                                                      Me.RaisePropertyChanged(dependentProperty)
                                                  End Sub)

    End Sub

    ''' <summary>
    ''' Parses semicolon-separated 'key,value' pairs: 'a,red;b,blue' gives {a: red, b: blue}. Empty
    ''' segments are dropped, pairs with fewer than two parts are skipped, and extra parts are
    ''' ignored. A repeated key makes Dictionary.Add throw, while empty or Nothing input gives an
    ''' empty dictionary.
    ''' </summary>
    Private Function BuildColorList(ColorSettings As String) As IDictionary(Of String, String)
        Dim retval As New Dictionary(Of String, String)
        If Not String.IsNullOrEmpty(ColorSettings) Then
            Dim ColorPairs = ColorSettings.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            For Each cp In ColorPairs
                Dim cpa = cp.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If cpa.Count() >= 2 Then
                    retval.Add(cpa(0), cpa(1))
                End If
            Next
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Keeps one subscription object across calls: an existing one is unsubscribed and emptied so
    ''' it can be refilled. Otherwise a new one is created from the client's contact manager.
    ''' </summary>
    Private Sub InitializeContactSubscription()
        logger.Trace("InitializeContactSubscription: Enter")
        If _contactsubscription IsNot Nothing Then
            logger.Debug("  InitializeContactSubscription: Cached subscription already initialized: ContactManager.Unsubscribe and clear contacts")
            _contactsubscription.Unsubscribe()
            Dim clist = _contactsubscription.Contacts
            For Each c In clist
                _contactsubscription.RemoveContact(c)
            Next
        Else
            logger.Debug("  InitializeContactSubscription: Cached subscription not initialized: ContactManager.CreateSubscription")
            _contactsubscription = client.ContactManager.CreateSubscription
        End If
        logger.Trace("InitializeContactSubscription: Exit")

    End Sub
    Friend Sub RefreshContactSubscription()
        ' Invoke runs the refresh synchronously on the UI dispatcher, so a caller on another
        ' thread blocks until it finishes.
        Application.Current.Dispatcher.Invoke(Sub() RefreshContactSubscriptionTask())
    End Sub

    ''' <summary>
    ''' Copies display name, photo and both presence icons from _self; each setter raises its
    ''' notification, and the stored URIs become what the icon getters return. Any failure clears
    ''' name and photo and stores the unknown-status icons.
    ''' </summary>
    Private Sub ChangeSelfInfo()
        Try
            CurrentUserDisplayName = _self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.DisplayName)
            CurrentUserPhoto = _self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Photo)
            Dim email = _self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.EmailAddresses).ToString
            CurrentUserAvailabilityImageURI = LyncHelpers.GetLyncContAvailImageURI(DirectCast(_self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Availability), Microsoft.Lync.Model.ContactAvailability), email, PresenceIconType.Square)
            CurrentUserAvailabilityImageURI_Photo = LyncHelpers.GetLyncContAvailImageURI(DirectCast(_self.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Availability), Microsoft.Lync.Model.ContactAvailability), email, PresenceIconType.Photo)

        Catch ex As Exception
            CurrentUserDisplayName = String.Empty
            CurrentUserPhoto = Nothing
            CurrentUserAvailabilityImageURI = LyncHelpers.GetLyncContAvailImageURI(PresenceIconStatus.Unknown, PresenceIconType.Square)
            CurrentUserAvailabilityImageURI_Photo = LyncHelpers.GetLyncContAvailImageURI(PresenceIconStatus.Unknown, PresenceIconType.Photo)
        End Try
    End Sub

    Private Sub MinimizeORHideMainWindowOnZeroCalls()
        ' Applies only when AppIs matches Apps.CallMonitorPro and the visibility setting is
        ' minimize or hide on zero calls; other settings leave the window alone.
        If Application.AppIs(Application.Apps.CallMonitorPro) AndAlso
            (My.Settings.CallControlWindowVisibility = CallControlWindowVisibilityEnum.MinimizeOnZeroCalls OrElse
             My.Settings.CallControlWindowVisibility = CallControlWindowVisibilityEnum.HideOnZeroCalls) Then

            ' A conversation counts as a call while its audio/video modality is not disconnected
            ' or while it is parked. A parked call therefore keeps the window visible.
            If _conversations.Where(Function(CVM) (CVM.AVModality.State <> Microsoft.Lync.Model.Conversation.ModalityState.Disconnected OrElse
                                    CVM.LyncConversation.State = Microsoft.Lync.Model.Conversation.ConversationState.Parked)
                                   ).Count = 0 Then

                Select Case My.Settings.CallControlWindowVisibility
                    Case CallControlWindowVisibilityEnum.MinimizeOnZeroCalls
                        My.Application.MainWindow.WindowState = WindowState.Minimized
                    Case CallControlWindowVisibilityEnum.HideOnZeroCalls
                        My.Application.MainWindow.Hide()
                End Select
            Else
                ' With at least one call, a hidden window is shown again and a minimized one is
                ' restored to normal.
                If Not My.Application.MainWindow.IsVisible Then
                    My.Application.MainWindow.Show()
                End If
                If My.Application.MainWindow.WindowState = WindowState.Minimized Then
                    My.Application.MainWindow.WindowState = WindowState.Normal
                End If
            End If
        End If
    End Sub

#End Region

#Region "Lync Univeral Functions "

    ''' <summary>
    ''' Returns Nothing while _self is not set.
    ''' </summary>
    Private Function GetSipAddress() As String
        Return _self?.Uri
    End Function

    Friend Function GetSipDomainOfCurrentUser() As String
        Return GetSipDomainFromSipAddress(GetSipAddress())
    End Function

    Private Function GetSipDomainFromSipAddress(ByVal SipAddress As String) As String
        Return SipAddress.Split("@")(1)
    End Function

    ''' <summary>
    ''' Registering the client's event handlers is the only step taken once the client is
    ''' initialized.
    ''' </summary>
    Private Sub ClientInitialized()
        RegisterLyncClientEvents()
    End Sub

    ''' <summary>
    ''' Detaches the handlers on the main conversation manager, self contact, contact groups, saved
    ''' searches and delegator events, plus each delegator client's conversation manager. It then
    ''' clears the delegator list so a later registration starts empty.
    ''' </summary>
    Private Sub UnRegisterLyncClientEvents()
        RemoveHandler client.ConversationManager.ConversationAdded, AddressOf ConversationManager_ConversationAdded
        RemoveHandler client.ConversationManager.ConversationRemoved, AddressOf ConversationManager_ConversationRemoved

        If _self IsNot Nothing Then
            RemoveHandler _self.ContactInformationChanged, AddressOf OnSelfInformationChanged
        End If

        RemoveHandler client.ContactManager.GroupAdded, AddressOf ContactManager_GroupAdded
        RemoveHandler client.ContactManager.GroupRemoved, AddressOf ContactManager_GroupRemoved

        RemoveHandler ShortcutManager.Current.SavedSearchShortcuts.CollectionChanged, AddressOf SavedSearchListChanged


        RemoveHandler client.DelegatorClientAdded, AddressOf Client_DelegatorClientAdded
        RemoveHandler client.DelegatorClientRemoved, AddressOf Client_DelegatorClientRemoved

        For Each dc As Microsoft.Lync.Model.DelegatorClient In client.DelegatorClients
            RemoveHandler dc.ConversationManager.ConversationAdded, AddressOf ConversationManager_ConversationAdded
            RemoveHandler dc.ConversationManager.ConversationRemoved, AddressOf ConversationManager_ConversationRemoved
        Next
        _delegatorclientlist.Clear()

    End Sub

    ''' <summary>
    ''' Creates view models and handlers for conversations that already exist when a manager is
    ''' wired, because ConversationAdded reports only later ones.
    ''' </summary>
    Private Sub RegisterExistingConversations(ByVal cm As Microsoft.Lync.Model.Conversation.ConversationManager)
        For Each conv As Microsoft.Lync.Model.Conversation.Conversation In cm.Conversations
            CreateConversationAndRegisterEvents(conv)
        Next
    End Sub

    ''' <summary>
    ''' The value is read when each search starts and passed by value into the new list, so a change
    ''' affects only later searches.
    ''' </summary>
    Public Property IsLoadingDbContacts As Boolean
        Get
            Return _isLoadingDbContacts
        End Get
        Set(value As Boolean)
            _isLoadingDbContacts = value
            RaisePropertyChanged(NameOf(IsLoadingDbContacts))
        End Set
    End Property

    ''' <summary>
    ''' Builds one predicate from the saved Search_DbSearchFilter entries. Each entry becomes a
    ''' block whose field conditions are joined with AndAlso, and the blocks are joined with OrElse.
    ''' Entries A with fields f1 and f2 and B with f3 give (f1 AndAlso f2) OrElse f3; entries
    ''' without known filters are skipped.
    ''' </summary>
    Private Shared Function BuildDbWhereExpression(Of T As TalsaRen.Model.ContactExternal)(caseInSensitive As Boolean) As Expressions.Expression(Of Func(Of T, Boolean))

        Dim expr As Expressions.Expression(Of Func(Of T, Boolean)) = Nothing
        Dim searchOuterAndBlock As New List(Of Dictionary(Of ContactExternalSearchFields, String))

        If My.Settings.Search_DbSearchFilter IsNot Nothing Then
            For Each DbSearch In My.Settings.Search_DbSearchFilter
                Dim SearchString As Dictionary(Of String, String) = DecodeSearchString(DbSearch).Item2
                Dim asf = BuildAdvancedSearchFilters(SearchString)
                If asf?.KnownSearchFilters?.Count > 0 Then
                    searchOuterAndBlock.Add(asf.KnownSearchFilters)
                End If
            Next
        End If

        ' The first inner expression seeds the block, and later non-Nothing ones are added on the
        ' right by ExpressionAndAlso.
        For Each eeblock In searchOuterAndBlock
            Dim expIblock As List(Of Expressions.Expression(Of Func(Of T, Boolean))) = BuildListOfInnerExpression(Of T)(eeblock, caseInSensitive)

            If expIblock.Count > 0 Then
                Dim exprBlock As Expressions.Expression(Of Func(Of T, Boolean)) = expIblock.Item(0)
                For Each iiexp In expIblock.Skip(1)
                    If iiexp IsNot Nothing Then
                        exprBlock = ExpressionAndAlso(iiexp, exprBlock)
                    End If
                Next
                If expr IsNot Nothing Then
                    expr = ExpressionOrElse(expr, exprBlock)
                Else
                    expr = exprBlock
                End If
            End If

        Next

        ' With no usable block, the result is true for every contact, so callers can always apply
        ' it without a separate check.
        If expr Is Nothing Then
            expr = Function() True
        End If

        Return expr

    End Function

    ''' <summary>
    ''' Separately built lambdas each have their own parameter. The visitor maps the second lambda's
    ''' parameter to outer's, so the combined body refers only to the parameter the new lambda
    ''' declares. The result is outer.Body OrElse the rewritten chained body.
    ''' </summary>
    Private Shared Function ExpressionOrElse(Of T As TalsaRen.Model.ContactExternal)(outer As Expressions.Expression(Of Func(Of T, Boolean)), chainedAndAlso As Expressions.Expression(Of Func(Of T, Boolean))) As Expressions.Expression(Of Func(Of T, Boolean))
        'From: http://stackoverflow.com/questions/5775628/how-to-construct-a-conditional-expression-predicate-based-on-a-runtime-collectio
        Dim outerParaneter As ParameterExpression = outer.Parameters(0)
        Dim v As New SubstExpressionVisitor
        v.subst(chainedAndAlso.Parameters(0)) = outerParaneter
        outer = Expressions.Expression.Lambda(Of Func(Of T, Boolean))(Expressions.Expression.OrElse(outer.Body, v.Visit(chainedAndAlso.Body)), outer.Parameters(0))
        Return outer
    End Function

    ''' <summary>
    ''' Mirrors ExpressionOrElse with the roles swapped: current's parameter is mapped to
    ''' chainedAndAlso's, giving chainedAndAlso.Body AndAlso current's rewritten body.
    ''' BuildDbWhereExpression passes the running block as chainedAndAlso, so earlier conditions
    ''' stay on the left.
    ''' </summary>
    Private Shared Function ExpressionAndAlso(Of T As TalsaRen.Model.ContactExternal)(current As Expression(Of Func(Of T, Boolean)), chainedAndAlso As Expression(Of Func(Of T, Boolean))) As Expressions.Expression(Of Func(Of T, Boolean))
        Dim innerParaneter As ParameterExpression = chainedAndAlso.Parameters(0)
        Dim v As New SubstExpressionVisitor
        v.subst(current.Parameters(0)) = innerParaneter
        chainedAndAlso = Expressions.Expression.Lambda(Of Func(Of T, Boolean))(Expressions.Expression.AndAlso(chainedAndAlso.Body, v.Visit(current.Body)), chainedAndAlso.Parameters(0))
        Return chainedAndAlso
    End Function
#End Region

End Class
