Imports System.Collections.Immutable
Imports System.Collections.ObjectModel
Imports System.Deployment.Application
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Threading
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports LocalizedResources
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Extensibility
Imports TalsaRen.Repo

Partial Public NotInheritable Class MainViewModel
    Inherits MicroMvvm.ObservableObject

    Private ReadOnly _conversationAction As ConversationActionsViewModel

#Region "Constructor"
    ''' <summary>
    ''' Built once, by Current. It connects to the running Lync client; a client already signed in
    ''' is taken up once the constructor has returned, because what RefreshApp builds reads Current.
    ''' </summary>
    Private Sub New()
        logger = NLog.LogManager.GetCurrentClassLogger()
        myNotificationChainManager = New NotificationChainManager()
        SetupPropertyChaining()

        _conversations = ImmutableList(Of ConversationViewModel).Empty
        _listexternalcontactsV2 = ImmutableList(Of ContactViewModel).Empty
        ManagedContactList = ImmutableDictionary.Create(Of String, ContactViewModel)()
        IncomingCalls = New ObservableCollection(Of ConversationViewModel)
        CurrentCalls = New ObservableCollection(Of ConversationViewModel)
        ' The main window's call panel reads the current call through CurrentConversation, the first of this list.
        AddHandler CurrentCalls.CollectionChanged, Sub() RaisePropertyChanged(NameOf(CurrentConversation))
        HoldingCalls = New ObservableCollection(Of ConversationViewModel)
        _contactgroups = New ObservableCollection(Of ContactGroupBase)
        CvsContactGroups = New CollectionViewSource With {.Source = _contactgroups}
        _delegatorclientlist = New ObservableCollection(Of DelegatorClientViewModel)
        CvsDelegatorClientList = New CollectionViewSource With {.Source = _delegatorclientlist}
        ' The delegate choosers in the title bar list DelegatorClientList_String, made from this list.
        AddHandler _delegatorclientlist.CollectionChanged, Sub() RaisePropertyChanged(NameOf(DelegatorClientList_String))
        ConversationHistoryList = New ObservableCollection(Of ConversationHistoryViewModel)
        ' Lync events and the loaders change these lists off the UI thread.
        BindingOperations.EnableCollectionSynchronization(IncomingCalls, _incomingCallsLock)
        BindingOperations.EnableCollectionSynchronization(CurrentCalls, _currentCallsLock)
        BindingOperations.EnableCollectionSynchronization(HoldingCalls, _holdingCallsLock)
        BindingOperations.EnableCollectionSynchronization(_contactgroups, _contactgroupslock)
        BindingOperations.EnableCollectionSynchronization(_delegatorclientlist, _delegatorclientlistlock)
        BindingOperations.EnableCollectionSynchronization(ConversationHistoryList, _conversationHistoryLock)
        semaphore = New SemaphoreSlim(1, 1)
        convHistoryLock = New SemaphoreSlim(1, 1)

        _ConfigurableContactLayoutTextLineTemplate1 = New ConfigurableContactLayoutTextLineTemplate
        _ConfigurableContactLayoutTextLineTemplate2 = New ConfigurableContactLayoutTextLineTemplate
        _ConfigurableContactLayoutTextLineTemplate3 = New ConfigurableContactLayoutTextLineTemplate
        _conversationAction = New ConversationActionsViewModel
        ' The search terms are those the search box takes ("title:(...)" and so on).
        DepartmentList = New SearchDropdownViewModel("department")
        OfficeList = New SearchDropdownViewModel("office")
        LocationList = New SearchDropdownViewModel("locationname")
        TitleList = New SearchDropdownViewModel("title")

        _repo = If(My.Application.DataRepository, New SqliteRepository(LyncHelpers.GetFolderPath_TalsaRen()))

        _timerSearch = New DispatcherTimer
        AddHandler _timerSearch.Tick, AddressOf OnSearchTimerTick
        _timerAwayTimeUpdate = New DispatcherTimer With {.Interval = TimeSpan.FromMinutes(1)}
        AddHandler _timerAwayTimeUpdate.Tick, AddressOf OnAwayTimeUpdateTimerTick
        _timerAwayTimeUpdate.Start()
        If Not My.Settings.DisableUpdateChecks Then
            _checkForUpdateTimer = New System.Threading.Timer(AddressOf CheckForUpdates, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromHours(24))
        End If

        client = LyncClient.GetClient()
        _automation = LyncClient.GetAutomation()
        AddHandler client.StateChanged, AddressOf Client_StateChanged
        If client.State = ClientState.SignedIn Then
            Application.Current.Dispatcher.BeginInvoke(Sub() RefreshApp(ClientState.SignedIn))
        End If
    End Sub
