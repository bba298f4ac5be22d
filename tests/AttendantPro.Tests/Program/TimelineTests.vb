Imports System.IO
Imports AttendantPro
Imports TalsaRen.Model
Imports TalsaRen.Repo

<Collection("AttendantPro.Application")>
Public Class TimelineTests
    <Fact>
    Public Async Function PastRunsAtStartAndThisRunAtShutdown_GoToTheCsvAndLeaveTheStore() As Task
        ' A new GUID-named folder holds both the test database and the timeline CSV; Finally
        ' deletes it with everything in it.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim repo As New SqliteRepository(Path.Combine(folder, "db"))
        Dim main = TheProgram.Main, app = CType(System.Windows.Application.Current, AttendantPro.Application), appRepo = app.DataRepository
        ' The application's repository is swapped for the empty one made here and put back in
        ' Finally.
        app.DataRepository = repo
        Dim s = AttendantPro.My.Settings, enabled = s.EnableAppTimeline, timelineFolder = s.AppTimelineFolderPath
        Try
            s.EnableAppTimeline = True
            s.AppTimelineFolderPath = folder
            ' A fixed past run, from 08:00 to 16:00, that cannot be confused with this run's
            ' records.
            Dim pastStart = New Date(2001, 2, 3, 8, 0, 0)
            repo.AddAppTimelineRecord(New AppTimelineRecord With {.UserSipAddress = "sip:past@example.test", .AppStartTime = pastStart, .AppEndTime = pastStart.AddHours(8)})
            Dim csvPath = Path.Combine(folder, "AttendantPro_AppTimeline.csv")

            ' Nothing but the constructor runs before these checks, so it is what moves the past
            ' record out of the store into a new CSV headed by the field names.
            Dim manager As New AppTimeLineManager()
            Assert.Empty(repo.LoadAppTimelineRecords())
            Dim lines = File.ReadAllLines(csvPath)
            Assert.Equal("UserSipAddress,AppStartTime,AppEndTime", lines(0))
            Assert.StartsWith("sip:past@example.test,", lines(1))

            manager.AddAppStartTime("sip:me@example.test", Date.Now)
            ' After this second call the store still holds only the first address, so a second
            ' start does not add a record.
            manager.AddAppStartTime("sip:again@example.test", Date.Now)
            Assert.Equal("sip:me@example.test", repo.LoadAppTimelineRecords().Single().UserSipAddress)

            ' After shutdown the CSV has three lines: header, past run, this run.
            Await manager.ShutDownApp()
            Assert.Empty(repo.LoadAppTimelineRecords())
            lines = File.ReadAllLines(csvPath)
            Assert.Equal(3, lines.Length)
            Assert.StartsWith("sip:me@example.test,", lines(2))
        Finally
            app.DataRepository = appRepo
            ' The shared CurrentAppTimeline is cleared so later code does not find this test's
            ' manager.
            AppTimeLineManager.CurrentAppTimeline = Nothing
            s.EnableAppTimeline = enabled
            s.AppTimelineFolderPath = timelineFolder
            Directory.Delete(folder, True)
        End Try
    End Function
End Class
