Imports System.IO
Imports System.Threading.Tasks
Imports System.Web
Imports TalsaRen
Imports Humanizer
Imports Microsoft.Exchange.WebServices.Data

Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

#Region "Private"

    ''' <summary>
    ''' Searches for the AP contacts folder, and assigns the ItemId to some class level variable.
    ''' If it can't be found, it creates one.
    ''' </summary>
    Private Function FindOrCreateFolderAsync() As Task
        ' FindFolders and Save are blocking calls, so the whole lookup runs on a pool thread
        ' rather than the caller's thread.
        Return Task.Run(Async Function()
                            logger.Trace("EWSManager-FindOrCreateFolder: Enter")
                            Try
                                Dim ewServ As ExchangeService = Await GetExchangeService()
                                If ewServ IsNot Nothing Then
                                    ' Deep traversal searches all folders below Contacts, but only
                                    ' the first match is fetched, so a duplicate name elsewhere in
                                    ' the tree can be picked instead.
                                    Dim view As New FolderView(1) With {.PropertySet = New PropertySet(FolderSchema.DisplayName, FolderSchema.Id), .Traversal = FolderTraversal.Deep}
                                    ' This targets the Contacts folder of the mailbox returned by
                                    ' GetContactNotesMailbox, not necessarily the signed-in
                                    ' user's.
                                    Dim folderidx As New FolderId(WellKnownFolderName.Contacts, GetContactNotesMailbox())
                                    ' Called before each EWS request, including the Save below.
                                    SetClientRequestGuid(ewServ)
                                    Dim findFolders As FindFoldersResults = ewServ.FindFolders(folderidx, New SearchFilter.IsEqualTo(FolderSchema.DisplayName, EWS_ContactsFolderName), view)
                                    If findFolders.Folders.Count = 0 Then
                                        'creates contact folder
                                        'If no AP Contacts folder is found, create it.
                                        Dim folder As ContactsFolder
                                        SetClientRequestGuid(ewServ)
                                        folder = New ContactsFolder(ewServ) With {.DisplayName = EWS_ContactsFolderName}
                                        ' The new folder goes directly under Contacts, even though
                                        ' the search also looked in subfolders.
                                        folder.Save(folderidx)
                                        APContactsFolder = folder
                                    Else
                                        'This finds the folder [EWS_ContactsFolderName]
                                        APContactsFolder = findFolders.Folders.Item(0)
                                    End If
                                End If
                            Catch ex As Exception
                                ' Errors do not propagate; the task still completes and
                                ' APContactsFolder keeps its previous value, possibly Nothing.
                                LoggingHelper.LogException(logger, "Problem finding or creating Outlook Contacts folder.", ex)
                                SetConnectionStatus(ConnectionStatus.Errored, $"Error finding or creating AP Contacts folder. ({ex.Message})")
                            Finally
                                logger.Trace("EWSManager-FindOrCreateFolder: Exit")
                            End Try
                        End Function)
    End Function

    ''' <summary>
    ''' Retrieves the contact associated with the AP contact folder. 
    ''' </summary>
    Private Async Function RetrieveOutlookContact(contactdisplayname As String) As Task(Of Contact)
        logger.Trace("EWSManager-RetrieveOutlookContact: Enter")
        Try
            Dim retvalue As Contact = Nothing
            ' Without a folder from FindOrCreateFolderAsync, no request is made and Nothing is
            ' returned.
            If APContactsFolder IsNot Nothing Then
                Dim ewServ As ExchangeService = Await GetExchangeService()
                If ewServ IsNot Nothing Then
                    Dim view As New ItemView(1) With {.PropertySet = New PropertySet(BasePropertySet.IdOnly, ContactSchema.DisplayName)}
                    ' This is an exact display name match; only the first result is used.
                    Dim filter As New SearchFilter.IsEqualTo(ContactSchema.DisplayName, contactdisplayname)
                    SetClientRequestGuid(ewServ)
                    Dim folderResults As FindItemsResults(Of Item) = ewServ.FindItems(APContactsFolder.Id, filter, view)
                    ' An item that is not a Contact makes the cast throw, and the Catch returns
                    ' Nothing.
                    If folderResults.Count > 0 Then retvalue = CType(folderResults.Items(0), Contact)
                    Return retvalue
                End If
            End If
            Return retvalue
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error while retrieving EWS contact details.", ex)
            Return Nothing
        Finally
            logger.Trace("EWSManager-RetrieveOutlookContact: Exit")
        End Try
    End Function

    ''' <summary>
    ''' Loads the body and text body of the contact note item, and assigns the value to that field of the given Contact object.
    ''' </summary>
    Private Async Function LoadOutlookContactNote(contact As Contact) As Task(Of Contact)
        Try
            Dim ewServ As ExchangeService = Await GetExchangeService()
            If ewServ IsNot Nothing Then
                ' The request goes through the service the item was bound to; ewServ only confirms
                ' that a service is available.
                SetClientRequestGuid(contact.Service)
                contact.Load(New PropertySet(ItemSchema.Body, ItemSchema.TextBody))
                Return contact
            End If
            Return Nothing
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error Loading Contact Note.", ex)
            Return Nothing
        Finally
            logger.Trace("EWSManager-LoadOutlookContactNote: Exit")
        End Try
    End Function

