' Reads the user's Exchange contact folders and the contacts in the selected ones through EWS. The
' folder lookup does one deep FindFolders search under the message root, turns each hit into an
' EWSPersonalContactFolder, and decides which folders are selected from saved settings, seeding
' that selection on first use. The contact loader waits for initialization and loads and caches
' the folder list if it is absent. It then pages through each selected folder with FindItems and
' maps every Contact to a ContactExternal record. A client request GUID is set on the service
' before each EWS call.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.ServiceModel.Channels
Imports AttendantPro.Communication.Email
Imports TalsaRen.Model

Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data

Imports Nito.AsyncEx
Imports NLog
Imports Polly


Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

#Disable Warning IDE0060 ' Remove unused parameter
    ''' <summary>
    ''' Returns the contact folders with their selection state, or Nothing when the service is
    ''' unavailable, no folder matches, or any step throws.
    ''' </summary>
    Private Async Function GetPersonalContactFoldersAsync() As Task(Of List(Of EWSPersonalContactFolder))
        Dim findFolderResults As FindFoldersResults = Nothing

        Try
            Dim service As ExchangeService = Await GetExchangeService()
            If service IsNot Nothing Then
                ' Integer.MaxValue as the page size lets a single FindFolders call return every
                ' folder, so unlike the contact loader there is no paging loop.
                Dim view As New FolderView(Integer.MaxValue)
                view.Traversal = FolderTraversal.Deep 'Shallow only looks at the current folder, not sub-folders.
                'NOTE: Item Traversal is avaliable in ItemView.
                view.PropertySet = New PropertySet(
                                BasePropertySet.IdOnly,
                                FolderSchema.DisplayName,
                                FolderSchema.WellKnownFolderName,
                                FolderSchema.TotalCount)

                ' Restrict FindFolders operation to return only contacts folders.
                Dim foldersFilter As New SearchFilter.SearchFilterCollection(LogicalOperator.Or,
                                               New SearchFilter.IsEqualTo(FolderSchema.FolderClass, "IPF.Contact"),
                                               New SearchFilter.IsEqualTo(FolderSchema.FolderClass, "IPF.Contact.MOC.QuickContacts"))

                ' Combined with And below, so a folder must match one of the two contact folder
                ' classes and also have this extended Boolean property equal to False.
                Dim notHiddenFilter As New SearchFilter.IsEqualTo(New ExtendedPropertyDefinition(4340, MapiPropertyType.Boolean), False)
                ' Set before each request, as is also done before every FindItems call in the
                ' contact loader.
                SetClientRequestGuid(service)
                findFolderResults = service.FindFolders(Microsoft.Exchange.WebServices.Data.WellKnownFolderName.MsgFolderRoot,
                                                      New SearchFilter.SearchFilterCollection(LogicalOperator.And, foldersFilter, notHiddenFilter), view)
                logger.LogToNLog($"  Found {findFolderResults?.Count} Personal Contact folders.", String.Empty, LogLevel.Trace, LogSource.Sub)

            End If

            ' The null-conditional makes a missing result compare as not greater than zero, so it
            ' takes the Nothing branch.
            If findFolderResults?.Count > 0 Then
                Dim personalContactFolders = findFolderResults.Select(
                    Function(cf As Folder)
                        Dim personalContactFolder = New EWSPersonalContactFolder With {
                            .Id = cf.Id,
                            .Name = cf.DisplayName,
                            .TotalCount = cf.TotalCount
                        }
                        ' Until the first-run flag is set, the well-known Contacts folder is
                        ' always selected. For example, on first use with Contacts plus two other
                        ' folders and no saved list, only Contacts comes back selected.
                        If Not My.Settings.Search_PersonalContactFolders_DefaultSelected Then
                            If cf.WellKnownFolderName = WellKnownFolderName.Contacts Then
                                personalContactFolder.IsSelected = True
                                Return personalContactFolder
                            End If
                        End If

                        ' Otherwise selection depends only on whether the saved setting list holds
                        ' this folder's EWS unique id. The null-conditional keeps a missing list
                        ' from throwing.
                        personalContactFolder.IsSelected = My.Settings.Search_PersonalContactFolderList?.Contains(cf.Id.UniqueId)

                        Return personalContactFolder
                    End Function).ToList

                ' The first-run selection is saved and the flag set, so on later calls the saved
                ' list alone decides which folders are selected.
                If Not My.Settings.Search_PersonalContactFolders_DefaultSelected Then
                    SaveSelectedPersonalContactFolders(personalContactFolders)
                    My.Settings.Search_PersonalContactFolders_DefaultSelected = True
                End If

                Return personalContactFolders
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' The exception is logged and the function falls through, returning Nothing just as
            ' the empty case does.
            logger.LogToNLog($"Error in GetAllPersonalContactFolders.", String.Empty, LogLevel.Error, LogSource.Sub, ex)
        End Try
