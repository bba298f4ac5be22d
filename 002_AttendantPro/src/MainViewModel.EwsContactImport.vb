' Downloads Exchange Web Services contacts from three sources: the global address list in indexed
' blocks, personal contacts and public folder contacts. Each source keeps only contacts whose
' IsTypeCSS is true, passes them to AddExternalContactsToSearchList, and returns them in a tuple
' with a success flag. The address list download runs only when ShouldDownloadGal allows it, and
' it schedules its next run through the one-shot timer in _galDownloadTimer, which calls
' StartEWSGalContactImportAndSyncThreadsCallback after EWSDownloadIntervalInHours. Each failed
' block is retried after a delay up to a configured count, and EWSGALLastDownloaded is updated
' only after a pass with no abandoned block.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports AttendantPro.MahApps.Metro.Controls.Dialogs
Imports TalsaRen
Imports System.Windows.Threading
Imports TalsaRen.Model
Imports auof = AttendantPro.UiActions.UiActionsOnMain
Imports NLog
Imports System.Threading.Tasks
Imports System.Configuration
Imports System.Xml.XPath


Partial Public NotInheritable Class MainViewModel
    Inherits MicroMvvm.ObservableObject

    ''' <summary>
    ''' Start downloading GAL contacts from EWS.
    ''' </summary>
    Private Async Function ImportEWSGalContacts() As Task(Of Tuple(Of List(Of ContactExternal), Boolean))
        ' Stays Nothing unless at least one block comes back successfully, so the returned list
        ' can be Nothing even when the flag is True.
        Dim ContactsToSave As List(Of ContactExternal) = Nothing
        Dim FailedToDownloadAllGAL As Boolean = False
        Try
            Dim bTimeToDownloadGAL As Boolean = ShouldDownloadGal()
            logger.Trace($"ImportEWSGalContacts: TimeToDownloadGal: {bTimeToDownloadGAL}; {NameOf(My.Settings.EWSGALLastDownloaded)}: {My.Settings.EWSGALLastDownloaded} UTC")
            ' The Finally block still runs after the Return below, so the timer created here is
            ' disposed and replaced by one with the same interval.
            If Not bTimeToDownloadGAL Then
                logger.Trace($"ImportEWSGalContacts: starting timer to ImportEWSGalContactsAndSyncDb in {My.Settings.EWSDownloadIntervalInHours} hours.")
                _galDownloadTimer?.Dispose()
                ' An infinite period makes the timer fire once. The previous timer is disposed
                ' first, so only one scheduled download is pending.
                _galDownloadTimer = New Timer(AddressOf StartEWSGalContactImportAndSyncThreadsCallback, Nothing, TimeSpan.FromHours(My.Settings.EWSDownloadIntervalInHours), Timeout.InfiniteTimeSpan)
                Return Tuple.Create(ContactsToSave, Not FailedToDownloadAllGAL)
            End If

            ' When this setting is off, nothing is downloaded and the timestamp is left unchanged,
            ' but the Finally block still reschedules the timer.
            If My.Settings.SearchSource_EWSAddressBookDownload Then
                Dim MoreToCome As Boolean = True
                Dim RequestIdx As Integer = 0
                Dim RetryCount As Integer = 0
                Dim RetryMaxCount As Integer = My.Settings.EWS_ContactsDownloadMaxRetryCount
                ' Each pass requests block RequestIdx, and the first item of the response decides
                ' whether another block follows.
                Do While MoreToCome
                    Dim FailedToDownloadThisGALBlock As Boolean = False
                    Dim FaultException As Exception = Nothing
                    Dim ContactsFromExchange As List(Of ContactExternal) = Nothing

                    Try
                        logger.Debug("Start GAL Download request {0}", RequestIdx)
                        ' The second argument is True only on the last allowed attempt for a
                        ' block; with a maximum of 3, the attempts at RetryCount 0, 1 and 2 pass
                        ' False and the attempt at 3 passes True.
                        Dim r = Await EWSManager.Current.GetGALList(RequestIdx, RetryCount = RetryMaxCount)
                        ContactsFromExchange = r.Item2
                        MoreToCome = r.Item1
                        logger.Info("Received GAL Download response {0}; Got {1} contacts", RequestIdx, ContactsFromExchange.Count)
                        ' Resetting here gives every block its own full retry budget instead of
                        ' sharing one across the whole download.
                        RetryCount = 0   ' Got a valid response, so can reset this.

                    Catch ex As Exception
                        FailedToDownloadThisGALBlock = True
                        FaultException = ex
                    End Try


                    If FailedToDownloadThisGALBlock Then

                        ' With a maximum of 3, a block is requested at most four times: one first
                        ' attempt plus three retries; with 0, there is no retry.
                        If RetryCount < RetryMaxCount Then

                            RetryCount += 1

                            Dim shouldTryAgain As Boolean = False
                            Dim exchangeRequestedDelayMs As Long
                            Try
                                ' Try to find a BackOffMilliseconds setting here:
                                ' <ErrorCode xmlns="http://schemas.microsoft.com/exchange/services/2006/errors">ErrorServerBusy</ErrorCode>
                                ' <MessageXml xmlns="http://schemas.microsoft.com/exchange/services/2006/errors">
                                '   <Value Name="GetServerTimeZones" xmlns="http://schemas.microsoft.com/exchange/2010/Autodiscover">12</Value>
                                '   <Value Name="GetServerTimeZonesMinVersion" xmlns="http://schemas.microsoft.com/exchange/2010/Autodiscover">Exchange2010</Value>
                                '   <Value Name="OABGen" xmlns="http://schemas.microsoft.com/exchange/2010/Autodiscover">34</Value>
                                '   <Value Name="BackOffMilliseconds" xmlns="http://schemas.microsoft.com/exchange/2010/Autodiscover">492551</Value>
                                '   <Value Name="MigrationBatch" xmlns="http://schemas.microsoft.com/exchange/2010/Autodiscover">16</Value>
                                '  </MessageXml>
                                Dim soap As System.Web.Services.Protocols.SoapException = TryCast(FaultException, System.Web.Services.Protocols.SoapException)
                                If soap IsNot Nothing Then
                                    ' Any failure while reading the fault detail is swallowed by
                                    ' the empty Catch, which falls back to the configured delays.
                                    Dim details As XElement = XElement.Load(soap.Detail.CreateNavigator.ReadSubtree)
                                    ' Matching on local-name() ignores the namespaces; if no such
                                    ' element exists, ?.Value yields Nothing and TryParse fails.
                                    Dim backOffMillisecondsGetTextStr As String = details.XPathSelectElement("//*[local-name()='Value'][@Name='BackOffMilliseconds']")?.Value
                                    If Long.TryParse(backOffMillisecondsGetTextStr, exchangeRequestedDelayMs) Then
                                        shouldTryAgain = True
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                            Dim requestDelay As TimeSpan
                            ' A server-supplied back-off takes priority, then the first-retry
                            ' delay, then the delay for later retries.
                            If shouldTryAgain Then
                                logger.Trace("  Exchange server requested BackOffMilliseconds: {0}", exchangeRequestedDelayMs)
                                ' With the sample value 492551 ms above, the pause is 492.551 + 30
                                ' = 522.551 seconds.
                                requestDelay = TimeSpan.FromMilliseconds(exchangeRequestedDelayMs) + TimeSpan.FromSeconds(30)  ' Add 30 seconds, just to make sure that Exchange isn't getting pounded on.
                            ElseIf RetryCount = 1 Then
                                ' First try, so apply a short delay:
                                requestDelay = TimeSpan.FromSeconds(My.Settings.EWS_ContactsDownload_FirstDelaySeconds)
                            Else
                                requestDelay = TimeSpan.FromSeconds(My.Settings.EWS_ContactsDownload_OtherDelaySeconds)
                            End If

                            logger.Debug("Pausing download for {0} seconds.", requestDelay.TotalSeconds)
                            Await Task.Delay(requestDelay)

                            logger.Debug("GAL Download: Rety {0}", RetryCount)
                            ' RequestIdx was not incremented, so the same block is requested
                            ' again, and MoreToCome keeps its value from the last successful pass.
                            Continue Do
                        End If    'end of Retry Count check.

                        ' Giving up ends the whole loop; contacts from earlier blocks stay in
                        ' ContactsToSave and are still returned, with the flag False.
                        MoreToCome = False
                        FailedToDownloadAllGAL = True
                        logger.Error("GAL Download: Failed to totally download Global Address List. Failed on request {0}", RequestIdx)

                    ElseIf ContactsFromExchange IsNot Nothing Then
                        ' Only add exchange contacts, that may happen to also be a local contact already, that are only EWS search results to ContactsToSave.
                        Dim predicateExpression As Expressions.Expression(Of Func(Of ContactExternal, Boolean))
                        Dim searchPredicate As Func(Of ContactExternal, Boolean)
                        logger.Debug("Start filtering GAL List to only those with valid Lync Addresses.")
                        ' The expression is built and compiled again for every block and then used
                        ' as an in-memory filter.
                        predicateExpression = BuildDbWhereExpression(Of ContactExternal)(True)
                        searchPredicate = predicateExpression.Compile()

                        ' This query is deferred, so it is evaluated again by
                        ' AddExternalContactsToSearchList, Count, the OfType loop and AddRange;
                        ' each evaluation runs both filters again.
                        Dim ContactsFromExchangeFiltered = ContactsFromExchange.Where(Function(a) a.IsTypeCSS = True).Where(Function(c) searchPredicate(c))

                        Await AddExternalContactsToSearchList(ContactsFromExchangeFiltered)
                        logger.Debug("Filtered GAL List to only those with valid Lync Addresses; Got {0} contacts", ContactsFromExchangeFiltered.Count)

                        ' Reset the PersonaFilled value to false - irrespective of what it may be currently set to.
                        For Each item As ContactExternal_GAL In ContactsFromExchangeFiltered.OfType(Of ContactExternal_GAL)
                            ' The reset runs after the contacts have been handed to
                            ' AddExternalContactsToSearchList, so it changes those same objects
                            ' afterwards.
                            item.PersonaFilled = False
                        Next

                        logger.Debug("Added filtered contacts to in-memory list.")
                        ' A successful block always creates the list, even when its filtered
                        ' result is empty.
                        If ContactsToSave Is Nothing Then ContactsToSave = New List(Of ContactExternal)
                        ContactsToSave.AddRange(ContactsFromExchangeFiltered)

                        ' Increment the Idx for more to come.
                        RequestIdx += 1
                    End If
                Loop

                ' True when the loop ended because the server reported no more blocks, never after
                ' a block was abandoned.
                If Not FailedToDownloadAllGAL Then
                    ' This means that ALL of the GAL contacts have been downloaded successfully.
                    My.Settings.EWSGALLastDownloaded = DateTime.UtcNow
                End If
            End If

        Catch ex As Exception
            ' If an exception reaches here, the returned flag marks the download as not
            ' successful.
            logger.Error(ex, "Error: ImportEWSGalContacts")
            ' ContactsToSave still holds any blocks gathered before the exception and is returned
            ' along with the False flag.
            FailedToDownloadAllGAL = True
        Finally
            logger.Trace($"ImportEWSGalContacts: start timer for next dowload of GAL contacts in {My.Settings.EWSDownloadIntervalInHours} hours.")

            ' Runs after every exit path, including the early Return and exceptions, so a next
            ' download is always scheduled.
            _galDownloadTimer?.Dispose()
            ' The next download is scheduled whether or not the address list download fully
            ' succeeded, also after an exception.
            _galDownloadTimer = New Timer(AddressOf StartEWSGalContactImportAndSyncThreadsCallback, Nothing, TimeSpan.FromHours(My.Settings.EWSDownloadIntervalInHours), Timeout.InfiniteTimeSpan)
        End Try

        Return Tuple.Create(ContactsToSave, Not FailedToDownloadAllGAL)
    End Function


    ''' <summary>
    ''' Returns Nothing with True when the setting is off, the filtered list with True on success,
    ''' and an empty list with False after any exception.
    ''' </summary>
    Private Async Function ImportEWSPersonalContacts() As Task(Of Tuple(Of List(Of ContactExternal), Boolean))
        Try
            Dim personalContacts As List(Of ContactExternal) = Nothing

            If My.Settings.SearchSource_EWSPersonalContactsDownload Then
                Dim contacts = Await EWSManager.Current.GetPersonalContactsList()
                ' ToList fixes the filtered result once, so the search list and the returned tuple
                ' share the same contacts.
                personalContacts = contacts.Where(Function(a) a.IsTypeCSS = True).ToList
                Await AddExternalContactsToSearchList(personalContacts)
            End If

            Return Tuple.Create(personalContacts, True)

        Catch ex As Exception
            logger.Error(ex, "Error: ImportEWSPersonalContacts")
        End Try

        Return New Tuple(Of List(Of ContactExternal), Boolean)(New List(Of ContactExternal), False)
    End Function

    ''' <summary>
    ''' Follows the same pattern as the personal import: Nothing with True when disabled, and an
    ''' empty list with False after an exception.
    ''' </summary>
    Private Async Function ImportEWSPFContacts() As Task(Of Tuple(Of List(Of ContactExternal), Boolean))
        Try
            Dim PFContacts As List(Of ContactExternal) = Nothing

            If My.Settings.SearchSource_EWSPublicFolderDownload Then
                Dim contacts = Await EWSManager.Current.GetPFContactsList()
                PFContacts = contacts.Where(Function(a) a.IsTypeCSS = True).ToList
                Await AddExternalContactsToSearchList(PFContacts)
            End If

            Return Tuple.Create(PFContacts, True)

        Catch ex As Exception
            logger.Error(ex, "Error: ImportEWSPFContacts")
        End Try

        Return New Tuple(Of List(Of ContactExternal), Boolean)(New List(Of ContactExternal), False)
    End Function
End Class
