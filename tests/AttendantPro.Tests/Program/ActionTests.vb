Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports AttendantPro
Imports Microsoft.Lync.Model
Imports NLog
Imports RGSClient

''' <summary>The messages the given classes' loggers write until Dispose.</summary>
Friend NotInheritable Class LogCapture
    Implements IDisposable
    ''' <summary>
    ''' MemoryTarget keeps each rendered message in its Logs list. The layout renders only the
    ''' message text, so the assertions compare bare messages.
    ''' </summary>
    Private ReadOnly _target As New Targets.MemoryTarget With {.Layout = "${message}"}
    Private ReadOnly _rules As List(Of Config.LoggingRule)

    ''' <summary>
    ''' Adds one rule per given class, named by the class's full name, that sends every level from
    ''' Trace up to the shared target.
    ''' </summary>
    Sub New(ParamArray classes() As Type)
        _rules = classes.Select(Function(t) New Config.LoggingRule(t.FullName, LogLevel.Trace, _target)).ToList()
        _rules.ForEach(AddressOf LogManager.Configuration.LoggingRules.Add)
        ' Loggers that already exist keep their old configuration until this call, so without it
        ' they would write nothing to the capture.
        LogManager.ReconfigExistingLoggers()
    End Sub

    Public ReadOnly Property Lines As String()
        Get
            ' The list is copied under its lock because loggers can append from other threads
            ' while a test reads it.
            SyncLock _target.Logs
                Return _target.Logs.ToArray()
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the rule instances this capture added are removed, so other rules stay. The
        ' reconfiguration then stops existing loggers from writing to the capture.
        _rules.ForEach(Sub(r) LogManager.Configuration.LoggingRules.Remove(r))
        LogManager.ReconfigExistingLoggers()
    End Sub
End Class

<Collection("AttendantPro.Application")>
Public Class ActionTests
    ''' <summary>
    ''' Private instance or shared members, read and set by reflection below.
    ''' </summary>
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Static

    ''' <summary>Runs the action as its shortcut's hotkey does.</summary>
    Private Shared Sub RunShortcut(action As LyncAction)
        ' The shortcut list setting is swapped for a one-item list and restored in Finally, so the
        ' saved collection comes back even if executing the shortcut throws.
        Dim m = ShortcutManager.Current, s = AttendantPro.My.Settings, saved = s.QASCollection
        Dim shortcut As New LyncShortcut_ShortcutMenu With {.Name = "Test shortcut", .Hotkey = "Shift + Control + F9", .Action = action}
        Try
            s.QASCollection = New ObservableCollection(Of LyncShortcuts) From {shortcut}
            ' The hotkey is looked up by HotKeyNameUID, so the shortcut must already be in
            ' QASCollection when this runs.
            m.ExecuteHotkeyShortcut(shortcut.HotKeyNameUID)
        Finally
            s.QASCollection = saved
        End Try
    End Sub

    ' The call starts, connects and sends the shortcut's tones; the same shortcut again at once starts no second call.
    <Fact>
    Public Async Function CallContactShortcut_CallsTheAddressWithItsTones_OnceInQuickSuccession() As Task
        Using calls As New Calls(), log As New LogCapture(GetType(ConversationViewModel))
            ' A fresh GUID address means no conversation left by an earlier test can pass the
            ' placed filter.
            Dim uri = $"sip:{Guid.NewGuid():N}@example.test"
            Dim placed = Function() calls.Client.ConversationManager.Conversations.Where(Function(c) c.Participants.Any(Function(p) p.Contact.Uri = uri)).ToList()
            ' Tone lines are found by their exact log prefix, and the tone is the text after "To
            ' Lync: ". The 9 is that marker's length, so "… To Lync: #" gives "#".
            Dim tones = Function() log.Lines.Where(Function(l) l.StartsWith("SendDTMF  From User")).Select(Function(l) l.Substring(l.IndexOf("To Lync: ") + 9)).ToArray()
            Dim action As New CallContact With {.SipURI = uri, .DTMF = "1#"}
            RunShortcut(action)
            ' The second run comes at once, and Single below fails if it placed a second call.
            RunShortcut(action)
            ' The two tone lines expected are one for each character of "1#".
            Await TempStore.WaitFor(Function() tones().Length = 2)
            Assert.Equal({"1", "#"}, tones())
            Assert.Equal(Conversation.ModalityState.Connected, placed().Single().Modalities(Conversation.ModalityTypes.AudioVideo).State)
        End Using
    End Function

    <Fact>
    Public Async Function ChangePresenceShortcut_PublishesTheAvailability_TheOwnCardShowsIt() As Task
        Using store As New TempStore()
            ' The availability is read before the change so that Finally can publish it back.
            Dim self = LyncClient.GetClient().Self.Contact, was = self.GetContactInformation(ContactInformationType.Availability)
            Dim card As New ContactViewModel(self, store.Main)
            ' The card must finish initializing before the shortcut runs, or it could miss the
            ' change it is asserted to show.
            Await card.Initialization
            Try
                RunShortcut(New ChangePresence With {.Presence = ContactAvailability.DoNotDisturb})
                Await TempStore.WaitFor(Function() card.Availability = ContactAvailability.DoNotDisturb)
                Assert.Equal(ContactAvailability.DoNotDisturb, self.GetContactInformation(ContactInformationType.Availability))
            Finally
                card.RemoveEventHandlers()
                ' Runs even when an assertion fails: the card's handlers are detached and the
                ' earlier availability is republished.
                store.Main.SendPublishRequest(New Dictionary(Of PublishableContactInformationType, Object) From {{PublishableContactInformationType.Availability, was}})
            End Try
            ' Waits for the restored availability so that the next test starts from it.
            Await TempStore.WaitFor(Function() Equals(was, self.GetContactInformation(ContactInformationType.Availability)))
        End Using
    End Function

    ' Forwarding is changed through UCWA; a manager that has not signed in (none of this run has) changes nothing.
    <Fact>
    Public Sub ChangeCallForwardingShortcut_GoesToUcwa_NotSignedInChangesNothing()
        ' Sets UCWAManager's static manager field to Nothing, so the test does not use a manager
        ' that an earlier test left behind.
        GetType(UCWAManager).GetField("manager", Flags).SetValue(Nothing, Nothing)
        Using log As New LogCapture(GetType(UCWAManager), GetType(ChangeCallForwarding))
            RunShortcut(New ChangeCallForwarding With {.ForwardingType = ForwardingTypeEnum.Custom, .CustomDestination = "+15550147"})
            ' The three lines, in order: the action's entry, the manager's attempt, and the
            ' action's report that forwarding was not changed.
            Assert.Equal({"Execute ChangeCallForwarding Action - Custom +15550147", "Changing Forwarding: Custom; Custom Destination: +15550147",
                          "ChangeCallForwarding: forwarding was not changed to Custom."}, log.Lines)
        End Using
        ' Checked after the capture ends: running the shortcut did not initialize UCWA.
        Assert.False(UCWAManager.Current.UCWAInitialized)
    End Sub

    ' The program starts with the arguments; one that cannot start is logged and the shortcut menu goes on.
    <Theory>
    <InlineData("/bin/touch", True)>
    <InlineData("/nonexistent/program", False)>
    Public Async Function ExecuteShortcut_StartsTheProgramWithItsArguments(program As String, starts As Boolean) As Task
        ' A unique temp path. /bin/touch creates it, so its appearance shows that the argument
        ' reached the program.
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Try
            RunShortcut(New ExecuteURLorEXE With {.URLorEXE = program, .Arguments = file})
            ' A program that cannot start never creates the file, so there is nothing to wait for;
            ' a fixed 300 ms pause lets a late start show before the assertion.
            If starts Then Await TempStore.WaitFor(Function() IO.File.Exists(file)) Else Await Task.Delay(300)
            Assert.Equal(starts, IO.File.Exists(file))
        Finally
            ' File.Delete does not throw when the file is absent, so this cleanup serves both
            ' cases.
            IO.File.Delete(file)
        End Try
    End Function

    ' The main window's alert list: an alert kept single by its ID shows once however often it is raised, others each time;
    ' removing the type takes every alert of its ID, and an alert's own button dismisses it alone.
    <Fact>
    Public Sub Alerts_OneByIdOrEachTime_RemovedByType_DismissedOneByOne()
        Using store As New TempStore()
            Dim main = store.Main, alerts = AlertMessageManager.Current
            ' shown picks the manager's alerts by ID; tests narrows ID 0 to the test alert's
            ' message.
            Dim shown = Function(id As Integer) alerts.AlertMessages.Cast(Of AlertMessageBase)().Where(Function(a) a.ID = id).ToList()
            Dim tests = Function() shown(0).Where(Function(a) a.Message = "This is a test error").ToList()
            alerts.RemoveAlertMessageType(New LyncNotRegisteredAlertMessage())
            ' Counting first lets the test pass whatever test alerts earlier tests left on the
            ' list.
            Dim before = tests().Count
            main.AddTestAlert.Execute(Nothing)
            main.AddTestAlert.Execute(Nothing)
            ' Added twice, the ID 1001 alert is still listed once, and its DismissAlert cannot
            ' run.
            Assert.False(shown(1001).Single().DismissAlert.CanExecute(Nothing))
            ' The ID 0 test alert is added each time, so there are two more than before.
            Assert.Equal(before + 2, tests().Count)
            main.RemoveTestAlert.Execute(Nothing)
            ' RemoveTestAlert takes every alert of ID 1001.
            Assert.Empty(shown(1001))
            Dim first = tests()(0)
            ' The alert's own action removes that alert alone, so the count drops from before + 2
            ' to before + 1.
            first.AlertAction.Execute(Nothing)
            Assert.DoesNotContain(first, tests())
            Assert.Equal(before + 1, tests().Count)
            ' Dismisses the remaining test alerts so that later tests do not see them.
            tests().ForEach(Sub(a) a.AlertAction.Execute(Nothing))
        End Using
    End Sub
End Class
