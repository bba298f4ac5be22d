' Records how long the application runs as timeline records and exports each one as a row of a CSV
' file. A single shared instance is created on first use of Current. When the feature setting is
' on, its constructor loads stored records, starts a one-minute timer that refreshes the current
' record's end time in the repository, and starts a background retry loop that exports the stored
' records. AddAppStartTime opens the current record, and ShutDownApp stamps its end time and
' exports it. Every export goes through WriteToCsvAndRemoveFromDbAsync, which serialises file
' writes with an async lock and deletes a record from the repository only after its row is
' appended.
Imports System.Collections.Immutable
Imports TalsaRen.Model
Imports CsvHelper
Imports MicroMvvm
Imports NLog
Imports Nito.AsyncEx
Imports Polly

Public NotInheritable Class AppTimeLineManager
    Inherits ObservableObject

#Region "Fields"
    ''' <summary>
    ''' The file name is fixed; only its folder comes from settings (see FilePath).
    ''' </summary>
    Private Const filename As String = "AttendantPro_AppTimeline.csv"
    Private Shared manager As AppTimeLineManager
    ''' <summary>
    ''' Kept in a shared field so the one-minute timer stays referenced for the life of the process;
    ''' a Threading.Timer with no reference can be collected and stop firing.
    ''' </summary>
    Private Shared timer As Threading.Timer
    Private Shared previousRecordsTimer As Threading.Timer
    ''' <summary>
    ''' Shared rather than instance state, so the timer callback and the shared helpers read the
    ''' same records as the singleton.
    ''' </summary>
    Private Shared _PreviousAppTimelines As IImmutableList(Of AppTimelineRecord)
    Private Shared _CurrentAppTimeline As AppTimelineRecord

    ''' <summary>
    ''' Guards only the creation of the singleton in Current.
    ''' </summary>
    Private Shared ReadOnly _syncLock As New Object()
    ''' <summary>
    ''' AsyncLock can be awaited inside async code, which SyncLock cannot; it serialises every CSV
    ''' append and repository delete.
    ''' </summary>
    Private Shared writeLock As AsyncLock = New AsyncLock()
    Private Shared logger As Logger = LogManager.GetCurrentClassLogger
#End Region

#Region "Properties"
    Public Shared ReadOnly Property Current As AppTimeLineManager
        Get
            ' Double-checked: the outer test skips the lock once the instance exists, and the
            ' inner test stops two threads that both saw Nothing from each building an instance.
            If IsNothing(manager) Then
                SyncLock _syncLock
                    If IsNothing(manager) Then
                        manager = New AppTimeLineManager()
                    End If
                End SyncLock
            End If
            Return manager
        End Get
    End Property

    Public Shared Property PreviousAppTimelines As IImmutableList(Of AppTimelineRecord)
        Get
            Return _PreviousAppTimelines
        End Get
        Set(value As IImmutableList(Of AppTimelineRecord))
            _PreviousAppTimelines = value
        End Set
    End Property

    Friend Shared Property CurrentAppTimeline As AppTimelineRecord
        Get
            Return _CurrentAppTimeline
        End Get
        Set(value As AppTimelineRecord)
            _CurrentAppTimeline = value
        End Set
    End Property


    Private Shared ReadOnly Property FilePath As String
        Get
            ' For example, a folder setting of C:\Data gives C:\Data\AttendantPro_AppTimeline.csv.
            Return IO.Path.Combine(My.Settings.AppTimelineFolderPath, filename)
        End Get
    End Property

#End Region

