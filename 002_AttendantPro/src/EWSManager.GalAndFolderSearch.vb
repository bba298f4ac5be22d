' Finds readable contact folders among Exchange public folders, pages through the Global Address
' List with the EWS FindPeople operation, and fills phone and assistant details for a single GAL
' contact with GetPersona. The public-folder path waits for the pending initialization and then
' runs GetAllPFContactFoldersOffUI on a thread-pool task. FindAllSubFolders and
' FindAllContactFolders call each other to walk the folder tree depth-first into one shared list.
' GetGALList caches the address-list id in the defaultglobaladdresslistid field and returns a flag
' telling the caller whether to request the next page. GetEWSPersona updates the contact it is
' given in place and logs errors instead of throwing them.
Imports System.Drawing.Imaging
Imports System.IO
Imports TalsaRen
Imports TalsaRen.Model
Imports AttendantPro.EWS_WebService
Imports Milevex.SharePoint
Imports Milevex.SharePoint.Services
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Lync.Model.Conversation
Imports NLog
Imports OutlookServiceHelper
Imports PAB.Data

Partial Public NotInheritable Class EWSManager

    Inherits ServiceManagerBase
    Implements IAsyncInitialization


#Region " Public Folder Processing "

    'Get All Contact Folders.
    Friend Async Function GetAllPFContactFolders() As Threading.Tasks.Task(Of List(Of EWSContactPublicFolder))
        Dim publicFolderList As List(Of EWSContactPublicFolder)
        LoggingHelper.LogToNLog(logger, "Getting all Public Folder contact folders.", String.Empty, LogLevel.Debug, LoggingHelper.LogSource.Sub)

        'Wait for connection to be initialized.
        If Initialization IsNot Nothing Then
            Await Initialization
        End If

        ' Task.Run keeps the blocking Exchange calls off the caller's thread, and the resulting
        ' list is handed back directly.
        publicFolderList = Await Threading.Tasks.Task.Run(AddressOf GetAllPFContactFoldersOffUI)
        Return publicFolderList
    End Function

    ''' <summary>
    ''' One step of a recursive walk: list the direct children of parentFolderId, then pass them to
    ''' FindAllContactFolders, which calls back here for each child. Credentials and the client
    ''' request id are set again before every FindFolders call because each level of recursion makes
    ''' its own request.
    ''' </summary>
    Private Async Function FindAllSubFolders(ByVal service As ExchangeService,
                                                     ByVal parentFolderId As FolderId,
                                                     ByVal contactFolderList As List(Of Folder)) As Threading.Tasks.Task
        'http://msdn.microsoft.com/en-us/library/office/dn458833(v=exchg.150).aspx
        Await SetServiceCredentialsAsync(service)
        SetClientRequestGuid(service)

        ' This is a synchronous call, and only the results allowed by PFFolderView come back; no
        ' further page of children is requested here.
        Dim folderResults As FindFoldersResults =
            service.FindFolders(parentFolderId, PFFolderView)

        Await FindAllContactFolders(service, contactFolderList, folderResults)
    End Function

    ''' <summary>
    ''' contactFolderList is the accumulator shared by the whole recursion. Each level adds its own
    ''' matches before descending, so a parent's contact folders appear ahead of those found deeper
    ''' down.
    ''' </summary>
    Private Async Function FindAllContactFolders(ByVal service As ExchangeService,
                                                 ByVal contactFolderList As List(Of Folder),
                                                 ByVal foundFolders As FindFoldersResults) As Threading.Tasks.Task
        ' Only ContactsFolder instances whose EffectiveRights include Read are kept; other folders
        ' are skipped but are still searched below.
        contactFolderList.AddRange(foundFolders.Where(Function(f) TypeOf f Is ContactsFolder AndAlso f.EffectiveRights.HasFlag(EffectiveRights.Read)))

        ' Every child is descended into, not only contact folders, so contact folders nested under
        ' mail or other folders are still found. Each child costs one more FindFolders request,
        ' and the walk ends at folders that have no children.
        For Each subFolder As Folder In foundFolders
            Await FindAllSubFolders(service, subFolder.Id, contactFolderList)
        Next
    End Function

#End Region

#Region "GAL"

    ''' <summary>
    ''' requestNumber is a zero-based page index. The result is (more pages available, contacts on
    ''' this page). The exception is always rethrown; lastRetry only decides whether the connection
    ''' status is also marked Errored.
    ''' </summary>
    Friend Async Function GetGALList(ByVal requestNumber As Integer, Optional ByVal lastRetry As Boolean = False) As Threading.Tasks.Task(Of Tuple(Of Boolean, List(Of ContactExternal)))

        Try
            ' The GAL id is resolved once and then reused. A non-blank Search_EWSAddressBookID
            ' setting overrides the Active Directory lookup. If both give nothing, the field stays
            ' blank and the lookup runs again on the next call.
            If String.IsNullOrWhiteSpace(defaultglobaladdresslistid) Then
                If Not String.IsNullOrWhiteSpace(My.Settings.Search_EWSAddressBookID) Then
                    defaultglobaladdresslistid = My.Settings.Search_EWSAddressBookID
                Else
                    defaultglobaladdresslistid = Await GetDefaultGlobalAddressListIDFromAD()
                End If

                logger.Debug("GetGALList: Retrieved GAL ID. {0}", defaultglobaladdresslistid)

            End If

            ' The Exchange binding call is synchronous, so the page request runs on the thread
            ' pool.
            Return Await Threading.Tasks.Task.Run(Function()
                                      Dim resultsTuple As Tuple(Of Boolean, List(Of ContactExternal))
                                      Dim returnContacts As Boolean = False
                                      Dim contactList As New List(Of ContactExternal)

                                      ' Without a GAL id no request is made and the result is
                                      ' (False, empty list), which tells the caller to stop
                                      ' paging.
                                      If Not String.IsNullOrEmpty(defaultglobaladdresslistid) Then
                                          Dim findPeople As New FindPeopleType()
                                          Dim maxpeople As Integer = My.Settings.EWS_MaxPeopleToReturn
                                          Dim ipvt As New IndexedPageViewType()
                                          ipvt.BasePoint = IndexBasePointType.Beginning
                                          ipvt.MaxEntriesReturned = maxpeople
                                          ' The page start comes from the page index times the
                                          ' page size. For example, with EWS_MaxPeopleToReturn =
                                          ' 100 and requestNumber = 2, entries 200 to 299 are
                                          ' requested.
                                          ipvt.Offset = requestNumber * maxpeople
                                          ipvt.MaxEntriesReturnedSpecified = True
                                          findPeople.IndexedPageItemView = ipvt
                                          ' The default persona shape is extended with title,
                                          ' departments, names, company, office, city and
                                          ' attributions. Attributions are needed so
                                          ' GetAttributeValue can match multi-valued fields
                                          ' against the "GAL" key.
                                          Dim personaShape = New PersonaResponseShapeType()
                                          personaShape.BaseShape = DefaultShapeNamesType.Default
                                          Dim additionalprops As New List(Of BasePathToElementType)
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaTitle})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaDepartments})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaGivenName})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaSurname})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaAttributions})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaCompanyName})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaOfficeLocations})
                                          additionalprops.Add(New PathToUnindexedFieldType() With {.FieldURI = UnindexedFieldURIType.personaWorkCity})

                                          personaShape.AdditionalProperties = additionalprops.ToArray()
                                          findPeople.PersonaShape = personaShape

                                          ' The search scope is the address list identified by the
                                          ' cached id, not a mailbox folder.
                                          findPeople.ParentFolderId = New TargetFolderIdType()
                                          Dim gal As New DistinguishedFolderIdType()
                                          Dim galId = New AddressListIdType()
                                          galId.Id = defaultglobaladdresslistid
                                          findPeople.ParentFolderId.Item = galId

                                          Dim findPeopleResponse As FindPeopleResponseMessageType = Nothing
                                          ' If no binding is available the request is skipped and
                                          ' the result is (False, empty list).
                                          Dim myAPBinder As MyExchangeServiceBinding = GetExchangeWebServiceBinding()
                                          If myAPBinder IsNot Nothing Then
                                              logger.Debug("GetGALList Request {0}", requestNumber)
                                              myAPBinder.Trace(findPeople)
                                              findPeopleResponse = myAPBinder.FindPeople(findPeople)
                                              myAPBinder.Trace(findPeopleResponse)
                                              Dim resultCount As Integer
                                              ' A non-success response throws inside the task.
                                              ' Awaiting the task re-raises that exception in the
                                              ' outer Catch, where it is logged, may set the
                                              ' Errored status, and is rethrown.
                                              If findPeopleResponse.ResponseClass = ResponseClassType.Success Then
                                                  resultCount = findPeopleResponse.People.Length
                                                  logger.Debug("GetGALList Response {0}, Returned {1}, {2}-{3} of {4}", requestNumber, resultCount, ipvt.Offset, ipvt.Offset + resultCount, If(Not findPeopleResponse.TotalNumberOfPeopleInViewSpecified, "Unknown", findPeopleResponse.TotalNumberOfPeopleInView.ToString))

                                                  Dim personaTypes As New List(Of String)
                                                  ' EWS_GALDownload_PersonaTypes is a comma-separated
                                                  ' list; entries are trimmed and empty ones dropped.
                                                  ' When the setting is empty, only "Person" is kept.
                                                  ' Matching uses List.Contains, so it is exact and
                                                  ' case-sensitive.
                                                  If Not String.IsNullOrEmpty(My.Settings.EWS_GALDownload_PersonaTypes) Then
                                                      personaTypes = My.Settings.EWS_GALDownload_PersonaTypes.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim).ToList
                                                  Else
                                                      personaTypes.Add("Person")
                                                  End If
                                                  For Each person As PersonaType In findPeopleResponse.People
                                                      If personaTypes.Contains(person.PersonaType1) Then
                                                          ' Department and Office can hold several values on a
                                                          ' persona; GetAttributeValue receives the "GAL" key
                                                          ' and the persona's attributions to pick one. Email
                                                          ' and persona id use ?. so a missing element gives
                                                          ' Nothing instead of an error.
                                                          contactList.Add(New ContactExternal_GAL() With {.DisplayName = person.DisplayName,
                                                                                                          .EmailAddress = person.EmailAddress?.EmailAddress,
                                                                                                          .SipAddress = person.ImAddress,
                                                                                                          .FirstName = person.GivenName,
                                                                                                          .LastName = person.Surname,
                                                                                                          .JobTitle = person.Title,
                                                                                                          .Company = person.CompanyName,
                                                                                                          .Department = GetAttributeValue("GAL", person.Departments, person.Attributions),
                                                                                                          .EWSId = person.PersonaId?.Id,
                                                                                                          .Office = GetAttributeValue("GAL", person.OfficeLocations, person.Attributions),
                                                                                                          .Location = person.WorkCity
                                                                                                           })
                                                      End If
                                                      ' This line runs for every returned persona,
                                                      ' including those filtered out above.
                                                      Console.WriteLine("{0} {1} {2} {3} {4} {5}", person.Title, person.Department, person.GivenName, person.Surname, person.EmailAddress?.EmailAddress, person.PersonaId?.Id)
                                                  Next
                                              Else
                                                  Throw New Exception($"Error returned from Exchange while downloading Global Address List. {findPeopleResponse?.ResponseCode} {findPeopleResponse?.MessageText}")
                                              End If

                                              ' More pages exist when the reported total exceeds
                                              ' the end of this page. For example, total 250,
                                              ' offset 200 and 50 returned gives 250 > 250, which
                                              ' is False, so this is the last page.
                                              returnContacts = (findPeopleResponse.TotalNumberOfPeopleInView > (ipvt.Offset + resultCount))
                                              logger.Debug("GetGALList: Loaded {0} contacts.", contactList.Count)

                                          End If
                                      End If

                                      resultsTuple = Tuple.Create(returnContacts, contactList)

                                      Return resultsTuple
                                  End Function)
        Catch e As Exception
            logger.Error(e, "GetGALList error:")
            ' Status is changed only on the caller's final attempt, so earlier retries fail
            ' without marking the connection Errored.
            If lastRetry Then SetConnectionStatus(ConnectionStatus.Errored, $"Error downloading GAL. ({e.Message})")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills MobilePhone, WorkPhone and AssistantName on the instance passed in and sets
    ''' PersonaFilled. The same reference is always returned, even after a failure, so callers
    ''' should check PersonaFilled rather than expect an exception.
    ''' </summary>
    Friend Async Function GetEWSPersona(contactGAL As ContactExternal_GAL, ct As System.Threading.CancellationToken) As Threading.Tasks.Task(Of ContactExternal_GAL)

        Return Await Threading.Tasks.Task.Run(Function()
                                 Try
                                     ' A null contact or one without an EWSId is returned
                                     ' unchanged without making a request.
                                     If contactGAL IsNot Nothing AndAlso
                                             Not String.IsNullOrEmpty(contactGAL.EWSId) Then

                                         Dim getPersonaReq As New GetPersonaType()
                                         getPersonaReq.PersonaId = New ItemIdType()
                                         getPersonaReq.PersonaId.Id = contactGAL.EWSId

                                         Dim myAPBinder As MyExchangeServiceBinding = GetExchangeWebServiceBinding()
                                         ' Cancellation is checked before and after the blocking
                                         ' GetPersona call; the request itself does not take the
                                         ' token and cannot be stopped partway through.
                                         ct.ThrowIfCancellationRequested()
                                         If myAPBinder IsNot Nothing Then
                                             myAPBinder.Trace(getPersonaReq)
                                             Dim getPersonaResponse As GetPersonaResponseMessageType = myAPBinder.GetPersona(getPersonaReq)
                                             myAPBinder.Trace(getPersonaResponse)
                                             ct.ThrowIfCancellationRequested()
                                             ' A non-success response leaves the contact and
                                             ' PersonaFilled as they were, and no error is raised.
                                             If getPersonaResponse.ResponseClass = ResponseClassType.Success Then
                                                 Dim persona As PersonaType = getPersonaResponse.Persona
                                                 contactGAL.MobilePhone = GetAttributeValue("GAL", persona.MobilePhones, persona.Attributions)
                                                 contactGAL.WorkPhone = GetAttributeValue("GAL", persona.BusinessPhoneNumbers, persona.Attributions)
                                                 contactGAL.AssistantName = GetAttributeValue("GAL", persona.AssistantNames, persona.Attributions)
                                                 contactGAL.PersonaFilled = True
                                             End If
                                         End If

                                     End If

                                 Catch oex As OperationCanceledException
                                     ' Cancellation is logged at Trace level and swallowed, so the
                                     ' awaiting caller still receives the contact instead of a
                                     ' cancelled task.
                                     logger.Trace("GetEWSPersona: The Task was canceled.")

                                 Catch ex As Exception
                                     logger.Error(ex, "Error: GetEWSPersona")
                                 End Try

                                 Return contactGAL
                             End Function)
    End Function


#End Region

End Class
