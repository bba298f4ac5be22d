' Runs a contact search for a search string and holds the matching contacts as ContactViewModels,
' along with the status text, paging counts and flags the UI binds to. The constructor decodes the
' string into a search term and property filters, and starts SearchForContactV2 for the first page
' unless a special "_transferadviser" key is present. SearchForContactV2 runs an advanced search,
' a basic search or an empty result. Each path ends in HandleSearch or Fill, which empty and
' refill _contactlist, and in SetSearchStatus, which writes counts and text on the UI dispatcher.
' Search_GetMore calls SearchForContactV2 again for the next page and first cancels any earlier
' get-more request.
Imports System.Linq
Imports System.Threading
Imports System.Windows.Input
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports LocalizedResources
Imports Microsoft.Lync.Model
Imports MicroMvvm
Imports NLog

Public Class ContactSearchListViewModelV2
    Inherits ContactListViewModelBase

    Private logger As Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Observer Variables"
    ''' <summary>
    ''' Manager of notifications
    ''' </summary>
    ''' <remarks></remarks>
    Protected ReadOnly myNotificationChainManager As New NotificationChainManager
#End Region

#Region "Private 'Global' Variables"
    ''' <summary>
    ''' Keys in the decoded search properties that stop the constructor from starting a normal
    ''' search; it is declared as Object, so the Contains call in the constructor is resolved at run
    ''' time.
    ''' </summary>
    Dim specialsearchterms As Object = New List(Of String)() From {"_transferadviser"}

    ''' <summary>
    ''' Term part decoded from SearchString; the advanced search uses it as its search value and as
    ''' the URI for a direct contact lookup.
    ''' </summary>
    Dim _searchTerm As String
    ''' <summary>
    ''' Value passed in by the caller before decoding; the basic search and the unknown-source
    ''' search use it instead of _searchTerm.
    ''' </summary>
    Dim _searchTermWithOUTPrefilter As String
    ''' <summary>
    ''' Property filters decoded from SearchString; the code allows for Nothing here, and then no
    ''' special key is found and the basic-search filters are skipped.
    ''' </summary>
    Private _searchProperties As Dictionary(Of String, String)
    Private _SearchStatus As String
    Private _isSearching As Boolean = False
    Private _isLoading As Boolean = False
    Private _mySelectedContact As ContactViewModel
    ''' <summary>
    ''' Search from
    ''' </summary>
    ''' <remarks></remarks>
    Private _SearchStartAt As Integer
    ''' <summary>
    ''' Paging total paired with _SearchStartAt; while it is 0, Search_GetMore never runs another
    ''' search.
    ''' </summary>
    Private _searchTotalCount As Integer
    Private _searchString As String
    ''' <summary>
    ''' Very possibly could store IsAdvancedSearch bool instead and have a method base on that return value.
    ''' </summary>
    ''' <remarks>Right now, the setting can be changed in the configuration and take effect without restarting the program.</remarks>
    Private _SearchType As SearchType = SearchType.Standard
    ''' <summary>
    ''' Owned by Search_GetMoreExecute, which cancels and disposes the previous source before
    ''' creating a new one, so only the latest get-more request can run to completion.
    ''' </summary>
    Private searchMoreCts As CancellationTokenSource
#End Region
#Region "Constructors"

    ''' <summary>
    ''' Uses the same string both as the value to decode and as the unfiltered term.
    ''' </summary>
    Public Sub New(search As String, token As CancellationToken, Optional loading As Boolean = False)
        Me.New(search, search, token, loading)
    End Sub

    Public Sub New(search As String, searchValueWithOUTPrefilter As String, token As CancellationToken, Optional loading As Boolean = False)

        ' Set before the search starts so that SetSearchStatus(Integer, ...) can add the
        ' incomplete-results alert during the first fill.
        IsLoading = loading
        myNotificationChainManager.Observe(Me)
        ' Dependent-property notifications from chains such as the one built in Search_GetMore are
        ' raised through RaisePropertyChanged.
        myNotificationChainManager.AddDefaultCall(
            Sub(sender As Object, notifyingProperty As String, dependentProperty As String)
                RaisePropertyChanged(dependentProperty)
            End Sub)
        ' Shows the searching text with IsSearching True before any search work starts; the next
        ' status string set without the flag clears IsSearching again.
        SetSearchStatus(LocalizedStrings._SearchStatus_Searching, True)
        SearchString = search
        Dim searchDetail = HelperFunctions.DecodeSearchString(SearchString)
        _searchTerm = searchDetail.Item1
        _searchProperties = searchDetail.Item2
        _searchTermWithOUTPrefilter = searchValueWithOUTPrefilter

        ' Takes the first property key that is in specialsearchterms. With no match, or with
        ' _searchProperties Nothing, the key is Nothing and Case Else runs.
        Select Case _searchProperties?.FirstOrDefault(Function(sf) specialsearchterms.Contains(sf.Key)).Key
            Case "_transferadviser"
                ' No search is started here; only SearchType changes, so the list stays empty and
                ' the status keeps the searching text.
                _SearchType = SearchType.TransferAdviser
            Case Else
                ' Started without Await, so the constructor returns while the search runs; results
                ' arrive later through Fill and SetSearchStatus.
                SearchForContactV2(1, My.Settings.Search_NumberOfRecordsToReturn, token)
        End Select

    End Sub

    ''' <summary>
    ''' Event handlers are removed from each entry before the list is emptied; both Fill overloads
    ''' call this through their paths before adding entries.
    ''' </summary>
    Public Sub Clear()
        For Each cvm In _contactlist
            cvm.RemoveEventHandlers()
        Next
        _contactlist.Clear()
    End Sub