#Region "Constructors"
    Sub New()
        ' Starts empty so the list is never Nothing, even when the feature is off and nothing is
        ' loaded.
        PreviousAppTimelines = ImmutableList.Create(Of AppTimelineRecord)
        'load previous app timelines and if user has enabled the app timeline feature schedule a timer
        If My.Settings.EnableAppTimeline Then
            PreviousAppTimelines = PreviousAppTimelines.AddRange(My.Application.DataRepository.LoadAppTimelineRecords)
            'every minute the timer tick updates the current app end time
            timer = New Threading.Timer(Sub(f) UpdateAppEndTime(DateTime.Now), Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
            'every 60 seconds the outstanding processing of previous app timelines is retried until none are left
            Policy.HandleResult(Of Boolean)(Function(result) result).WaitAndRetryForeverAsync(Function(count) TimeSpan.FromSeconds(60)).ExecuteAsync(Async Function()
                                                                                                                          'when we set the app active timeline as complete remove from the list
                                                                                                                          For Each item In PreviousAppTimelines
                                                                                                                              ' For Each reads the immutable list once, so
                                                                                                                              ' reassigning PreviousAppTimelines inside the loop
                                                                                                                              ' does not disturb the enumeration; a record whose
                                                                                                                              ' write fails stays in the list for the next pass.
                                                                                                                              If Await WriteToCsvAndRemoveFromDbAsync(item) Then
                                                                                                                                  PreviousAppTimelines = PreviousAppTimelines.Remove(item)
                                                                                                                              End If
                                                                                                                          Next
                                                                                                                          ' True makes the policy, which handles a True
                                                                                                                          ' result, wait 60 seconds and run another pass; an
                                                                                                                          ' empty list returns False and ends the loop. The
                                                                                                                          ' constructor does not wait for this loop.
                                                                                                                          Return PreviousAppTimelines.Any
                                                                                                                      End Function)
        End If
    End Sub


#End Region

#Region "Public methods"
    Public Sub AddAppStartTime(userSipAddress As String, startTime As Date)
        'add app start time to list of app timelines
        Try
            'only track app timelines if user has enabled app timline feature
            If My.Settings.EnableAppTimeline AndAlso CurrentAppTimeline Is Nothing Then
                ' AppEndTime starts at the current time so the stored record has an end time
                ' before the first timer tick; the timer then moves it forward each minute.
                Dim appTimeline As New AppTimelineRecord With {.AppEndTime = Date.Now, .AppStartTime = startTime, .UserSipAddress = userSipAddress}
                ' Only the first call creates a record; later calls are ignored while
                ' CurrentAppTimeline is set.
                CurrentAppTimeline = appTimeline
                ' Stored in the repository as well as in memory, so a run that ends without
                ' ShutDownApp still leaves the record there with its last ticked end time.
                My.Application.DataRepository.AddAppTimelineRecord(appTimeline)
                logger.Info($"AppTimeline: Successfully wrote app start time. user:{userSipAddress}; startTime:{startTime}")
            End If
        Catch ex As Exception
            logger.Error(ex, "AppTimeline: Error: AddAppStartTime")
        End Try
    End Sub

    ''' <summary>
    ''' Called by the timer on a thread-pool thread and by ShutDownApp; with no current record it
    ''' does nothing. Exceptions are logged and swallowed, so a failing repository update does not
    ''' escape the timer callback.
    ''' </summary>
    Private Shared Sub UpdateAppEndTime(endTime As Date)
        Try
            'update the current app timeline and save to db
            If CurrentAppTimeline IsNot Nothing Then
                CurrentAppTimeline.AppEndTime = endTime
                My.Application.DataRepository.UpdateAppTimelineRecord(CurrentAppTimeline)
                logger.Trace($"AppTimeLine: updated app end time for timeline record: {CurrentAppTimeline}")
            End If
        Catch ex As Exception
            logger.Error(ex, "AppTimeline: Error: UpdateAppEndTime")
        End Try
    End Sub

    'On app close check to see if current app timeline has a csv row and if not write data to csv file
    Public Async Function ShutDownApp() As Task
        logger.Trace("AppTimeline: Enter: ShutDownApp")
        Try

            If My.Settings.EnableAppTimeline AndAlso CurrentAppTimeline IsNot Nothing Then
                ' Stamps the exit time and stores it before exporting, so the CSV row gets the
                ' moment of exit rather than the last minute tick.
                UpdateAppEndTime(DateTime.Now)

                'timeout in 3 seconds if user presses Exit button before app has time to process current timeline
                Await Policy.TimeoutAsync(3).WrapAsync(Policy.HandleResult(Of Boolean)(Function(result As Boolean) result = False).WaitAndRetryForeverAsync(Function(count) TimeSpan.FromSeconds(1))).ExecuteAsync(Async Function() Await WriteToCsvAndRemoveFromDbAsync(CurrentAppTimeline))

                ' Reached only after the export succeeded: the inner policy retries every second
                ' while the write returns False, and the 3-second timeout bounds the whole retry
                ' loop; when it expires Polly throws, and the Catch logs it instead.
                logger.Info($"AppTimeLine: ShutDownApp {CurrentAppTimeline}")
            End If
        Catch ex As Exception
            logger.Error(ex, "AppTimeline: Error: CompleteAppTimeline")
        End Try
        logger.Trace("AppTimeline: Exit: ShutDownApp")
    End Function

    Private Shared Function WriteToCsvFile(appTimeline As AppTimelineRecord, filePath As String) As Boolean
        ' Set before the writer opens, because StreamWriter in append mode creates a missing file,
        ' after which the existence check could no longer tell a new file apart.
        Dim newFile As Boolean
        Try
            If Not My.Computer.FileSystem.FileExists(filePath) Then
                logger.Debug("AppTimeline: Creating new App Timeline file at {0}.", filePath)
                newFile = True
            End If

            ' Copies the fields to a DTO so the CSV columns come from AppTimelineDto's properties.
            Dim _AppTimeLineCsvWriteData As New AppTimelineDto With {.AppEndTime = appTimeline.AppEndTime, .AppStartTime = appTimeline.AppStartTime, .UserSipAddress = appTimeline.UserSipAddress}

            Using streamWrtr As IO.StreamWriter = New IO.StreamWriter(filePath, True)
                Using csvWrtr As CsvWriter = New CsvWriter(streamWrtr)
                    If newFile Then
                        logger.Debug("AppTimeline: Writing header to App Timeline csv file at {0}.", filePath)
                        ' Header once per file: the first write gives a header row plus a data
                        ' row, and each later write appends one data row.
                        csvWrtr.WriteHeader(Of AppTimelineDto)()
                        csvWrtr.NextRecord()
                    End If
                    csvWrtr.WriteRecord(_AppTimeLineCsvWriteData)
                    csvWrtr.NextRecord()
                    logger.Info($"AppTimeline: Successfully wrote to App Timeline csv file. UserId - {_AppTimeLineCsvWriteData.UserSipAddress} Path - {filePath}")
                    ' Returning inside the Using blocks still disposes both writers, which flushes
                    ' the row to disk.
                    Return True
                End Using
            End Using

        Catch ex As Exception
            logger.Error(ex, "AppTimeline: Error writing App Timeline to csv file at {0}", filePath)
            ' A False result lets callers retry; the record stays in the repository.
            Return False


        End Try
    End Function

    Private Shared Async Function WriteToCsvAndRemoveFromDbAsync(item As AppTimelineRecord) As Task(Of Boolean)
        logger.Trace("AppTimeline: Enter: WriteToCsvAndRemoveFromDbAsync")
        Try
            'ensure only one thread is creating file at a time
            Using Await writeLock.LockAsync
                ' Deletes only after a successful append, so a failed write keeps the record for
                ' the next attempt. If the delete throws, the Catch returns False even though the
                ' row was already appended.
                Dim success As Boolean = WriteToCsvFile(item, FilePath)
                If success Then
                    logger.Info($"AppTimeline: Successful write to csv. Removing timeline record from db: {item}")
                    My.Application.DataRepository.DeleteAppTimelineRecord(item)
                    logger.Info($"AppTimeline: Removed timeline record from db: {item}")
                End If
                logger.Trace("AppTimeline: Exit: WriteToCsvAndRemoveFromDbAsync")
                Return success
            End Using
        Catch ex As Exception
            logger.Error(ex, "AppTimeline: Error: WriteToCsvAndRemoveFromDbAsync")
            Return False
        End Try
    End Function

#End Region


End Class

''' <summary>
''' Shape of a CSV row: CsvHelper writes these property names as the header and their values as each
''' record.
''' </summary>
Public Class AppTimelineDto

#Region "Properties"

    Public Sub New()
    End Sub

    Public Property UserSipAddress As String

    Public Property AppStartTime As Date

    Public Property AppEndTime As Date

#End Region

#Region "Methods"

    Public Overrides Function ToString() As String
        ' Formats each property as Name: value, separated by semicolons, for log text.
        Return $"{NameOf(UserSipAddress)}: {UserSipAddress}; {NameOf(AppStartTime)}: {AppStartTime}; {NameOf(AppEndTime)}: {AppEndTime}"
    End Function

#End Region

End Class