#End Region

#Region "Conversations"
    ''' <summary>
    ''' The first conversation in the given transfer state; Me(cs) reads the same.
    ''' </summary>
    Default Friend ReadOnly Property Conversations(cs As ConsultState) As ConversationViewModel
        Get
            Return ConversationInTransferState(cs)
        End Get
    End Property

    Public ReadOnly Property ConversationAction As ConversationActionsViewModel
        Get
            Return _conversationAction
        End Get
    End Property

    ''' <summary>
    ''' True while the call is still being connected: answering another call waits until every call
    ''' has settled (CanAnswerCalls).
    ''' </summary>
    Private Function CanStartAnotherConversation(c As ConversationViewModel) As Boolean
        Return c.AVModality?.State = ModalityState.Connecting
    End Function

    ''' <summary>
    ''' A double click or Enter on a contact. With a call waiting to be parked for someone it is
    ''' parked for this contact, with a call in IM consult the contact is consulted by IM; otherwise
    ''' the contact is called as ContactDoubleClickAction says (which transfers a call in transfer
    ''' mode).
    ''' </summary>
    Public Sub ContactDblClickOREnter(contact As ContactViewModel)
        If contact Is Nothing Then Return
        Dim conv = Me(ConsultState.OtherThanConsult)
        Select Case conv?.ConversationTransferState
            Case ConversationTransferStateEnum.ParkFor, ConversationTransferStateEnum.ParkForIndividual
                If conv.Park.CanExecute(Nothing) Then conv.ParkCall(contact.Uri, contact)
            Case ConversationTransferStateEnum.IMConsult
                StartIMConsult(contact, conv)
            Case Else
                contact.StartCall(HelperFunctions.GetContactDoubleClickCallType(contact))
        End Select
    End Sub

    ''' <summary>
    ''' A double click on a group: with a call waiting to be parked for a group it is parked for the
    ''' group's members; otherwise the group becomes the selected one.
    ''' </summary>
    Public Async Sub GroupDoubleClick(group As ContactGroupBase)
        If group Is Nothing Then Return
        Try
            Dim conv = Me(ConsultState.OtherThanConsult)
            If conv?.ConversationTransferState = ConversationTransferStateEnum.ParkForGroup OrElse conv?.ConversationTransferState = ConversationTransferStateEnum.ParkFor Then
                If conv.Park.CanExecute(Nothing) Then conv.ParkCall(Await group.GetGroupIM_URIList())
            Else
                SelectedGroup = group
            End If
        Catch ex As Exception
            logger.Error(ex, $"{NameOf(GroupDoubleClick)} - {group.GroupName}")
        End Try
    End Sub

    ''' <summary>
    ''' Records on the caller's stored contact record that the call went to transferToUri; the
    ''' transfer adviser offers these for the caller's next calls.
    ''' </summary>
    Private Async Sub SetTransferor(caller As ContactViewModel, transferToUri As String)
        If caller?.EWSContactDBVM Is Nothing OrElse String.IsNullOrEmpty(transferToUri) Then Return
        Try
            Await caller.EWSContactDBVM.TaskCompleted
            caller.EWSContactDBVM.Result?.SetRecentTransferors(transferToUri)
        Catch ex As Exception
            logger.Error(ex, $"{NameOf(SetTransferor)} - {transferToUri}")
        End Try
    End Sub

    ''' <summary>
    ''' Sends the consulted person one IM listing the calls waiting on them and the replies they can
    ''' give: the digit, or with several calls the call number and then the digit
    ''' (HandleIMConsultTransferResponse).
    ''' </summary>
    Private Function GenerateIMConsultMessage(sipaddress As String) As Task
        Dim consults = GetImConsultConvs(sipaddress).OrderBy(Function(c) c.IMConsultNumber).ToList()
        Dim text As New System.Text.StringBuilder(SettingOrDefault(My.Settings.IMConsult_InitialMessage, LocalizedStrings._IMConsult_InitialMessage))
        For Each c In consults
            Dim callerinfo = HelperFunctions.ReplacePlaceholdersInString(My.Settings.IMConsult_CallerInfo, New Dictionary(Of String, String) From {
                                                                         {"{callername}", c.MainParticipantDisplayName}, {"{callernumber}", c.MainParticipantEndpointLive}})
            text.AppendLine().Append($"{If(consults.Count > 1, c.IMConsultNumber & ": ", String.Empty)}{callerinfo}")
        Next
        Dim prefix = If(consults.Count > 1, "#", String.Empty)
        text.AppendLine().Append($"{prefix}{CInt(IMConsultTransferResponse.Accepted)} - {SettingOrDefault(My.Settings.IMConsult_ResponseYes, LocalizedStrings._IMConsult_ResponseYes)}")
        text.AppendLine().Append($"{prefix}{CInt(IMConsultTransferResponse.Denied)} - {SettingOrDefault(My.Settings.IMConsult_ResponseNo, LocalizedStrings._IMConsult_ResponseNo)}")
        text.AppendLine().Append($"{prefix}{CInt(IMConsultTransferResponse.Voicemail)} - {SettingOrDefault(My.Settings.IMConsult_ResponseVoicemail, LocalizedStrings._IMConsult_ResponseVoicemail)}")
        If consults.Count > 1 Then
            text.AppendLine().Append($"{CInt(IMConsultTransferResponse.Denied)} - {SettingOrDefault(My.Settings.IMConsult_ResponseAllNo, LocalizedStrings._IMConsult_ResponseAllNo)}")
            text.AppendLine().Append($"{CInt(IMConsultTransferResponse.Voicemail)} - {SettingOrDefault(My.Settings.IMConsult_ResponseAllVoicemail, LocalizedStrings._IMConsult_ResponseAllVoicemail)}")
        End If
        Return StartHtmlIMAsync({sipaddress}, text.ToString(), SettingOrDefault(My.Settings.IMConsult_Subject, LocalizedStrings._IMConsult_Subject))
    End Function

    Private Shared Function SettingOrDefault(setting As String, defaultText As String) As String
        Return If(String.IsNullOrWhiteSpace(setting), defaultText, setting)
    End Function
