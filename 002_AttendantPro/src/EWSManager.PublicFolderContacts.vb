' Collects contacts from Exchange public folders through EWS. GetPFContactsList waits for
' initialization, fills PFFolderList once if it is Nothing, and then runs
' GetPublicFolderContactsList on the thread pool. That method pages through each selected folder
' with FindItems and maps every Contact to a ContactExternal_PF. GetAllPFContactFoldersOffUI
' searches from the public folders root with the hierarchy service, gathers contact folders
' through FindAllContactFolders, and resets GuidDictionary before mapping them. PFFolderList,
' GuidDictionary and the HTTP headers on EWSService_PFContent are shared state that these methods
' read and overwrite.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports TalsaRen.Model
Imports Microsoft.Exchange.WebServices.Data
Imports NLog
Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

#Region " Confirmed NOT Overriding "

    ''' <summary>
    ''' Waits for any pending initialization, then runs GetPersonalContactFoldersAsync on the thread
    ''' pool.
    ''' </summary>
    Friend Async Function GetAllPersonalContactFolders() As Task(Of List(Of EWSPersonalContactFolder))
        logger.LogToNLog("Getting all personal contact folders.", String.Empty, NLog.LogLevel.Debug, LoggingHelper.LogSource.[Sub])
        If Initialization IsNot Nothing Then Await Initialization
        Return Await Task.Run(AddressOf GetPersonalContactFoldersAsync)
    End Function

#End Region

