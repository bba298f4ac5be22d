Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports System.Configuration
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

    ''' <inheritdoc />
    Private Async Function Initialize_Internal(SfBUserPrimaryEmailAddress As String) As Task(Of Boolean)
        logger.Trace("EWSManager-Initialize: Enter")
        ' Turn incoming user settings stored in AD into properly formed SMTP address
        InitializeSmtpAddress(SfBUserPrimaryEmailAddress)
        ' If we have an BASIC credentials as defined in settings, then store those in our member
        InitializeAlternateCredsIfNeeded()
        ' If our client credentials are stored in the Settings file (available since account is a Service Account), then the impersonation user
        '  can be assumed to be the same as the client user (set below by the InitializeSmtpAddress method, unless overridden by a user
        '  in .config file) then save them as instance member data... 
        InitializeOAuthUser()
        If My.Settings.EnableEWSIntegration Then
            Dim sw = StopwatchWrapper.StartNew(logger)

            SetConnectionStatus(ConnectionStatus.Connecting)
            ' Discovery runs only while EWS_URL is unset. Once it is set, later calls skip all
            ' service and folder setup and return the earlier EWSInitialized value. If discovery
            ' yields Nothing, the result is False and the status stays Connecting.
            If EWS_URL Is Nothing Then
                EWS_URL = Await Task.Run(Function() DiscoverEwsUrlAsync(sw))
                If EWS_URL IsNot Nothing Then
                    EWSInitialized = True
                    logger.Trace($"{NameOf(EWSManager)}: Successfully connected to EWS: {sw.ElapsedMilliseconds} ms")
                    EWSService_StreamingSubscription = Await GetExchangeService()
                    SetConnectionStatus(ConnectionStatus.Success)

                    ' In some cases, PFHierarchy is a different tenant entirely than the one on which the Primary Mailbox resides, so...
                    If Not String.IsNullOrEmpty(PFHierarchy_AnchorMailbox) AndAlso Not String.IsNullOrEmpty(PFHierarchy_PublicFolderInformation) Then
                        EWSService_PFHierarchy = Await GetExchangeService(EWS_URL)
                        EWSService_PFHierarchy.HttpHeaders.Item(xAnchorMailbox) = PFHierarchy_AnchorMailbox
                        EWSService_PFHierarchy.HttpHeaders.Item(xPublicFolderMailbox) = PFHierarchy_PublicFolderInformation
                        logger.Trace($"{NameOf(EWSManager)}: Initialize: Create PFHierarchy Service: {sw.ElapsedMilliseconds} ms")
                    End If
                    EWSService_PFContent = Await GetExchangeService(EWS_URL)
                    EWSService_PFContent.HttpHeaders.Item(xAnchorMailbox) = String.Empty
                    EWSService_PFContent.HttpHeaders.Item(xPublicFolderMailbox) = String.Empty
                    logger.Trace($"{NameOf(EWSManager)}: Initialize: Create PFContent Service: {sw.ElapsedMilliseconds} ms")

                    ' The folder is looked up or created only once per instance. A cached folder
                    ' skips the server round trip.
                    If APContactsFolder Is Nothing Then
                        Await FindOrCreateFolderAsync()
                        logger.Trace($"{NameOf(EWSManager)}: Initialize: Create/Find APContacts folder: {sw.ElapsedMilliseconds} ms")
                    End If
                    ' This is pushed to the thread pool so the awaiting caller's thread is not
                    ' blocked by the folder refresh.
                    Await Task.Run(Sub() RefreshMemberFolders())
                End If
            End If
            sw.Stop()
            logger.Trace($"{NameOf(EWSManager)}: Initialize Finished {sw.ElapsedMilliseconds} ms")
        End If
        logger.Trace($"{NameOf(EWSManager)}: Initialize: Exit")
        Return EWSInitialized
    End Function

    Private Async Function GetExchangeService(ewsurl As Uri) As Task(Of ExchangeService)
        Dim sw = StopwatchWrapper.StartNew(logger)
        Dim ewsService As New ExchangeService(ExchangeVersion.Exchange2013)
        logger.Trace("GetExchangeService: New Exchange Service: {0} ms", sw.ElapsedMilliseconds)
        ' This must be assigned before SetServiceCredentialsAsync, because GetCredentialsAsync
        ' reads oauth_URL when it requests the token.
        oauth_URL = ewsurl.ToString
        logger.Trace("Setting OAuth URL to: {0}", oauth_URL)
        Await SetServiceCredentialsAsync(ewsService)
        logger.Trace("GetExchangeService: Set Credentials: {0} ms", sw.ElapsedMilliseconds)
        ewsService.Url = ewsurl
        SetDiagnosticsProperties(ewsService)
        EnableExchangeServiceTracing(ewsService)
        sw.Stop()
        logger.Trace("GetExchangeService: Return service: {0} ms", sw.ElapsedMilliseconds)
        Return ewsService
    End Function

    Private Async Function SetServiceCredentialsAsync(ewsservice As ExchangeServiceBase) As Task
        Dim authInfo = Await GetCredentialsAsync()
        ewsservice.UseDefaultCredentials = authInfo.UseDefault
        ' A token wins over everything else. Basic credentials apply only when default credentials
        ' are off. If neither applies, Credentials is left as the service already had it.
        If Not String.IsNullOrEmpty(authInfo.Token) Then
            ewsservice.Credentials = New Microsoft.Exchange.WebServices.Data.OAuthCredentials(authInfo.Token)
        ElseIf Not authInfo.UseDefault AndAlso authInfo.BasicCredentials IsNot Nothing Then
            ewsservice.Credentials = authInfo.BasicCredentials
        End If
    End Function

    Private Async Function GetCredentialsAsync() As Task(Of EWSAuthInfo)
        Dim authInfo = New EWSAuthInfo()
        If UseOAuth() Then
            ' A fresh token is requested for every service built, each scoped to the current
            ' oauth_URL.
            authInfo.Token = Await O365AuthHelper.GetOAuthTokenAsync(O365AuthHelper.AppType.EWS, oauth_URL, OAuthUser, "")
        Else    ' Basic Auth not supporting connections - use Negotiate Default 
            Dim credResult = GetCredentialsForNonOAuthCase()
            authInfo.UseDefault = credResult.Item1
            authInfo.BasicCredentials = credResult.Item2
        End If
        Return authInfo
    End Function

End Class
