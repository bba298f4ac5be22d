Imports System.Collections.Immutable
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data

Partial Public NotInheritable Class EWSManager

#Region "Connection"
    ''' <summary>
    ''' Sets up the autodiscover service (credentials, redirect check, tracing), then finds the user's EWS URL and
    ''' connects to it. Nothing when no supported server was reached.
    ''' </summary>
    Private Function DiscoverEwsUrlAsync(fullStopwatch As StopwatchWrapper) As Task(Of Uri)
        ' The directory (SCP) lookup only serves Windows sign-in, so it is off under OAuth.
        adService = New AutodiscoverService(ExchangeVersion.Exchange2013) With {
            .RedirectionUrlValidationCallback = AddressOf RedirectionUrlValidationCallback,
            .EnableScpLookup = My.Settings.EWS_AuthenticationMethod <> EWSAuthenticationMethod.OAuth AndAlso My.Settings.EWSService_EnableSCPLookup}
        SetServiceCredentials(adService)
        SetDiagnosticsProperties(adService)
        EnableExchangeServiceTracing(adService)
        Return FindEWSUrlAndConnectAsync(fullStopwatch)
    End Function

    ''' <summary>
    ''' Before the autodiscover request is tried again after a 401, the service gets fresh credentials.
    ''' </summary>
    Private Sub OnServiceRequestRetry(ex As Exception, retryCount As Integer)
        logger.Trace($"{NameOf(EWSManager)}: Autodiscover request failed ({ex.Message}). Retry {retryCount}.")
        SetServiceCredentials(adService)
    End Sub

    ''' <summary>
    ''' Reads the personal and public folder contact folder lists again; returns once both are read.
    ''' </summary>
    Private Sub RefreshMemberFolders()
        PersonalContactFolderList = GetPersonalContactFoldersAsync().Result?.ToImmutableList()
        PFFolderList = GetAllPFContactFoldersOffUI().Result?.ToImmutableList()
    End Sub

    Private Shared ReadOnly PFReplicaListProperty As New ExtendedPropertyDefinition(26264, MapiPropertyType.Binary)

    ''' <summary>
    ''' A public folder's contents live in the mailbox its replica list names by GUID; that mailbox's address is found
    ''' once per GUID by POX autodiscover. Without one, requests go to the hierarchy mailbox.
    ''' </summary>
    Private Function CreateEWSContactPublicFoldersList(folder As Folder) As EWSContactPublicFolder
        Dim smtpAddress As String = PFHierarchy_AnchorMailbox
        Dim replicaList As Byte() = Nothing
        If folder.TryGetProperty(PFReplicaListProperty, replicaList) AndAlso replicaList?.Length > 0 Then
            Dim mailboxGuid As String = Text.Encoding.ASCII.GetString(replicaList).TrimEnd(ChrW(0))
            GuidDictionary = GuidDictionary.SetItem(folder.Id, mailboxGuid)
            Dim address As String = Nothing
            If Not PFaddressDict.TryGetValue(mailboxGuid, address) Then
                address = adRaw?.AutodiscoverPOX(poxADServiceURL, $"{mailboxGuid}@{CurrentUserEmail.Split("@"c).Last()}", GetCredentials())?.OutlookData?.User?.AutoDiscoverSMTPAddress
                If Not String.IsNullOrEmpty(address) Then PFaddressDict = PFaddressDict.SetItem(mailboxGuid, address)
            End If
            If Not String.IsNullOrEmpty(address) Then smtpAddress = address
        End If

        Return New EWSContactPublicFolder With {
            .Id = folder.Id,
            .Name = folder.DisplayName,
            .TotalCount = folder.TotalCount,
            .SmtpAddress = smtpAddress,
            .IsSelected = My.Settings.Search_PublicFolderList?.Contains(folder.Id.UniqueId)
        }
    End Function
#End Region

