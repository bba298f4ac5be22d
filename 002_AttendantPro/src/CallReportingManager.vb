' Keeps today's call detail reports in memory for the statistic bindings, and moves each logged
' call through the local database and then into a local CSV file and an optional network CSV file.
' The constructor loads today's rows from the local CSV. It then does one of two things: a
' one-time copy of the whole CSV into the database, or a load of database records still missing a
' CSV write into the shared CallLogs queue, followed by starting the writer. LogCall adds a call
' to CDRList, stores it in the database, queues it and restarts the writer.
' WriteCallLogsToNetworkTask walks the queue, sets each Written flag as targets succeed, drops
' fully written records and saves the flags back to the database. The dashboard command opens the
' workbook, downloading it and pointing its data connection at the local CSV when it is missing.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Windows.Input
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports CsvHelper
Imports MicroMvvm
Imports Nito.AsyncEx
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports Newtonsoft.Json
Imports TalsaRen.Model
Imports System.Collections.Immutable

''' <summary>
''' Has a private constructor, so the only instance comes from Current; ObservableObject supplies
''' the RaisePropertyChanged that the statistic properties depend on.
''' </summary>
Public NotInheritable Class CallReportingManager
    Inherits ObservableObject

#Region "Constants"
    ''' <summary>
    ''' Combined with the CDR folder to give the local CSV that is read at startup, copied into the
    ''' database during the upgrade, and appended to by the writer.
    ''' </summary>
    Private Const filename As String = "AttendantPro_CallDetails.csv"
    ''' <summary>
    ''' The workbook lives next to the local CSV and is downloaded to this location when it is not
    ''' there.
    ''' </summary>
    Private Const dashboardname As String = "Dashboard.xlsx"
#End Region

#Region "Variables"
    Private Shared manager As CallReportingManager
    ''' <summary>
    ''' Links CDRList changes to the statistic properties; each statistic getter registers its own
    ''' chain, and the default call set in the constructor raises PropertyChanged for the dependent
    ''' property name.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As New NotificationChainManager
    ''' <summary>
    ''' Shared by the startup load and every statistic; Today is read on each evaluation, so records
    ''' kept in CDRList past midnight stop counting without being removed.
    ''' </summary>
    Private CallHappenedToday As Func(Of CallDetailReport, Boolean)
    Private Shared ReadOnly _syncLock As New Object
    Private Shared logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
#End Region

#Region "Singleton"
    ''' <summary>
    ''' The outer check skips the lock once the instance exists; the inner check makes sure that two
    ''' threads racing on first access construct only one instance.
    ''' </summary>
    Public Shared ReadOnly Property Current As CallReportingManager
        Get
            If manager Is Nothing Then
                SyncLock _syncLock
                    If manager Is Nothing Then
                        manager = New CallReportingManager
                    End If
                End SyncLock
            End If

            Return manager
        End Get
    End Property
#End Region

