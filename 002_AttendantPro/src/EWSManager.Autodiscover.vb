' Resolves the current user's EWS endpoint through Autodiscover, then opens an Exchange service on
' it and confirms that the server is a supported version. The Autodiscover call runs inside two
' nested Polly retry policies. A successful lookup can also fetch public folder hierarchy details
' with a POX Autodiscover request, which fills the shared PFHierarchy fields. Failures are logged
' and reported through SetConnectionStatus instead of being rethrown, so the caller sees only a
' Uri or Nothing.
Imports AttendantPro.LoggingHelper
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports Polly
Imports System.Net

Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

#Region " Connection "
#Region " Autodiscover and Connect "
    ''' <summary>
    ''' Tries to find the user's EWS URL and connects to it.
    ''' </summary>
    ''' <returns></returns>
    Private Async Function FindEWSUrlAndConnectAsync(fullStopwatch As StopwatchWrapper) As Task(Of Uri)
        ' Stays Nothing on every path except a confirmed server of major version 15 or higher, so
        ' each early exit and catch can return it as the failure result.
        Dim connectedEwsUrl As Uri = Nothing
        Dim skipAutodiscover As Boolean =
            My.Settings.EWS_AuthenticationMethod <> EWSAuthenticationMethod.OAuth _
            AndAlso My.Settings.EWSService_EnableSCPLookup
        Try
            ' Retry with no count retries once, so an InvalidUser result gets one extra attempt
            ' before it is handled below.
            Dim invalidUserRetryPolicy = Policy.HandleResult(Of GetUserSettingsResponse)(
                Function(userSettingsResponse) userSettingsResponse.ErrorCode = AutodiscoverErrorCode.InvalidUser).
                Retry(Sub(outcome, retryCount) logger.Trace($"{NameOf(EWSManager)}: Autodiscover returned {outcome.Result?.ErrorCode}. Retry {retryCount}."))
            ' The outer policy retries up to 2 more times, and only when the request fails with
            ' HTTP 401 under OAuth. Wrap places the InvalidUser policy inside it, so each outer
            ' attempt can itself repeat once on InvalidUser.
            Dim response As GetUserSettingsResponse = Policy.Handle(Of ServiceRequestException)(
                Function(sre)
                    If sre.InnerException IsNot Nothing AndAlso TypeOf sre.InnerException Is WebException Then
                        Dim webResponse As HttpWebResponse = TryCast(DirectCast(sre.InnerException, WebException).Response, HttpWebResponse)
                        ' The null-conditional makes the comparison a nullable Boolean. With no
                        ' HTTP response the result is Nothing, which GetValueOrDefault turns into
                        ' False, so no retry happens.
                        Return (My.Settings.EWS_AuthenticationMethod = EWSAuthenticationMethod.OAuth AndAlso webResponse?.StatusCode = HttpStatusCode.Unauthorized).GetValueOrDefault()
                    Else
                        Return False
                    End If
                End Function).
                Retry(2, AddressOf OnServiceRequestRetry).
                Wrap(invalidUserRetryPolicy).
                Execute(Function() AutodiscoverRaw.GetAutodiscoverUserSettings(adService, CurrentUserEmail))
            Dim ewsServiceURI As Uri = Nothing
            Dim gotPublicFolderInfo As Boolean = False
            Select Case response.ErrorCode
                Case AutodiscoverErrorCode.NoError
                    logger.Trace($"{NameOf(EWSManager)}: Autodiscover resposne - InternalEwsUrl: {GetEwsUrlFromResponse(response, False)}")
                    logger.Trace($"{NameOf(EWSManager)}: Autodiscover resposne - ExternalEwsUrl: {GetEwsUrlFromResponse(response, True)}")
                    ' A null IsExternal is treated as True, which selects the external EWS URL.
                    Dim isExternal As Boolean = If(adService.IsExternal, True)
                    logger.Trace($"{NameOf(EWSManager)}: Autodiscover IsExternal: {isExternal}")
                    ewsServiceURI = GetEwsUrlFromResponse(response, isExternal)
                    logger.Trace($"{NameOf(EWSManager)}: EWS URL: {ewsServiceURI}")
                    ' On success, TryGetSettingValue writes the anchor mailbox into
                    ' PFHierarchy_AnchorMailbox, and its result decides whether the POX lookup
                    ' below runs.
                    gotPublicFolderInfo = response?.TryGetSettingValue(Of String)(UserSettingName.PublicFolderInformation, PFHierarchy_AnchorMailbox)
                    logger.Trace($"{NameOf(EWSManager)}: Got Public Folder Info: {gotPublicFolderInfo}: {fullStopwatch.ElapsedMilliseconds} ms")
                Case AutodiscoverErrorCode.InvalidUser
                    Dim msg As String = $"Autodiscover Service Remote Exception: Invalid User - {CurrentUserEmail}"
                    logger.Error(msg)
                    SetConnectionStatus(ConnectionStatus.Errored, $"Error connecting to autodiscover. {msg}")
                Case AutodiscoverErrorCode.InvalidRequest
                    Dim msg As String = $"Autodiscover Service Remote Exception: Invalid Autodiscover request - {response.ErrorMessage}"
                    logger.Error(msg)
                    SetConnectionStatus(ConnectionStatus.Errored, $"Error connecting to autodiscover. {msg}")
            End Select

            ' Error codes other than NoError, including ones that match no Case, leave the URI
            ' unset and go straight to returning Nothing.
            If ewsServiceURI Is Nothing Then
                GoTo ReturnResult
            End If
            adRaw = New AutodiscoverRaw
            poxADServiceURL = $"https://{adService.Domain}/autodiscover/autodiscover.xml"
            If gotPublicFolderInfo Then
                logger.Trace($"{NameOf(EWSManager)}: POX URL: {poxADServiceURL}")
                logger.Trace($"{NameOf(EWSManager)}: Public Folder Anchor Mailbox: {PFHierarchy_AnchorMailbox}")
                Dim aurr As AutodiscoverRaw.AutodiscoverResponseXml = adRaw.AutodiscoverPOX(poxADServiceURL, PFHierarchy_AnchorMailbox, GetCredentials())
                ' Hierarchy information is taken only when the POX reply carries no error code. It
                ' is the Server of the first protocol whose Type is "EXCH", or Nothing if there is
                ' none.
                If aurr?.ErrorResponse?.Error?.ErrorCode Is Nothing Then
                    PFHierarchy_PublicFolderInformation = aurr?.OutlookData?.Account?.Protocol?.Where(Function(p) p.Type = "EXCH")?.FirstOrDefault?.Server
                    logger.Trace($"{NameOf(EWSManager)}: Public Folder Hierarchy: {PFHierarchy_PublicFolderInformation}")
                    logger.Trace($"{NameOf(EWSManager)}: Initialize: Got Public Folder Info: {fullStopwatch.ElapsedMilliseconds} ms")
                End If
            End If
            Dim ewsService As ExchangeService = Await GetExchangeService(ewsServiceURI)

            ' Check server version
            logger.Trace($"Getting Exchange Server Version.")
            SetClientRequestGuid(ewsService)
            ' Binding to the root folder makes a real request, which fills ewsService.ServerInfo
            ' so that the version check below can read it.
            Folder.Bind(ewsService, WellKnownFolderName.Root) 'force exchange version
            ' Version 15 corresponds to Exchange 2013. Older servers set an Errored status and
            ' leave the result as Nothing.
            If ewsService.ServerInfo.MajorVersion >= 15 Then
                connectedEwsUrl = ewsServiceURI
            Else
                SetConnectionStatus(ConnectionStatus.Errored, $"Unsupported Exchange version. Must be Exchange 2013 or higher. Current Version({ewsService?.ServerInfo?.VersionString})")
            End If