#Enable Warning IDE0060 ' Remove unused parameter

    End Function

    ''' <summary>
    ''' Builds a flat list of contacts from every selected folder. The result is empty rather than
    ''' Nothing when nothing is selected or no service is available.
    ''' </summary>
    Friend Async Function GetPersonalContactsList() As Task(Of List(Of ContactExternal))

        logger.LogToNLog("Getting personal contacts.", String.Empty, LogLevel.Debug, LogSource.Sub)

        ' Waits for any pending initialization before the folder cache or the service is touched.
        If Initialization IsNot Nothing Then Await Initialization

        ' Task.Run moves the blocking FindItems calls off the caller's thread.
        Return Await Task.Run(Async Function() As Task(Of List(Of ContactExternal))
                                  ' The folder list is fetched only when the cached list is
                                  ' Nothing and is stored as an immutable list, so later calls
                                  ' reuse it.
                                  If PersonalContactFolderList Is Nothing Then
                                      logger.LogToNLog($"  {NameOf(PersonalContactFolderList)} is null.", String.Empty, LogLevel.Trace, LogSource.Sub)

                                      Dim contactFolders = Await GetAllPersonalContactFolders()
                                      PersonalContactFolderList = contactFolders?.ToImmutableList
                                  End If

                                  Dim personalContacts As New List(Of ContactExternal)

                                  ' Priority order for the work phone: the first key that holds a
                                  ' non-blank number wins.
                                  Dim phoneKeysWork = {PhoneNumberKey.BusinessPhone,
                                                       PhoneNumberKey.BusinessPhone2,
                                                       PhoneNumberKey.PrimaryPhone,
                                                       PhoneNumberKey.CompanyMainPhone,
                                                       PhoneNumberKey.OtherTelephone
                                                      }

                                  ' Shared across all contacts and reset before each contact's
                                  ' phone lookup.
                                  Dim phone As String = String.Empty

                                  ' Where is lazy, so each Count and the loop below re-evaluate
                                  ' IsSelected against the cached list.
                                  Dim selectedPersonalFolderList = PersonalContactFolderList?.
                                      Where(Function([pf]) [pf].IsSelected)

                                  logger.LogToNLog($"  Personal Contacts folder Count {PersonalContactFolderList?.Count}; Personal Contacts Folder Selected Count {selectedPersonalFolderList?.Count};", String.Empty, LogLevel.Trace,
                                                   LogSource.Sub)

                                  If selectedPersonalFolderList IsNot Nothing AndAlso selectedPersonalFolderList.Count > 0 Then
                                      Dim service As ExchangeService = Await GetExchangeService()

                                      If service IsNot Nothing Then
                                          For Each folder As EWSPersonalContactFolder In selectedPersonalFolderList
                                              logger.LogToNLog($"  Retrieving contacts from folder: {folder.Name}", String.Empty, LogLevel.Debug, LogSource.Sub)

                                              ' Each folder gets a fresh view, so its Offset
                                              ' starts at zero. The page size comes from a
                                              ' setting, and only first-class properties plus the
                                              ' assistant name are requested.
                                              Dim view = New ItemView(My.Settings.EWS_MaxPersonalContactsToReturn) With {
                                                  .PropertySet = New PropertySet(
                                                      BasePropertySet.FirstClassProperties,
                                                      ContactSchema.AssistantName)
                                                  }

                                              Dim findResults As FindItemsResults(Of Item) = Nothing
                                              ' req counts requests and cnt counts contacts for
                                              ' this folder. Both are used only in the log line
                                              ' after the loop.
                                              Dim req = 0

                                              Dim cnt = 0
                                              ' Pages through the folder. With a page size of 100
                                              ' and 250 items, requests run at offsets 0, 100 and
                                              ' 200, and the third one reports no more items,
                                              ' ending the loop.
                                              Do
                                                  req += 1

                                                  SetClientRequestGuid(service)

                                                  findResults = service.FindItems(folder.Id, view)
                                                  logger.LogToNLog($"   Request {req}: Found {findResults?.Count} items in {folder.Name}", String.Empty, LogLevel.Trace, LogSource.Sub)

                                                  ' Items that are not Contact objects are skipped,
                                                  ' but they still count toward the Offset advance
                                                  ' below, so paging stays aligned.
                                                  For Each contact As Contact In findResults.Where(Function(con) TypeOf (con) Is Contact)
                                                      Dim cont As New ContactExternal_POC With {
                                                          .DisplayName = contact.DisplayName,
                                                          .FirstName = contact.GivenName,
                                                          .LastName = contact.Surname,
                                                          .JobTitle = contact.JobTitle,
                                                          .Company = contact.CompanyName,
                                                          .Department = contact.Department,
                                                          .Office = contact.OfficeLocation,
                                                          .AssistantName = contact.AssistantName,
                                                          .EWSId = contact.Id?.UniqueId
                                                      }

                                                      Dim emailAddress As EmailAddress = Nothing
                                                      ' Only the first email slot is used. When
                                                      ' EmailAddresses is Nothing, the condition is
                                                      ' Nothing and the If treats it as false.
                                                      If contact.EmailAddresses?.TryGetValue(EmailAddressKey.EmailAddress1, emailAddress) Then
                                                          cont.EmailAddress = emailAddress.Address
                                                      End If

                                                      Dim sipAddress As String = String.Empty
                                                      ' Only the first IM address slot is copied into
                                                      ' SipAddress.
                                                      If contact.ImAddresses?.TryGetValue(ImAddressKey.ImAddress1, sipAddress) Then
                                                          cont.SipAddress = sipAddress
                                                      End If

                                                      If contact.PhoneNumbers IsNot Nothing Then
                                                          phone = String.Empty
                                                          For Each key In phoneKeysWork
                                                              ' A key can be present but hold only whitespace. In
                                                              ' that case the search moves on to the next key
                                                              ' instead of taking a blank number.
                                                              If contact.PhoneNumbers.TryGetValue(key, phone) AndAlso Not String.IsNullOrWhiteSpace(phone) Then
                                                                  cont.WorkPhone = phone
                                                                  Exit For
                                                              End If
                                                          Next

                                                          ' The property is passed ByRef and receives whatever
                                                          ' TryGetValue writes back. The True/False result is
                                                          ' ignored.
                                                          contact.PhoneNumbers.TryGetValue(PhoneNumberKey.MobilePhone, cont.MobilePhone)
                                                      End If

                                                      cnt += 1
                                                      personalContacts.Add(cont)
                                                  Next

                                                  ' Offset advances by the raw item count of this
                                                  ' page, not by cnt, so the next request starts right
                                                  ' after the items just read.
                                                  view.Offset += findResults.Items.Count
                                              Loop While findResults.MoreAvailable

                                              logger.LogToNLog($"  Found {cnt} contacts in {req} requests in in {folder.Name}", String.Empty, LogLevel.Debug, LogSource.Sub)
                                          Next

                                          logger.LogToNLog($" Total Personal Contacts: {personalContacts?.Count}", String.Empty, LogLevel.Debug, LogSource.Sub)
                                      End If
                                  End If

                                  ' Contacts from all selected folders come back in folder order,
                                  ' then in page order within each folder.
                                  Return personalContacts
                              End Function)

    End Function

End Class