#Region "Properties"
    Private Shared ReadOnly Property CDRFilePath As String
        Get
            ' Computed on each read, so it follows whatever LyncHelpers.GetFolderPath_CDR returns
            ' at that moment.
            Return Path.Combine(LyncHelpers.GetFolderPath_CDR, filename)
        End Get
    End Property
    Private Shared ReadOnly Property DashboardPath As String
        Get
            Return Path.Combine(LyncHelpers.GetFolderPath_CDR, dashboardname)
        End Get
    End Property
    ''' <summary>
    ''' Exposed as a field so LogCall can swap it atomically with ImmutableInterlocked.Update; the
    ''' list is immutable, so readers always see a complete snapshot.
    ''' </summary>
    Private _cdrList As System.Collections.Immutable.IImmutableList(Of CallDetailReport)
    ''' <summary>
    ''' Only this class can replace the list; raising CDRList here is what, through the notification
    ''' chains, raises every statistic below.
    ''' </summary>
    Public Property CDRList As System.Collections.Immutable.IImmutableList(Of CallDetailReport)
        Get
            Return _cdrList
        End Get
        Private Set(value As System.Collections.Immutable.IImmutableList(Of CallDetailReport))
            _cdrList = value
            RaisePropertyChanged("CDRList")
        End Set
    End Property
    Public ReadOnly Property TotalCallsToday As Integer
        Get
            ' CreateOrGet returns the same chain on later reads, so registration effectively
            ' happens once; until this getter is first read, CDRList changes do not raise
            ' TotalCallsToday.
            myNotificationChainManager.CreateOrGet("TotalCallsToday").
                Configure(Function(cn) cn.On(Function() CDRList)).
                Finish()
            Return CDRList.Where(CallHappenedToday).Count
        End Get
    End Property
    ''' <summary>
    ''' Mean ring time of today's calls in whole seconds, using Math.Round's default banker's
    ''' rounding: rings of 3, 4 and 8 s give 5, while 2 and 3 s give 2.5, which rounds to 2. An
    ''' empty set returns 0 instead of calling Average, which throws on an empty sequence.
    ''' </summary>
    Public ReadOnly Property AvgTimeToAnswer As Double
        Get
            myNotificationChainManager.CreateOrGet("AvgTimeToAnswer").
                Configure(Function(cn) cn.On(Function() CDRList)).
                Finish()
            Dim filtered = CDRList.Where(CallHappenedToday)
            If filtered.Count > 0 Then
                Return System.Math.Round(filtered.Average(Function(cdr) cdr.RingTime.TotalSeconds), 0)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property AvgTimeToTransfer As Double
        Get
            myNotificationChainManager.CreateOrGet("AvgTimeToTransfer").
                Configure(Function(cn) cn.On(Function() CDRList)).
                Finish()
            ' Only calls with an ActionTaken count, and the value averaged is each call's whole
            ' CallLength, not a separate transfer interval.
            Dim filtered = CDRList.Where(CallHappenedToday).Where(Function(cdr) Not String.IsNullOrEmpty(cdr.ActionTaken))
            If filtered.Count > 0 Then
                Return System.Math.Round(filtered.Average(Function(cdr) cdr.CallLength.TotalSeconds), 0)
            Else
                Return 0
            End If

        End Get
    End Property
    Public ReadOnly Property AvgTimeOnHold As Double
        Get
            myNotificationChainManager.CreateOrGet("AvgTimeOnHold").
                Configure(Function(cn) cn.On(Function() CDRList)).
                Finish()
            ' Calls that were never held are excluded, so holds of 0, 10 and 20 s average 15
            ' rather than 10.
            Dim filtered = CDRList.Where(CallHappenedToday).Where(Function(cdr) cdr.HoldTime > TimeSpan.Zero)
            If filtered.Count > 0 Then
                Return System.Math.Round(filtered.Average(Function(cdr) cdr.HoldTime.TotalSeconds), 0)
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property AvgCallLength As Double
        Get
            myNotificationChainManager.CreateOrGet("AvgCallLength").
                Configure(Function(cn) cn.On(Function() CDRList)).
                Finish()
            ' Covers all of today's calls, with the same empty-set guard and rounding as
            ' AvgTimeToAnswer.
            Dim filtered = CDRList.Where(CallHappenedToday)
            If filtered.Count > 0 Then
                Return System.Math.Round(filtered.Average(Function(cdr) cdr.CallLength.TotalSeconds), 0)
            Else
                Return 0
            End If

        End Get
    End Property
    Private _downloadDashboardTask As INotifyTaskCompletion(Of Boolean)
    ''' <summary>
    ''' Lets the view bind to the completion state and result of the latest dashboard open; each
    ''' command run replaces it.
    ''' </summary>
    Public Property DownloadDashboardTask As INotifyTaskCompletion(Of Boolean)
        Get
            Return _downloadDashboardTask
        End Get
        Set(value As INotifyTaskCompletion(Of Boolean))
            _downloadDashboardTask = value
            RaisePropertyChanged("DownloadDashboardTask")
        End Set
    End Property
#End Region

#Region "Constructor"
    Private Sub New()
        ' Must be assigned before the CSV load below, which filters through it.
        CallHappenedToday = Function(cdr) cdr.StartDateTime.Date = Today
        ' Observe subscribes to this object's PropertyChanged, and the default call turns each
        ' watched change into a PropertyChanged for the dependent statistic.
        myNotificationChainManager.Observe(Me)
        myNotificationChainManager.AddDefaultCall(Sub(sender As Object, notifyingProperty As String, dependentProperty As String)
                                                      RaisePropertyChanged(dependentProperty)
                                                  End Sub)
        ' Read CDR from CSV
        Try
            ' Starts empty so the statistics never see Nothing, whether the file is missing or the
            ' read fails partway.
            CDRList = ImmutableList.Create(Of CallDetailReport)
            If My.Computer.FileSystem.FileExists(CDRFilePath) Then
                Using reader As New StreamReader(CDRFilePath)
                    Using csv As New CsvReader(reader)
                        csv.Context.ClearCache(Caches.ReadRecord)
                        ' GetRecords is lazy, so parsing and filtering both happen inside AddRange
                        ' while the reader is open; AddRange returns a new list, so an exception
                        ' mid-read leaves CDRList empty rather than partly filled.
                        CDRList = CDRList.AddRange(csv.GetRecords(Of CallDetailReport).Where(CallHappenedToday))
                    End Using
                End Using
            End If

        Catch ex As Exception
            logger.Error(ex, "Error reading CDR to csv file at {0}", CDRFilePath)
        End Try

        CallLogs = ImmutableList(Of CallDetailRecord).Empty

        ' Before the upgrade flag is set, an existing CSV is copied wholesale into the database in
        ' the background, with every Written flag True; nothing is queued and the writer is not
        ' started on this path.
        If Not My.Settings.UpgradedCsvToDatabase AndAlso File.Exists(CDRFilePath) Then
            Task.Run(AddressOf LoadAndUpgradeCsvLogsTask)
        Else
            Try
                ' Task.Run unwraps the task returned by the async loader, so the continuation
                ' starts the writer only after the unsaved records are in CallLogs; the loader
                ' catches its own errors, so the writer still starts when loading fails.
                Dim databaseTask As Task = Task.Run(AddressOf LoadDatabaseCallLogsTask)
                databaseTask.ContinueWith(Sub() StartWriteCallRecord())
                ' Waited for, so the call LogCall is storing is not also loaded back as unsaved and queued twice.
                databaseTask.Wait()
            Catch ex As Exception
                logger.Error(ex, "An error occurred while trying to load unsaved call records from the database and continue to write call record.")
            End Try

        End If
    End Sub

#End Region

#Region "Commands"
    Private Sub OpenDashboardExecute()
        ' Each run starts a fresh open-or-download task and publishes it for binding.
        DownloadDashboardTask = NotifyTaskCompletion.Create(OpenCDRDashboard())
    End Sub
    Private Function CanOpenDashboardExecute() As Boolean
        Return True
    End Function
    Public ReadOnly Property OpenDashboard As ICommand
        Get
            ' A new RelayCommand is built on every read; CanOpenDashboardExecute keeps it always
            ' enabled.
            Return New RelayCommand(AddressOf OpenDashboardExecute, AddressOf CanOpenDashboardExecute)
        End Get
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' Points the dashboard's data connection at this machine's CSV by rewriting the sourceFile
    ''' attribute inside the extension list of each connection with the matching name. The document
    ''' is opened editable, so the change is saved when the Using block disposes it. Returns True if
    ''' at least one matching connection had an extension list.
    ''' </summary>
    Private Function ResetDashboardConnection() As Boolean
        Dim success As Boolean = False
        Try
            ' Open the document that you wish to update, and get the ConnectionPart
            Using dashboardDocument As SpreadsheetDocument = SpreadsheetDocument.Open(DashboardPath, True)
                ' Get the existing connections
                Dim workbookConnections As Connections = dashboardDocument.WorkbookPart.ConnectionsPart.Connections

                ' Find the connection to edit
                Dim listOfConnections As Connection() = CType(workbookConnections, IEnumerable(Of OpenXmlElement)).
                    Where(Function(c) CType(c, Connection).Name = "AttendantPro_CallDetails").Cast(Of Connection)().ToArray()

                ' Connections without an extension list are skipped; if none has one, the result
                ' stays False.
                For Each item As Connection In listOfConnections
                    Dim extensions As ConnectionExtensionList = item?.ConnectionExtensionList
                    If extensions IsNot Nothing Then
                        ' Relies on the attribute sitting exactly three levels below the extension
                        ' list.
                        Dim extension = extensions.FirstChild.FirstChild.FirstChild
                        ' OpenXmlAttribute is a value type, so setting attr.Value alone does not
                        ' change the element; SetAttribute writes the new value back.
                        Dim attr = extension.GetAttribute("sourceFile", "")
                        attr.Value = CDRFilePath
                        extension.SetAttribute(attr)
                        success = True
                    End If
                Next
            End Using
        Catch ex As Exception
            logger.Error(ex, "Error reseting dashboard connection.")
            Return False
        End Try
        Return success
    End Function

    ''' <summary>
    ''' An empty path falls back to DashboardPath. Returns True only when the file exists and
    ''' Process.Start opens it with its associated application; a missing file or an exception gives
    ''' False.
    ''' </summary>
    Private Function TryOpenDashboard(Optional path As String = "") As Boolean
        Try
            Dim openPath = DashboardPath
            If Not String.IsNullOrEmpty(path) Then openPath = path
            If My.Computer.FileSystem.FileExists(openPath) Then
                Process.Start(openPath)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            logger.Error(ex, "Error opening dashboard.")
            Return False
        End Try
    End Function

