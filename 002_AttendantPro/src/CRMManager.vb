' Wraps a Dynamics CRM connection in a lazily created singleton that reports connection progress
' through SetConnectionStatus. Initialize starts an asynchronous attempt that builds a fresh
' connection manager, attaches its status events and connects only when no interactive login is
' required. A successful connection check caches the signed-in user's id for later phone call
' records. Once the service is ready, LookupPhoneNumber searches contacts and then accounts by a
' loosely matched number and maps the rows into view models with form links. AddNoteToEntity and
' AddPhoneCallToEntity write an annotation or a closed phone call activity. All three CRM
' operations run their calls on the thread pool and skip their work while the service is not
' ready.
Imports NLog
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Sdk.Messages
Imports Microsoft.Xrm.Sdk.Metadata
Imports Microsoft.Xrm.Sdk.Query
Imports Microsoft.Xrm.Sdk.Discovery
Imports Nito.AsyncEx
Imports Microsoft.Xrm.Tooling.CrmConnectControl
Imports Microsoft.Xrm.Tooling.Connector

Public NotInheritable Class CRMManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

    ''' <summary>
    ''' Logical names used to build the phone call activity and its activity party records.
    ''' </summary>
    Private Const attrib_from As String = "from"
    Private Const attrib_to As String = "to"
    Private Const attrib_directioncode As String = "directioncode"
    Private Const attrib_partyid As String = "partyid"
    Private Const attrib_activityparty As String = "activityparty"
    Private Const attrib_subject As String = "subject"

    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Replaced with a new instance each time InitializeInternal runs; only that replacement gets
    ''' the status event handlers.
    ''' </summary>
    Dim mgr As New Microsoft.Xrm.Tooling.CrmConnectControl.CrmConnectionManager
    ''' <summary>
    ''' Stays Nothing until a connection check succeeds, and is used as the attendant's party id on
    ''' phone call activities.
    ''' </summary>
    Dim myuserid As Guid?

#Region "Singleton Pattern"

    Private Shared manager As CRMManager
    Private Shared ReadOnly _syncLock As New Object

    ' Private constructor disables
    ' the default constructor.
    Private Sub New()

    End Sub

    ''' <summary>
    ''' The singleton instance of the manager class.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property Current As CRMManager
        Get
            ' Double-checked locking: the outer test skips the lock once the instance exists, and
            ' the inner test stops two threads that both saw Nothing from each creating one.
            If manager Is Nothing Then
                SyncLock _syncLock
                    If manager Is Nothing Then manager = New CRMManager
                End SyncLock
            End If
            Return manager
        End Get
    End Property

#End Region

    ''' <summary>
    ''' CRM Manager initialization
    ''' </summary>
    Private _crmConnectionInitialization As Task
    Private _crmConnectionInitialized As Boolean = False
    ''' <summary>
    ''' Nothing until Initialize first runs; afterwards it is the task of the latest connection
    ''' attempt, so awaiting it waits for that attempt's connection check.
    ''' </summary>
    Public ReadOnly Property Initialization As Task Implements IAsyncInitialization.Initialization
        Get
            Return _crmConnectionInitialization
        End Get
    End Property

    ''' <summary>
    ''' The setter raises PropertyChanged so bound views refresh when the flag changes.
    ''' </summary>
    Public Property CRMConnectionInitialized As Boolean
        Get
            Return _crmConnectionInitialized
        End Get

        Private Set(ByVal value As Boolean)
            _crmConnectionInitialized = value
            RaisePropertyChanged("CRMConnectionInitialized")
        End Set
    End Property


    ''' <summary>
    ''' Because InitializeInternal swaps the manager, a reference read before a re-initialization
    ''' points at the previous instance.
    ''' </summary>
    Public ReadOnly Property CRMConnMgr As Microsoft.Xrm.Tooling.CrmConnectControl.CrmConnectionManager
        Get
            Return mgr
        End Get
    End Property


    Friend Sub Initialize()
        ' A new attempt starts only when none exists or the last one has finished, so repeated
        ' calls during a connection attempt do not overlap; faults inside the attempt end up on
        ' the Initialization task.
        If _crmConnectionInitialization Is Nothing OrElse _crmConnectionInitialization.IsCompleted Then
            Try
                _crmConnectionInitialization = InitializeInternal()
            Catch ex As Exception
                logger.Error(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs when the manager finishes checking the connection: success reports the organization's
    ''' friendly name with the message and caches the user id, failure reports Errored.
    ''' </summary>
    Private Sub mgr_ConnectionCheckComplete(ByVal sender As Object, ByVal e As Microsoft.Xrm.Tooling.CrmConnectControl.ServerConnectStatusEventArgs)
        logger.Trace("CRM Connection Mgr: ConnectionCheckComplete - {0}; IsConnected: {1}", e.StatusMessage, e.Connected)
        If e.Connected Then
            SetConnectionStatus(ConnectionStatus.Success, $"{mgr?.ConnectedOrgFriendlyName} : {e.StatusMessage}")
            myuserid = mgr?.CrmSvc?.GetMyCrmUserId
        Else
            SetConnectionStatus(ConnectionStatus.Errored, e.StatusMessage)
        End If
    End Sub
    Private Sub mgr_ServerConnectionStatusUpdate(ByVal sender As Object, ByVal e As Microsoft.Xrm.Tooling.CrmConnectControl.ServerConnectStatusEventArgs)
        logger.Trace("CRM Connection Mgr: ServerConnectionStatusUpdate - {0}", e.StatusMessage)
        ' Empty progress messages are ignored so the displayed status text is not blanked.
        If Not String.IsNullOrEmpty(e.StatusMessage) Then
            SetConnectionStatus(ConnectionStatus.Connecting, e.StatusMessage)
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when the aliased id is missing, no web application endpoint is
    ''' published, or building the URI throws.
    ''' </summary>
    Private Function BuildOpenFormURL(ByVal entityid As AliasedValue) As String
        Dim formurl As String = String.Empty
        Dim entityguid As String = entityid?.Value?.ToString
        Dim endpoints = mgr?.ConnectedOrgPublishedEndpoints
        Dim serverDeployUri As String = Nothing
        ' TryGetValue leaves serverDeployUri Nothing when that endpoint type is absent, which the
        ' next check treats as no URL.
        If endpoints IsNot Nothing Then endpoints.TryGetValue(EndpointType.WebApplication, serverDeployUri)
        If Not String.IsNullOrEmpty(entityguid) AndAlso Not String.IsNullOrEmpty(serverDeployUri) Then
            Try
                Dim crmserver As New Uri(serverDeployUri)
                ' The relative path is resolved against the endpoint with standard Uri rules, so a
                ' base without a trailing slash loses its last segment; the tripled braces emit
                ' literal braces around the GUID.
                formurl = Uri.EscapeUriString(New Uri(crmserver, $"main.aspx?etn={entityid?.EntityLogicalName}&pagetype=entityrecord&id={{{entityguid}}}").ToString)
            Catch ex As Exception
                logger.Error(ex, "Error creating CRM form URL.")
            End Try
        End If
        Return formurl
    End Function


#Region "Lookup Functions"

    ''' <summary>
    ''' Initialize CRM Connection
    ''' </summary>
    Private Async Function InitializeInternal() As Task
        ' Status is reset before the manager is replaced so it reads NotConfigured until the new
        ' manager reports progress.
        SetConnectionStatus(ConnectionStatus.NotConfigured)
        mgr = New Microsoft.Xrm.Tooling.CrmConnectControl.CrmConnectionManager

        ' Saved credentials live in the user's local directory under this host name, so a later
        ' start can reconnect from them.
        mgr.UseUserLocalDirectoryForConfigStore = True
        mgr.HostApplicatioNameOveride = "AttendantPro_CRMCredential"

        ' Handlers are attached before connecting so no status event from the check is missed.
        AddHandler mgr.ServerConnectionStatusUpdate, AddressOf mgr_ServerConnectionStatusUpdate
        AddHandler mgr.ConnectionCheckComplete, AddressOf mgr_ConnectionCheckComplete

        ' ConnectToServerCheck blocks, so it runs on the thread pool; when RequireUserLogin is
        ' True nothing connects, the task simply completes and the status stays NotConfigured.
        Await Task.Run(Sub()
                           If Not mgr.RequireUserLogin Then
                               mgr.ConnectToServerCheck()
                           End If
                       End Sub)
    End Function


    ''' <summary>
    ''' Lookup a CRM contact with this phone number.
    ''' </summary>
    ''' <param name="phonenumber">String: Phone number.</param>
    ''' <returns>ContactLookup object.</returns>
    Friend Async Function LookupPhoneNumber(ByVal phonenumber As String, ByVal calldir As CallDirection) As Task(Of IEnumerable(Of CRMEntityViewModel))
        ' Returned empty when the service is not ready.
        Dim results As New List(Of CRMEntityViewModel)
        ' If mgr or CrmSvc is Nothing, the nullable result is Nothing and the If treats it as not
        ' ready.
        If mgr?.CrmSvc?.IsReady OrElse False Then
            logger.Info("Start CRM search for: {0}", phonenumber)
            results = Await Task.Run(
                Function()
                    Dim newresults As New List(Of CRMEntityViewModel)
                    'Add "%" after each character to make the phone number arbitrarily formatted.
                    Dim likestr = $"%{Regex.Replace(phonenumber, ".{1}(?!$)", "$0%")}%"
                    logger.Trace("CRM Search actually searching for: {0}", likestr)
                    ' The pattern is XML-escaped because it is substituted into the FetchXML
                    ' template held in settings at placeholder {0}.
                    Dim fetchxml = String.Format(My.Settings.CRM_ContactSearch, System.Security.SecurityElement.Escape(likestr))
                    Dim entityCollection As EntityCollection
                    entityCollection = mgr.CrmSvc.GetEntityDataByFetchSearchEC(fetchxml, Nothing)
                    logger.Trace("CRM Search found {0} contacts.", entityCollection?.Entities?.Count)
                    ' Accounts are searched only when the contact search returned no rows; if the
                    ' collection or its Entities is Nothing the comparison is Nothing, counted as
                    ' false, and the account search is skipped.
                    If entityCollection?.Entities?.Count <= 0 Then
                        fetchxml = String.Format(My.Settings.CRM_AccountSearch, System.Security.SecurityElement.Escape(likestr))
                        entityCollection = mgr.CrmSvc.GetEntityDataByFetchSearchEC(fetchxml, Nothing)
                        logger.Trace("CRM Search found {0} accounts.", entityCollection?.Entities?.Count)
                    End If
                    If entityCollection IsNot Nothing Then
                        ' Fields come from aliased columns of the linked contact, account and
                        ' owner, so a column missing from a row leaves that property Nothing; the
                        ' email is the first non-empty of contact email1 to email3, then account
                        ' email1 to email3.
                        For Each entity In entityCollection.Entities
                            Dim entityViewModel As New CRMEntityViewModel(entity.LogicalName) With {
                                .Name = entity.GetAttributeValue(Of AliasedValue)("contact.fullname")?.Value,
                                .Phone1 = entity.GetAttributeValue(Of AliasedValue)("contact.telephone1")?.Value,
                                .MobilePhone = entity.GetAttributeValue(Of AliasedValue)("contact.mobile")?.Value,
                                .Description = entity.GetAttributeValue(Of AliasedValue)("contact.description")?.Value,
                                .Email = {entity.GetAttributeValue(Of AliasedValue)("contact.email1")?.Value, entity.GetAttributeValue(Of AliasedValue)("contact.email2")?.Value, entity.GetAttributeValue(Of AliasedValue)("contact.email3")?.Value, entity.GetAttributeValue(Of AliasedValue)("account.email1")?.Value, entity.GetAttributeValue(Of AliasedValue)("account.email2")?.Value, entity.GetAttributeValue(Of AliasedValue)("account.email3")?.Value}.FirstOrDefault(Function(e As Object) Not String.IsNullOrEmpty(e)),
                                .EntityID = entity.Id.ToString,
                                .CompanyName = entity.GetAttributeValue(Of AliasedValue)("account.name")?.Value,
                                .CompanyDescription = entity.GetAttributeValue(Of AliasedValue)("account.description")?.Value,
                                .OwnerName = entity.GetAttributeValue(Of AliasedValue)("owner.fullname")?.Value,
                                .OwnerEmailAddress = entity.GetAttributeValue(Of AliasedValue)("owner.internalemailaddress")?.Value,
                                .CallToastInfo1 = entity.GetAttributeValue(Of AliasedValue)("calltoastinfo1")?.Value,
                                .OpenContactFormURL = BuildOpenFormURL(entity.GetAttributeValue(Of AliasedValue)("contact.id")),
                                .OpenAccountFormURL = BuildOpenFormURL(entity.GetAttributeValue(Of AliasedValue)("account.id")),
                                .OtherPartyNumber = phonenumber,
                                .CallDirection = calldir
                            }
                            entityViewModel.InitializeLyncContact()
                            newresults.Add(entityViewModel)
                        Next

                    End If
                    logger.Info("CRM Search returning {0} entities.", newresults.Count)
                    Return newresults
                End Function)
        Else
            logger.Trace("CRM Service not ready!")
        End If
        ' Holds the mapped rows from the background search, or the empty list when the service was
        ' not ready.
        Return results
    End Function
#End Region


    ''' <summary>
    ''' Add a note with this phone call to this activity.
    ''' </summary>
    ''' <param name="entitytype">String: Activity entity type.</param>
    ''' <param name="entityid">String: Contact ID.</param>
    ''' <param name="note">String: Note text.</param>
    Friend Async Function AddNoteToEntity(ByVal entitytype As String, ByVal entityid As String, ByVal note As String, Optional ByVal subject As String = "") As Task
        ' entityid must parse as a GUID; New Guid throws otherwise and, with no handler here,
        ' faults the returned task.
        If mgr?.CrmSvc?.IsReady OrElse False Then
            logger.Info("Add CRM note: Type:{0}  ID:{1}  Note:{2}", entitytype, entityid, note)
            Await Task.Run(
                Sub()
                    Dim annotationAttributes As New Dictionary(Of String, CrmDataTypeWrapper) From {
                        {"notetext", New CrmDataTypeWrapper(note, CrmFieldType.String)},
                        {"subject", New CrmDataTypeWrapper(subject, CrmFieldType.String)}}
                    ' The annotation is attached to the record given by entitytype and entityid,
                    ' with the optional subject defaulting to an empty string.
                    mgr?.CrmSvc?.CreateAnnotation(entitytype, New Guid(entityid), annotationAttributes)
                End Sub)
        End If
    End Function


    ''' <summary>
    ''' Add a note with this phone call to this activity.
    ''' </summary>
    ''' <param name="entitytype">String: Activity entity type.</param>
    ''' <param name="entityid">String: Contact ID.</param>
    ''' <param name="note">String: Note text.</param>
    ''' <param name="leftVoicemail">Boolean: Was a voicemail left?</param>
    Friend Async Function AddPhoneCallToEntity(ByVal entitytype As String, ByVal entityid As String, ByVal note As String, ByVal leftVoicemail As Boolean, ByVal phonenum As String, ByVal calldir As CallDirection, Optional ByVal subject As String = "") As Task
        ' Builds a phone call regarding the given record, then closes it as completed; errors are
        ' logged instead of faulting the returned task.
        If mgr?.CrmSvc?.IsReady OrElse False Then
            logger.Info("Add CRM phone call activity: Type:{0}  ID:{1}  Note:{2}", entitytype, entityid, note)
            Await Task.Run(
                Sub()
                    Try
                        ' The subject is required on phone calls, so the note text stands in when
                        ' none is given.
                        If String.IsNullOrWhiteSpace(subject) Then subject = note
                        Dim entityRelatedParty = New Entity(attrib_activityparty)
                        Dim entityAttendant = New Entity(attrib_activityparty)

                        Dim userRef As EntityReference = New EntityReference("systemuser")
                        ' myuserid is Nothing if no connection check has succeeded, leaving the
                        ' attendant party without an id.
                        userRef.Id = myuserid
                        entityAttendant(attrib_partyid) = userRef

                        Dim crmEntRef As EntityReference = New EntityReference(entitytype)
                        crmEntRef.Id = New Guid(entityid)
                        entityRelatedParty(attrib_partyid) = crmEntRef

                        Dim newPhoneCall = New Entity("phonecall")

                        ' Inbound puts the contact or account in from and the user in to with
                        ' directioncode False; outbound swaps them with True; any other value
                        ' leaves all three unset.
                        Select Case calldir
                            Case CallDirection.Inbound
                                newPhoneCall(attrib_from) = New Entity() {entityRelatedParty}
                                newPhoneCall(attrib_to) = New Entity() {entityAttendant}
                                newPhoneCall(attrib_directioncode) = False
                            Case CallDirection.Outbound
                                newPhoneCall(attrib_from) = New Entity() {entityAttendant}
                                newPhoneCall(attrib_to) = New Entity() {entityRelatedParty}
                                newPhoneCall(attrib_directioncode) = True
                        End Select

                        ' Left cuts the subject to 200 characters and the description to 2000.
                        newPhoneCall(attrib_subject) = Left(subject, 200)   'Phone Call Subject - required
                        newPhoneCall("description") = Left(note, 2000)   'Phone Call Description
                        newPhoneCall("regardingobjectid") = crmEntRef
                        newPhoneCall("phonenumber") = phonenum
                        newPhoneCall("leftvoicemail") = leftVoicemail

                        ' Nothing when mgr or CrmSvc is Nothing, in which case the close below is
                        ' skipped.
                        Dim newPhoneCallActivityID = mgr?.CrmSvc?.Create(newPhoneCall)
                        logger.Info("PhoneCall ID: {0}", newPhoneCallActivityID.ToString)
                        ' Closes the activity as completed, with status received for inbound calls
                        ' and made otherwise.
                        If newPhoneCallActivityID.HasValue Then _
                        mgr?.CrmSvc?.CloseActivity("phonecall", newPhoneCallActivityID, "completed", If(calldir = CallDirection.Inbound, "received", "made"))
                    Catch ex As Exception
                        ' Swallowing here lets the caller's task complete normally even when
                        ' creation or closing fails.
                        logger.Error(ex, "Error creating CRM phone call.")
                    End Try
                End Sub)
        End If
    End Function

End Class