#Region " Public Folders "
    Private Async Function GetPublicFolderContactsList() As Task(Of List(Of ContactExternal))
        Dim PFContacts As New List(Of ContactExternal)
        ' The array order sets the priority for WorkPhone, and the first non-blank number wins.
        ' For example, if BusinessPhone is empty and BusinessPhone2 holds a number, WorkPhone gets
        ' BusinessPhone2.
        Dim PhoneNoPropDefs = {PhoneNumberKey.BusinessPhone, PhoneNumberKey.BusinessPhone2, PhoneNumberKey.PrimaryPhone, PhoneNumberKey.CompanyMainPhone, PhoneNumberKey.OtherTelephone}
        Dim workPhone As String = String.Empty
        ' This is a lazy query, so each Count re-runs the filter. When PFFolderList is Nothing,
        ' the comparison yields Nothing and the If treats it as False.
        Dim PFFolders = PFFolderList?.
            Where(Function(pf) pf.IsSelected)
        logger.LogToNLog($"  PF Count {PFFolderList?.Count}; PF Selected Count {PFFolders?.Count};", String.Empty, NLog.LogLevel.Trace, LoggingHelper.LogSource.[Sub])
        If PFFolders?.Count > 0 AndAlso EWSService_PFContent IsNot Nothing Then
            For Each pf In PFFolders
                logger.LogToNLog($"  Retrieving contacts from folder: {pf.Name}", String.Empty, NLog.LogLevel.Debug, LoggingHelper.LogSource.[Sub])
                ' A new view is built for each folder, so Offset starts at zero every time.
                ' AssistantName is requested on top of the first-class properties.
                Dim PFContactsView As New ItemView(My.Settings.EWS_MaxPublicFolderContactsToReturn) With {.PropertySet = New PropertySet(BasePropertySet.FirstClassProperties, ContactSchema.AssistantName)}
                Dim pfContactResults As FindItemsResults(Of Item)
                'Setting the Anchor to the mailbox to connect to and the PublicFolder Mailbox header property. (See pgs. 11-12 below concerning X-PublicFolderMailbox: http://download.microsoft.com/download/4/B/6/4B6DAAB5-02D2-43F0-AC74-55B6CE542B64/ImplementingEWS.pdf)
                EWSService_PFContent.HttpHeaders(xAnchorMailbox) = pf.SmtpAddress
                ' The mailbox headers are set on the shared content service before the folder's
                ' requests, so those requests go to that folder's SMTP mailbox. The headers stay
                ' set until the next folder replaces them.
                EWSService_PFContent.HttpHeaders(xPublicFolderMailbox) = pf.SmtpAddress
                pfContactResults = Nothing
                Dim requestCount As Integer = 0
                Dim conCount As Integer = 0
                Do
                    requestCount += 1

                    'PF Cross Org Info and Example: http://blogs.msdn.com/b/exchangedev/archive/2010/12/08/public-folder-access-in-a-cross-site-or-cross-forest-environment-using-ews-in-exchange-2010.aspx
                    Await SetServiceCredentialsAsync(EWSService_PFContent)
                    ' Credentials and a fresh client request GUID are applied before every page
                    ' request, not once per folder.
                    SetClientRequestGuid(EWSService_PFContent)
                    pfContactResults = EWSService_PFContent.FindItems(pf.Id, PFContactsView)
                    logger.LogToNLog($"   Request {requestCount}: Found {pfContactResults?.Count} items in {pf.Name}", String.Empty, NLog.LogLevel.Trace, LoggingHelper.LogSource.[Sub])

                    ' Items that are not Contact instances are skipped and do not count toward
                    ' conCount.
                    For Each con As Contact In pfContactResults.Where(Function(k) TypeOf k Is Contact)
                        Dim contact As New ContactExternal_PF With {
                            .DisplayName = con.DisplayName,
                            .FirstName = con.GivenName,
                            .LastName = con.Surname,
                            .JobTitle = con.JobTitle,
                            .Company = con.CompanyName,
                            .Department = con.Department,
                            .Office = con.OfficeLocation,
                            .AssistantName = con.AssistantName,
                            .EWSId = con.Id?.UniqueId
                        }
                        Dim emailaddress As EmailAddress = Nothing
                        ' If EmailAddresses is Nothing, the null-conditional call yields Nothing,
                        ' which If treats as False.
                        If con.EmailAddresses?.TryGetValue(EmailAddressKey.EmailAddress1, emailaddress) Then
                            contact.EmailAddress = emailaddress.Address
                        End If
                        Dim im As String = String.Empty
                        If con.ImAddresses?.TryGetValue(ImAddressKey.ImAddress1, im) Then
                            contact.SipAddress = im
                        End If
                        If con.PhoneNumbers IsNot Nothing Then
                            workPhone = String.Empty
                            For Each pno In PhoneNoPropDefs
                                ' The number must be found and also not be whitespace. A key that
                                ' holds only blanks falls through to the next key.
                                If con.PhoneNumbers.TryGetValue(pno, workPhone) AndAlso Not String.IsNullOrWhiteSpace(workPhone) Then
                                    contact.WorkPhone = workPhone
                                    Exit For
                                End If
                            Next
                            ' VB passes the MobilePhone property ByRef and copies the result back
                            ' into it.
                            con.PhoneNumbers.TryGetValue(PhoneNumberKey.MobilePhone, contact.MobilePhone)
                        End If
                        conCount = conCount + 1
                        PFContacts.Add(contact)

                    Next
                    ' Offset advances by the number of items returned. For example, with a page
                    ' size of 100 and 250 items, the requests use offsets 0, 100 and 200, and
                    ' MoreAvailable is false after the third.
                    PFContactsView.Offset = PFContactsView.Offset + pfContactResults.Items.Count
                Loop While pfContactResults.MoreAvailable = True ' Request for more items
                logger.LogToNLog($"  Found {conCount} contacts in {requestCount} requests in in {pf.Name}", String.Empty, NLog.LogLevel.Debug, LoggingHelper.LogSource.[Sub])
            Next
            logger.LogToNLog($" Total PF Contacts: {PFContacts?.Count}", String.Empty, NLog.LogLevel.Debug, LoggingHelper.LogSource.[Sub])
        End If
        ' Returns an empty list, not Nothing, when no folder is selected or the content service is
        ' missing.
        Return PFContacts
    End Function

    Friend Async Function GetPFContactsList() As Task(Of List(Of ContactExternal))
        logger.LogToNLog("Getting Public Folder contacts.", String.Empty, NLog.LogLevel.Debug, LoggingHelper.LogSource.[Sub])
        If Initialization IsNot Nothing Then Await Initialization
        If PFFolderList Is Nothing Then
            logger.LogToNLog($"  {NameOf(PFFolderList)} is null.", String.Empty, NLog.LogLevel.Trace, LoggingHelper.LogSource.[Sub])
            ' The folder list is loaded only while it is Nothing. If the lookup returns Nothing,
            ' the list stays Nothing and is retried on the next call.
            PFFolderList = (Await GetAllPFContactFolders())?.ToImmutableList()
        End If
        Return Await Task.Run(AddressOf GetPublicFolderContactsList)
    End Function

    'Create list of Public Folders available to the User
    Private Async Function GetAllPFContactFoldersOffUI() As Task(Of List(Of EWSContactPublicFolder))
        'Public Folder Guide for Developers PDF: http://download.microsoft.com/download/4/B/6/4B6DAAB5-02D2-43F0-AC74-55B6CE542B64/ImplementingEWS.pdf
        'PF Cross Org Info and Example: http://blogs.msdn.com/b/exchangedev/archive/2010/12/08/public-folder-access-in-a-cross-site-or-cross-forest-environment-using-ews-in-exchange-2010.aspx
        Try
            Dim contactFolders As List(Of Folder) = Nothing
            ' Both the hierarchy service and adRaw are required. Otherwise contactFolders stays
            ' Nothing and the method returns Nothing.
            If EWSService_PFHierarchy IsNot Nothing AndAlso adRaw IsNot Nothing Then
                Dim cfview As FindFoldersResults
                Await SetServiceCredentialsAsync(EWSService_PFHierarchy)
                SetClientRequestGuid(EWSService_PFHierarchy)
                cfview = EWSService_PFHierarchy.FindFolders(WellKnownFolderName.PublicFoldersRoot, PFFolderView)
                contactFolders = New List(Of Folder)
                ' The first-level results are handed to FindAllContactFolders, which fills
                ' contactFolders in place.
                Await FindAllContactFolders(EWSService_PFHierarchy, contactFolders, cfview)
                logger.LogToNLog($"  Found {contactFolders?.Count} PF Contact folders.", String.Empty, NLog.LogLevel.Trace, LoggingHelper.LogSource.[Sub])
            End If
            If contactFolders?.Count > 0 Then
                ' GuidDictionary is immutable, so Clear returns a new empty instance that must be
                ' reassigned. It is reset only when at least one contact folder was found, and
                ' before the folders are mapped.
                GuidDictionary = GuidDictionary.Clear
                Return contactFolders.Select(AddressOf CreateEWSContactPublicFoldersList).ToList
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Any exception is logged and turned into Nothing, so callers cannot tell a failure
            ' from finding no folders.
            logger.LogToNLog("Error in GetAllPFContactFolders.", String.Empty, NLog.LogLevel.Error, LoggingHelper.LogSource.[Sub], ex)
            Return Nothing
        End Try
    End Function

#End Region

End Class