#End Region

#Region "Logging"

    ''' <summary>
    ''' Shared queue of records still waiting for at least one write. Because it is immutable, the
    ''' writer can loop over one snapshot while LogCall and the loader replace the reference.
    ''' </summary>
    Private Shared _callLogs As IImmutableList(Of CallDetailRecord)
    Public Shared Property CallLogs As IImmutableList(Of CallDetailRecord)
        Get
            Return _callLogs
        End Get
        Set(value As IImmutableList(Of CallDetailRecord))
            _callLogs = value
        End Set
    End Property

    ''' <summary>
    ''' Log the call.
    ''' </summary>
    ''' <param name="cdr"></param>
    Public Shared Sub LogCall(ByVal cdr As CallDetailRecord)
        ' Order matters. The call goes into CDRList first, then the database, and is queued only
        ' if the database write succeeded. The writer is restarted in every case, so records
        ' queued earlier are retried. A Nothing argument is ignored.
        Try
            If cdr Is Nothing Then Return
            logger.Info(cdr)
            ' Update re-runs the lambda until the field swap succeeds without a concurrent change,
            ' so simultaneous calls keep each other's additions; because the setter is bypassed,
            ' the change is raised by hand below.
            ImmutableInterlocked.Update(Current._cdrList, Function(l) l.Add(New CallDetailReport(cdr)))
            ' Reading Current here constructs the singleton if this is the first use.
            Current.RaisePropertyChanged("CDRList")

            ' initialized to an empty list if we are starting off with an empty list or did not get any records from the database.
            ' This is needed as we still need to write records to the database continuously.
            If CallLogs Is Nothing Then
                CallLogs = ImmutableList.Create(Of CallDetailRecord)()
            End If

            'write to the local database
            Try
                Dim databaseWriteStopWatch As StopwatchWrapper = StopwatchWrapper.StartNew(logger)
                Dim updatedCdrDetailsTuple As Tuple(Of Boolean, ConversationHistoryViewModel) = WriteToDatabase(cdr)
                databaseWriteStopWatch.Stop()
                logger.Trace($"Time spent writing to database - {databaseWriteStopWatch.ElapsedMilliseconds}")
                ' A record whose database write failed is not queued, so it is neither added to
                ' the conversation history nor written to either CSV.
                If updatedCdrDetailsTuple.Item1 Then
                    MainViewModel.Current.AddConversationHistoryRecord(updatedCdrDetailsTuple.Item2)
                    logger.Trace("Added ConversationHistoryViewModel to MainViewModel collection.")
                    CallLogs = CallLogs.Add(cdr)
                Else
                    logger.Trace($"Unable to log to the local database Call - {cdr}")
                End If
            Catch ex As Exception
                logger.Error(ex, $"An error in the databaseTask of {NameOf(LogCall)} in {NameOf(CallReportingManager)}")
            End Try

            ' Runs even when the database write failed, so earlier queued records still get
            ' another pass.
            StartWriteCallRecord()
        Catch ex As Exception
            logger.Error(ex, "Error logging call")
        End Try
    End Sub

    ''' <summary>
    ''' A new writer pass starts only when none has run or the previous one has completed. A call
    ''' made while a pass is running does not start another, and records queued after that pass took
    ''' its snapshot wait for the next call.
    ''' </summary>
    Private Shared writeToNetwork As Task
    Public Shared Sub StartWriteCallRecord()
        ' No new pass is started while the application is shutting down.
        If Application.ShuttingDown Then Return
        If writeToNetwork Is Nothing OrElse writeToNetwork?.IsCompleted Then
            writeToNetwork = Task.Run(AddressOf WriteCallLogsToNetworkTask)
        End If
    End Sub

    ''' <summary>
    ''' The flag is set before the repository call, so the stored row already records itself as
    ''' written to the database. Returns a pair of a success flag and a history view model built
    ''' from the record, or False and Nothing on an exception.
    ''' </summary>
    Private Shared Function WriteToDatabase(ByVal cdr As CallDetailRecord) As Tuple(Of Boolean, ConversationHistoryViewModel)
        Try
            cdr.WrittenToDatabase = True
            MainViewModel.Current._repo.AddDbCallRecord(cdr)
            logger.Trace($"Successfully wrote Call Detail record to database. {cdr}")
            Return New Tuple(Of Boolean, ConversationHistoryViewModel)(True, HelperFunctions.CreateConversationHistory(cdr))
        Catch ex As Exception
            logger.Error(ex, "An error occurred while saving the call record to the database.")
            Return New Tuple(Of Boolean, ConversationHistoryViewModel)(False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Holds the result of the most recent header check.
    ''' </summary>
    Private Shared connectColumnExists As Boolean
    ''' <summary>
    ''' Appends one record. A missing file is created with a header row first. An existing file
    ''' lacking the Connected column is rewritten before appending, so old rows line up with the
    ''' current record layout. Any exception returns False, which leaves the caller's Written flag
    ''' unset for a retry.
    ''' </summary>
    Private Shared Function WriteToCsvFile(ByVal cdr As CallDetailReport, ByVal filePath As String) As Boolean
        Try
            Dim appendMode = True
            Dim writeHeader As Boolean
            If Not My.Computer.FileSystem.FileExists(filePath) Then ' if file does not exist, just create it and write the content
                logger.Debug("Creating new CDR file at {0}.", filePath)
                writeHeader = True
            Else
                connectColumnExists = DoesConnectedColumnExist(filePath)

                If Not connectColumnExists Then
                    ' Read the line, then append to the end of the line
                    Dim listOfLines As List(Of String) = File.ReadLines(filePath).Select(Function(line, index) If(index = 0, line + ",Connected", line + ",TRUE")).ToList()
                    File.WriteAllLines(filePath, listOfLines)
                    logger.Trace($"Successfully upgraded the CDR csv file to have the Connected column in it. Path - {filePath}")
                End If
            End If
            ' Append mode creates the file when it does not exist yet, so new and existing files
            ' take the same path.
            Using writer As New StreamWriter(filePath, appendMode)
                Using csv As New CsvWriter(writer)
                    If writeHeader Then
                        logger.Debug("Writing header to CDR csv file at {0}.", filePath)
                        csv.WriteHeader(Of CallDetailReport)()
                        csv.NextRecord()
                    End If
                    csv.WriteRecord(cdr)
                    csv.NextRecord()
                    logger.Trace($"Successfully wrote to CDR csv file. Call Id - {cdr.CallID} Path - {filePath}")
                    Return True
                End Using
            End Using
        Catch ex As Exception
            logger.Error(ex, "Error writing CDR to csv file at {0}", filePath)
            Return False
        End Try
    End Function

    Private Shared Function DoesConnectedColumnExist(filePath As String) As Boolean
        Using csv As New CsvReader(New StreamReader(filePath))
            csv.Read()
            csv.ReadHeader()
            Dim headerList = csv.Context.HeaderRecord.ToList()
            ' The match is exact and case-sensitive against the first row of the file.
            Return headerList.Any(Function(c) c = "Connected")
        End Using
    End Function

#End Region

#Region "Tasks"

    ''' <summary>
    ''' Tries the existing workbook first. If that fails and a download URL is configured, the
    ''' workbook is downloaded to DashboardPath, its connection is repointed, and the open is tried
    ''' again. With an empty URL, the failed first result is returned without downloading.
    ''' </summary>
    Private Async Function OpenCDRDashboard() As Task(Of Boolean)
        Try
            Dim success = TryOpenDashboard()
            If success OrElse String.IsNullOrEmpty(My.Settings.CDRDashboardDownloadURL) Then Return success ' Return if we opened the dashboard
            Try
                Using myWebClient As New WebClient()
                    Await myWebClient.DownloadFileTaskAsync(My.Settings.CDRDashboardDownloadURL, DashboardPath)
                End Using
            Catch exInner As Exception
                logger.Error(exInner, "Error downloading dashboard.")
                AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New GenericAlertMessage($"Cannot download dashboard. Please verify you can access {My.Settings.CDRDashboardDownloadURL}", "", True))
                ' The failed file is removed so a later run downloads again instead of opening a
                ' partial workbook.
                My.Computer.FileSystem.DeleteFile(DashboardPath)
            End Try
            ' Repointing is skipped for an empty file.
            If My.Computer.FileSystem.FileExists(DashboardPath) AndAlso My.Computer.FileSystem.GetFileInfo(DashboardPath).Length > 0 Then
                ResetDashboardConnection()
            End If
            ' The result is whatever the second open attempt returns, whether or not repointing
            ' succeeded.
            Return TryOpenDashboard()
        Catch ex As Exception
            logger.Error(ex, "Error opening or getting dashboard.")
            Return False
        End Try
    End Function