#End Region

#Region "IM and video"
    Public Function StartIMConversationAsync(sipUris As IEnumerable(Of String), messages As Dictionary(Of InstantMessageContentType, String), HideConversationWindow As Boolean, OpenIMPanelOnExistingPhoneCall As Boolean) As Task(Of ConversationViewModel)
        Return StartIMAsync(sipUris, messages, String.Empty, HideConversationWindow, OpenIMPanelOnExistingPhoneCall)
    End Function

    Public Function StartIMAsync(sipUris As IEnumerable(Of String), FirstMessage As String, Subject As String, HideConversationWindow As Boolean, OpenIMPanelOnExistingPhoneCall As Boolean) As Task(Of ConversationViewModel)
        Dim messages As Dictionary(Of InstantMessageContentType, String) = Nothing
        If Not String.IsNullOrEmpty(FirstMessage) Then messages = New Dictionary(Of InstantMessageContentType, String) From {{InstantMessageContentType.PlainText, FirstMessage}}
        Return StartIMAsync(sipUris, messages, Subject, HideConversationWindow, OpenIMPanelOnExistingPhoneCall)
    End Function

    ''' <summary>
    ''' Starts an IM conversation through the Lync client with the first message and subject given.
    ''' With OpenIMPanelOnExistingPhoneCall, a call already up with the one person gets its IM panel
    ''' opened instead.
    ''' </summary>
    Public Async Function StartIMAsync(sipUris As IEnumerable(Of String), messages As Dictionary(Of InstantMessageContentType, String), Subject As String, HideConversationWindow As Boolean, OpenIMPanelOnExistingPhoneCall As Boolean) As Task(Of ConversationViewModel)
        Dim uris = sipUris.ToList()
        If OpenIMPanelOnExistingPhoneCall AndAlso uris.Count = 1 Then
            Dim existing = _conversations.FirstOrDefault(Function(c) c.MainParticipantEndpointLive = uris(0) OrElse
                                                             c.LyncConversation.Participants.Any(Function(p) Not p.IsSelf AndAlso p.Contact?.Uri = uris(0)))
            If existing IsNot Nothing Then
                OpenIMPanel(existing.LyncConversation, True)
                Return existing
            End If
        End If
        Dim contextData As New List(Of KeyValuePair(Of AutomationModalitySettings, Object))
        If Not String.IsNullOrEmpty(Subject) Then contextData.Add(New KeyValuePair(Of AutomationModalitySettings, Object)(AutomationModalitySettings.Subject, Subject))
        If messages?.Count > 0 Then
            contextData.Add(New KeyValuePair(Of AutomationModalitySettings, Object)(AutomationModalitySettings.FirstInstantMessage, messages.Values.First()))
            contextData.Add(New KeyValuePair(Of AutomationModalitySettings, Object)(AutomationModalitySettings.SendFirstInstantMessageImmediately, True))
        End If
        Dim cw = Await _automation.StartConversationAsync(AutomationModalities.InstantMessage, uris, contextData)
        If HideConversationWindow Then HideIMWindow(cw)
        ' On the UI thread, as ConversationAdded does, so both find the one view model.
        Return Application.Current.Dispatcher.Invoke(Function() CreateConversationAndRegisterEvents(cw.Conversation))
    End Function

    ''' <summary>
    ''' Starts an audio and video conversation with the people given; the result is its id.
    ''' </summary>
    Public Async Function StartVideoAsync(sipUris As List(Of String)) As Task(Of String)
        Dim cw = Await _automation.StartConversationAsync(AutomationModalities.Audio Or AutomationModalities.Video, sipUris, New List(Of KeyValuePair(Of AutomationModalitySettings, Object)))
        Return CStr(cw.Conversation.Properties(ConversationProperty.Id))
    End Function
