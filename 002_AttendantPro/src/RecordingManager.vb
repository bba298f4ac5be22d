Imports System.IO
Imports NAudio.CoreAudioApi
Imports NAudio.MediaFoundation
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NLog

''' <summary>
''' Records the current call: the microphone (WaveInEvent) and what the speaker plays (WASAPI
''' loopback), each to its own track beside the call's file. When the recording stops the tracks
''' are mixed into the call's .wav file, which becomes an .mp3 when Recording_EnableMP3Encoding is
''' on. One recording runs at a time. The RecordingMode setting (NotAllowed, OnDemand,
''' RecordAllCanStop, RecordAllNoStop) says whether recording may start and whether the user may
''' stop it.
''' </summary>
Public NotInheritable Class RecordingManager
    Private Shared ReadOnly logger As Logger = LogManager.GetCurrentClassLogger()
    Public Shared ReadOnly Property Current As New RecordingManager

    Private ReadOnly _lock As New Object
    Private _tracks As List(Of Track)
    Private _fileName As String

    Private Sub New()
    End Sub

    Private Class Track
        Friend ReadOnly Capture As IWaveIn
        Friend ReadOnly Path As String
        Friend ReadOnly Stopped As New TaskCompletionSource(Of Boolean)

        Friend Sub New(capture As IWaveIn, path As String)
            Me.Capture = capture
            Me.Path = path
            Dim writer As New WaveFileWriter(path, capture.WaveFormat)
            AddHandler capture.DataAvailable, Sub(s, e) writer.Write(e.Buffer, 0, e.BytesRecorded)
            AddHandler capture.RecordingStopped, Sub(s, e)
                                                     writer.Dispose()
                                                     capture.Dispose()
                                                     Stopped.TrySetResult(True)
                                                 End Sub
            Try
                capture.StartRecording()
            Catch
                writer.Dispose()
                capture.Dispose()
                Throw
            End Try
        End Sub
    End Class

    Public ReadOnly Property IsRecording As Boolean
        Get
            Return _tracks IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property CanStartRecording As Boolean
        Get
            Return My.Settings.RecordingMode <> "NotAllowed" AndAlso Not IsRecording
        End Get
    End Property

    Public ReadOnly Property RecordingMode_IsAllowedANDCanStop As Boolean
        Get
            Return My.Settings.RecordingMode = "OnDemand" OrElse My.Settings.RecordingMode = "RecordAllCanStop"
        End Get
    End Property

    Public ReadOnly Property CanStopRecording As Boolean
        Get
            Return IsRecording AndAlso RecordingMode_IsAllowedANDCanStop
        End Get
    End Property

    ''' <summary>
    ''' Starts both tracks for the call's RecordingFileName. A device that cannot be opened is
    ''' logged and left out; with neither, nothing records.
    ''' </summary>
    Public Sub StartRecording(cd As ConversationDetails)
        SyncLock _lock
            If IsRecording Then Exit Sub
            _fileName = cd.RecordingFileName
            Directory.CreateDirectory(Path.GetDirectoryName(_fileName))
            Dim tracks As New List(Of Track)
            Dim format As WaveFormat = Nothing
            ' Built with no synchronization context, the captures raise RecordingStopped on their
            ' own threads, so Shutdown can wait for them on the UI thread.
            Dim context = System.Threading.SynchronizationContext.Current
            System.Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Try
                Dim speaker = New WasapiLoopbackCapture(FindDevice(My.Settings.Recording_AutomaticDeviceSelection_Speaker, My.Settings.Recording_SelectedDevice_Speaker))
                format = speaker.WaveFormat
                tracks.Add(New Track(speaker, Path.ChangeExtension(_fileName, ".speaker.wav")))
            Catch ex As Exception
                logger.Error(ex, "Recording: the speaker cannot be recorded.")
            End Try
            Try
                ' The microphone is taken at the speaker's rate and channels so the tracks mix.
                Dim mic As New WaveInEvent With {.DeviceNumber = FindMicrophone(), .WaveFormat = If(format Is Nothing, New WaveFormat(), New WaveFormat(format.SampleRate, 16, format.Channels))}
                tracks.Add(New Track(mic, Path.ChangeExtension(_fileName, ".microphone.wav")))
            Catch ex As Exception
                logger.Error(ex, "Recording: the microphone cannot be recorded.")
            End Try
            System.Threading.SynchronizationContext.SetSynchronizationContext(context)
            If tracks.Count = 0 Then Exit Sub
            _tracks = tracks
            logger.Info("Recording started: {0} (call detail {1})", _fileName, cd.LocalCallDetailId)
        End SyncLock
    End Sub

    ''' <summary>Stops the running recording, if the caller's call had one, and finishes its file.</summary>
    Public Sub StopRecording(wasRecording As Boolean, callDisconnected As Boolean, conversationId As String, cdrLocalId As Integer)
        If Not wasRecording Then Exit Sub
        logger.Info("Recording stopped (conversation {0}, call detail {1}, call ended: {2})", conversationId, cdrLocalId, callDisconnected)
        StopAndFinish()
    End Sub

    ''' <summary>Stops a running recording when the program closes.</summary>
    Public Sub Shutdown()
        StopAndFinish()?.Wait(TimeSpan.FromSeconds(30))
    End Sub

    Private Function StopAndFinish() As Task
        Dim tracks As List(Of Track), fileName As String
        SyncLock _lock
            tracks = _tracks : fileName = _fileName
            _tracks = Nothing
        End SyncLock
        If tracks Is Nothing Then Return Nothing
        For Each t In tracks
            Try
                t.Capture.StopRecording()
            Catch ex As Exception
                t.Stopped.TrySetResult(False)
            End Try
        Next
        Return Task.WhenAll(tracks.Select(Function(t) t.Stopped.Task)).ContinueWith(Sub(x) Finish(tracks, fileName))
    End Function

    Private Shared Sub Finish(tracks As List(Of Track), fileName As String)
        Try
            Dim readers = tracks.Select(Function(t) New AudioFileReader(t.Path)).ToList()
            Try
                WaveFileWriter.CreateWaveFile16(fileName, New MixingSampleProvider(readers))
            Finally
                readers.ForEach(Sub(r) r.Dispose())
            End Try
            tracks.ForEach(Sub(t) File.Delete(t.Path))
            If My.Settings.Recording_EnableMP3Encoding Then
                MediaFoundationApi.Startup()
                Using reader As New WaveFileReader(fileName)
                    MediaFoundationEncoder.EncodeToMp3(reader, Path.ChangeExtension(fileName, ".mp3"), 96000)
                End Using
                File.Delete(fileName)
            End If
        Catch ex As Exception
            logger.Error(ex, "Recording: {0} could not be finished.", fileName)
        End Try
    End Sub

    ''' <summary>The chosen render device, the Lync client's active device when automatic, else the default.</summary>
    Private Shared Function FindDevice(automatic As Boolean, selected As String) As MMDevice
        Dim name = If(automatic, MainViewModel.Current?.ActiveAudioDevice, selected)
        Using enumerator As New MMDeviceEnumerator()
            If Not String.IsNullOrEmpty(name) Then
                For Each d In enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                    If d.FriendlyName.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0 Then Return d
                Next
            End If
            Return enumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Communications)
        End Using
    End Function

    ''' <summary>The chosen capture device number (names are cut to 31 characters), or -1 for the default.</summary>
    Private Shared Function FindMicrophone() As Integer
        Dim name = If(My.Settings.Recording_AutomaticDeviceSelection_Microphone, MainViewModel.Current?.ActiveAudioDevice, My.Settings.Recording_SelectedDevice_Microphone)
        If Not String.IsNullOrEmpty(name) Then
            For i = 0 To WaveIn.DeviceCount - 1
                Dim product = WaveIn.GetCapabilities(i).ProductName
                If name.StartsWith(product, StringComparison.OrdinalIgnoreCase) OrElse product.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0 Then Return i
            Next
        End If
        Return -1
    End Function
End Class
