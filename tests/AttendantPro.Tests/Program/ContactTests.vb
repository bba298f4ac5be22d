Imports System.Reflection
Imports AttendantPro
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Group
Imports TalsaRen.Model

''' <summary>Settings named here get their values back on Dispose.</summary>
Friend NotInheritable Class KeptSettings
    Implements IDisposable
    Private ReadOnly _saved As Dictionary(Of String, Object)

    Sub New(ParamArray names() As String)
        _saved = names.ToDictionary(Function(n) n, AddressOf Read)
    End Sub

    ''' <summary>Mono cannot make a list setting's empty default (.NET reads it as Nothing).</summary>
    Friend Shared Function Read(name As String) As Object
        Try
            Return AttendantPro.My.Settings(name)
        Catch ex As MissingMethodException
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each kv In _saved
            AttendantPro.My.Settings(kv.Key) = kv.Value
        Next
    End Sub
End Class

<Collection("AttendantPro.Application")>
Public Class ContactTests
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private Shared ReadOnly ExternalList As FieldInfo = GetType(MainViewModel).GetField("_listexternalcontactsV2", Flags)

    ''' <summary>Types the search box's text and waits for the search it starts (after the typing pause) to show its results.</summary>
    Private Shared Async Function Search(main As MainViewModel, text As String) As Task(Of String())
        main.ContactSearchListV2 = Nothing
        main.ContactSearch = text
        Try
            Await TempStore.WaitFor(Function() main.ContactSearchListV2 IsNot Nothing AndAlso Not main.ContactSearchListV2.IsSearching)
            Return main.ContactSearchListV2.ContactList.Cast(Of ContactViewModel)().Select(Function(c) If(c.ContactExternal?.DisplayName, c.Uri)).OrderBy(Function(n) n).ToArray()
        Finally
            main.ContactSearch = Nothing
        End Try
    End Function

    Private Shared ReadOnly ContactFileSettings As String() = {"Search_SearchType", "Search_SearchPrefilter", "SearchSource_CSVTextFileImport", "SearchSource_CSVNetworkPath",
        "SearchSource_EWSAddressBookDownload", "SearchSource_EWSPersonalContactsDownload", "SearchSource_EWSPublicFolderDownload", "EWSGALLastDownloaded", "LoadBlankCustomAttributes"}

    ''' <summary>Writes one contact file to the store's folder (as the network contacts folder) and runs the program's import of
    ''' the outside contacts with that file as their only source and the advanced search on (the settings of ContactFileSettings).</summary>
    Private Shared Async Function ImportContactFile(store As TempStore, ParamArray lines() As String) As Task
        Dim s = AttendantPro.My.Settings
        IO.File.WriteAllLines(IO.Path.Combine(store.Folder, "contacts.csv"), lines)
        s.Search_SearchType = "Advanced"
        s.Search_SearchPrefilter = ""
        s.SearchSource_CSVTextFileImport = True
        s.SearchSource_CSVNetworkPath = store.Folder
        s.SearchSource_EWSAddressBookDownload = False
        s.SearchSource_EWSPersonalContactsDownload = False
        s.SearchSource_EWSPublicFolderDownload = False
        s.EWSGALLastDownloaded = Date.UtcNow
        Await CType(GetType(MainViewModel).GetMethod("InitializeAndImportExternalContacts", Flags).Invoke(store.Main, {Task.CompletedTask}), Task)
    End Function

    ' The address-book cache loads only the contacts a saved search filter takes (fields of one filter together, any of the
    ' filters); the advanced search then matches each word in any field and each field:(value) in its field, ignoring case
    ' (a field given twice, under either of its names, takes the last value), with the search prefilter added to what is typed.
    <Theory>
    <InlineData("smith", "", "Ann Smith")>
    <InlineData("title:(LEAD)", "", "Ann Smith")>
    <InlineData("title:(engineer) title:(LEAD)", "", "Ann Smith")>
    <InlineData("jobtitle:(engineer) title:(LEAD)", "", "Ann Smith")>
    <InlineData("hq", "department:(support)", "Bob Jones")>
    <InlineData("young", "", "")>
    Public Async Function AdvancedSearch_FindsTheCachedContactsTheSavedFiltersLoad(text As String, prefilter As String, found As String) As Task
        Dim Gal = Function(name As String, dept As String, title As String, office As String) New ContactExternal_GAL With {
            .EWSId = Guid.NewGuid().ToString("N"), .PersonaFilled = True, .DisplayName = name, .Department = dept, .JobTitle = title, .Office = office,
            .SipAddress = $"sip:{Guid.NewGuid():N}@example.test"}
        Using store As New TempStore(), kept As New KeptSettings("Search_SearchType", "Search_SearchPrefilter", "Search_DbSearchFilter", "SearchSource_CSVTextFileImport",
                "SearchSource_EWSAddressBookDownload", "SearchSource_EWSPersonalContactsDownload", "SearchSource_EWSPublicFolderDownload", "EWSGALLastDownloaded")
            Dim main = store.Main, was = ExternalList.GetValue(main), s = AttendantPro.My.Settings
            Try
                Await store.Repo.SyncExtContactsToDb(New List(Of ContactExternal) From {Gal("Ann Smith", "Sales", "Sales Lead", "Branch"),
                    Gal("Bob Jones", "Support", "Engineer", "HQ"), Gal("Cy Young", "Support", "Engineer", "Branch"), Gal("Dee Long", "Marketing", "Lead", "HQ")}, False)
                s.Search_SearchType = "Advanced"
                s.Search_SearchPrefilter = prefilter
                s.Search_DbSearchFilter = {"department:(Sales)", "department:(Support) office:(HQ)"}
                s.SearchSource_CSVTextFileImport = False
                s.SearchSource_EWSAddressBookDownload = True
                s.SearchSource_EWSPersonalContactsDownload = False
                s.SearchSource_EWSPublicFolderDownload = False
                s.EWSGALLastDownloaded = Date.UtcNow ' the address book itself is not due for download
                Await CType(GetType(MainViewModel).GetMethod("InitializeAndImportExternalContacts", Flags).Invoke(main, {Task.CompletedTask}), Task)
                Assert.Equal({"Ann Smith", "Bob Jones"}, main.List_OfExternalContactsV2.Select(Function(c) c.ContactExternal.DisplayName).OrderBy(Function(n) n))
                Assert.Equal(If(found = "", New String() {}, {found}), Await Search(main, text))
            Finally
                ExternalList.SetValue(main, was)
            End Try
        End Using
    End Function

    ' A contact file's own columns are searched as field:(value); a short row leaves its contact's column without a value
    ' (blank columns loaded too), and only that contact is not found.
    <Fact>
    Public Async Function AdvancedSearch_FindsAContactFilesOwnColumn() As Task
        Using store As New TempStore(), kept As New KeptSettings(ContactFileSettings)
            Dim was = ExternalList.GetValue(store.Main)
            Try
                AttendantPro.My.Settings.LoadBlankCustomAttributes = True
                Await ImportContactFile(store, "DisplayName,SipAddress,Floor", "Ann Smith,sip:ann@example.test", "Bob Jones,sip:bob@example.test,3")
                Assert.Equal({"Bob Jones"}, Await Search(store.Main, "floor:(3)"))
            Finally
                ExternalList.SetValue(store.Main, was)
            End Try
        End Using
    End Function

    ' The basic search asks the Lync client, which searches the contacts it knows; a typed phone number finds the client's
    ' contact for that number.
    <Theory>
    <InlineData("frontdesk.{0}", "sip:frontdesk.{0}@example.test")>
    <InlineData("nobody.example", "")>
    <InlineData("+1 555 0123", "tel:+15550123")>
    Public Async Function BasicSearch_ListsTheContactsTheLyncClientFinds(typed As String, found As String) As Task
        Dim id = Guid.NewGuid().ToString("N")
        Using store As New TempStore(), kept As New KeptSettings("Search_SearchType")
            AttendantPro.My.Settings.Search_SearchType = "Basic"
            LyncClient.GetClient().ContactManager.GetContactByUri($"sip:frontdesk.{id}@example.test")
            Dim expected = If(found = "", New String() {}, {String.Format(found, id)})
            Assert.Equal(expected, Await Search(store.Main, String.Format(typed, id)))
            Assert.Equal(expected.Length, store.Main.ContactSearchListV2.ListofContactViewModels.Count)
        End Using
    End Function

    ' A Lync contact's card lists the endpoints the client gives it (a user's own and voice mail); its phone and Lync entries
    ' read from that list.
    <Theory>
    <InlineData("sip:card.{0}@example.test", "Lync VoiceMail", "")>
    <InlineData("tel:+1555{0}", "OtherPhone", "+1555{0}")>
    Public Async Function LyncContactCard_ShowsItsEndpoints(uriFormat As String, types As String, otherPhone As String) As Task
        Dim n = Environment.TickCount And &HFFFF, uri = String.Format(uriFormat, n)
        Using store As New TempStore()
            Dim card As New ContactViewModel(LyncClient.GetClient().ContactManager.GetContactByUri(uri), store.Main)
            Await card.Initialization
            Assert.Equal(types.Split(" "c), card.Endpoints.Select(Function(e) e.Type.ToString()))
            Assert.Equal(uri, (Await card.GetContactEndpointAsync(ContactCallType.Smart)).Uri)
            Assert.Equal(If(uri.StartsWith("sip:"), uri, Nothing), card.LyncEndpoint?.Uri)
            Assert.Equal(String.Format(otherPhone, n), card.OtherPhoneDisplay)
            card.RemoveEventHandlers()
        End Using
    End Function

    ' A contact's related people are the organization chart the Lync client gives: the direct manager, the managers above,
    ' the manager's other reports and the contact's own reports; a contact with no manager and no reports has none.
    <Fact>
    Public Async Function RelatedPeople_ListTheContactsOrganizationChart() As Task
        Dim id = Guid.NewGuid().ToString("N"), cm = LyncClient.GetClient().ContactManager
        Dim person = Function(name As String) cm.GetContactByUri($"sip:{name}.{id}@example.test")
        person("lead").SetManager(person("head"))
        person("dev").SetManager(person("lead"))
        person("peer").SetManager(person("lead"))
        person("intern").SetManager(person("dev"))
        Using store As New TempStore()
            For Each chart In {(Name:="dev", Lists:={"lead", "head", "peer", "intern"}), (Name:="solo", Lists:={"", "", "", ""})}
                Dim card = Await store.Main.GetContact(person(chart.Name).Uri)
                Await card.Initialization
                Dim shown = Function() {card.ListOfManagers, card.ListOfManagersManager, card.ListOfPeers, card.ListOfDirectReports}.
                    Select(Function(l) If(l Is Nothing, "?", String.Join(" ", l.Select(Function(c) c.Uri.Substring(4).Split("."c)(0))))).ToArray()
                Await TempStore.WaitFor(Function() shown().SequenceEqual(chart.Lists))
                Assert.Equal(chart.Lists, shown())
            Next
        End Using
    End Function

    ' A contact from an outside list calls at its work and mobile numbers, a smart call at work.
    <Fact>
    Public Async Function ExternalContactCard_ShowsItsWorkAndMobileNumbers() As Task
        Using store As New TempStore()
            Dim card As New ContactViewModel(New ContactExternal_CSV With {.DisplayName = "Eve", .SipAddress = $"sip:{Guid.NewGuid():N}@example.test",
                                                                           .WorkPhone = "+1 555 0100", .MobilePhone = "+1 555 0199"}, store.Main)
            card.InitializeLyncContactAndPropertiesFromContactExternal(Threading.CancellationToken.None)
            Await card.Initialization
            Dim smart = Await card.GetContactEndpointAsync(ContactCallType.Smart)
            Assert.Equal({"WorkPhone", "MobilePhone"}, card.Endpoints.Select(Function(e) e.Type.ToString()))
            Assert.Equal({"tel:+15550100", "tel:+15550199", "tel:+15550100"}, {card.WorkPhone, card.MobilePhone, smart.Uri})
            card.RemoveEventHandlers()
        End Using
    End Function

    ' A saved search added to the shortcuts becomes a group of the group list; removed, its group goes.
    <Fact>
    Public Async Function SavedSearch_AddedToTheShortcuts_IsListedAsAGroup() As Task
        Using store As New TempStore()
            Dim shortcuts = AttendantPro.My.Settings.QASCollection
            Dim search As New LyncShortcut_ShortcutMenu With {.Name = "Sales", .Action = New SavedSearch With {.SearchString = "sales"}}
            Dim listed = Function() store.Main.ContactGroups.OfType(Of SavedSearchContactGroup)().Any(Function(g) g.LyncContactGroup Is search)
            shortcuts.Add(search)
            Try
                Await TempStore.WaitFor(listed)
            Finally
                shortcuts.Remove(search)
            End Try
            Await TempStore.WaitFor(Function() Not listed())
        End Using
    End Function

    ' A saved search's group IM goes to its members with a Lync address; a member of a contact file known only by name (the
    ' Lync client has no contact to look up for it) is left out, not the whole IM.
    <Fact>
    Public Async Function SavedSearchGroupIM_GoesToTheMembersWithALyncAddress() As Task
        Dim amy = $"sip:amy.{Guid.NewGuid():N}@example.test"
        Using store As New TempStore(), kept As New KeptSettings(ContactFileSettings)
            Dim was = ExternalList.GetValue(store.Main)
            Try
                Await ImportContactFile(store, "DisplayName,SipAddress,Department", "Zed Name,,Desk", $"Amy Lee,{amy},Desk")
                Dim group As New SavedSearchContactGroup(New LyncShortcut_ShortcutMenu With {.Name = "Desk", .Action = New SavedSearch With {.SearchString = "department:(desk)"}}, store.Main)
                Dim members = CType(group.ContactList, ContactSearchListViewModelV2)
                Await TempStore.WaitFor(Function() Not members.IsSearching AndAlso members.ListofContactViewModels.Count = 2)
                Assert.Equal({amy}, Await group.GetGroupIM_URIList())
            Finally
                ExternalList.SetValue(store.Main, was)
            End Try
        End Using
    End Function

    ' The group menu (as the Lync client's group events reach the program): a new group shows selected and open for renaming,
    ' the name typed renames the Lync group, and removing it takes it off the list.
    <Fact>
    Public Async Function GroupMenu_AddsRenamesAndRemovesAGroup() As Task
        Using store As New TempStore()
            Dim main = store.Main, cm = LyncClient.GetClient().ContactManager, before = cm.Groups.ToList(), selected = main.SelectedGroup
            ' The group list changes on the dispatcher's thread, so it is read there, as the window reads it.
            Dim shown = Function() System.Windows.Application.Current.Dispatcher.Invoke(Function() main.ContactGroups.OfType(Of LyncContactGroup)().Where(Function(g) Not before.Contains(g.Group)).ToList())
            Try
                Dim existing As New LyncContactGroup(before(0), main)
                existing.AddGroup.Execute(Nothing)
                Await TempStore.WaitFor(Function() shown().Count = 1)
                Dim made = shown().Single()
                Assert.StartsWith("New Group", made.GroupName)
                Assert.True(made.IsRenaming)
                Assert.Same(made, main.SelectedGroup)
                Dim name = $"Front desk {Guid.NewGuid():N}"
                made.GroupName = name
                Await TempStore.WaitFor(Function() made.Group.Name = name)
                Assert.False(made.IsRenaming)
                made.RemoveGroup.Execute(Nothing)
                Await TempStore.WaitFor(Function() shown().Count = 0)
                Assert.False(cm.Groups.Contains(made.Group))
            Finally
                For Each g In cm.Groups.Except(before).ToList()
                    cm.EndRemoveGroup(cm.BeginRemoveGroup(g, Nothing, Nothing))
                Next
                main.SelectedGroup = selected
            End Try
        End Using
    End Function

    ' A contact view model made from a dispatcher and a Lync contact reads from its cache what its load stored there.
    <Fact>
    Public Sub ContactFromTheDispatcher_ReadsItsCachedExtensionsAndLocation()
        Dim contact = TheProgram.Main.client.ContactManager.GetContactByUri("sip:someone@example.test")
        Dim cvm As New ContactViewModel(System.Windows.Application.Current.Dispatcher, contact)
        Assert.False(cvm.Contains("1234"))
        Assert.Null(cvm.AutomaticLocation)
    End Sub
End Class