#End Region

#Region "Public Variables - A list of either Contacts or ContactViewModels"
    ''' <summary>
    ''' Builds a new list on each call from the LyncContact of each entry; the result is empty when
    ''' there are no entries.
    ''' </summary>
    Friend Overrides ReadOnly Property ListofContacts As List(Of Contact)
        Get
            Dim newlist As List(Of Contact) = New List(Of Contact)
            If _contactlist.Count > 0 Then
                newlist = (From x In _contactlist Select x.LyncContact).ToList()
            End If
            Return newlist
        End Get
    End Property
    ''' <summary>
    ''' Returns a copy, so callers can change it without affecting _contactlist.
    ''' </summary>
    Friend Overrides ReadOnly Property ListofContactViewModels As List(Of ContactViewModel)
        Get
            Dim newlist As List(Of ContactViewModel) = New List(Of ContactViewModel)
            If _contactlist.Count > 0 Then
                newlist = _contactlist.ToList()
            End If
            Return newlist
        End Get
    End Property

    ''' <summary>
    ''' Wraps each Contact in a ContactViewModel tied to MainViewModel.Current and passes no
    ''' cancellation token; the Task that Fill returns is not awaited here.
    ''' </summary>
    Private Sub FillContactList(lc As IList(Of Contact))
        Fill((From c As Contact In lc Select New ContactViewModel(c, MainViewModel.Current)).ToList(), CancellationToken.None)
    End Sub

    ''' <summary>
    ''' Turns string-keyed filters into ContactInformationType keys, parsed case-insensitively.
    ''' Empty values and unknown names are dropped, so {"department":"sal","Foo":"x","Title":""}
    ''' keeps only Department = "sal".
    ''' </summary>
    Public Sub Fill(searchResult As SearchResults, searchFilters As Dictionary(Of String, String))
        Dim sif As Dictionary(Of ContactInformationType, String) = New Dictionary(Of ContactInformationType, String)

        If searchFilters?.Count > 0 Then
            For Each searchfilter As KeyValuePair(Of String, String) In searchFilters.Where(Function(si) Not String.IsNullOrEmpty(si.Value))
                Dim sit As ContactInformationType
                If [Enum].TryParse(searchfilter.Key, True, sit) Then
                    sif.Add(sit, searchfilter.Value)
                End If
            Next
        End If

        ' Without usable filters every result is kept. With filters, a contact matches if any
        ' single filter value appears anywhere in that field, ignoring case, so "sal" matches
        ' "Sales".
        If sif.Count > 0 Then
            Dim temp As List(Of Contact) = New List(Of Contact)
            For Each c In searchResult.Contacts
                ' Contacts whose setting equals source type 0 are kept without checking any
                ' filter. Every other contact is added once if it matches any filter.
                If If(c?.Settings?(CType(805306371, ContactSetting)), Nothing) = CType(0, ContactSourceTypes) Then
                    temp.Add(c)
                Else
                    For Each filter As KeyValuePair(Of ContactInformationType, String) In sif
                        Dim infoValue As Object = c.GetContactInformationSafe(filter.Key)
                        If infoValue IsNot Nothing AndAlso
                            (infoValue.ToString().IndexOf(filter.Value, StringComparison.OrdinalIgnoreCase) >= 0) Then
                            temp.Add(c)
                            ' Stops after the first matching filter so that a contact is added
                            ' only once.
                            Exit For
                        End If
                    Next
                End If
            Next
            FillContactList(temp)
            ' No total is passed, so the status uses the single or no-total text and paging stays
            ' off.
            SetSearchStatus(temp.Count)
        Else
            FillContactList(searchResult.Contacts)
            SetSearchStatus(searchResult.Contacts.Count)
        End If

    End Sub

    ''' <summary>
    ''' Replaces the list, starts initialization of each entry with the token and collects their
    ''' Initialization tasks, then refreshes the contact subscription once all of them finish.
    ''' Cancellation and other errors are logged here and not rethrown to the awaiting caller.
    ''' </summary>
    Public Async Function Fill(cvmlist As IEnumerable(Of ContactViewModel), token As CancellationToken) As Task
        Dim tasks As List(Of Task) = New List(Of Task)
        Clear()
        ' Count() enumerates the sequence once more just for this message; a Nothing list only
        ' leaves the count out of the message.
        LoggingHelper.LogToNLog(logger, String.Format("ContactSearch: Found {0}.", cvmlist?.Count()), String.Empty, LogLevel.Info, LoggingHelper.LogSource.[Sub])
        Try
            For Each cvm In cvmlist
                _contactlist.Add(cvm)
                cvm.InitializeLyncContactAndPropertiesFromContactExternal(token)
                tasks.Add(cvm.Initialization)
                ' Checked after the add, so an entry whose initialization has already started
                ' stays in the list when cancellation stops the loop.
                If token.IsCancellationRequested Then
                    Exit For
                End If
            Next
            ' Throws when cancelled so that WhenAll and the subscription refresh are skipped.
            token.ThrowIfCancellationRequested()
            Await Task.WhenAll(tasks)
            MainViewModel.Current.RefreshContactSubscription()
        Catch ex As OperationCanceledException
            logger.Trace(String.Format("{0}: Fill: The task was cancelled.", NameOf(ContactSearchListViewModelV2)))
        Catch ex As Exception
            logger.Error(ex, "Error: Fill")
        End Try
    End Function

    Private Sub HandleSearch(results As SearchResults, searchFilters As Dictionary(Of String, String))
        ' A Nothing results or Contacts makes the comparison Nothing, which counts as False. Only
        ' a non-empty contact list reaches Fill.
        If results?.Contacts?.Count() <> 0 Then
            Fill(results, searchFilters)
            logger.Trace("Basic Search: After ContactSearchList Fill")
        Else
            Clear()
            logger.Trace("Basic Search: After ContactSearchList Clear")
            ' Nothing contacts reset the status to blank with counts 1 and 0; an empty list shows
            ' the no-result text instead.
            If results?.Contacts Is Nothing Then
                ClearSearchStatus()
            Else
                SetSearchStatus(LocalizedStrings._SearchStatus_NoResult)
            End If
        End If
    End Sub

#End Region

#Region "Public Properties"
    Public Property SearchStatus As String
        Get
            Return _SearchStatus
        End Get
        Private Set
            _SearchStatus = Value
            RaisePropertyChanged("SearchStatus")
        End Set
    End Property

    Public Property IsSearching As Boolean
        Get
            Return _isSearching
        End Get
        Private Set
            _isSearching = Value
            RaisePropertyChanged("IsSearching")
        End Set
    End Property

    Public Property IsLoading As Boolean
        Get
            Return _isLoading
        End Get
        Set
            _isLoading = Value
            RaisePropertyChanged("IsLoading")
        End Set
    End Property

    ''' <summary>
    ''' A non-Nothing selection is also pushed to the global selection on MainViewModel; clearing it
    ''' to Nothing leaves the global selection unchanged.
    ''' </summary>
    Public Property MySelectedContact As ContactViewModel
        Get
            Return _mySelectedContact
        End Get
        Set
            _mySelectedContact = Value
            RaisePropertyChanged("MySelectedContact")
            If Value IsNot Nothing Then
                MainViewModel.Current.SelectedContact_Global = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from settings on every call, so a configuration change is seen by the next search and
    ''' the next CanExecute check.
    ''' </summary>
    Public ReadOnly Property AdvancedSearch As Boolean
        Get
            Return My.Settings.Search_SearchType = "Advanced"
        End Get
    End Property

    ''' <summary>
    ''' One-based position of the first result shown; SetSearchStatus writes it and
    ''' Search_GetMoreExecute uses it to work out the next page.
    ''' </summary>
    Public Property Search_StartAt As Integer
        Get
            Return _SearchStartAt
        End Get
        Private Set
            _SearchStartAt = Value
            RaisePropertyChanged("Search_StartAt")
        End Set
    End Property

    Public Property Search_TotalCount As Integer
        Get
            Return _searchTotalCount
        End Get
        Private Set
            _searchTotalCount = Value
            RaisePropertyChanged("Search_TotalCount")
        End Set
    End Property

    Public Property SearchString As String
        Get
            Return _searchString
        End Get
        Private Set
            _searchString = Value
            RaisePropertyChanged("SearchString")
        End Set
    End Property

    Public ReadOnly Property SearchType As SearchType
        Get
            Return _SearchType
        End Get
    End Property
#End Region

#Region "Public Commands"
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Counts 1 and 0 plus an empty status also make CanSearch_GetMoreExecute return False.
    ''' </summary>
    Friend Sub ClearSearchStatus()
        SetSearchCounts(1, 0)
        SetSearchStatus(String.Empty)
    End Sub

    Friend Sub SetSearchStatusLoading()
        AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New SearchResultsIncompleteMessage())
    End Sub

    ''' <summary>
    ''' Create a search status with Totoal results specified.
    ''' </summary>
    ''' <param name="resultsshown">Number of results that will be shown eventually.</param>
    ''' <param name="totalresults">Total number of results that are possible.</param>
    ''' <remarks></remarks>
    Friend Sub SetSearchStatus(resultsshown As Integer, Optional totalresults As Integer? = Nothing)
        ' Always reports the first page, starting at position 1.
        SetSearchStatus(resultsshown, 1, totalresults)
    End Sub
    ''' <summary>
    ''' Sets the Search Status with an option to handle cases where the search won't return all the results.
    ''' </summary>
    ''' <param name="resultsshown">Number of results that will be shown eventually.</param>
    ''' <param name="totalresults">Total number of results that are possible.</param>
    ''' <remarks></remarks>
    Friend Sub SetSearchStatus(resultsshown As Integer, startat As Integer, Optional totalresults As Integer? = Nothing)
        Try
            ' Counts are written first; a missing total is stored as 0, which turns off get-more.
            SetSearchCounts(startat, If(totalresults.HasValue, totalresults.Value, 0))

            If IsLoading Then
                SetSearchStatusLoading()
            End If

            ' With 20 records per page, 20 shown, start 21 and total 45, the with-total text gets
            ' pages Ceiling(45 / 20) = 3 and current page (21 - 1) / 20 + 1 = 2.
            If resultsshown <= 0 Then
                SetSearchStatus(LocalizedStrings._SearchStatus_NoResult)
            ElseIf resultsshown = 1 Then
                SetSearchStatus(String.Format(LocalizedStrings._SearchStatus_SingleResult, "1", String.Empty, String.Empty, String.Empty))
            Else

                ' Also uses the no-total text when every possible result is already shown.
                If Not totalresults.HasValue OrElse resultsshown >= totalresults Then
                    SetSearchStatus(String.Format(LocalizedStrings._SearchStatus_NoTotal, resultsshown, String.Empty, String.Empty, String.Empty))
                Else
                    'how many records per page
                    Dim totalPagesPossible As Double = Math.Ceiling(totalresults.Value / My.Settings.Search_NumberOfRecordsToReturn)
                    'what page we are on
                    Dim currentPage As Double = (startat - 1) / My.Settings.Search_NumberOfRecordsToReturn + 1

                    SetSearchStatus(String.Format(LocalizedStrings._SearchStatus_WithTotal, resultsshown, totalresults, currentPage, totalPagesPossible, String.Empty))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sets the search status through the application's dispatcher.
    ''' </summary>
    ''' <param name="searchstatusstring">text to be displayed as a status</param>
    ''' <remarks></remarks>
    Private Sub SetSearchStatus(searchstatusstring As String, Optional Searching As Boolean = False)
        ' Invoke runs the update on the UI thread and blocks the caller until it is done; errors
        ' inside the update are ignored.
        System.Windows.Application.Current.Dispatcher.Invoke(
            Sub()
                Try
                    IsSearching = Searching
                    SearchStatus = searchstatusstring
                Catch ex As Exception
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Updates the search counts through the application's dispatcher.
    ''' </summary>
    ''' <param name="startat">Position of the first result shown.</param>
    ''' <param name="totalresults">Total number of results that are possible.</param>
    ''' <remarks></remarks>
    Private Sub SetSearchCounts(startat As Integer, totalresults As Integer)
        ' Same dispatcher pattern as the status text; both paging values change in one UI-thread
        ' call.
        System.Windows.Application.Current.Dispatcher.Invoke(
            Sub()
                Try
                    Search_StartAt = startat
                    Search_TotalCount = totalresults
                Catch ex As Exception

                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Chooses one of three paths. With no term and no properties, the list and status are cleared.
    ''' Advanced settings merge unknown-source contacts with a locally paged advanced result.
    ''' Otherwise a basic search is run and filtered in Fill. Cancellation is only logged, while
    ''' other errors also reset the status.
    ''' </summary>
    Private Async Function SearchForContactV2(startat As Integer, numberofcontactstoreturn As Integer, token As CancellationToken) As Task
        logger.Trace("SearchForContact: Enter   {0}", SearchString)
        Try
            If String.IsNullOrEmpty(_searchTerm) AndAlso _searchProperties Is Nothing Then
                HandleSearch(Nothing, Nothing)
            ElseIf AdvancedSearch Then
                Dim filters = HelperFunctions.BuildAdvancedSearchFilters(_searchProperties)
                Dim searchAdvanced As ContactSearchAdvanced = New ContactSearchAdvanced With {.SearchValue = _searchTerm, .SearchFilters = filters}
                logger.Trace(String.Format("SearchForContact: Advanced search = True - {0}", SearchString))
                Dim unknownContacts As List(Of ContactViewModel) = New List(Of ContactViewModel)
                Dim task_UnknownContactSearch As Task(Of List(Of ContactViewModel)) = Nothing
                ' Runs only for a non-empty term, uses the unfiltered term, and is awaited before
                ' the advanced search starts.
                If Not String.IsNullOrEmpty(searchAdvanced.SearchValue) Then
                    task_UnknownContactSearch = MainViewModel.Current.SearchForUnknownSourceContacts(_searchTermWithOUTPrefilter, token)
                    logger.Trace(String.Format("SearchForContact: constructed task: {0} - {1}", NameOf(task_UnknownContactSearch), SearchString))
                End If
                If task_UnknownContactSearch IsNot Nothing Then
                    logger.Trace(String.Format("SearchForContact: before await {0} - {1}", NameOf(task_UnknownContactSearch), SearchString))
                    unknownContacts = Await task_UnknownContactSearch
                End If
                token.ThrowIfCancellationRequested()
                ' Requested with the fixed arguments 0 and 20; paging by startat and
                ' numberofcontactstoreturn is applied to the returned list below.
                Dim results As List(Of ContactViewModel) = Await MainViewModel.Current.SearchForContact_AdvancedV2(searchAdvanced, token, 0, 20)
                token.ThrowIfCancellationRequested()

                ' When both searches found nothing, the term is tried directly as a URI through
                ' the client's contact manager; any failure is logged and leaves unknownContacts
                ' as it was.
                If If(results?.Count, 0) = 0 AndAlso If(unknownContacts?.Count, 0) = 0 Then
                    Dim foundContact As Contact = Nothing
                    Try
                        foundContact = MainViewModel.Current.client?.ContactManager?.GetContactByUri(searchAdvanced.SearchValue)
                        unknownContacts = New List(Of ContactViewModel)(New ContactViewModel() {New ContactViewModel(foundContact, MainViewModel.Current)})
                    Catch ex As Exception
                        logger.Error(ex, String.Format("Advanced Search: Error trying to get contact - {0}", SearchString))
                    End Try
                End If

                ' Checked again because the direct lookup may have added a contact.
                If If(results?.Count, 0) = 0 AndAlso If(unknownContacts?.Count, 0) = 0 Then
                    Clear()
                    SetSearchStatus(0)
                    logger.Trace(String.Format("Advanced Search: After ContactSearchList Clear - {0}", SearchString))
                Else
                    ' Unknown-source contacts come first, followed by one page of advanced
                    ' results, with duplicates removed by Union. Start 21 with 20 per page skips
                    ' 20 and takes items 21 to 40; a start below 1 is treated as 1.
                    Dim pagedResults As List(Of ContactViewModel) = unknownContacts.Union(results.Skip(If(startat < 1, 0, startat - 1)).Take(numberofcontactstoreturn)).ToList()
                    ' Started without Await so that the status is set while the entries
                    ' initialize; it is awaited afterwards.
                    Dim fillTask As Task = Fill(pagedResults, token)
                    logger.Trace(String.Format("Advanced Search: After ContactSearchList Fill - {0}", SearchString))
                    SetSearchStatus(pagedResults.Count, startat, results.Count + unknownContacts.Count)
                    logger.Trace(String.Format("Advanced Search: After Set Search Status - {0}", SearchString))
                    Await fillTask
                    token.ThrowIfCancellationRequested()
                End If
            Else
                ' The count is converted to UInteger for the basic search; the decoded property
                ' filters are applied afterwards in Fill.
                Dim searchResults As SearchResults = Await MainViewModel.Current.SearchForContact_Basic(_searchTermWithOUTPrefilter, CUInt(numberofcontactstoreturn))
                If searchResults IsNot Nothing Then
                    HandleSearch(searchResults, _searchProperties)
                Else
                    HandleSearch(Nothing, Nothing)
                End If
            End If
        Catch ex As OperationCanceledException
            logger.Info(String.Format("Advanced Search 1: Search Canceled: {0}", SearchString))
        Catch ex As Exception
            logger.Error(ex, String.Format("SearchForContact: Error - {0}", SearchString))
            ClearSearchStatus()
        Finally
            logger.Trace("SearchForContact: Exit   {0}", SearchString)
        End Try
    End Function

#End Region

#Region "Observed calculated Private variables"

#End Region


    ''' <summary>
    ''' Cancels the previous get-more search, then searches from the next page. With start 1 and 20
    ''' per page, searchAt is 21, and the search runs only if 21 &lt;= Search_TotalCount.
    ''' </summary>
    Private Sub Search_GetMoreExecute()
        LoggingHelper.LogToNLog(logger, "Get More Search Results", String.Empty, LogLevel.Info, LoggingHelper.LogSource.User)

        Try
            searchMoreCts?.Cancel()
            searchMoreCts?.Dispose()
        Catch ex As Exception
            logger.Error(ex, "Error cancelling Search get more cancellation token source.")
        End Try
        'results returned counter is 0 based, but searchAt is one based
        Dim searchAt = Search_StartAt + My.Settings.Search_NumberOfRecordsToReturn
        Try
            If searchAt <= Search_TotalCount Then
                searchMoreCts = New CancellationTokenSource()
                ' Not awaited; SearchForContactV2 handles its own errors and cancellation.
                SearchForContactV2(searchAt, My.Settings.Search_NumberOfRecordsToReturn, searchMoreCts.Token)
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("Error: {0}", NameOf(ContactSearchListViewModelV2.Search_GetMoreExecute)))
        End Try
    End Sub
    ''' <summary>
    ''' Enabled only for advanced search, with a non-empty status and another page within the total.
    ''' </summary>
    Private Function CanSearch_GetMoreExecute() As Boolean
        Dim searchAt = Search_StartAt + My.Settings.Search_NumberOfRecordsToReturn
        Return If(AdvancedSearch AndAlso Not String.IsNullOrEmpty(SearchStatus) AndAlso searchAt <= Search_TotalCount, True, False)
    End Function
    ''' <summary>
    ''' Searches for additional contacts
    ''' </summary>
    ''' <value>
    ''' Command See <see cref="Search_GetMoreExecute"/>
    ''' </value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Search_GetMore As ICommand
        Get
            ' Chains Search_StartAt, Search_TotalCount and SearchStatus to this property, so their
            ' changes raise a notification for it through the default call set in the constructor.
            ' Each get returns a new RelayCommand whose CanExecute reads the current values.
            myNotificationChainManager.CreateOrGet("Search_GetMore").Configure(
                Function(cn) cn.On(Function() Search_StartAt).On(Function() Search_TotalCount).On(Function() SearchStatus)).Finish(False)
            Return New RelayCommand(AddressOf Search_GetMoreExecute, AddressOf CanSearch_GetMoreExecute)
        End Get
    End Property


End Class