#End Region

#Region "Protected"

#End Region

#Region "Public"

#Region "Contacts"

    ''' <summary>
    ''' Gets or Creates the EWSContactDBViewModel for the given contact's SipURI.
    ''' </summary>
    Friend Async Function GetOutlook_EWSContactDBViewModel(contacturi As String) As Task(Of EWSContactDBViewModel)
        Dim contact = ListOfEWSContactDBViewModel.FirstOrDefault(Function(e) e.SipURI = contacturi)
        If contact Is Nothing Then
            ' The SIP URI is used as the display-name search text.
            Dim result = Await GetOutlook_EWSContactDB(contacturi)
            ' When no contact is found, Item2 still holds an empty EWS_Contact_DB, so that caller
            ' is cached too and kept current by the folder's item events; one made before the
            ' contacts folder is known is not cached, so it is looked up again.
            If result?.Item2 IsNot Nothing Then
                contact = New EWSContactDBViewModel(contacturi)
                contact.Refresh(result.Item2)
                ' Add returns a new list, which is assigned back.
                If result.Item1 OrElse APContactsFolder IsNot Nothing Then ListOfEWSContactDBViewModel = ListOfEWSContactDBViewModel.Add(contact)
            End If
        End If
        Return contact
    End Function

    ''' <summary>
    ''' Calls to the EWS service to get or create and get the contact details. 
    ''' Also retrieves the notes, and demographic data if exists.
    ''' </summary>
    Friend Async Function GetOutlook_EWSContactDB(contacturi As String) As Task(Of Tuple(Of Boolean, EWS_Contact_DB))
        logger.Trace("EWSManager-GetOutlook_EWSContactDB: Enter")
        ' The default (False, empty record) is returned when there is no folder, no contact or an
        ' exception.
        Dim result As New EWS_Contact_DB, retspec As Tuple(Of Boolean, EWS_Contact_DB) = Tuple.Create(Of Boolean, EWS_Contact_DB)(False, result)
        Try
            If APContactsFolder IsNot Nothing Then
                Dim contact As Contact = Await RetrieveOutlookContact(contacturi)
                If contact IsNot Nothing Then
                    retspec = Await LoadOutlookContactNote(contact).ContinueWith(Function(antecedent)
                                                                                     Dim retval = Tuple.Create(Of Boolean, EWS_Contact_DB)(False, result)
                                                                                     ' LoadOutlookContactNote catches its own errors, so
                                                                                     ' Result is the contact or Nothing.
                                                                                     Dim contactitem = antecedent.Result
                                                                                     If contactitem IsNot Nothing Then
                                                                                         result = ParseEWSContactDBFromContact(contactitem)
                                                                                         retval = Tuple.Create(Of Boolean, EWS_Contact_DB)(True, result)
                                                                                     End If
                                                                                     Return retval
                                                                                 End Function)
                End If
            End If
            Return retspec
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error Getting EWS Contact DB.", ex)
            Return retspec
        Finally
            logger.Trace("EWSManager-GetOutlook_EWSContactDB: Exit")
        End Try
    End Function

#End Region

#End Region


End Class