#Region "Streaming Subscriptions"
    Private Sub InitializeStreamingSubscriptionConnection()
        If EWSService_StreamingSubscription Is Nothing Then Return
        ' 30 minutes is the longest a connection stays open; OnEWSSubscriptionDisconnect opens it again.
        _streamingSubConnection = New StreamingSubscriptionConnection(EWSService_StreamingSubscription, 30)
        AddHandler _streamingSubConnection.OnNotificationEvent, AddressOf OnEWSNotificationEvent
        AddHandler _streamingSubConnection.OnDisconnect, AddressOf OnEWSSubscriptionDisconnect
    End Sub

    Private Sub OnEWSNotificationEvent(sender As Object, args As NotificationEventArgs)
        For Each ie As ItemEvent In args.Events.OfType(Of ItemEvent)()
            Dim watched As EWSFolder = ListOfEWSFolders?.FirstOrDefault(Function(f) f.ID = ie.ParentFolderId.UniqueId)
            If watched IsNot Nothing Then HandleItemEvent(ie, watched)
        Next
    End Sub

    ''' <summary>
    ''' Closes the connection and drops it with its subscriptions; the next use builds a new one. While the application
    ''' closes, a disconnect no longer reopens it.
    ''' </summary>
    Friend Sub CloseAndClearSubscriptionConnection(appClosing As Boolean)
        AppIsClosing = appClosing
        Try
            If _streamingSubConnection IsNot Nothing AndAlso _streamingSubConnection.IsOpen Then _streamingSubConnection.Close()
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error closing EWS subscription connection.", ex)
        End Try
        _streamingSubConnection = Nothing
        ListOfStreamingSubs.Clear()
    End Sub

    Private Async Function LoadOutlookContact(itemId As ItemId) As Task(Of Contact)
        Dim ewServ As ExchangeService = Await GetExchangeService()
        If ewServ Is Nothing Then Return Nothing
        SetClientRequestGuid(ewServ)
        Return Contact.Bind(ewServ, itemId)
    End Function
#End Region

#Region "Contact Note"
    Friend Async Function GetOutlookContactNotes(contacturi As String) As Task(Of Tuple(Of Boolean, String))
        If Initialization IsNot Nothing Then Await Initialization
        Dim result = Await GetOutlook_EWSContactDB(contacturi)
        Return Tuple.Create(result.Item1, result.Item2?.ContactNote)
    End Function

    ''' <summary>
    ''' The note is one field of the contact's stored record, so the record is read first and the rest of it kept.
    ''' </summary>
    Friend Async Function SaveOutlookContactNote(contacturi As String, note As String) As Task(Of Boolean)
        If Initialization IsNot Nothing Then Await Initialization
        Dim cdb As EWS_Contact_DB = (Await GetOutlook_EWSContactDB(contacturi)).Item2
        cdb.ContactNote = note
        Return Await SaveOutlook_EWSContactDB(contacturi, cdb)
    End Function

    ''' <summary>
    ''' Writes the record as JSON into the body of the contact named by the SIP URI in the _AP_Contacts folder,
    ''' creating the contact the first time.
    ''' </summary>
    Friend Async Function SaveOutlook_EWSContactDB(contacturi As String, cdb As EWS_Contact_DB) As Task(Of Boolean)
        logger.Trace("EWSManager-SaveOutlook_EWSContactDB: Enter")
        Try
            If APContactsFolder IsNot Nothing Then
                Dim ewServ As ExchangeService = Await GetExchangeService()
                If ewServ IsNot Nothing Then
                    Dim body As New MessageBody(BodyType.Text, Newtonsoft.Json.JsonConvert.SerializeObject(cdb))
                    Dim contact As Contact = Await RetrieveOutlookContact(contacturi)
                    If contact Is Nothing Then
                        contact = New Contact(ewServ) With {.DisplayName = contacturi, .Body = body}
                        SetClientRequestGuid(ewServ)
                        contact.Save(APContactsFolder.Id)
                    Else
                        contact.Body = body
                        SetClientRequestGuid(contact.Service)
                        contact.Update(ConflictResolutionMode.AlwaysOverwrite)
                    End If
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error saving EWS Contact DB.", ex)
            Return False
        Finally
            logger.Trace("EWSManager-SaveOutlook_EWSContactDB: Exit")
        End Try
    End Function
#End Region

#Region "Voicemail"
    ''' <summary>
    ''' Unread items in the mailbox's voicemail folder; 0 when EWS is not connected or the folder can't be read.
    ''' </summary>
    Friend Async Function GetUnreadVoicemailCount(emailaddress As String) As Task(Of Integer)
        Try
            If Initialization IsNot Nothing Then Await Initialization
            Dim ewServ As ExchangeService = Await GetExchangeService()
            If ewServ IsNot Nothing AndAlso Not String.IsNullOrEmpty(emailaddress) Then
                SetClientRequestGuid(ewServ)
                Return Folder.Bind(ewServ, New FolderId(WellKnownFolderName.VoiceMail, emailaddress)).UnreadCount
            End If
        Catch ex As Exception
            LoggingHelper.LogException(logger, $"Error getting unread voicemail count for {emailaddress}.", ex)
        End Try
        Return 0
    End Function