#End Region

#Region "Tasks"

    ''' <summary>
    ''' Copies every row of the CSV, from all days and not just today, into the database in one
    ''' call, with all Written flags True so these rows are never queued for rewriting. The upgrade
    ''' flag is set only after the insert completes, so a failure leaves it False and the next start
    ''' retries the whole upgrade.
    ''' </summary>
    Private Shared Async Function LoadAndUpgradeCsvLogsTask() As Task
        Try
            Using csv As New CsvReader(New StreamReader(CDRFilePath))
                Dim csvReaderStopWatch As StopwatchWrapper = StopwatchWrapper.StartNew(logger)
                logger.Trace("Start upgrade of csv to database")
                ' ToList reads the full file while the reader is still open.
                Dim lstCallDetailReport As List(Of CallDetailReport) = csv.GetRecords(Of CallDetailReport)().ToList
                ' add all the loaded call logs into the database
                Await MainViewModel.Current._repo.AddRangeOfCallRecordsAsync(lstCallDetailReport.Select(Function(c)
                                                                                                           Return New CallDetailRecord With {
                                                                                                               .ActionTaken = c.ActionTaken,
                                                                                                               .ActionTargetUri = c.ActionTargetUri,
                                                                                                               .AttendantUser = c.AttendantUser,
                                                                                                               .CallDirection = c.CallDirection,
                                                                                                               .CalleeName = c.CalleeName,
                                                                                                               .CalleeUri = c.CalleeUri,
                                                                                                               .CallerName = c.CallerName,
                                                                                                               .CallerUri = c.CallerUri,
                                                                                                               .CallIdentification = c.CallID,
                                                                                                               .CallLength = c.CallLength,
                                                                                                               .Connected = c.Connected,
                                                                                                               .EndDateTime = c.EndDateTime,
                                                                                                               .HoldTime = c.HoldTime,
                                                                                                               .RingTime = c.RingTime,
                                                                                                               .StartDateTime = c.StartDateTime,
                                                                                                               .TenantDomain = c.TenantDomain,
                                                                                                               .TransferredBy = c.TransferredBy,
                                                                                                               .TransferredByType = c.TransferredByType,
                                                                                                               .WrittenToDatabase = True, ' Mark as written to database
                                                                                                               .WrittenToLocalCsv = True, ' Mark as written to local csv file
                                                                                                               .WrittenToNetworkCsv = True ' Mark as written to network csv file
                                                                                                           }
                                                                                                       End Function).ToList())
                ' Change the settings.UpgradedCsvToDatabase to True.
                My.Settings.UpgradedCsvToDatabase = True
                csvReaderStopWatch.Stop()
                logger.Trace($"Time spent in Csv upgrade time - {csvReaderStopWatch.ElapsedMilliseconds}")
            End Using
        Catch ex As Exception
            logger.Error(ex, "An error occurred while trying to upgrade the csv call details in to the database.")
        End Try
    End Function

    Private Shared Async Function LoadDatabaseCallLogsTask() As Task
        Try
            Dim loadUnsavedCallRecordsStopWatch As StopwatchWrapper = StopwatchWrapper.StartNew(logger)
            logger.Trace("Start loading unsaved call logs.")
            ' Get the list of unsaved call records.
            Dim lstCallDetailRecords As List(Of CallDetailRecord) = Await MainViewModel.Current._repo.LoadDbCallRecordsAsync(Function(c) c.WrittenToNetworkCsv = False OrElse c.WrittenToLocalCsv = False)

            loadUnsavedCallRecordsStopWatch.Stop()
            logger.Trace($"Time spent loading unsaved logs - {loadUnsavedCallRecordsStopWatch.ElapsedMilliseconds}")

            ' Loop through the list of unsaved and add it to the CallLogs
            If lstCallDetailRecords.Count > 0 Then
                For Each dbCallRecord As CallDetailRecord In lstCallDetailRecords
                    ' Adds to the shared queue before the constructor's continuation starts the
                    ' writer.
                    CallLogs = CallLogs.Add(dbCallRecord)
                Next
            End If
        Catch ex As Exception
            logger.Error(ex, "An error occurred while trying to load unsaved call records from the database.")
        End Try
    End Function

    ' acts like a queue in nature. Writes items to Csv file
    Private Shared Async Function WriteCallLogsToNetworkTask() As Task
        ' Loops over CallLogs as it stood when the loop began; removals replace the shared
        ' reference and do not disturb the loop. For each record it tries the local CSV, then the
        ' network CSV, drops the record once all three flags are set, and saves the flags to the
        ' database.
        If CallLogs Is Nothing Then Return
        logger.Trace($"Entering body of Task - {NameOf(writeToNetwork)}")
        For Each cdr As CallDetailRecord In CallLogs
            ' Log to Csv file
            If Not cdr.WrittenToLocalCsv AndAlso My.Settings.EnableCDR Then ' If it has not been written to the Local csv file yet and we are logging CDR to csv file
                If WriteToCsvFile(New CallDetailReport(cdr), CDRFilePath) Then
                    cdr.WrittenToLocalCsv = True
                Else
                    logger.Trace($"Unable to log to local csv Call Id - {cdr.CallIdentification} Path - {CDRFilePath}")
                End If

            ElseIf Not My.Settings.EnableCDR Then
                cdr.WrittenToLocalCsv = True
            End If
            If Not cdr.WrittenToNetworkCsv AndAlso My.Settings.EnableCDR Then ' If it has not been written to the network Csv file yet and we are logging CDR to csv file
                If String.IsNullOrWhiteSpace(My.Settings.CallReportingsFolderPath) Then
                    ' An empty folder setting means there is no network target, so this write
                    ' counts as done.
                    cdr.WrittenToNetworkCsv = True
                ElseIf Not Directory.Exists(My.Settings.CallReportingsFolderPath) Then ' Network is not there, cannot write to it, will try later
                    ' The flag stays False, so the record stays queued and is retried on the next
                    ' StartWriteCallRecord.
                    logger.Error($"Invalid Network path for the Call Reporting log. Path - {My.Settings.CallReportingsFolderPath}")
                Else ' Network is there. Is the file there?
                    Dim networkPath As String = Path.Combine(My.Settings.CallReportingsFolderPath, My.Settings.CallReportingsNetworkFileName)
                    If WriteToCsvFile(New CallDetailReport(cdr), networkPath) Then
                        cdr.WrittenToNetworkCsv = True
                    Else
                        logger.Trace($"Unable to log to network Call Id - {cdr.CallIdentification} Path - {networkPath}")
                    End If
                End If
            ElseIf Not My.Settings.EnableCDR Then
                cdr.WrittenToNetworkCsv = True
            End If
            ' Remove it from the list if we have successful written to the required locations
            If cdr.WrittenToLocalCsv AndAlso cdr.WrittenToDatabase AndAlso cdr.WrittenToNetworkCsv Then
                CallLogs = CallLogs.Remove(cdr)
            End If
            Try
                ' Runs for every record, including ones still queued, so partial progress such as
                ' local done but network pending survives a restart and LoadDatabaseCallLogsTask
                ' picks up only the unfinished records.
                Await MainViewModel.Current._repo.UpdateDbCallRecordAsync(cdr)
                logger.Trace($"Updated Written to properties in the database for the Call record - {cdr}")
            Catch ex As Exception
                logger.Error(ex, $"An error occurred while updating the call record. CallId - {cdr.CallIdentification}")
            End Try
        Next
    End Function

#End Region


End Class
