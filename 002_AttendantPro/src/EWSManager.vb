' Manages one shared Exchange Web Services client for the application. It chooses the mailbox
' address, any saved alternate credentials and the OAuth identity. For each service or SOAP
' binding it decides between an OAuth token, saved network credentials and default Windows
' credentials, then applies those along with tracing and diagnostic settings. Autodiscover
' redirects are accepted only over HTTPS, and for listed hosts they can switch automatic
' authentication to OAuth. The class also stores selected contact folders, reads JSON contact
' notes and persona attributes, and splits multi-day calendar items into per-day availability
' entries.
Imports TalsaRen.Repositories
Imports NLog
Imports System.Collections.Immutable
Imports System.Net
Imports System.Threading
Imports TalsaRen.Helpers
Imports System.Runtime.CompilerServices
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports System.Threading.Tasks
Imports RGSClient
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

#Region "Constants"
    ''' <summary>
    ''' Name of the personal contact folder in the post office that is used for the ContactNote
    ''' </summary>
    Private Const EWS_ContactsFolderName As String = "_AP_Contacts"
    Private Const xAnchorMailbox As String = "X-AnchorMailbox"
    Private Const xPublicFolderMailbox As String = "X-PublicFolderMailbox"
    ''' <summary>
    ''' Message for the AutodiscoverLocalException thrown by GetEwsUrlFromResponse when no usable
    ''' EWS URL is found.
    ''' </summary>
    Private Const AutodiscoverDidNotReturnEwsUrl As String = "The Autodiscover service didn't return an appropriate URL that can be used for the ExchangeService Autodiscover URL."
#End Region

#Region "Fields"
    ''' <summary>
    ''' The one and only thread-safe instance of this class.
    ''' </summary>
    Private Shared manager As EWSManager

    ''' <summary>
    ''' Holds the task started by Initialize. It stays Nothing until Initialize is called, so
    ''' Initialization returns Nothing before then.
    ''' </summary>
    Private _ewsServiceInitialization As System.Threading.Tasks.Task

    ''' <summary>
    ''' Created lazily by the StreamingSubConnection getter on its first read.
    ''' </summary>
    Private _streamingSubConnection As StreamingSubscriptionConnection
    Private _ewsInitialized As Boolean

    Private EWSService_PFHierarchy As ExchangeService
    Private EWSService_PFContent As ExchangeService
    Private EWSService_StreamingSubscription As ExchangeService
    Private adRaw As AutodiscoverRaw
    Private poxADServiceURL As String
    Private PFHierarchy_AnchorMailbox As String
    Private PFHierarchy_PublicFolderInformation As String
    Private APContactsFolder As Folder
    ''' <summary>
    ''' Created with the instance, so it is never Nothing even before any subscription is added.
    ''' </summary>
    Private ListOfStreamingSubs As List(Of EWSSubscription) = New List(Of EWSSubscription)
    Private CurrentUserEmail As String
    Private OAuthUser As String
    ''' <summary>
    ''' Stays Nothing unless InitializeAlternateCredsIfNeeded finds a saved EWS credential. Both
    ''' UseAlternateCredentials and InitializeOAuthUser check it for Nothing.
    ''' </summary>
    Private AlternateCredentials As NetworkCredential = Nothing
    Private ListOfEWSFolders As ImmutableList(Of EWSFolder)
    ''' <summary>
    ''' The immutable collections start empty rather than Nothing, so they can be read before
    ''' anything is loaded.
    ''' </summary>
    Private ListOfEWSContactDBViewModel As IImmutableList(Of EWSContactDBViewModel) = ImmutableList.Create(Of EWSContactDBViewModel)()
    Private GuidDictionary As ImmutableDictionary(Of FolderId, String) = ImmutableDictionary.Create(Of FolderId, String)()
    Private PFaddressDict As ImmutableDictionary(Of String, String) = ImmutableDictionary.Create(Of String, String)()
    Friend PFFolderList As ImmutableList(Of EWSContactPublicFolder)
    Friend PersonalContactFolderList As ImmutableList(Of EWSPersonalContactFolder)
    Private AppIsClosing As Boolean = False
    Private EWSTracer As EWSTraceListener
    Private EWS_URL As Uri
    ''' <summary>
    ''' Starts from the configured default and is passed as the endpoint argument on every OAuth
    ''' token request in GetCredentials.
    ''' </summary>
    Private oauth_URL As String = My.Settings.EWS_DefaultOAuthURL
    Private adService As AutodiscoverService
    ''' <summary>
    ''' Stays NotSet until RedirectionUrlValidationCallback switches it to OAuth. UseOAuth honours
    ''' it only when the configured method is Automatic.
    ''' </summary>
    Private autoAuthMethod As EWSAutomaticAuthMethod = EWSAutomaticAuthMethod.NotSet
    ''' <summary>
    ''' Read by UseAlternateCredentials. NotSet and ForceAlternate both allow the saved alternate
    ''' credentials to be used.
    ''' </summary>
    Private basicCredentialsType As BasicCredentialsTypeEnum = BasicCredentialsTypeEnum.NotSet
    Private logger As NLog.Logger = LogManager.GetCurrentClassLogger()
    Private _pfFolderView As FolderView = Nothing
    Private defaultglobaladdresslistid As String

    ''' <summary>
    ''' The object that can be used as a lock when accessing this instance.
    ''' </summary>
    Private Shared ReadOnly _syncLock As Object = New Object
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Thread-safe instance of this class.
    ''' </summary>
    Public Shared ReadOnly Property Current As EWSManager
        Get
            ' The fast path skips the lock once the instance exists. The second Nothing check
            ' inside the lock stops two threads that both missed the fast path from each creating
            ' an instance.
            If manager IsNot Nothing Then
                Return manager
            End If

            SyncLock _syncLock
                If manager Is Nothing Then
                    manager = New EWSManager
                End If
            End SyncLock

            Return manager
        End Get
    End Property

    ''' <summary>
    ''' Singleton constructor. Use EWSManager.Current to get thread-safe instance.
    ''' </summary>
    Private Sub New()

    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Initialization As System.Threading.Tasks.Task Implements IAsyncInitialization.Initialization
        Get
            Return _ewsServiceInitialization
        End Get
    End Property

    ''' <summary>
    ''' Reading this property can create the streaming connection as a side effect.
    ''' </summary>
    Public ReadOnly Property StreamingSubConnection As StreamingSubscriptionConnection
        Get
            If _streamingSubConnection Is Nothing Then InitializeStreamingSubscriptionConnection()

            Return _streamingSubConnection
        End Get
    End Property

    Public Property EWSInitialized As Boolean
        Get
            Return _ewsInitialized
        End Get
        Private Set(value As Boolean)
            _ewsInitialized = value
            ' Raises a change notification so anything bound to EWSInitialized sees the new value.
            ' The setter is private, so only this class can change it.
            RaisePropertyChanged(NameOf(EWSInitialized))
        End Set
    End Property