#End Region

#Region "Search"
    ''' <summary>
    ''' The Lync client's own search of its directory. Nothing when the search fails.
    ''' </summary>
    Public Async Function SearchForContact_Basic(searchTerm As String, maxResults As UInteger) As Task(Of SearchResults)
        Try
            Return Await client.ContactManager.SearchAsync(searchTerm, SearchProviders.Default, CType(-1, SearchFields), CType(2, SearchOptions), maxResults)
        Catch ex As Exception
            logger.Error(ex, $"{NameOf(SearchForContact_Basic)} - {searchTerm}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first contact the Lync search finds, or Nothing.
    ''' </summary>
    Public Async Function SearchForSingleContactBasic(searchTerm As String) As Task(Of ContactViewModel)
        Dim results = Await SearchForContact_Basic(searchTerm, 1)
        Dim found = results?.Contacts?.FirstOrDefault()
        Return If(found Is Nothing, Nothing, New ContactViewModel(found, Me))
    End Function

    Private Sub OnSearchComplete(ar As IAsyncResult, tcs As TaskCompletionSource(Of List(Of ContactViewModel)))
        Try
            Dim results = CType(ar.AsyncState, ContactManager).EndSearch(ar)
            tcs.TrySetResult(results.Contacts.Select(Function(c) New ContactViewModel(c, Me)).ToList())
        Catch ex As Exception
            tcs.TrySetException(ex)
        End Try
    End Sub

    Private Sub ConfigureStatusStringChain(chain As NotificationChain)
        chain.On(NameOf(HotKeyDefinitionString))
    End Sub

    ''' <summary>
    ''' One test per filled filter: the ContactExternal field of that name contains the value
    ''' (ignoring case when caseInSensitive; the database compares without it).
    ''' </summary>
    Private Shared Function BuildListOfInnerExpression(Of T As TalsaRen.Model.ContactExternal)(filters As Dictionary(Of ContactExternalSearchFields, String), caseInSensitive As Boolean) As List(Of Expressions.Expression(Of Func(Of T, Boolean)))
        Dim result As New List(Of Expressions.Expression(Of Func(Of T, Boolean)))
        Dim contains = GetType(String).GetMethod("Contains", {GetType(String)})
        For Each searchFilter In filters.Where(Function(f) Not String.IsNullOrEmpty(f.Value))
            Dim c = Expressions.Expression.Parameter(GetType(T), "c")
            Dim field As Expressions.Expression = Expressions.Expression.Property(c, searchFilter.Key.ToString())
            Dim compared = If(caseInSensitive, Expressions.Expression.Call(field, GetType(String).GetMethod("ToLower", Type.EmptyTypes)), field)
            Dim test = Expressions.Expression.Call(compared, contains, Expressions.Expression.Constant(If(caseInSensitive, searchFilter.Value.ToLower(), searchFilter.Value)))
            result.Add(Expressions.Expression.Lambda(Of Func(Of T, Boolean))(Expressions.Expression.AndAlso(Expressions.Expression.NotEqual(field, Expressions.Expression.Constant(Nothing, GetType(String))), test), c))
        Next
        Return result
    End Function
