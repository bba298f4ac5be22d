Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports AttendantPro
Imports CredentialManagement
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Tooling.CrmConnectControl
Imports RGSClient
Imports RGSClient.Enums
Imports UcwaServer

' The program's service managers against the stand-ins of their servers: UCWA on 127.0.0.1, CRM and Exchange in memory,
' the registration service at its configured address on this machine, where nothing answers.
<Collection("AttendantPro.Application")>
Public Class IntegrationTests
    Private Const Flags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    ''' <summary>Each manager is a singleton keeping its connection for the process: a test starts from a new one.</summary>
    Private Shared Function Fresh(Of T)() As T
        GetType(T).GetField("manager", Flags).SetValue(Nothing, Nothing)
        Return GetType(T).GetProperty("Current").GetValue(Nothing)
    End Function

    ''' <summary>Stores alternate credentials as the settings window's credential prompt does.</summary>
    Private Shared Sub SaveCredential(type As SavedCredsManager.CredType, user As String, password As String)
        Using c As New Credential(user, password, GetType(SavedCredsManager).GetMethod("TargetName", Flags).Invoke(Nothing, {type}))
            c.Save()
        End Using
    End Sub

    ''' <summary>Runs a UCWA test with the settings and saved credentials UCWAManager reads, a new manager whose client discovers
    ''' the test server (its own discovers lyncdiscover[internal].domain) and the server knowing attendant@example.test.</summary>
    Private Shared Async Function WithUcwaAsync(integration As Boolean, alternateSip As String, password As String, windowsGrant As Boolean,
                                                test As Func(Of UcwaTestServer, UCWAManager, Task)) As Task
        Dim s = AttendantPro.My.Settings, enabled = s.EnableUCWAIntegration, alternate = s.UCWA_AlternateSipAddress
        Using server As New UcwaTestServer() With {.AcceptWindowsGrant = windowsGrant}
            server.Users("attendant@example.test") = "pa55"
            Dim ucwa = Fresh(Of UCWAManager)()
            ucwa.UcwaApp = New UcwaApp(True) With {.DiscoveryUrls = {server.DiscoveryUrl}}
            Try
                s.EnableUCWAIntegration = integration
                s.UCWA_AlternateSipAddress = alternateSip
                SaveCredential(SavedCredsManager.CredType.UCWA, "attendant@example.test", password)
                ucwa.Initialize("sip:someone@example.test")
                Await test(server, ucwa)
            Finally
                s.EnableUCWAIntegration = enabled
                s.UCWA_AlternateSipAddress = alternate
                SavedCredsManager.Current.DeleteCredential(SavedCredsManager.CredType.UCWA)
                CObj(ucwa.UcwaApp.Transport).Client.Dispose() ' late-bound: the test names no System.Net.Http
            End Try
        End Using
    End Function

    <Fact>
    Public Function CallForwarding_TurnOffVoicemailAndCustom_SetTheUcwaServer_AfterPasswordSignIn() As Task
        Return WithUcwaAsync(True, "sip:attendant@example.test", "pa55", False, Async Function(server, ucwa)
            Assert.True((Await LyncHelpers.CallForwarding_ToVoicemail()).IsSuccessStatus)
            Assert.Equal(ConnectionStatus.Success, ucwa.ConnectionStatus)
            Assert.Equal({"ImmediateForward", "Voicemail"}, {server.ActiveSetting, server.ImmediateForwardTarget})
            ' The server drops the session (as on its restart): the refused request signs in again and is retried.
            CType(GetType(UcwaTestServer).GetField("tokens", Flags).GetValue(server), IDictionary(Of String, String)).Clear()
            Assert.True((Await LyncHelpers.CallForwarding_ToCustom("+15550147")).IsSuccessStatus)
            Assert.Equal({"Contact", "tel:+15550147"}, {server.ImmediateForwardTarget, server.ForwardTo})
            Assert.True((Await LyncHelpers.CallForwarding_TurnOff()).IsSuccessStatus)
            Assert.Equal("Off", server.ActiveSetting)
        End Function)
    End Function

    ' Windows sign-in with the user's own address when no alternate address is set (saved credentials alone are not used);
    ' a refused sign-in leaves the manager Errored, integration switched off leaves it unconfigured, and then forwarding
    ' is not tried (Nothing).
    <Theory>
    <InlineData(True, "", ConnectionStatus.Success)>
    <InlineData(True, "sip:attendant@example.test", ConnectionStatus.Errored)>
    <InlineData(False, "", ConnectionStatus.NotConfigured)>
    Public Function UcwaSignIn_FollowsItsSettings(integration As Boolean, alternateSip As String, status As ConnectionStatus) As Task
        Return WithUcwaAsync(integration, alternateSip, "wrong", True, Async Function(server, ucwa)
            Dim result = Await LyncHelpers.CallForwarding_ToVoicemail()
            Assert.Equal(status, ucwa.ConnectionStatus)
            Assert.Equal(status = ConnectionStatus.Success, result IsNot Nothing)
            Assert.Equal(If(result Is Nothing, "Off", "ImmediateForward"), server.ActiveSetting)
        End Function)
    End Function

    ''' <summary>CRMManager's own connection, then the server the login dialog names, as its sign-in button connects.</summary>
    Private Shared Async Function ConnectCrmAsync() As Task(Of CRMManager)
        ' Mono's settings provider saves a setting whose text is XML as empty, so the search templates are given their defaults.
        For Each name In {"CRM_ContactSearch", "CRM_AccountSearch"}
            AttendantPro.My.Settings(name) = AttendantPro.My.Settings.Properties(name).DefaultValue
        Next
        Dim crm = Fresh(Of CRMManager)()
        crm.Initialize()
        Await crm.Initialization
        Assert.Equal(ConnectionStatus.NotConfigured, crm.ConnectionStatus)
        GetType(CrmConnectionManager).GetField("ServerAddress", Flags).SetValue(crm.CRMConnMgr, "https://crm.example.test/")
        crm.CRMConnMgr.ConnectToServerCheck()
        Assert.Equal(ConnectionStatus.Success, crm.ConnectionStatus)
        Return crm
    End Function

    Private Shared Function Fetch(crm As CRMManager, entity As String, attribute As String, value As Object) As List(Of Entity)
        Return crm.CRMConnMgr.CrmSvc.GetEntityDataByFetchSearchEC(
            $"<fetch><entity name='{entity}'><all-attributes/><filter><condition attribute='{attribute}' operator='eq' value='{value}'/></filter></entity></fetch>").Entities.ToList()
    End Function

    <Fact>
    Public Async Function Crm_CallerFoundByNumber_GetsANoteAndALoggedCall() As Task
        Using store As New TempStore()
            Dim crm = Await ConnectCrmAsync()
            Dim svc = crm.CRMConnMgr.CrmSvc
            Dim company As New Entity("account")
            company("name") = "Contoso Ltd"
            Dim account = svc.Create(company)
            Dim contact As New Entity("contact")
            contact("fullname") = "Pat Caller " & Guid.NewGuid().ToString("N")
            contact("telephone1") = "+44 (20) 7946-0817"
            contact("emailaddress1") = "pat@contoso.test"
            contact("parentcustomerid") = New EntityReference("account", account)
            Dim contactId = svc.Create(contact)

            Dim found = Assert.Single(Await crm.LookupPhoneNumber("+442079460817", CallDirection.Inbound))
            Await found.Initialization
            Assert.Equal({"contact", contact("fullname"), "Contoso Ltd", "pat@contoso.test", contactId.ToString()},
                         {found.EntityType, found.Name, found.CompanyName, found.Email, found.EntityID})
            Assert.Equal($"https://crm.example.test/main.aspx?etn=contact&pagetype=entityrecord&id=%7B{contactId}%7D", found.OpenContactFormURL)
            found.NoteToAdd = "Asked about the invoice"
            found.AddNote.Execute(Nothing)
            found.PhoneCallDescriptionToAdd = "Call back after three"
            found.LeftVoicemail = True
            found.AddPhoneCall.Execute(Nothing)

            ' The logged call is made, then closed as completed (the in-memory CRM may be read while it closes it).
            Await TempStore.WaitFor(Function()
                                        Try
                                            Return Fetch(crm, "phonecall", "regardingobjectid", contactId).Any(Function(c) c.Contains("statuscode")) AndAlso Fetch(crm, "annotation", "objectid", contactId).Any()
                                        Catch ex As InvalidOperationException
                                            Return False
                                        End Try
                                    End Function)
            Assert.Equal("Asked about the invoice", Assert.Single(Fetch(crm, "annotation", "objectid", contactId))("notetext"))
            Dim logged = Assert.Single(Fetch(crm, "phonecall", "regardingobjectid", contactId))
            Assert.Equal({"Call back after three", "+442079460817", "completed", "received"}, {logged("subject"), logged("phonenumber"), logged("statecode"), logged("statuscode")})
            Assert.Equal({False, True}, {logged("directioncode"), logged("leftvoicemail")})
            Assert.Equal(contactId, CType(logged("from"), Entity())(0).GetAttributeValue(Of EntityReference)("partyid").Id)
            Assert.Equal(svc.GetMyCrmUserId(), CType(logged("to"), Entity())(0).GetAttributeValue(Of EntityReference)("partyid").Id)
        End Using
    End Function

    ' A number no contact has is looked up among the accounts; before the sign-in (no stored login) nothing is searched.
    <Fact>
    Public Async Function Crm_NumberOnlyAnAccountHas_FindsTheAccount_AndNothingIsSearchedBeforeSignIn() As Task
        Using store As New TempStore()
            Dim crm = Fresh(Of CRMManager)()
            crm.Initialize()
            Await crm.Initialization
            Assert.Empty(Await crm.LookupPhoneNumber("+442079460333", CallDirection.Outbound))
            crm = Await ConnectCrmAsync()
            Dim account As New Entity("account")
            account("name") = "Fabrikam " & Guid.NewGuid().ToString("N")
            account("telephone2") = "020 7946 0333"
            crm.CRMConnMgr.CrmSvc.Create(account)
            Dim found = Assert.Single(Await crm.LookupPhoneNumber("02079460333", CallDirection.Outbound))
            Await found.Initialization
            Assert.Equal({"account", account("name")}, {found.EntityType, found.CompanyName})
        End Using
    End Function

    ' The history panel's CRM list, when a second entry is selected before the first one's lookup ends, holds only the second's contact.
    <Fact>
    Public Async Function CrmPanel_SecondHistoryEntrySelectedDuringTheFirstLookup_ShowsOnlyItsContact() As Task
        Using store As New TempStore(), kept As New KeptSettings("ConversationDetailLayouts")
            Dim crm = Await ConnectCrmAsync(), main = store.Main, ui = System.Windows.Application.Current.Dispatcher
            Dim numbers = {"+31205550101", "+31205550202"}, names = numbers.Select(Function(n) "Caller " & Guid.NewGuid().ToString("N")).ToArray()
            For i = 0 To 1
                Dim contact As New Entity("contact")
                contact("fullname") = names(i)
                contact("telephone1") = numbers(i)
                crm.CRMConnMgr.CrmSvc.Create(contact)
            Next
            Dim details = main.SelectedConversationWrapper ' the panels LoadDetailPanels made
            Dim panel = ui.Invoke(Function() {details.PinnedCallDetails, details.UnPinnedCallDetails}.SelectMany(Function(v) v.OfType(Of CrmInfoDetail)()).Single())
            Dim raised As New List(Of String)
            AddHandler panel.PropertyChanged, Sub(o, e) raised.Add(e.PropertyName)
            Try
                ' Selects X, reads GetCrmTask as the binding does, then at once selects Y and reads it again.
                Dim lookups = ui.Invoke(Function() numbers.Select(Function(n)
                                                                      main.MySelectedContactHistory = New ConversationHistoryViewModel("tel:" & n, main, New TalsaRen.Model.CallDetailRecord With {.CallDirection = "IN"})
                                                                      Return panel.GetCrmTask
                                                                  End Function).ToArray())
                Await Task.WhenAll(lookups.Select(Function(l) l.TaskCompleted))
                Assert.Equal({names(1)}, lookups(1).Result.Select(Function(c) c.Name))
                Assert.Contains("ConversationVm", raised)
            Finally
                ui.Invoke(Sub() main.MySelectedContactHistory = Nothing)
            End Try
        End Using
    End Function

    ''' <summary>Runs an Exchange test with the settings EWSManager reads and no alternate credentials saved, so its sign-in asks
    ''' the directory for the user, which knows none here, and falls back to the mail address; the program's other web requests (the POX
    ''' autodiscover of public folder mailboxes) go to a proxy on this machine where nothing answers.</summary>
    Private Shared Async Function WithExchangeAsync(integration As Boolean, alternateAddress As String, test As Func(Of Task)) As Task
        Dim s = AttendantPro.My.Settings, enabled = s.EnableEWSIntegration, alternate = s.EWSService_AlternateEmailAddress, proxy = WebRequest.DefaultWebProxy
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        WebRequest.DefaultWebProxy = New WebProxy($"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}")
        probe.Stop()
        Try
            s.EnableEWSIntegration = integration
            s.EWSService_AlternateEmailAddress = alternateAddress
            Await test()
        Finally
            s.EnableEWSIntegration = enabled
            s.EWSService_AlternateEmailAddress = alternate
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Function

    <Fact>
    Public Async Function Exchange_ContactNoteSavedAndReadBack_AndUnreadVoicemailsCounted() As Task
        Await WithExchangeAsync(True, "", Async Function()
            Dim ews = Fresh(Of EWSManager)()
            ews.Initialize("attendant@example.test")
            Await ews.Initialization
            Assert.Equal(ConnectionStatus.Success, ews.ConnectionStatus)
            Dim uri = $"sip:{Guid.NewGuid():N}@example.test"
            ' Records are named by the uri: another contact's, whose uri starts with this one, is not this contact's.
            Assert.True(Await ews.SaveOutlookContactNote(uri & ".uk", "Prefers post"))
            Assert.Equal(Tuple.Create(False, CStr(Nothing)), Await ews.GetOutlookContactNotes(uri))
            For Each note In {"Prefers e-mail", "Call after three"}
                Assert.True(Await ews.SaveOutlookContactNote(uri, note))
                Assert.Equal(Tuple.Create(True, note), Await ews.GetOutlookContactNotes(uri))
            Next
            Assert.Equal(Tuple.Create(True, "Prefers post"), Await ews.GetOutlookContactNotes(uri & ".uk"))

            Dim mailbox = $"{Guid.NewGuid():N}@example.test"
            Dim exchange As New ExchangeService(ExchangeVersion.Exchange2013) With {.Url = New Uri("https://example.test/EWS/Exchange.asmx")}
            ' Unread items of any class count (the stand-in has no message class).
            For Each read In {False, True, False}
                Dim item As New Contact(exchange) With {.IsRead = read}
                item.Save(New FolderId(WellKnownFolderName.VoiceMail, mailbox))
            Next
            Assert.Equal(2, Await ews.GetUnreadVoicemailCount(mailbox))
        End Function)
    End Function

    ' A contact's agenda is the calendar the availability service gives, one piece a day: an item past midnight goes on the next day.
    <Fact>
    Public Async Function Exchange_ContactAvailability_SplitsAnItemIntoItsDays() As Task
        Await WithExchangeAsync(True, "", Async Function()
            Dim ews = Fresh(Of EWSManager)()
            ews.Initialize("attendant@example.test")
            Dim mailbox = $"{Guid.NewGuid():N}@example.test", day = Date.Today
            Dim exchange As New ExchangeService(ExchangeVersion.Exchange2013) With {.Url = New Uri("https://example.test/EWS/Exchange.asmx")}
            Call New Appointment(exchange) With {.Subject = "Late shift", .Start = day.AddHours(22), .End = day.AddHours(26)}.Save(New FolderId(WellKnownFolderName.Calendar, mailbox))
            Assert.Equal({(day.AddHours(22), day.AddDays(1)), (day.AddDays(1), day.AddHours(26))},
                         (Await ews.GetContactAvailability(mailbox)).Select(Function(a) (a.Start, a.End)))
        End Function)
    End Function

    ' An address autodiscover refuses leaves the manager Errored, integration switched off leaves it unconfigured;
    ' either way no note is kept and no voicemail counted.
    <Theory>
    <InlineData(True, "no-address", ConnectionStatus.Errored)>
    <InlineData(False, "", ConnectionStatus.NotConfigured)>
    Public Async Function Exchange_NotConnected_KeepsNoNote(integration As Boolean, alternateAddress As String, status As ConnectionStatus) As Task
        Await WithExchangeAsync(integration, alternateAddress, Async Function()
            Dim ews = Fresh(Of EWSManager)()
            ews.Initialize("attendant@example.test")
            Await ews.Initialization
            Assert.Equal(status, ews.ConnectionStatus)
            Assert.False(Await ews.SaveOutlookContactNote("sip:pat@example.test", "Prefers e-mail"))
            Assert.Equal(Tuple.Create(False, CStr(Nothing)), Await ews.GetOutlookContactNotes("sip:pat@example.test"))
            Assert.Equal(0, Await ews.GetUnreadVoicemailCount("attendant@example.test"))
        End Function)
    End Function

    <Fact>
    Public Sub RegistrationService_Unreachable_KeyRequestGoesByEmail_AndTheProgramStaysUnregistered()
        Dim main = TheProgram.Main ' the started program, whose version the key request names
        Dim settings = AttendantPro.My.Settings, saved = settings.AuthorizationKey, details = AuthKeyViewModel.gotcontactdetails
        Try
            settings.AuthorizationKey = ""
            ' The user gave their contact details earlier in the session, so no dialog asks for them.
            AuthKeyViewModel.gotcontactdetails = True
            Dim vm As New AuthKeyViewModel(AuthKeyViewModel.AppsFeaturesEnum.AttendantPro, "someone@example.test", "example.test")
            Dim watch = Diagnostics.Stopwatch.StartNew()
            AuthKeyViewModel.GetAuthorizationKey(New List(Of AuthKeyViewModel) From {vm})
            Assert.InRange(watch.Elapsed.TotalSeconds, 0, 5)
            Assert.True(vm.SendKeyRequestAsEmail)
            Assert.Equal("", settings.AuthorizationKey)
            Assert.False(New AuthKeyViewModel(AuthKeyViewModel.AppsFeaturesEnum.AttendantPro, "someone@example.test", "example.test").Registered)
        Finally
            settings.AuthorizationKey = saved
            AuthKeyViewModel.gotcontactdetails = details
        End Try
    End Sub
End Class