#End Region

#Region "Initialization"
    Friend Sub Initialize(SfBUserPrimaryEmailAddress As String)
        ' Only stores the task and does not wait for it. Callers await Initialization to know when
        ' setup has finished or failed.
        _ewsServiceInitialization = Initialize_Internal(SfBUserPrimaryEmailAddress)
    End Sub

    ''' <summary>
    ''' Certificate-style callback for autodiscover redirects. It returns True only for HTTPS
    ''' targets, so any other scheme is refused.
    ''' </summary>
    Private Function RedirectionUrlValidationCallback(redirectionUrl As String) As Boolean
        Dim result As Boolean = False
        Dim redirectionUri As New Uri(redirectionUrl)

        If redirectionUri.Scheme = "https" Then
            result = True
            logger.Trace("{0} Redirected to {1}; Valid={2}", NameOf(RedirectionUrlValidationCallback), redirectionUrl, result)

            ' The switch to OAuth happens only once: after autoAuthMethod leaves NotSet, this
            ' block is skipped on later redirects. It also needs the Automatic setting and a
            ' non-blank host list.
            If My.Settings.EWS_AuthenticationMethod = EWSAuthenticationMethod.Automatic AndAlso
                autoAuthMethod = EWSAutomaticAuthMethod.NotSet AndAlso
                Not String.IsNullOrWhiteSpace(My.Settings.EWS_RedirectHostsThatSwitchToOAuth) Then

                ' The setting is a comma-separated host list. Blank entries are dropped and each
                ' name is trimmed. For example, "hostA, ,hostB" yields hostA and hostB.
                Dim oauthHosts As IEnumerable(Of String) = My.Settings.EWS_RedirectHostsThatSwitchToOAuth.Split({","c}) _
                                                           .Where(Function(s As String) Not String.IsNullOrWhiteSpace(s)) _
                                                           .Select(Function(s As String) s.Trim())
                Dim host As String = redirectionUri?.Host

                ' Host names are compared with case ignored, so a redirect to HOSTA matches hostA.
                If host IsNot Nothing AndAlso oauthHosts.Any(Function(h As String) String.Equals(h, host, StringComparison.OrdinalIgnoreCase)) Then
                    logger.Trace("{0} {1} exists in {2}; Setting Authentication Method to OAuth", NameOf(RedirectionUrlValidationCallback), host, String.Join(",", oauthHosts))
                    autoAuthMethod = EWSAutomaticAuthMethod.OAuth
                    ' Re-applies credentials to the autodiscover service straight away, so later
                    ' autodiscover requests carry the OAuth token.
                    SetServiceCredentials(adService)
                End If
            End If
        End If

        Return result
    End Function

    Private Sub InitializeSmtpAddress(SfBUserPrimaryEmailAddress As String)
        Dim alternateEmail As String = My.MySettings.Default.EWSService_AlternateEmailAddress
        ' A non-empty alternate address in settings overrides the address passed in from the
        ' client.
        If String.IsNullOrEmpty(alternateEmail) Then
            CurrentUserEmail = SfBUserPrimaryEmailAddress
            logger.Trace($"{NameOf(EWSManager)}: Initialize EWS Email: Default -   {CurrentUserEmail}")
        Else
            CurrentUserEmail = My.MySettings.Default.EWSService_AlternateEmailAddress
            logger.Trace($"{NameOf(EWSManager)}: Initialize EWS Email: Alternate - {CurrentUserEmail}")
        End If
    End Sub

    Private Sub InitializeAlternateCredsIfNeeded()
        ' The retrieved credential is disposed by Using, so only a new NetworkCredential built
        ' from its user name and secure password is kept.
        Using alt As CredentialManagement.Credential = SavedCredsManager.Current.RetrieveCredential(SavedCredsManager.CredType.EWS)
            If alt IsNot Nothing Then
                logger.Trace($"{NameOf(EWSManager)}: Initialize EWS Creds: Alternate - {alt.Username}")
                AlternateCredentials = New NetworkCredential(alt.Username, alt.SecurePassword)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Picks the OAuth user in priority order: the alternate credential's user name, then the
    ''' directory user principal name, then CurrentUserEmail. It must therefore run after the email
    ''' address and alternate credentials are set.
    ''' </summary>
    Private Sub InitializeOAuthUser()
        If AlternateCredentials IsNot Nothing Then
            OAuthUser = AlternateCredentials.UserName
        Else
            Dim upn As System.DirectoryServices.AccountManagement.UserPrincipal = Nothing
            Try
                ' A failed directory lookup is logged as a warning and not rethrown, which lets
                ' the code fall back to the email address.
                upn = System.DirectoryServices.AccountManagement.UserPrincipal.Current
            Catch ex As Exception
                logger.Warn(ex, "Error getting user principal name.")
            End Try
            If Not String.IsNullOrWhiteSpace(upn?.UserPrincipalName) Then
                OAuthUser = upn.UserPrincipalName
            Else
                OAuthUser = CurrentUserEmail
            End If
        End If
    End Sub
#End Region

#Region "Exchange Service Setup"
#Region "EWS"

    ''' <summary>
    ''' With isExternal True, a non-empty ExternalEwsUrl wins. Otherwise InternalEwsUrl is used, and
    ''' ExternalEwsUrl is read only when the internal setting is absent.
    ''' </summary>
    Private Function GetEwsUrlFromResponse(response As GetUserSettingsResponse, isExternal As Boolean) As Uri
        Dim returnValue As String = Nothing

        If isExternal Then
            ' Use the external EWS URL if the call was initiated outside of the firewall.
            If response.TryGetSettingValue(Of String)(UserSettingName.ExternalEwsUrl, returnValue) AndAlso
                Not String.IsNullOrEmpty(returnValue) Then
                Return New Uri(returnValue)
            End If
        End If

        ' Use the internal EWS URL, or the external one if there is no internal one.
        If response.TryGetSettingValue(Of String)(UserSettingName.InternalEwsUrl, returnValue) OrElse
           response.TryGetSettingValue(Of String)(UserSettingName.ExternalEwsUrl, returnValue) Then
            ' A setting that is present but empty is not used, so control falls through to the
            ' exception.
            If Not String.IsNullOrEmpty(returnValue) Then
                Return New Uri(returnValue)
            End If
        End If

        ' If we reach here, we didn't find the correct EWS URL to return, so throw an exception.
        Throw New AutodiscoverLocalException(AUTODISCOVERDIDNOTRETURNEWSURL)
    End Function

    Private Function GetExchangeService() As Task(Of ExchangeService)
        If EWS_URL Is Nothing Then
            ' Returns an already-completed task holding Nothing when no EWS URL is known, so
            ' callers must check the result for Nothing.
            Return System.Threading.Tasks.Task.FromResult(Of ExchangeService)(Nothing)
        Else
            Return GetExchangeService(EWS_URL)
        End If
    End Function

#Region "Exchange Autodiscover Service"

    Private Sub EnableExchangeServiceTracing(service As ExchangeServiceBase)
        ' One trace listener is created on first use and then shared by every service configured
        ' here.
        If EWSTracer Is Nothing Then EWSTracer = New EWSTraceListener

        service.TraceListener = EWSTracer
        service.TraceFlags = TraceFlags.All
        ' TraceFlags is always All, but tracing actually runs only when IsTraceEnabled allows it,
        ' so output can be switched off by log level or setting.
        service.TraceEnabled = IsTraceEnabled()
    End Sub

    Private Sub SetDiagnosticsProperties(ByRef ewsservice As ExchangeServiceBase)
        'Set the User Agent so that the EWS Admin can identify app calls
        ewsservice.UserAgent = Application.GetUserAgentString()
        'ask server to send all effort into returning the clientRequestId on errors
        ewsservice.ReturnClientRequestId = True
        'get client latencies
        ewsservice.SendClientLatencies = True
        'include latencies and id so error details include it
        SetClientRequestGuid(ewsservice)
    End Sub

    Private Sub SetClientRequestGuid(ByRef ewsservice As ExchangeServiceBase)
        ' A fresh GUID is assigned on each call, so calling this again gives a new request id that
        ' shows up in server-side error details.
        ewsservice.ClientRequestId = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' An OAuth token takes precedence over everything else. Basic credentials are set only when
    ''' default credentials are off. With default credentials and no token, the existing Credentials
    ''' value is left as it is.
    ''' </summary>
    Private Sub SetServiceCredentials(ewsservice As ExchangeServiceBase)
        Dim authInfo = GetCredentials()

        ewsservice.UseDefaultCredentials = authInfo.UseDefault

        If Not String.IsNullOrEmpty(authInfo.Token) Then
            ewsservice.Credentials = New OAuthCredentials(authInfo.Token)
        ElseIf Not authInfo.UseDefault AndAlso authInfo.BasicCredentials IsNot Nothing Then
            ewsservice.Credentials = authInfo.BasicCredentials
        End If
    End Sub

    Private Function GetCredentials() As EWSAuthInfo
        Dim authInfo As New EWSAuthInfo

        ' UseOAuth is evaluated on each call, so a switch to OAuth made by the redirect callback
        ' affects every later credential request.
        If UseOAuth() Then
            ' A token is requested from the helper for OAuthUser at oauth_URL every time
            ' credentials are built, with an empty final argument.
            authInfo.Token = O365AuthHelper.GetOAuthToken(O365AuthHelper.AppType.EWS, oauth_URL, OAuthUser, "")
        Else
            Dim result = GetCredentialsForNonOAuthCase()
            authInfo.UseDefault = result.Item1
            authInfo.BasicCredentials = result.Item2
        End If

        Return authInfo
    End Function

    Private Function UseOAuth() As Boolean
        Dim configVal = My.MySettings.Default.EWS_AuthenticationMethod
        ' OAuth is used when the setting is OAuth, or when the setting is Automatic and a redirect
        ' has switched autoAuthMethod to OAuth. Automatic with NotSet falls back to the non-OAuth
        ' path.
        Return (autoAuthMethod = EWSAutomaticAuthMethod.OAuth AndAlso configVal = EWSAuthenticationMethod.Automatic) OrElse
                configVal = EWSAuthenticationMethod.OAuth
    End Function

    ''' <summary>
    ''' Returns a pair: whether to use default Windows credentials, and the explicit credentials to
    ''' use instead.
    ''' </summary>
    Private Function GetCredentialsForNonOAuthCase() As (Boolean, NetworkCredential)
        If UseAlternateCredentials() Then
            Return (False, AlternateCredentials)
        Else
            ' Without usable alternate credentials, default credentials are used and no explicit
            ' credential is returned.
            Return (True, CType(Nothing, NetworkCredential))
        End If
    End Function

    Private Function UseAlternateCredentials() As Boolean
        ' Alternate credentials are chosen only when some were saved and the credential type does
        ' not rule them out.
        Return (basicCredentialsType = BasicCredentialsTypeEnum.NotSet OrElse basicCredentialsType = BasicCredentialsTypeEnum.ForceAlternate) AndAlso
            AlternateCredentials IsNot Nothing
    End Function

    Private Function GetExchangeWebServiceBinding() As MyExchangeServiceBinding
        Dim binding As MyExchangeServiceBinding = Nothing

        ' Without an EWS URL no binding is built and Nothing is returned, so callers must handle
        ' Nothing.
        If EWS_URL IsNot Nothing Then
            logger.Trace("GetExchangeWebServiceBinding: Setup Exchange web service binding.")
            Dim sw = StopwatchWrapper.StartNew(logger)

            ' The generated SOAP binding always announces the Exchange2013 schema version in its
            ' requests.
            binding = New MyExchangeServiceBinding With {.RequestServerVersionValue = New EWS_WebService.RequestServerVersion With {.Version = EWS_WebService.ExchangeVersionType.Exchange2013}}
            logger.Trace($"GetExchangeWebServiceBinding: New Exchange Web Service Binding: {sw.ElapsedMilliseconds} ms")

            Dim authInfo As EWSAuthInfo = GetCredentials()
            binding.UseDefaultCredentials = authInfo.UseDefault
            ' Credential rules match SetServiceCredentials, except that the token is assigned even
            ' when it is Nothing. In that case the binding has no OAuth token.
            If Not authInfo.UseDefault AndAlso authInfo.BasicCredentials IsNot Nothing Then binding.Credentials = authInfo.BasicCredentials
            binding.OAuthToken = authInfo.Token

            logger.Trace($"GetExchangeWebServiceBinding: Set Credentials: {sw.ElapsedMilliseconds} ms")

            'Set the User Agent so that the EWS Admin can identify app calls
            binding.UserAgent = Application.GetUserAgentString

            binding.Url = EWS_URL.ToString
            binding.TraceEnabled = IsTraceEnabled()
            sw.Stop()

            logger.Trace($"GetExchangeWebServiceBinding: Return binding: {sw.ElapsedMilliseconds} ms")
        Else
            logger.Trace("GetExchangeWebServiceBinding: binding not created because ews url is nothing")
        End If

        Return binding
    End Function

    ''' <summary>
    ''' Enables or disables EWS trace logging based on defined setting.  All EWS trace logging is done at the log
    ''' level of Trace (lowest).  All logging of EWS requests logs an enormous amount of data due to the fact that
    ''' requests and responses are logged in full xml.  For OAuth requests there is a lot of additional logging due
    ''' to the (large) response to the autodiscover service call.
    ''' </summary>
    ''' <returns>True if EWS trace logging is occurring</returns>
    Private Function IsTraceEnabled() As Boolean
        ' logger.IsTraceEnabled returns true if (current log level >= new log level), ie LogLevel.Trace >= LogLevel.Warn
        Return logger.IsTraceEnabled AndAlso My.MySettings.Default.EWS_TraceEWSRequests
    End Function
#End Region
#End Region
#End Region

#Region "Personal Contact Folders"

    Friend Sub SaveSelectedPersonalContactFolders(pflist As List(Of EWSPersonalContactFolder))
        ' A Nothing or empty list changes neither the saved setting nor the cached folder list.
        If pflist IsNot Nothing AndAlso pflist.Count > 0 Then
            With My.MySettings.Default
                ' Only the UniqueIds of selected folders are written to settings, while the full
                ' list including unselected folders is kept in memory.
                .Search_PersonalContactFolderList = pflist.Where(Function(pf As EWSPersonalContactFolder) pf.IsSelected) _
                                                    .Select(Function(pf As EWSPersonalContactFolder) pf.Id.UniqueId) _
                                                    .ToArray()
            End With

            Me.PersonalContactFolderList = pflist.ToImmutableList
        End If
    End Sub
#End Region

#Region "Public Folders"

    ''' <summary>
    ''' Same rules as SaveSelectedPersonalContactFolders, but for public folders and their own
    ''' setting.
    ''' </summary>
    Friend Sub SaveSelectedPFFolders(pflist As List(Of EWSContactPublicFolder))
        If pflist IsNot Nothing AndAlso pflist.Count > 0 Then
            With My.MySettings.Default
                ' Only the UniqueIds of selected public folders go into the setting; the
                ' unselected ones are kept only in PFFolderList.
                .Search_PublicFolderList = pflist.Where(Function(pf As EWSContactPublicFolder) pf.IsSelected) _
                                                    .Select(Function(pf As EWSContactPublicFolder) pf.Id.UniqueId) _
                                                    .ToArray()
            End With

            Me.PFFolderList = pflist.ToImmutableList
        End If
    End Sub
#End Region

#Region "Folders"
    Private ReadOnly Property PFFolderView As FolderView
        Get
            If _pfFolderView Is Nothing Then
                ' A page size of Integer.MaxValue asks for every folder in a single page. The view
                ' is built once and reused on later reads.
                Dim folderview As New FolderView(Integer.MaxValue)
                ' Only the id plus display name, item count, effective rights and replica list are
                ' requested, which keeps folder responses small.
                folderview.PropertySet = New PropertySet(BasePropertySet.IdOnly, {FolderSchema.DisplayName, FolderSchema.TotalCount, FolderSchema.EffectiveRights, PFReplicaListProperty})
                _pfFolderView = folderview
            End If

            Return _pfFolderView
        End Get
    End Property
#End Region

#Region "Contact GAL Search"
    Private Function GetDefaultGlobalAddressListIDFromAD() As Task(Of String)
        logger.Trace("Getting Global Address List from AD.")

        ' get the addresslist guid from active directory since it can be different at different customer sites.
        Return System.Threading.Tasks.Task.Run(Function()
                                                   Return O365AddressList.GlobalAddressListAddressListId
                                               End Function)
    End Function

    ''' <summary>
    ''' Phone-number overload: it returns the Number of the matching attributed value, or Nothing
    ''' when no match is found.
    ''' </summary>
    Private Function GetAttributeValue(attrib As String, attributedValues As EWS_WebService.PhoneNumberAttributedValueType(), personaAttributions As EWS_WebService.PersonaAttributionType()) As String
        Dim retval As String = Nothing
        Dim value As Object = GetAttributeValue_Object(attrib, attributedValues, personaAttributions)

        If value IsNot Nothing Then
            retval = CType(value, EWS_WebService.PhoneNumberAttributedValueType).Value.Number
        End If

        Return retval
    End Function

    Private Function GetAttributeValue(attrib As String, attributedValues As EWS_WebService.StringAttributedValueType(), personaAttributions As EWS_WebService.PersonaAttributionType()) As String
        Dim retval As String = Nothing
        Dim value As Object = GetAttributeValue_Object(attrib, attributedValues, personaAttributions)

        If value IsNot Nothing Then
            retval = CType(value, EWS_WebService.StringAttributedValueType).Value
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Finds the first attribution whose DisplayName equals attrib, then the first attributed value
    ''' whose Attributions array contains that attribution's Id. For example, if attribution "Work"
    ''' has Id "1", the value tagged with "1" is returned.
    ''' </summary>
    Private Function GetAttributeValue_Object(attrib As String, attributedValues As Object(), personaAttributions As EWS_WebService.PersonaAttributionType()) As Object
        Dim retval As Object = Nothing

        ' Any empty name or Nothing array gives Nothing rather than an exception.
        If Not String.IsNullOrEmpty(attrib) AndAlso attributedValues IsNot Nothing AndAlso personaAttributions IsNot Nothing Then
            Dim attribution As EWS_WebService.PersonaAttributionType = personaAttributions.Where(Function(pa As EWS_WebService.PersonaAttributionType) pa.DisplayName = attrib).FirstOrDefault()

            If attribution IsNot Nothing Then
                Dim attributionId As String = attribution.Id
                ' Each value's Attributions member is read late-bound because the array is typed
                ' as Object, which lets one lookup serve both overloads.
                Dim value As Object = attributedValues.Where(Function(av As Object) CType(av.Attributions, String()).Contains(attributionId)).FirstOrDefault()

                If value IsNot Nothing Then
                    retval = value
                End If
            End If
        End If

        Return retval
    End Function
