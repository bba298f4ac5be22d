' Gets OAuth access tokens from Azure AD through ADAL for two kinds of client, taking the client
' ID and redirect URI from application settings. Both public entry points take one shared
' AsyncLock and then run the same synchronous worker, so only one request at a time touches the
' shared AuthenticationContext. The worker cuts the request URI down to a resource. When a token
' cached for the named user came from another authority, it switches the context to that
' authority. With the username check on, it retries sign-in once with a forced prompt. Failures
' are logged and returned as no token, except a blank URI.
Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Nito.AsyncEx
Imports NLog
Imports Polly

Public Class O365AuthHelper
    Private Shared log As Logger = NLog.LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Blocking entry point that waits on the same lock as GetOAuthTokenAsync, so sync and async
    ''' callers never run the worker together. AsyncLock is not reentrant, so calling either entry
    ''' point again while holding it would hang.
    ''' </summary>
    Public Shared Function GetOAuthToken(app As AppType, uri As String, Optional username As String = "", Optional authority As String = "") As String
        Using _mutex.Lock()
            Return GetOAuthTokenInternal(app, uri, username, authority)
        End Using
    End Function
    Public Enum AppType
        UCWA_or_Teams
        EWS
    End Enum
    ''' <summary>
    ''' The blank-URI check sits outside the Try, so that ArgumentException reaches the caller. An
    ''' exception thrown later becomes String.Empty, while a policy that ends with no result gives
    ''' Nothing, so callers should treat both as no token.
    ''' </summary>
    Private Shared Function GetOAuthTokenInternal(app As AppType, uri As String, Optional username As String = "", Optional authority As String = "") As String
        If String.IsNullOrWhiteSpace(uri) Then
            Throw New ArgumentException("Please specify the URI to retrieve an AuthToken.", "uri")
        End If
        Try
            Dim searchUsername As String = username
            Dim watch As StopwatchWrapper = StopwatchWrapper.StartNew(log)
            log.Debug("GetOAuthToken: AppType={0}, URI={1}, Username={2}, Authority={3}", app, uri, searchUsername, authority)
            Dim requestUri = New Uri(uri, UriKind.RelativeOrAbsolute)
            Dim resourceUrl As String
            If requestUri.IsAbsoluteUri Then
                resourceUrl = requestUri.GetLeftPart(UriPartial.Authority)
            Else
                resourceUrl = uri
            End If
            log.Trace("  Final Request URI: {0}", resourceUrl)
            Dim initialAuthority As String
            If String.IsNullOrEmpty(authority) Then
                initialAuthority = "https://login.windows.net/common/oauth2"
            Else
                initialAuthority = authority
            End If
            log.Trace("  Initial authority: {0}", initialAuthority)
            ' The context is built only once, with the authority from the first call. After that,
            ' the authority argument matters only in the username branch, where it can replace the
            ' context.
            If authContext Is Nothing Then
                authContext = New AuthenticationContext(initialAuthority, New ADFSTokenFileCache(""))
            End If
            Dim authResult As AuthenticationResult = Nothing
            Dim clientId = String.Empty
            Dim redirectUri = String.Empty

            Select Case app
                Case AppType.UCWA_or_Teams
                    clientId = My.Settings.UCWA_SkypeOnlineClientID
                    redirectUri = My.Settings.UCWA_SkypeOnlineRedirectURI
                    ' For UCWA_or_Teams, the Teams-groups setting overrides the UCWA client ID and
                    ' redirect URI with the O365 ones.
                    If My.Settings.EnableTeamsGroups Then
                        clientId = My.Settings.O365OAuth_ClientID
                        redirectUri = My.Settings.O365OAuth_RedirectURI
                    End If
                Case AppType.EWS
                    clientId = My.Settings.EWS_ModernAuthClientID
                    redirectUri = My.Settings.EWS_ModernAuthRedirectURI
            End Select

            If Not String.IsNullOrEmpty(searchUsername) Then
                Dim resource = resourceUrl.ToLower
                Dim userid = searchUsername.ToLower
                ' Both resource and user are matched ignoring case. The first match's authority
                ' becomes the one to sign in against, so the request goes to the authority that
                ' issued the cached token.
                Dim cachedToken As TokenCacheItem = authContext.TokenCache.ReadItems()?.FirstOrDefault(Function(t) t.Resource.ToLower = resource AndAlso
                                                                                                                  t.DisplayableId.ToLower = userid)
                If cachedToken IsNot Nothing Then
                    initialAuthority = cachedToken.Authority
                    log.Trace("   Final authority: {0}", initialAuthority)
                ElseIf log.IsTraceEnabled Then
                    log.Trace("   Could not find cached token for resource {0} and username {1}", resource, userid)
                    Dim cachedTokens = authContext.TokenCache.ReadItems()
                    If cachedTokens IsNot Nothing Then
                        log.Trace("    {0} cached tokens listed below:", cachedTokens?.Count)
                        For Each cachedItem In cachedTokens
                            log.Trace("     {0} : {1} : {2} : {3}", cachedItem.Resource, cachedItem.DisplayableId, cachedItem.TenantId, cachedItem.ExpiresOn)
                        Next
                    End If
                End If
                ' Replacing the shared context here means later calls, including those with no
                ' username, keep this authority until another username call changes it.
                If initialAuthority <> authContext.Authority Then
                    log.Trace("    Creating new Authentication Context with authority: {0}.", initialAuthority)
                    authContext = New AuthenticationContext(initialAuthority, New ADFSTokenFileCache(""))
                End If
                log.Debug(" Acquire token for resource-{0} and user: {1}", resourceUrl, searchUsername)
                Dim behavior As PromptBehavior = PromptBehavior.Auto 'Set this as Auto to start and if we get a failedtoacquisition token error, force a PromptBehavior of Always and prompt the user again - this will allow reacquiring the token and saving it to the Token cache
                Dim identifierType As UserIdentifierType = UserIdentifierType.OptionalDisplayableId
                ' The predicate returns True, meaning retry, only when the username check setting
                ' is on and the signed-in DisplayableId differs from the requested name, ignoring
                ' case. With the setting off it returns False and the first result is kept.
                Dim attempt = Policy.HandleResult(Of AuthenticationResult)(Function(response)
                                                                              Dim result As Boolean? = False
                                                                              If My.Settings.EWS_EnforceOAuthTokenUsernameMatch Then
                                                                                  result = response?.UserInfo?.DisplayableId.Equals(searchUsername, StringComparison.OrdinalIgnoreCase)
                                                                                  If result.HasValue Then
                                                                                      Return Not result.Value
                                                                                  End If
                                                                              End If
                                                                              Return result.Value
                                                                          End Function).
                    Retry(Sub(d, c)
                              log.Trace("    Retry token acquisition with Prompt Behavior set to Always.")
                              behavior = PromptBehavior.Always
                          End Sub).ExecuteAndCapture(Function() authContext.AcquireToken(resourceUrl, clientId, New Uri(redirectUri), behavior, New UserIdentifier(searchUsername, identifierType)))
                ' A name that still differs after the retry gives no token; an error thrown while
                ' signing in goes on to the Catch below.
                If attempt.FinalException IsNot Nothing Then Throw attempt.FinalException
                authResult = attempt.Result
            Else
                log.Debug(" Acquire token for resource-{0}", resourceUrl)
                ' Without a username there is no cache lookup, authority switch or retry; the
                ' shared context is used as it stands.
                authResult = authContext.AcquireToken(resourceUrl, clientId, New Uri(redirectUri), PromptBehavior.Auto)
            End If

            watch.Stop()
            ' The elapsed time reads 0 unless trace logging is on, because StopwatchWrapper only
            ' times in that case.
            log.Debug("GetOAuthToken: {0} ms. Success: {1}; Resource: {2}; User: {3}; Tenant: {4}; Expires: {5}", watch.ElapsedMilliseconds, Not String.IsNullOrEmpty(authResult?.AccessToken), resourceUrl, authResult?.UserInfo?.DisplayableId, authResult?.TenantId, authResult?.ExpiresOn)

            Return authResult?.AccessToken 'access token
        Catch ex As Exception
            log.Error(ex, "Error getting access token.")
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Awaits the lock without blocking, but the worker then runs synchronously while the lock is
    ''' held, so the ADAL call and any prompt happen on the continuing thread.
    ''' </summary>
    Public Shared Async Function GetOAuthTokenAsync(app As AppType, uri As String, Optional username As String = "", Optional authority As String = "") As Task(Of String)
        Using Await _mutex.LockAsync()
            Return GetOAuthTokenInternal(app, uri, username, authority)
        End Using
    End Function
    ''' <summary>
    ''' One lock shared by both entry points, serialising every read and replacement of authContext.
    ''' </summary>
    Private Shared ReadOnly Property _mutex As New AsyncLock
    Private Shared Property authContext As AuthenticationContext

End Class
