Imports AttendantPro
Imports Microsoft.Lync.Model
Imports TalsaRen.Repo

''' <summary>
''' The program as Application_Startup starts it, once for the whole run: the application with its data repository, then
''' a main window on MainViewModel.Current, made on the UI thread with the Lync client signed in, whose RefreshApp has run to
''' its end.
''' </summary>
Friend NotInheritable Class TheProgram
    Private Shared ReadOnly Started As New Lazy(Of MainViewModel)(AddressOf Start)
    Private Shared ReadOnly ImportTimer As Reflection.FieldInfo = GetType(MainViewModel).GetField("_galDownloadTimer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

    Public Shared ReadOnly Property Main As MainViewModel
        Get
            Return Started.Value
        End Get
    End Property

    Private Shared Function Start() As MainViewModel
        ' Mono can't make this list setting's empty default, which .NET reads as Nothing; the sign-in's contact import reads it.
        KeptSettings.Read("Search_DbSearchFilter")
        AttendantPro.My.Settings.PropertyValues("Search_DbSearchFilter").PropertyValue = Nothing
        ' Mono leaves the settings file empty for good when two threads save at once (the program's UI thread and a test's), so
        ' each save is made again under one lock.
        Dim saving As New Object()
        AddHandler AttendantPro.My.Settings.SettingsSaving, Sub(o, e)
                                                                If Threading.Monitor.IsEntered(saving) Then Return
                                                                e.Cancel = True
                                                                SyncLock saving
                                                                    AttendantPro.My.Settings.Save()
                                                                End SyncLock
                                                            End Sub
        Dim app As New AttendantPro.Application With {.DataRepository = New SqliteRepository(LyncHelpers.GetFolderPath_TalsaRen())}
        ' The main window is a plain one: the program's own MainWindow is WPF's to show.
        Dim started = app.Dispatcher.Invoke(Function()
                                                app.MainWindow = New System.Windows.Window With {.DataContext = MainViewModel.Current}
                                                Return MainViewModel.Current
                                            End Function)
        SignedInAsync(started, Nothing, Nothing).Wait()
        Return started
    End Function

    ''' <summary>
    ''' Waits for RefreshApp(SignedIn) to end. Its one await is the new self contact's initialization, whose continuation runs
    ''' the rest on the UI thread in one go: once SelfContactVM is new, a turn of the dispatcher finds it finished. Then waits
    ''' for the Exchange connection it began, which saves the personal contact folders it finds to the settings, and for the
    ''' contact import it began, which saves the address book's download time when one is due and ends by setting a new timer
    ''' for the next download (previousImport: ContactImport before the sign-in).
    ''' </summary>
    Public Shared Async Function SignedInAsync(main As MainViewModel, previousSelf As ContactViewModel, previousImport As Object) As Task
        Await TempStore.WaitFor(Function() main.SelfContactVM IsNot Nothing AndAlso main.SelfContactVM IsNot previousSelf)
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                             End Sub)
        Await EWSManager.Current.Initialization
        Await TempStore.WaitFor(Function() ContactImport(main) IsNot previousImport)
    End Function

    Public Shared Function ContactImport(main As MainViewModel) As Object
        Return ImportTimer.GetValue(main)
    End Function

    ''' <summary>The user signs out of the Lync client and in again; waits for the sign-in run to its end, where the sign-out alert goes.</summary>
    Public Shared Async Function SignOutAndInAsync() As Task
        Dim client = LyncClient.GetClient(), self = Main.SelfContactVM, import = ContactImport(Main)
        Await Task.Factory.FromAsync(AddressOf client.BeginSignOut, AddressOf client.EndSignOut, Nothing)
        Await Task.Factory.FromAsync(Function(cb, st) client.BeginSignIn(Nothing, Nothing, Nothing, cb, st), AddressOf client.EndSignIn, Nothing)
        Await SignedInAsync(Main, self, import)
        Await TempStore.WaitFor(Function() Not AlertMessageManager.Current.AlertMessages.OfType(Of LyncSignedOutAlertMessage)().Any())
    End Function
End Class

<Collection("AttendantPro.Application")>
Public Class StartTests
    ' Signing in (RefreshApp) sets up the own contact, checks the licence, lists the Lync groups and the stored calls and
    ' takes up the calls that ring in; signing out clears the groups and the history and shows the signed-out alert.
    <Fact>
    Public Async Function SignInAndOut_SetUpAndClearTheProgram() As Task
        Dim client = LyncClient.GetClient()
        Using calls As New Calls()
            Dim store = calls.Store, main = store.Main, self = main.SelfContactVM, import = TheProgram.ContactImport(main)
            Dim signedOutAlert = Function() AlertMessageManager.Current.AlertMessages.OfType(Of LyncSignedOutAlertMessage)().Any()
            Await store.Repo.AddRangeOfCallRecordsAsync({New TalsaRen.Model.CallDetailRecord With {.CallIdentification = "stored", .CalleeUri = "sip:stored@example.test",
                                                                                                  .CallDirection = "OUT", .StartDateTime = Date.Now, .WrittenToLocalCsv = True, .WrittenToNetworkCsv = True}})
            Await Task.Factory.FromAsync(AddressOf client.BeginSignOut, AddressOf client.EndSignOut, Nothing)
            Assert.Empty(main.ContactGroups.Cast(Of Object)())
            Assert.Empty(main.ConversationHistoryList)
            Assert.True(signedOutAlert())

            Await Task.Factory.FromAsync(Function(cb, st) client.BeginSignIn(Nothing, Nothing, Nothing, cb, st), AddressOf client.EndSignIn, Nothing)
            Await TheProgram.SignedInAsync(main, self, import)
            Assert.Equal(client.Self.Contact.Uri, main.SelfContactVM.Uri)
            Assert.False(main.AuthKeyVM_AttendantPro.Registered)
            Assert.Equal(client.ContactManager.Groups, main.ContactGroups.OfType(Of LyncContactGroup)().Select(Function(g) g.Group))
            Assert.False(signedOutAlert())
            Await TempStore.WaitFor(Function() main.ConversationHistoryList.Any(Function(h) h.CallDetail.CallIdentification = "stored"))
            Dim ringing = client.ConversationManager.AddIncomingConversation("sip:caller@example.test")
            Assert.Contains(main.IncomingCalls, Function(c) c.LyncConversation Is ringing)
        End Using
    End Function

    ' With Teams groups on, a sign-in lists one group for each team the user has joined (as Graph gives them, at
    ' O365_GraphEndpoint), holding the team's members as contacts; a user in no team gets no Teams group.
    <Fact>
    Public Async Function SignIn_WithTeamsGroups_ListsTheJoinedTeams() As Task
        Dim client = LyncClient.GetClient(), main = TheProgram.Main, id = Guid.NewGuid().ToString("N")
        Dim user = client.Self.Contact.Uri.Substring(4), colleague = $"colleague.{id}@example.test"
        Using store As New TempStore(), kept As New KeptSettings("EnableTeamsGroups", "O365_GraphEndpoint", "O365OAuth_ClientID", "O365OAuth_RedirectURI"),
                graph As New GraphServer.GraphTestServer()
            Environment.SetEnvironmentVariable("GRAPH_BASE_URL", graph.BaseUrl & "/v1.0")
            Try
                Dim s = AttendantPro.My.Settings
                For Each name In {"O365OAuth_ClientID", "O365OAuth_RedirectURI"} ' Mono has saved them unread, as empty
                    s(name) = s.Properties(name).DefaultValue
                Next
                s.EnableTeamsGroups = True
                s.O365_GraphEndpoint = graph.BaseUrl & "/beta"
                graph.AddTeam("front", "Front desk", user, colleague)
                graph.AddTeam("sales", "Sales", colleague)
                Await TheProgram.SignOutAndInAsync() ' the Teams groups are listed before the sign-out alert goes
                Dim team = main.ContactGroups.OfType(Of TeamsContactGroup)().Single()
                Assert.Equal("Front desk", team.GroupName)
                Dim members = Function() team.ContactList.ListofContactViewModels.Select(Function(c) c.Uri).OrderBy(Function(u) u).ToArray()
                Await TempStore.WaitFor(Function() members().All(Function(u) u <> ""))
                Assert.Equal({"sip:" & colleague, "sip:" & user}.OrderBy(Function(u) u), members())

                graph.ClearTeams()
                graph.AddTeam("sales", "Sales", colleague)
                Await TheProgram.SignOutAndInAsync()
                Assert.Empty(main.ContactGroups.OfType(Of TeamsContactGroup)())
            Finally
                Environment.SetEnvironmentVariable("GRAPH_BASE_URL", Nothing)
            End Try
        End Using
    End Function
End Class