#End Region

#Region "Contact Note"

    ''' <summary>
    ''' A configured ContactNotesMailbox overrides the user's own mailbox.
    ''' </summary>
    Private Function GetContactNotesMailbox() As String
        If Not String.IsNullOrEmpty(My.MySettings.Default.ContactNotesMailbox) Then
            Return My.MySettings.Default.ContactNotesMailbox
        Else
            Return CurrentUserEmail
        End If
    End Function

    Private Function GetContactNote(contact As Contact) As String
        Return contact.TextBody.ToString()
    End Function

    ''' <summary>
    ''' Always returns an object and never Nothing: an empty EWS_Contact_DB when the contact or its
    ''' note is blank. A note that is not valid JSON is wrapped as ContactNote so older plain-text
    ''' notes still load.
    ''' </summary>
    Private Function ParseEWSContactDBFromContact(contact As Contact) As EWS_Contact_DB
        Dim retval As New EWS_Contact_DB()

        If contact IsNot Nothing Then
            Dim contactnote As String = GetContactNote(contact)

            If Not String.IsNullOrWhiteSpace(contactnote) Then
                contactnote = contactnote.Replace(Chr(145), "'"c).Replace(Chr(146), "'"c) 'convert smart quotes to ascii single quotes
                contactnote = contactnote.Replace(Chr(147), """"c).Replace(Chr(148), """"c) 'convert smart double quotes to ascii double quotes

                Try
                    retval = Newtonsoft.Json.JsonConvert.DeserializeObject(Of EWS_Contact_DB)(contactnote)
                Catch ex As Exception
                    ' simplest way to deal with migrating old contact notes is to convert them to the new format
                    retval = New EWS_Contact_DB() With {.ContactNote = contactnote}
                End Try
            End If
        End If

        Return retval
    End Function
#End Region

#Region "Availability"
    ''' <summary>
    ''' Items that fall on one calendar day are added whole. Items spanning several days are cut at
    ''' each midnight, and every piece keeps the original start and end in OrigStart and OrigEnd.
    ''' </summary>
    Private Sub SplitAndAddAgendaItem(lca As List(Of EWSContactAvailability), ai As AgendaItem, Optional queryStart As Date = Nothing, Optional queryEnd As Date = Nothing)
        ' Subtracting one minute from the end treats an item ending exactly at midnight as part of
        ' the previous day. For example, 23:00 Monday to 00:00 Tuesday counts as one day.
        If ai IsNot Nothing AndAlso ai.Start.Date = ai.End.AddMinutes(-1).Date Then
            LoggingHelper.LogToNLog(logger, String.Format("  Add Agenda item: Subject: {0}, Status: {1}, Start: {2}, End: {3}, AllDay: {4}", ai.Subject, ai.FreeBusyStatus, ai.Start, ai.End, ai.AllDay), "", NLog.LogLevel.Trace, LoggingHelper.LogSource.Sub)
            AddAgendaItem(lca, New EWSContactAvailability With {.Subject = ai.Subject, .FreeBusyStatus = ai.FreeBusyStatus, .Start = ai.Start, .End = ai.End, .CalculatedAllDay = ai.AllDay, .EWSAllDay = ai.AllDay, .OrigStart = ai.Start, .OrigEnd = ai.End}, queryStart, queryEnd)
            Return
        End If

        Dim itemStart As Date = ai.Start
        Dim itemEnd As Date = ai.End
        Dim firstDay As Integer = 0
        Dim dayRanges As IEnumerable(Of Tuple(Of Date, Date))
        ' One second is taken off the end so a range ending at midnight does not produce an
        ' empty extra day. The span is measured from midnight of the start day. For example,
        ' 10:00 Monday to 15:00 Wednesday gives 2 days 14:59:59, so Days + 1 = 3 pieces.
        ' 00:00 Monday to 00:00 Wednesday gives 1 day 23:59:59, so 2 pieces.
        Dim span As TimeSpan = itemEnd.AddSeconds(-1) - itemStart.Date

        ' Each piece is clamped to the item's bounds. For example, 10:00 Monday to 15:00 Wednesday
        ' gives Mon 10:00 to Tue 00:00, Tue 00:00 to Wed 00:00, and Wed 00:00 to Wed 15:00.
        dayRanges = From dayOffset In Enumerable.Range(firstDay, span.Days + 1)
                    Select dayOffset, dayStart = itemStart.Date.AddDays(dayOffset)
                    Let dayEnd = dayStart.AddDays(1)
                    Select Tuple.Create(If(dayStart > itemStart, dayStart, itemStart), If(dayEnd < itemEnd, dayEnd, itemEnd))

        ' Count() enumerates the query once just for the log, and the loop below enumerates it
        ' again.
        LoggingHelper.LogToNLog(logger, String.Format("  Split event into {0} events: Subject: {1}, Status: {2}, Start: {3}, End: {4}, AllDay: {5}", dayRanges.Count(), ai.Subject, ai.FreeBusyStatus, ai.Start, ai.End, ai.AllDay), "", NLog.LogLevel.Trace, LoggingHelper.LogSource.Sub)

        For Each dayRange As Tuple(Of Date, Date) In dayRanges
            AddAgendaItem(lca, New EWSContactAvailability With {.Subject = ai.Subject, .FreeBusyStatus = ai.FreeBusyStatus, .Start = dayRange.Item1, .End = dayRange.Item2, .CalculatedAllDay = ai.AllDay, .EWSAllDay = ai.AllDay, .OrigStart = ai.Start, .OrigEnd = ai.End}, queryStart, queryEnd)
        Next
    End Sub
#End Region

End Class