#End Region

#Region "Availability"
    ''' <summary>
    ''' The contact's calendar entries from today for EWSCalendar_AvailabilityRetrievalNumberOfDays days, from the
    ''' availability service, split into days and ordered by start. Empty when nothing could be read.
    ''' </summary>
    Friend Async Function GetContactAvailability(emailaddress As String) As Task(Of List(Of EWSContactAvailability))
        Dim lca As New List(Of EWSContactAvailability)
        Try
            If Initialization IsNot Nothing Then Await Initialization
            Dim ewServ As ExchangeService = Await GetExchangeService()
            If ewServ IsNot Nothing AndAlso Not String.IsNullOrEmpty(emailaddress) Then
                Dim queryStart As Date = Today
                Dim queryEnd As Date = queryStart.AddDays(My.Settings.EWSCalendar_AvailabilityRetrievalNumberOfDays)
                SetClientRequestGuid(ewServ)
                Dim results As GetUserAvailabilityResults = ewServ.GetUserAvailability({New AttendeeInfo(emailaddress)}, New TimeWindow(queryStart, queryEnd), AvailabilityData.FreeBusy)
                For Each ce As CalendarEvent In results.AttendeesAvailability(0).CalendarEvents
                    ' The service gives no all-day flag: an entry from midnight to midnight is one.
                    Dim allDay As Boolean = ce.EndTime > ce.StartTime AndAlso ce.StartTime = ce.StartTime.Date AndAlso ce.EndTime = ce.EndTime.Date
                    SplitAndAddAgendaItem(lca, New AgendaItem With {.Start = ce.StartTime, .End = ce.EndTime, .Subject = ce.Details?.Subject, .FreeBusyStatus = ce.FreeBusyStatus, .AllDay = allDay}, queryStart, queryEnd)
                Next
            End If
        Catch ex As Exception
            LoggingHelper.LogException(logger, $"Error getting calendar availability for {emailaddress}.", ex)
        End Try
        Return lca.OrderBy(Function(a) a.Start).ToList()
    End Function

    ''' <summary>
    ''' Adds one day's piece when it overlaps the queried window (a bound left at Nothing is open); a piece that
    ''' covers its whole day counts as all day.
    ''' </summary>
    Private Sub AddAgendaItem(lca As List(Of EWSContactAvailability), item As EWSContactAvailability, queryStart As Date, queryEnd As Date)
        If (queryStart <> Nothing AndAlso item.End <= queryStart) OrElse (queryEnd <> Nothing AndAlso item.Start >= queryEnd) Then Return
        If item.Start = item.Start.Date AndAlso item.End = item.Start.Date.AddDays(1) Then item.CalculatedAllDay = True
        lca.Add(item)
    End Sub
#End Region

End Class
