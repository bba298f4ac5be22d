Imports System.IO
Imports AttendantPro
Imports TalsaRen.Model
Imports TalsaRen.Repo

''' <summary>
''' A store in a temp folder, handed to the started program as My.Application.DataRepository and as MainViewModel's
''' repository; Dispose gives both their repository back and removes the folder.
''' </summary>
Friend NotInheritable Class TempStore
    Implements IDisposable
    ''' <summary>
    ''' A new GUID folder per instance, so each test gets an empty database of its own.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Public ReadOnly Repo As SqliteRepository
    Public ReadOnly Main As MainViewModel = TheProgram.Main
    Private ReadOnly _app As AttendantPro.Application = CType(System.Windows.Application.Current, AttendantPro.Application)
    ''' <summary>
    ''' The repositories in use before this store are kept so Dispose can put them back.
    ''' </summary>
    Private ReadOnly _oldRepo As IRepository, _oldAppRepo As IRepository

    Sub New()
        Directory.CreateDirectory(Folder)
        Repo = New SqliteRepository(Path.Combine(Folder, "db"))
        ' Each old repository is read before it is replaced; reversing these steps would lose it.
        _oldAppRepo = _app.DataRepository
        _app.DataRepository = Repo
        _oldRepo = Main._repo
        Main._repo = Repo
    End Sub

    ''' <summary>
    ''' Checks the condition every 50 ms up to 200 times, about 10 seconds, calling retry between
    ''' tries; the final Assert turns a timeout into a failing test.
    ''' </summary>
    Public Shared Async Function WaitFor(condition As Func(Of Boolean), Optional retry As Action = Nothing) As Task
        For i = 1 To 200
            If condition() Then Return
            retry?.Invoke()
            Await Task.Delay(50)
        Next
        Assert.True(condition())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores both repositories before the folder is deleted, so the program stops using the
        ' temp database first.
        Main._repo = _oldRepo
        _app.DataRepository = _oldAppRepo
        ' Work the program left running in the background may still be writing here; the temp folder may stay.
        Try
            ' Only an IOException is ignored; any other exception from the delete still reaches
            ' the test.
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

<Collection("AttendantPro.Application")>
Public Class RepositoryTests
    <Fact>
    Public Async Function ConversationHistory_LoadsTheNewestStoredCalls_SkipsBlankCallees_AndThoseShown() As Task
        Using store As New TempStore()
            ' The old maximum is kept and put back in the Finally.
            Dim s = AttendantPro.My.Settings, max = s.MaxConversationDetailsToShow
            Dim history = store.Main.ConversationHistoryList
            Try
                s.MaxConversationDetailsToShow = 3
                Dim now = Date.Now
                ' The offsets are hours from now: new 0, blank −1, mid −2, old −3. With a maximum
                ' of 3, the first fill takes new, blank and mid and drops blank for its empty
                ' callee; the second skips those already shown and adds old.
                Await store.Repo.AddRangeOfCallRecordsAsync({("old", "sip:a@example.test", -3), ("blank", "", -1), ("mid", "sip:b@example.test", -2), ("new", "sip:c@example.test", 0)}.
                    Select(Function(r) New CallDetailRecord With {.CallIdentification = r.Item1, .CalleeUri = r.Item2, .CallDirection = "OUT", .StartDateTime = now.AddHours(r.Item3)}))
                history.Clear()
                ' Ids are sorted so the assertions do not depend on the order items arrive in.
                Dim shown = Function() history.Select(Function(h) h.CallDetail.CallIdentification).OrderBy(Function(id) id).ToArray()
                store.Main.FillConversationHistoryList()
                Await TempStore.WaitFor(Function() history.Count >= 2)
                ' The extra wait gives any further item time to arrive, so too many items would
                ' fail the assertion.
                Await Task.Delay(200)
                Assert.Equal({"mid", "new"}, shown())
                store.Main.FillConversationHistoryList()
                Await TempStore.WaitFor(Function() history.Count >= 3)
                Await Task.Delay(200)
                Assert.Equal({"mid", "new", "old"}, shown())
            Finally
                history.Clear()
                s.MaxConversationDetailsToShow = max
            End Try
        End Using
    End Function

    <Fact>
    Public Async Function RemoveGALContacts_EmptiesTheAddressBookCacheOnly() As Task
        Using store As New TempStore()
            ' One contact of each kind goes in: address book, personal and public folder.
            Await store.Repo.SyncExtContactsToDb(New List(Of ContactExternal) From {
                New ContactExternal_GAL With {.EWSId = "g1", .DisplayName = "Gal"}, New ContactExternal_POC With {.EWSId = "p1", .DisplayName = "Personal"},
                New ContactExternal_PF With {.EWSId = "f1", .DisplayName = "Public"}}, False)
            ' Reads the first chunk of up to 10 contacts of each kind and counts it.
            Dim cached = Function() {store.Repo.LoadDbContactsChunked(Of ContactExternal_GAL)(0, 10, Function(c) True).Result.Count,
                                     store.Repo.LoadDbContactsChunked(Of ContactExternal_POC)(0, 10, Function(c) True).Result.Count,
                                     store.Repo.LoadDbContactsChunked(Of ContactExternal_PF)(0, 10, Function(c) True).Result.Count}
            Assert.Equal({1, 1, 1}, cached())
            store.Main.RemoveGALContacts.Execute(Nothing)
            ' The command finishes in the background, so the test polls until the address book
            ' count is 0.
            Await TempStore.WaitFor(Function() cached()(0) = 0)
            Assert.Equal({0, 1, 1}, cached())
        End Using
    End Function
End Class
