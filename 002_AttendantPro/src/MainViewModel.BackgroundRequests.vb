' Runs background work for the view model: it fetches unread voicemail counts, logs activity and
' requests an authorization key from the reg service, finds the web-services host, and imports
' contacts from text files. Every method is Async Sub, so callers cannot await it. Several methods
' catch and discard all exceptions. Results land in shared state: view-model properties, shortcut
' actions and My.Settings. The discovered host name is cached in My.Settings, so later calls skip
' discovery. The GettingKey flag stops a second key request from starting while one is pending.
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Threading
Imports AttendantPro.LCRegistration
Imports Newtonsoft

Partial Public Class MainViewModel
    Inherits ObservableObject

    Private Async Sub UpdateUnreadVMCount()
        UnreadVoicemailCount = Await EWSManager.Current.GetUnreadVoicemailCount(CurrentUserPrimaryEmail)
    End Sub

    Private Async Sub UpdateGroupVoicemailsUnreadVMCount()
        ' Only GroupVoicemail shortcuts are taken, and ToArray fixes that set before the loop, so
        ' the loop walks the same items across its awaits.
        Dim targetGroupVMs As LyncShortcuts() = ShortcutManager.Current.CustomShortcutsList.Where(Function(cs) cs.ActionWhich = LyncShortcuts.ContactType.GroupVoicemail).ToArray

        For Each shortcut In targetGroupVMs
            Dim temp As GroupVoicemail = TryCast(shortcut.Action, GroupVoicemail)
            ' Each mailbox's count is awaited before the next request starts, so the counts are
            ' fetched one at a time.
            temp.UnreadVoicemailCount = Await EWSManager.Current.GetUnreadVoicemailCount(temp.GroupVoicemail_EmailAddress)
            shortcut.Action = temp
        Next
    End Sub

    Private Async Sub LogProgramStart()
        ' The DoNotSendPCInfo setting turns off activity logging completely.
        If My.Settings.DoNotSendPCInfo Then
            Exit Sub
        End If

        Try
            Dim strPcName As String = My.Computer.Name
            Dim strPcSip As String = GetSipAddress()
            My.User.InitializeWithWindowsUser()
            Dim strUserDName As String = My.User.Name
            Dim LogInfo As New LogInfo_AttendantPro
            With LogInfo
                .AppVersion = My.Application.Info.Version
                .ComputerName = My.Computer.Name
                .SipAddress = GetSipAddress()
                .UserName = My.User.Name
            End With
            ' Service faults and all other failures are caught and ignored, so a failed log
            ' attempt has no visible effect.
            Dim res = Await reg.LogActivityAsync("AttendantPro", LogInfo)

        Catch ex As FaultException

        Catch ex As Exception

        End Try

    End Sub

    Private Async Sub GetAuthorizationKey()
        ' If a key request is already in progress, this call returns at once instead of sending a
        ' second one.
        If GettingKey = True Then
            Exit Sub
        End If

        Try
            GettingKey = True
            My.User.InitializeWithWindowsUser()
            Dim li As LogInfo = Nothing
            ' When sending PC info is turned off, li stays Nothing and the key request goes out
            ' without machine or user details.
            If My.Settings.DoNotSendPCInfo = False Then
                Dim LogInfo As New LogInfo_AttendantPro
                With LogInfo
                    .AppVersion = My.Application.Info.Version
                    .ComputerName = My.Computer.Name
                    .SipAddress = GetSipAddress()
                    .UserName = My.User.Name
                End With
                li = LogInfo
            End If
            ' The request sends the SIP domain and only the major part of the version; for
            ' example, version 3.2 sends 3.
            Dim gkr = Await reg.GetKeyAsync("AttendantPro", GetSipDomainOfCurrentUser, My.Application.Info.Version.Major, li)
            Dim keyReturn = gkr
            If keyReturn.KeyExists Then

                ' The key is written only when it differs from the stored one. If KeyExists is
                ' false, the stored key is kept.
                If Not My.Settings.AuthorizationKey = keyReturn.Key Then
                    My.Settings.AuthorizationKey = keyReturn.Key
                End If
            End If

        Catch ex As Exception

        Finally
            ' GettingKey is reset in Finally so that a failed request cannot leave the guard set
            ' and block every later attempt.
            GettingKey = False
        End Try

    End Sub

    Private Async Sub GetLyncWebServicesHostnameFromDiscoveryEndpoint()
        Try
            Dim lyncDiscoverUri As Uri = Nothing

            ' Discovery runs only when no host name is stored; a stored value goes straight to
            ' initialization.
            If String.IsNullOrEmpty(My.Settings.LyncWebServicesHostName) Then

                Try
                    Dim hc As New HttpClient
                    Dim sipDomain As String = GetSipDomainOfCurrentUser()

                    Dim res As String = Await hc.GetStringAsync(New Uri(String.Format("https://lyncdiscoverinternal.{0}/root", sipDomain)))

                    Dim jsonR As LyncDiscoverJsonResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LyncDiscoverJsonResponse)(res)
                    ' The host comes from the self link in the JSON response; any network or parse
                    ' failure leaves lyncDiscoverUri as Nothing and leads to the registry
                    ' fallback.
                    Dim AuthUrl As String = jsonR._links.self.href
                    lyncDiscoverUri = New Uri(AuthUrl)

                Catch ex As Exception

                End Try

                If lyncDiscoverUri IsNot Nothing AndAlso Not String.IsNullOrEmpty(lyncDiscoverUri.Host) Then
                    My.Settings.LyncWebServicesHostName = lyncDiscoverUri.Host
                Else
                    Try
                        ' The fallback reads a URL from the current user's registry, under a key
                        ' built from the SIP address with the "sip:" prefix removed.
                        Dim sipAdd As String = GetSipAddress.Replace("sip:", "")
                        Dim discoverUrl = My.Computer.Registry.GetValue(String.Format("HKEY_CURRENT_USER\Software\Microsoft\Office\15.0\Lync\{0}\LyncAutodiscovery\", sipAdd), "InternalAuthServerUrl", Nothing)
                        lyncDiscoverUri = New Uri(CType(discoverUrl, String))

                        If lyncDiscoverUri IsNot Nothing AndAlso Not String.IsNullOrEmpty(lyncDiscoverUri.Host) Then
                            My.Settings.LyncWebServicesHostName = lyncDiscoverUri.Host
                        End If
                    Catch ex As Exception

                    End Try

                End If
            End If
            ' RGSManager is initialized only when a host name exists, whether it was just found or
            ' already stored; if both lookups fail, RGSManager is left as it was.
            If Not String.IsNullOrEmpty(My.Settings.LyncWebServicesHostName) Then
                RGSManager.Current.Initialize(My.Settings.LyncWebServicesHostName)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Async Sub LoadContactsAsync()
        Dim tasks As New List(Of Threading.Tasks.Task)
        ' Both the current-user and the all-users contacts folders are scanned; a folder that does
        ' not exist is skipped.
        For Each locpath In {LyncHelpers.GetFolderPath_Contacts(LyncHelpers.FolderType.CurrentUser), LyncHelpers.GetFolderPath_Contacts(LyncHelpers.FolderType.AllUsers)}
            If My.Computer.FileSystem.DirectoryExists(locpath) Then

                ' Only files whose name ends in ".txt" match, so a name like "list.txt.bak" is
                ' skipped.
                For Each file In My.Computer.FileSystem.GetFiles(locpath).Where(Function(f) f.EndsWith(".txt"))
                    tasks.Add(ImportTextFileContacts(file))
                Next

            End If
        Next
        ' The import tasks for all files are started before any of them is awaited; WhenAll waits
        ' for every one, and a failure in any task is rethrown here.
        Await Threading.Tasks.Task.WhenAll(tasks)
    End Sub
End Class