#End Region

#Region "External contacts"
    ''' <summary>
    ''' The external contacts loaded so far: the master list the delta check of
    ''' AddExternalContactsToSearchList compares with.
    ''' </summary>
    Private ReadOnly Property FabricLoadRecords As ImmutableList(Of ContactViewModel)
        Get
            Return List_OfExternalContactsV2
        End Get
    End Property

    Private Property EwsErrorLimitExceeded As Boolean

    ''' <summary>
    ''' Only contacts the program can call (with a Lync address) are listed from the cache.
    ''' </summary>
    Private Function InitialRecentCallContactFilter(Of T As TalsaRen.Model.ContactExternal)(ce As T) As Boolean
        Return Not String.IsNullOrEmpty(ce.LyncSipAddress)
    End Function

    ''' <summary>
    ''' Adds the contacts to the external contact list and their departments, offices, locations and
    ''' titles to the search dropdowns.
    ''' </summary>
    Private Function UpdateExternalContactListAndUpdateSearchFilterProperties(contacts As IEnumerable(Of ContactViewModel)) As Task
        Dim added = contacts.ToList()
        List_OfExternalContactsV2 = List_OfExternalContactsV2.AddRange(added)
        Return Task.WhenAll(DepartmentList.SetField(added, Function(c) c.ContactExternal?.Department),
                            OfficeList.SetField(added, Function(c) c.ContactExternal?.Office),
                            LocationList.SetField(added, Function(c) c.ContactExternal?.Location),
                            TitleList.SetField(added, Function(c) c.ContactExternal?.JobTitle))
    End Function

    ''' <summary>
    ''' Imports the contact files (.csv or .txt) of the user's and all users' contacts folders and of
    ''' the SearchSource_CSVNetworkPath folder.
    ''' </summary>
    Private Function ImportAllTextFileContacts() As Task
        Dim folders = {LyncHelpers.GetFolderPath_Contacts(LyncHelpers.FolderType.CurrentUser), LyncHelpers.GetFolderPath_Contacts(LyncHelpers.FolderType.AllUsers), My.Settings.SearchSource_CSVNetworkPath}
        Dim files = folders.Where(Function(f) Not String.IsNullOrWhiteSpace(f) AndAlso Directory.Exists(f)).
            SelectMany(Function(f) Directory.GetFiles(f)).Where(Function(f) {".csv", ".txt"}.Contains(Path.GetExtension(f).ToLowerInvariant()))
        Return Task.WhenAll(files.Select(Function(f) ImportTextFileContacts(f)).ToList())
    End Function

    ''' <summary>
    ''' One CSV file with a header row. Columns named like a ContactExternal field (DisplayName,
    ''' FirstName, SipAddress, WorkPhone, ...; any case) fill it; the others become the contact's
    ''' custom attributes, blank ones only with LoadBlankCustomAttributes.
    ''' </summary>
    Private Async Function ImportTextFileContacts(file As String) As Task
        Try
            Dim contacts As New List(Of ContactExternal_CSV)
            Using reader As New StreamReader(file), csv As New CsvHelper.CsvReader(reader)
                ' A short row leaves its missing columns Nothing.
                csv.Configuration.MissingFieldFound = Nothing
                csv.Read()
                csv.ReadHeader()
                Dim headers = csv.Context.HeaderRecord.Select(Function(h) h.Trim()).ToArray()
                Do While csv.Read()
                    Dim ce As New ContactExternal_CSV
                    For i = 0 To headers.Length - 1
                        Dim value = csv.GetField(i)
                        Dim field = GetType(ContactExternal_CSV).GetProperty(headers(i), BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
                        If field IsNot Nothing AndAlso field.CanWrite AndAlso field.PropertyType Is GetType(String) Then
                            field.SetValue(ce, value)
                        ElseIf field Is Nothing AndAlso headers(i).Length > 0 AndAlso (My.Settings.LoadBlankCustomAttributes OrElse Not String.IsNullOrEmpty(value)) Then
                            ce.SetPropertyValue(headers(i), value)
                        End If
                    Next
                    contacts.Add(ce)
                Loop
            End Using
            logger.Trace("Imported {0} contacts from {1}", contacts.Count, file)
            Await UpdateExternalContactListAndUpdateSearchFilterProperties(contacts.Select(Function(ce) New ContactViewModel(ce, Me)))
        Catch ex As Exception
            logger.Error(ex, $"Error importing contacts from {file}")
        End Try
    End Function

    ''' <summary>
    ''' True once EWSDownloadIntervalInHours have passed since the last complete GAL download (the
    ''' setting holds UTC).
    ''' </summary>
    Private Function ShouldDownloadGal() As Boolean
        Return DateTime.UtcNow >= My.Settings.EWSGALLastDownloaded.AddHours(My.Settings.EWSDownloadIntervalInHours)
    End Function

    Private Async Sub StartEWSGalContactImportAndSyncThreadsCallback(state As Object)
        Try
            Await ImportEWSGalContactsAndSyncDb()
        Catch ex As Exception
            logger.Error(ex, NameOf(StartEWSGalContactImportAndSyncThreadsCallback))
        End Try
    End Sub
#End Region

#Region "Update checks"
    Private Sub CheckForNewClickOnceReleases()
        Try
            UpdateAvailable = ApplicationDeployment.CurrentDeployment.CheckForUpdate()
        Catch ex As Exception
            logger.Error(ex, "Could not check for a ClickOnce update.")
        End Try
    End Sub

    ''' <summary>
    ''' The registration service lists the releases newer than this version.
    ''' </summary>
    Private Async Sub CheckForNewMSIReleases()
        Try
            Dim releases = Await reg.GetNewAppReleasesAsync("AttendantPro", Application.GetAppVersion())
            UpdateAvailable = releases IsNot Nothing AndAlso releases.Any(Function(r) Not String.IsNullOrEmpty(r.DownloadURL))
        Catch ex As Exception
            logger.Error(ex, "Could not check for new versions of the application.")
        End Try
    End Sub
#End Region

End Class
