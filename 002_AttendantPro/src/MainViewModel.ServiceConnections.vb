Imports AttendantPro.Utilities
Imports System.Windows
Imports MahApps.Metro.Controls
Imports System.Threading
Imports System.Threading.Tasks
Imports NLog

Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Net
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Windows.Threading
Imports System.Media
Imports AttendantPro.ConferenceCall
Imports TalsaRen
Imports System.Collections.Immutable
Imports System.Net.Http
Imports Newtonsoft.Json
Imports MelteTro
Imports MicroMvvm
Imports Microsoft.Lync.Model

Partial Public NotInheritable Class MainViewModel : Inherits ObservableObject


#Region "Registration To Lync Events"
    ''' <summary>
    ''' Handlers are removed first so that a repeated call does not attach the same handler
    ''' twice, which would make each event fire twice. Being Async Sub, callers cannot await
    ''' this or catch its exceptions.
    ''' </summary>
    Private Async Sub RegisterLyncClientEvents()
        'De Register all Client Events before doing the registration
        UnRegisterLyncClientEvents()

        ' With no client, nothing is subscribed, but the earlier unregistration has still run.
        If client Is Nothing Then Return
        AddHandler client.ConversationManager.ConversationAdded, AddressOf ConversationManager_ConversationAdded
        AddHandler client.ConversationManager.ConversationRemoved, AddressOf ConversationManager_ConversationRemoved
        AddHandler _self.ContactInformationChanged, AddressOf OnSelfInformationChanged
        AddHandler client.ContactManager.GroupAdded, AddressOf ContactManager_GroupAdded
        AddHandler client.ContactManager.GroupRemoved, AddressOf ContactManager_GroupRemoved

        'delegation
        AddHandler ShortcutManager.Current.SavedSearchShortcuts.CollectionChanged, AddressOf SavedSearchListChanged
        AddHandler client.DelegatorClientAdded, AddressOf Client_DelegatorClientAdded
        AddHandler client.DelegatorClientRemoved, AddressOf Client_DelegatorClientRemoved
        RegisterExistingConversations(client.ConversationManager)
        ' Populate delegatorclientlist and handle existing conversation

        Dim dcLst As IList(Of DelegatorClient) = client.DelegatorClients
        ' Materializing into a List means the same view model instances are initialized and
        ' then added. A deferred query would build new, uninitialized objects on each
        ' enumeration.
        Dim dcVmList As List(Of DelegatorClientViewModel) = New List(Of DelegatorClientViewModel)(From d In dcLst Select New DelegatorClientViewModel(d, Me))

        ' Each view model started its initialization when built, so they run concurrently. If
        ' any of them faults, the Await throws, no view model is added and no delegator
        ' conversation handlers are registered.
        Await Task.WhenAll((From dc As DelegatorClientViewModel In dcVmList Select dc.Initialization).ToList)

        ' Perform additions to the list at the end on the UI thread 
        For Each dc As DelegatorClientViewModel In dcVmList
            Me._delegatorclientlist.Add(dc)
        Next

        ' Delegator conversation managers share the own client's conversation handlers, so
        ' those handlers must cope with conversations from either source.
        For Each dc As DelegatorClient In dcLst
#Disable Warning BC42016
            AddHandler dc.ConversationManager.ConversationAdded, AddressOf ConversationManager_ConversationAdded
            AddHandler dc.ConversationManager.ConversationRemoved, AddressOf ConversationManager_ConversationRemoved
            RegisterExistingConversations(dc.ConversationManager)
        Next


    End Sub

#End Region


    ''' <summary>
    ''' The host name comes from the first non-blank source: the setting, then
    ''' lyncdiscoverinternal, then the registry. All failures are swallowed, and RGS stays
    ''' uninitialized when no source yields a name.
    ''' </summary>
    Private Async Function InitializeRGSClient() As Task
        ' adding to SfbSipEndpoint
        Try
            ' SfB Web Services Self hosting Hostname name retrieval
            _SfBWebServicesHostName = My.Settings.LyncWebServicesHostName

            If String.IsNullOrWhiteSpace(SfBWebServicesHostName) Then
                ' try to resolve it automatic using begin=get me the hostname from sip domain code of Lync client
                Try
                    Dim sipdomain As String = GetSipDomainOfCurrentUser()
                    'get hostname from Lync web service REST call

                    Dim uriLyncDiscover As New Uri($"https://lyncdiscoverinternal.{sipdomain}/root")
                    logger.Trace("InitializeRGSClient -  try getting hostname from : {0}", uriLyncDiscover)

                    Using htpClient As New HttpClient()
                        Dim lyncdiscoverValue As String = Await htpClient.GetStringAsync(uriLyncDiscover)
                        Dim jso As LyncDiscoverJsonResponse = JsonConvert.DeserializeObject(Of LyncDiscoverJsonResponse)(lyncdiscoverValue)
                        Dim loc As String = jso._links.self.href
                        ' Only the host part of the self link is kept. A failed request,
                        ' unparsable JSON or a missing link throws into the catch below, which
                        ' leaves the name blank for the registry fallback.
                        _SfBWebServicesHostName = New Uri(loc)?.Host ' extract the host name from the URL
                    End Using
                Catch ex As Exception
                    'ignore
                End Try
            End If

            If String.IsNullOrWhiteSpace(SfBWebServicesHostName) Then
                ' if above fail try to use the InternalAuthServerUrl in the registry, which is HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Lync\LyncAutodiscovery\ but the InternalAuthServerUrl should be the regkey of the currently using SIP address
                ' conclusion: InternalAuthServerUrl seems to be inactive in newer Lync clients (all?) since html returned suggests to log in with the old Lync user
                Try
                    Dim basereg As String = LyncHelpers.GetLyncClientRegistryString()

                    ' An empty string means no Lync client is installed on this machine.
                    If Not String.IsNullOrEmpty(basereg) Then ' is null or "" if there is no Lync client on that machine
                        ' the user's SIP url is in destination: "msRTCSIP-InternalUserUri"
                        ' string cannont start with numbers (may be changed in the future) so add an extra .  => https://learn.microsoft.com/en-us/lync/core/configregistryinformation#autodiscover

                        Dim sipAddress As String = GetSipAddress().Replace("sip:", String.Empty)
                        ' userkey = the root key in the registry below LYNC for a specific user name is the user SIP address
                        Dim userRegKey As String = $"{basereg}{sipAddress}\LyncAutodiscovery\"
                        logger.Trace("InitializeRGSClient -  try getting hostname from registry: {0}{1}", userRegKey, "InternalAuthServerUrl")
                        ' Nothing is returned when the key or the value is absent. New Uri
                        ' then throws, the catch swallows it, and the name stays blank.
                        Dim valueObj As Object = My.Computer.Registry.GetValue(userRegKey, "InternalAuthServerUrl", Nothing) ' get the URL from the registry, value name is "InternalAuthServerUrl"

                        _SfBWebServicesHostName = New Uri(CType(valueObj, String))?.Host
                    End If
                Catch ex As Exception
                    'Ignore any exceptions on fetching this data.
                End Try

            End If


            If String.IsNullOrWhiteSpace(SfBWebServicesHostName) Then
                ' Returning here skips RGS initialization entirely; the rest of start-up is
                ' unaffected.
                logger.Warn("InitializeRGSClient - unable to initialize RGS client because of empty SfB Web Services host name. Please set it in Attendant Pro Options")
                Return
            End If

            logger.Info("InitializeRGSClient -  use hostname: {0}", SfBWebServicesHostName)

            ' Without a stored UCWA credential, creds stays Nothing and is passed to
            ' Initialize as such.
            Dim creds As NetworkCredential = Nothing
            Using storedCredential As CredentialManagement.Credential = SavedCredsManager.Current.RetrieveCredential(SavedCredsManager.CredType.UCWA)
                If storedCredential IsNot Nothing Then
                    creds = New NetworkCredential(storedCredential.Username, storedCredential.SecurePassword)
                End If
            End Using

            Dim rgs As RGSManager = RGSManager.Current
            ' Initialize is synchronous, so it runs on a pool thread to keep the caller's
            ' thread free.
            Await Task.Run(Sub() rgs.Initialize(SfBWebServicesHostName, creds))
        Catch ex As Exception
            ' Logged, not rethrown
            logger.Error(ex, "InitializeRGSClient - unable to initialize RGS client")
        End Try

    End Function

    ''' <summary>
    ''' Initialize connection to UCWA 
    ''' </summary>
    Private Async Function InitializeUCWAConnection() As Task
        logger.Trace($"InitializeUCWAConnection: Enter")
        logger.Trace($"InitializeUCWAConnection: UCWA Initialized-{UCWAManager.Current.UCWAInitialized}")

        ' Initialize is called first, and only awaiting Initialization waits for the
        ' connection; the Debug line below reports the outcome.
        UCWAManager.Current.Initialize(CurrentUserSipAddress)
        Await UCWAManager.Current.Initialization

        logger.Debug($"InitializeUCWAConnection: UCWA Initialized-{UCWAManager.Current.UCWAInitialized}")
        logger.Trace($"InitializeUCWAConnection: Exit")
    End Function

    ''' <summary>
    ''' Initialize connection to EWS
    ''' </summary>
    ''' <returns></returns>
    Private Async Function InitializeEWSConnection() As Task
        logger.Trace($"InitializeEWSConnection: Enter")

        ' Still False in the first two trace lines; it only reflects the result after
        ' CreateOrRefreshEWSSubscriptions.
        Dim isEWSSubscribed As Boolean = False

        logger.Trace("InitializeEWSConnection: EWS Initialized-{0}; EWS Subscription Initialized-{1}", EWSManager.Current.EWSInitialized, isEWSSubscribed)

        EWSManager.Current.Initialize(CurrentUserPrimaryEmail)
        Await EWSManager.Current.Initialization

        logger.Trace("InitializeEWSConnection: EWS Initialized-{0}; EWS Subscription Initialized-{1}", EWSManager.Current.EWSInitialized, isEWSSubscribed)

        isEWSSubscribed = Await EWSManager.Current.CreateOrRefreshEWSSubscriptions()

        logger.Trace("InitializeEWSConnection: EWS Initialized-{0}; EWS Subscription Initialized-{1}", EWSManager.Current.EWSInitialized, isEWSSubscribed)
        logger.Trace($"InitializeEWSConnection: Exit")
    End Function

    ''' <summary>
    ''' Initialize connection to CallPop
    ''' </summary>
    ''' <returns></returns>
    Private Async Function InitializeCallPopConnection() As Task
        logger.Trace($"InitializeCallPopConnection: Enter")
        logger.Trace($"InitializeCallPopConnection: CRM Connection Initialized-{CRMManager.Current.CRMConnectionInitialized}")
        CRMManager.Current.Initialize()
        Await CRMManager.Current.Initialization
        logger.Debug($"InitializeCallPopConnection: CRM Connection Initialized-{CRMManager.Current.CRMConnectionInitialized}")
        logger.Trace($"InitializeCallPopConnection: Exit")
    End Function


End Class
