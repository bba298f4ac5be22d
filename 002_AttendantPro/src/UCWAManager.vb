' Keeps one shared UCWA connection manager that signs the user in through RGSClient's UcwaApp and
' reports progress through the base class's connection status. Initialize must run first. It
' chooses the address and auth type from settings and saved credentials, creates the app once with
' its log handlers, and signs in. Other calls await the stored Initialization task before using
' the app. Sign-in success sets UCWAInitialized and may arm a one-shot timer that signs in again
' later.
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading
Imports APIHelper
Imports Newtonsoft.Json.Linq
Imports RGSClient

Public NotInheritable Class UCWAManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
    Private UserSipAddress As String
    Private UserCredentials As Net.NetworkCredential
    Private AuthType As UcwaAppAuthenticationTypes

    Private tokenRefreshTimer As Timer


    ''' <summary>
    ''' Becomes True only after a sign-in returns OK, and nothing shown resets it to False.
    ''' </summary>
    Private _ucwaInitialized As Boolean = False
    Public Property UCWAInitialized As Boolean
        Get
            Return _ucwaInitialized
        End Get
        Private Set(value As Boolean)
            _ucwaInitialized = value
            RaisePropertyChanged("UCWAInitialized")
        End Set
    End Property
    Private _UcwaApp As RGSClient.UcwaApp
    Public Property UcwaApp As RGSClient.UcwaApp
        Get
            Return _UcwaApp
        End Get
        Set
            _UcwaApp = Value
        End Set
    End Property
    Private Shared manager As UCWAManager

    Private Shared ReadOnly _syncLock As New Object
    ''' <summary>
    ''' The first check skips the lock once the instance exists. The second check inside the lock
    ''' stops two first callers from each creating a manager.
    ''' </summary>
    Public Shared ReadOnly Property Current() As UCWAManager
        Get
            If manager IsNot Nothing Then Return manager
            SyncLock _syncLock
                If manager Is Nothing Then
                    manager = New UCWAManager()
                End If
            End SyncLock
            Return manager
        End Get
    End Property

    Private _ucwaInitialization As Task

    Private Sub New()
        ' Must be called form the Current property.
    End Sub

    Public ReadOnly Property Initialization As Task Implements IAsyncInitialization.Initialization
        Get
            Return _ucwaInitialization
        End Get
    End Property

    ''' <summary>
    ''' A call made while initialization is still running keeps the running task, and its sipaddress
    ''' is ignored.
    ''' </summary>
    Friend Sub Initialize(sipaddress As String)
        If _ucwaInitialization Is Nothing OrElse _ucwaInitialization.IsCompleted Then
            _ucwaInitialization = InitializeInternal(sipaddress)
        End If
    End Sub
    ''' <summary>
    ''' The period is infinite, so the timer fires once. Each successful sign-in calls Change to
    ''' re-arm it with the app's current RefreshTime, so every refresh schedules the next one.
    ''' </summary>
    Private Sub CreateRefreshTimer()
        If tokenRefreshTimer Is Nothing Then tokenRefreshTimer = New Timer(AddressOf RefreshToken, Nothing, UcwaApp.RefreshTime, Timeout.InfiniteTimeSpan)
        logger.Trace($"UCWA Creating token refresh timer for {UcwaApp.RefreshTime}")
        tokenRefreshTimer.Change(UcwaApp.RefreshTime, Timeout.InfiniteTimeSpan)

    End Sub
    Private Sub ReportProgress(message As String, status As HttpStatusCode)
        logger.Debug($"UCWA Progress: [{status}] {message}")
    End Sub

    Private Sub ReportError(e As Exception)
        logger.Error(e, "Error in UCWA library.")
    End Sub

    Private Sub ProcessEventNotifications(events As UcwaEventsData)
        logger.Trace($"UCWA Event: {vbCrLf}{events.OuterXml}")
    End Sub
    ''' <summary>
    ''' Password auth needs both a non-empty alternate address and a saved UCWA credential.
    ''' Otherwise Windows auth is used, and the alternate address, if set, is used without stripping
    ''' the sip prefix. The Using block disposes the retrieved credential once its values are
    ''' copied.
    ''' </summary>
    Private Sub InitializeSipAddressAndCreds(sipaddress As String)
        logger.Trace($"{NameOf(UCWAManager)}-Initialize SipAddress and Credentials")
        Using credential = SavedCredsManager.Current.RetrieveCredential(SavedCredsManager.CredType.UCWA)
            If Not String.IsNullOrEmpty(My.Settings.UCWA_AlternateSipAddress) AndAlso credential IsNot Nothing Then
                'If we got UCWA-specific credentials and user set a different SipAddress, they want to connect with password auth
                UserSipAddress = HelperFunctions.RemoveSipProtocolFromString(My.Settings.UCWA_AlternateSipAddress)
                UserCredentials = New Net.NetworkCredential(credential.Username, credential.SecurePassword)
                AuthType = UcwaAppAuthenticationTypes.Password
            Else
                'Otherwise use windows auth
                UserSipAddress = If(String.IsNullOrEmpty(My.Settings.UCWA_AlternateSipAddress), sipaddress, My.Settings.UCWA_AlternateSipAddress)
                UserCredentials = Nothing
                AuthType = UcwaAppAuthenticationTypes.Windows
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The task from Signin is not awaited, so a failed refresh shows only through the connection
    ''' status.
    ''' </summary>
    Private Sub RefreshToken()
        logger.Info($"UCWA Token Refresh.")
        Signin()
    End Sub

    Private Async Function InitializeInternal(sipaddress As String) As Task
        logger.Trace($"{NameOf(UCWAManager)}-Initialize: Enter")
        InitializeSipAddressAndCreds(sipaddress)
        If My.Settings.EnableUCWAIntegration Then
            ' Handlers are attached only when the app is created, so running Initialize again does
            ' not add duplicate handlers. When integration is disabled, the app stays Nothing and
            ' UCWAInitialized stays False.
            If UcwaApp Is Nothing Then
                UcwaApp = New UcwaApp(True)
                AddHandler UcwaApp.OnEventNotificationsReceived, AddressOf ProcessEventNotifications
                AddHandler UcwaApp.OnErrorReported, AddressOf ReportError
                AddHandler UcwaApp.OnProgressReported, AddressOf ReportProgress
            End If
            Await Signin()
        End If
        logger.Trace($"{NameOf(UCWAManager)}-Initialize: Exit")
    End Function
    ''' <summary>
    ''' Status is set to Connecting before the null check, so with no app it stays Connecting. The
    ''' Case Else branch leaves the status code at its default of 0, which is not OK, so it ends as
    ''' Errored.
    ''' </summary>
    Friend Async Function Signin() As Task
        SetConnectionStatus(Enums.ConnectionStatus.Connecting)
        If UcwaApp Is Nothing Then Return
        Dim signinStatusCode As Net.HttpStatusCode
        Select Case AuthType
            Case UcwaAppAuthenticationTypes.Windows
                signinStatusCode = Await UcwaApp?.SignIn(UserSipAddress)
            Case UcwaAppAuthenticationTypes.Password
                signinStatusCode = Await UcwaApp?.SignIn(UserSipAddress, UserCredentials)
            Case Else
                Exit Select
        End Select

        If signinStatusCode = Net.HttpStatusCode.OK Then
            ' No refresh timer is armed when the app reports Skype for Business Online.
            If Not UcwaApp.IsSfBOnline Then CreateRefreshTimer()
            UCWAInitialized = True
            SetConnectionStatus(Enums.ConnectionStatus.Success)
        Else
            SetConnectionStatus(Enums.ConnectionStatus.Errored, "Error connecting to UCWA. See trace log for details.")
        End If

    End Function

    ''' <summary>
    ''' Makes at most two attempts. A failed first result triggers a new sign-in before the second
    ''' attempt. A Nothing result, such as from an unknown type or no Me, makes the Loop Until test
    ''' Nothing, which counts as False. That case retries without signing in, stops at tries = 2,
    ''' and returns Nothing.
    ''' </summary>
    Public Async Function SetMyCallForwarding(ForwardingType As ForwardingTypeEnum, Optional CustomDestination As String = "") As Task(Of UcwaAppOperationResult)
        Dim result As UcwaAppOperationResult
        result = Nothing
        If Initialization IsNot Nothing Then Await Initialization
        logger.Debug($"Changing Forwarding: {ForwardingType}; Custom Destination: {CustomDestination}")
        ' If the manager was never initialized, or sign-in failed, it returns Nothing without any
        ' call.
        If Not UCWAInitialized Then Return result
        Dim tries = 0
        Do
            tries += 1
            Select Case ForwardingType
                Case ForwardingTypeEnum.Off
                    result = Await UcwaApp?.Me?.SetForwarding_TurnOff()
                Case ForwardingTypeEnum.Voicemail
                    result = Await UcwaApp?.Me?.SetForwarding_Voicemail()
                Case ForwardingTypeEnum.Custom
                    result = Await UcwaApp?.Me?.SetForwarding_Custom(CustomDestination)
                Case Else
            End Select

            If result IsNot Nothing AndAlso Not result.IsSuccessStatus Then Await Signin()
        Loop Until tries = 2 OrElse result?.IsSuccessStatus
        Return result
    End Function


End Class
