Imports System.IO
Imports AttendantPro
Imports TalsaRen.Model

''' <summary>
''' Tests in one xUnit collection do not run in parallel. These tests share settings and the running
''' program with the other classes in this collection.
''' </summary>
<Collection("AttendantPro.Application")>
Public Class CallRecordTests
    Private Shared Function NewCall(id As String) As CallDetailRecord
        ' Each call is inbound, connected and two minutes long. The caller passes the ID, which
        ' starts with "call-" so that Rows counts it.
        Return New CallDetailRecord With {.CallIdentification = id, .CallDirection = "IN", .CallerName = "Caller", .CallerUri = "tel:+15550100",
            .CalleeName = "Desk", .CalleeUri = "sip:desk@example.test", .StartDateTime = Date.Now.AddMinutes(-2), .EndDateTime = Date.Now, .Connected = True}
    End Function

    ''' <summary>This test class's rows (calls other tests' conversations end may be written alongside).</summary>
    Private Shared Function Rows(lines As String()) As IEnumerable(Of String)
        ' The header and the "old-call" row do not start with "call-", so they fall outside Rows.
        Return lines.Where(Function(l) l.StartsWith("call-"))
    End Function

    ''' <summary>Logs one call with the CDR folder (under the roaming application data folder) and the network folder in a temp folder.</summary>
    Private Shared Async Function LogCallAsync(store As TempStore, cdr As CallDetailRecord, Optional localCsv As String() = Nothing, Optional networkCsv As String() = Nothing) As Task(Of String)
        ' The environment variable and four settings are saved here and restored in Finally,
        ' whether logging or the wait fails.
        Dim xdg = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim s = AttendantPro.My.Settings, enabled = s.EnableCDR, network = s.CallReportingsFolderPath, networkName = s.CallReportingsNetworkFileName, upgraded = s.UpgradedCsvToDatabase
        Try
            s.UpgradedCsvToDatabase = True
            ' On Unix, .NET places the application data folder under XDG_CONFIG_HOME, so
            ' GetFolderPath_CDR must be called after this line to land in the temp folder.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", store.Folder)
            Dim local = Path.Combine(LyncHelpers.GetFolderPath_CDR(), "AttendantPro_CallDetails.csv")
            ' Preset contents are written before logging so that the program finds existing files
            ' to append to or update.
            If localCsv IsNot Nothing Then File.WriteAllLines(local, localCsv)
            If networkCsv IsNot Nothing Then File.WriteAllLines(Path.Combine(store.Folder, "network.csv"), networkCsv)
            s.EnableCDR = True
            s.CallReportingsFolderPath = store.Folder
            s.CallReportingsNetworkFileName = "network.csv"
            CallReportingManager.LogCall(cdr)
            ' Waits until the store holds this call's record marked as written to both CSVs.
            ' StartWriteCallRecord is also handed to WaitFor.
            Await TempStore.WaitFor(Function() store.Repo.LoadDbCallRecordsAsync(Function(c) c.WrittenToLocalCsv AndAlso c.WrittenToNetworkCsv).Result.Any(Function(c) c.CallIdentification = cdr.CallIdentification),
                                    AddressOf CallReportingManager.StartWriteCallRecord)
            Return local
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", xdg)
            s.EnableCDR = enabled
            s.CallReportingsFolderPath = network
            s.CallReportingsNetworkFileName = networkName
            s.UpgradedCsvToDatabase = upgraded
        End Try
    End Function

    <Fact>
    Public Async Function LoggedCall_IsStoredAndWrittenAsOneRowUnderTheHeader_LocallyAndOnTheNetwork() As Task
        Using store As New TempStore()
            ' Logging a second call must add a row below the first, not rewrite the file.
            Await LogCallAsync(store, NewCall("call-1"))
            Dim local = Await LogCallAsync(store, NewCall("call-2"))
            ' Every stored record, not just the last one, must be marked as written to the
            ' database.
            Assert.All(Await store.Repo.LoadDbCallRecordsAsync(Function(c) True), Sub(c) Assert.True(c.WrittenToDatabase))
            For Each csv In {local, Path.Combine(store.Folder, "network.csv")}
                Dim lines = File.ReadAllLines(csv)
                ' Both files' headers end with the TransferredBy and Connected columns.
                Assert.EndsWith(",TransferredBy,Connected", lines(0))
                Assert.Equal({"call-1", "call-2"}, Rows(lines).Select(Function(r) r.Split(","c)(0)))
                ' The last row's Connected value is True, as set by NewCall.
                Assert.EndsWith(",True", Rows(lines).Last())
            Next
        End Using
    End Function

    <Fact>
    Public Async Function OlderNetworkCsvWithoutConnectedColumn_GetsTheColumnThenTheNewRow_AfterAnUpToDateLocalCsv() As Task
        Using store As New TempStore()
            ' An older header without the Connected column.
            Dim header = "CallID,TenantDomain,AttendantUser,CallerName,CallerUri,CalleeName,CalleeUri,StartDateTime,EndDateTime,CallLength,RingTime,HoldTime,ActionTaken,ActionTargetUri,CallDirection,TransferredByType,TransferredBy"
            Dim row = "old-call,,,,,,,1/2/2001 10:00:00 AM,1/2/2001 10:01:00 AM,00:01:00,00:00:05,00:00:00,,,IN,,"
            ' The local CSV already has the Connected column; the network CSV gets the old header
            ' and row.
            Dim local = Await LogCallAsync(store, NewCall("call-3"), {header & ",Connected", row & ",True"}, {header, row})
            ' The up-to-date local file keeps its first two lines unchanged.
            Assert.Equal({header & ",Connected", row & ",True"}, File.ReadAllLines(local).Take(2))
            Dim network = File.ReadAllLines(Path.Combine(store.Folder, "network.csv"))
            ' The network header gains Connected, and the old row gets TRUE in upper case, unlike
            ' the local file's True.
            Assert.Equal({header & ",Connected", row & ",TRUE"}, network.Take(2))
            ' Each file has exactly one "call-" row, the newly logged call-3.
            Assert.All({File.ReadAllLines(local), network}, Sub(lines) Assert.Single(Rows(lines)))
        End Using
    End Function
End Class
