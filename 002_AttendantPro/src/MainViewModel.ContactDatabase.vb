' Loads cached external contacts from the database into the view model's contact list, then
' imports fresh contacts from the EWS sources and writes them back to the database. The startup
' routine clears the list and optionally imports CSV files. It then pages in each enabled cached
' contact type, clears the loading flags and the incomplete-results alert, and waits for EWS
' initialization before starting the three EWS imports together. Each import yields a contact list
' and a flag that are handed to the repository sync. A separate entry point refreshes only GAL
' contacts.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports TalsaRen.Model
Imports MicroMvvm
Imports NLog
Imports System.Threading.Tasks
Imports System.Windows.Threading
Imports BuildABot.Core
Imports System.Timers
Imports System.Linq.Expressions

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "External Contacts"

#Region "Contact Sources"

#Region "Import Contacts to Database"

    ' ############ Import Contacts to Database ############
    ''' <summary>
    ''' This is run automatically when the app starts, and ImportExternalContactsTimer ticks.
    ''' </summary>
    Private Async Function InitializeAndImportExternalContacts(ewsInitialization As Task) As Task

        ' Each run starts from an empty list. The value returned by Clear is assigned back to the
        ' property.
        Me.List_OfExternalContactsV2 = Me.List_OfExternalContactsV2.Clear()

        If My.Settings.SearchSource_CSVTextFileImport Then
            logger.Trace("Import CSV Contact files")
            Await ImportAllTextFileContacts()
        End If

        ' *** LOAD FROM DB FIRST *** Then contacts will be displayed if the DB contact load happens "while" UI is not yet visible.
        ' Otherwise, it doesn't seem like the Search screen's CollectionViewSource gets rebuilt everytime Contact items are added to the ExternalContacts collection

        Dim LoadDbContactsStopwatch = StopwatchWrapper.StartNew(logger)

        ' The cached loads run one after another in GAL, personal and public folder order, each
        ' finishing before the next starts.
        If My.Settings.SearchSource_EWSAddressBookDownload Then
            logger.Trace("START Load EWS GAL contacts from cache")
            Await LoadContactsFromDb(Of ContactExternal_GAL)()
            logger.Trace("END Load EWS GAL contacts from cache")
        End If

        If My.Settings.SearchSource_EWSPersonalContactsDownload Then
            logger.Trace("Load personal contacts from cache")
            Await LoadContactsFromDb(Of ContactExternal_POC)()
        End If

        If My.Settings.SearchSource_EWSPublicFolderDownload Then
            logger.Trace("Load public folder contacts from cache")
            Await LoadContactsFromDb(Of ContactExternal_PF)()
        End If

        LoadDbContactsStopwatch.Stop()

        logger.Trace($"Stopwatch: load contacts from db time: {LoadDbContactsStopwatch.ElapsedMilliseconds}")

        ' LoadContactsFromDb sets this flag to True for every type it loads, so it is reset only
        ' here, once all enabled types are in.
        IsLoadingDbContacts = False

        If ContactSearchListV2 IsNot Nothing Then
            ContactSearchListV2.IsLoading = False
        End If

        AlertMessageManager.Current.RemoveAlertMessageType(New SearchResultsIncompleteMessage)

        ' Waiting for EWS setup only at this point lets the cached contacts appear without being
        ' held up by EWS initialization.
        Await ewsInitialization

        logger.Trace("Start import of GAL, personal, and public folder contacts")

        'Continue to import contacts on new thread (if setting enabled)
        Dim importEWS = New List(Of Task(Of Tuple(Of List(Of ContactExternal), Boolean)))
        ' The three imports start as soon as their functions are called, so they run concurrently,
        ' and WhenAll waits for all of them.
        importEWS.AddRange({ImportEWSGalContacts(), ImportEWSPersonalContacts(), ImportEWSPFContacts()})
        Await Task.WhenAll(importEWS)

        'Here we make sure that we add all the values to the db
        logger.Trace("Finished importing all contacts.")

        ' The tasks have already completed, so each Await just reads its result, and the syncs run
        ' one at a time. If any import faulted, WhenAll has already thrown and no sync runs.
        For Each ewsImport In importEWS
            Dim tuple = Await ewsImport
            Await SyncExtContactsToDb(tuple)
        Next

    End Function

    ''' <summary>
    ''' Item2 is passed to the repository unchanged. A Nothing contact list means there is nothing
    ''' to sync.
    ''' </summary>
    Private Async Function SyncExtContactsToDb(tup As Tuple(Of List(Of ContactExternal), Boolean)) As Task
        Dim extContacts = tup.Item1

        If extContacts Is Nothing Then
            Exit Function
        End If

        logger.Trace("Sync {0} contacts to database", extContacts.Count)

        Await _repo.SyncExtContactsToDb(extContacts, tup.Item2)

        logger.Trace("Finished syncing contacts to database")
    End Function

    ''' <summary>
    ''' Used by the GAL timer to refresh only the GAL source, then sync it the same way as at
    ''' startup.
    ''' </summary>
    Friend Async Function ImportEWSGalContactsAndSyncDb() As Task

        logger.Info("Start import of GAL contacts from the timer.")

        Dim tuple = Await ImportEWSGalContacts()

        Await SyncExtContactsToDb(tuple)

    End Function

    ''' <summary>
    ''' Reads contacts of type T in pages of Search_DbChunkCount rows. It wraps each contact that
    ''' passes InitialRecentCallContactFilter in a ContactViewModel and adds it to the external
    ''' list.
    ''' </summary>
    Private Async Function LoadContactsFromDb(Of T As ContactExternal_EWS)() As Task

        logger.Trace($"Start: Loading contacts from Database of type: {GetType(T)}")
        Me.IsLoadingDbContacts = True

        ' *** Load contacts from database ***
        Dim offset As Integer = 0
        Dim pageCount As Integer = 0
        Dim pageSize As Integer = My.Settings.Search_DbChunkCount
        Dim wxp As Expressions.Expression(Of Func(Of T, Boolean)) = Nothing

        ' Only GAL contacts get a built filter. Other types, or a Nothing result, fall back to a
        ' filter that matches every row.
        If GetType(T) = GetType(ContactExternal_GAL) Then
            wxp = BuildDbWhereExpression(Of T)(False)
        End If

        If wxp Is Nothing Then
            wxp = Function(ce) True
        End If

        Dim loadedCount As Integer

        ' The loop repeats while a page comes back full. With a page size of 500 and 1200 rows,
        ' the pages hold 500, 500 and 200 rows, and the loop stops after the third. An exception
        ' returns 0, which also ends the loop.
        Do
            loadedCount = Await Task.Run(Async Function()
                                             Dim contacts As New List(Of T)()
                                             Try
                                                 logger.Trace("Before LoadContacts from db")

                                                 contacts = Await _repo?.LoadDbContactsChunked(Of T)(offset, pageSize, wxp)

                                                 logger.Trace("After LoadContacts from db")
                                                 ' The next offset is the page count times the page
                                                 ' size: 0, then 500, then 1000 for a page size of
                                                 ' 500.
                                                 pageCount += 1
                                                 offset = pageCount * pageSize

                                                 logger.Trace($"Adding contacts to External Contacts list: {GetType(T)}")

                                                 Await UpdateExternalContactListAndUpdateSearchFilterProperties(
                                                       From ce In contacts Where InitialRecentCallContactFilter(Of T)(ce)
                                                                    Select New ContactViewModel(ce, Me))

                                                 ' The raw page size is returned rather than the
                                                 ' filtered count, so filtering out contacts cannot
                                                 ' end the paging early.
                                                 Return contacts.Count
                                             Catch ex As Exception
                                                 logger.Error(ex, "Error: LoadContactsFromDb Task.")
                                                 Return 0
                                             End Try
                                         End Function)

        Loop While loadedCount >= pageSize

        logger.Trace($"End: Loading contacts from Database of type: {GetType(T)}")

    End Function

#End Region

#End Region

#End Region
End Class