' The label is reached normally after the version check, and also by the GoTo when there is no EWS
' URL.
ReturnResult:
            Return connectedEwsUrl
        Catch alex As AutodiscoverLocalException
            logger.Error(alex, "Error connecting to autodiscover - AutodiscoverLocalException Exception: {0}", alex.ToString)
            SetConnectionStatus(ConnectionStatus.Errored, $"Error connecting to autodiscover. {alex.Message}")
            Return connectedEwsUrl
        Catch arex As AutodiscoverRemoteException
            logger.Error(arex, "Error connecting to autodiscover - AutodiscoverRemoteException Exception: {0}", arex.Error.Message)
            logger.Error(arex, "Error connecting to autodiscover - AutodiscoverRemoteException Exception: {0}", arex.ToString)
            SetConnectionStatus(ConnectionStatus.Errored, $"Error connecting to autodiscover. {arex.Message}")
            Return connectedEwsUrl
        Catch svex As ServiceVersionException
            logger.Warn(svex, "Exchange version mismatch.")
            SetConnectionStatus(ConnectionStatus.Errored, $"Unsupported Exchange version. Must be Exchange 2013 or higher. {svex.Message}")
            Return connectedEwsUrl
        Catch sre As ServiceRequestException
            logger.Error(sre, "Error in Exchange Service Request.")
            SetConnectionStatus(ConnectionStatus.Errored, $"Error in Exchange Service Request. {sre.Message}")
            Return connectedEwsUrl
        Catch ex As Exception
            LogException(logger, $"Exception in finding and connecting to Exchange server.", ex)
            SetConnectionStatus(ConnectionStatus.Errored, $"Error connecting to Exchange. ({ex.Message})")
            Return connectedEwsUrl
        End Try
    End Function

#End Region
#End Region

End Class
