' Detail panel that plays the recording of the call selected in the contact history through a WPF
' MediaPlayer. Changing the history selection recomputes HasRecording and resets playback. The
' open command replaces any existing player, falls back from .wav to .mp3 when the file is
' missing, and starts playing. Once media opens, a one-shot thread-pool timer re-arms itself every
' 500 ms and pushes position and length to the UI thread. StopMedia, reached on selection change,
' replacement or media end, clears the time text, sets CurrentState back to "Normal" and disposes
' the timer.
Imports System.Threading
Imports Newtonsoft.Json
Imports LocalizedResources
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input
Imports MicroMvvm

Public Class RecordingInfoDetail
    Inherits DetailPanelWrapper

    ''' <summary>
    ''' Created in mediaPlayer_MediaOpened, re-armed only from its own callback, and disposed in
    ''' StopMedia.
    ''' </summary>
    Dim recordTimer As System.Threading.Timer
    Dim mediaPlayer As MediaPlayer
    Dim logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
    ''' <summary>
    ''' Only this constructor applies the 350 by 65 default size; the parameterless one just
    ''' initializes.
    ''' </summary>
    Public Sub New(mvm As MainViewModel, wrapper As IDetailsViewModel)
        MyBase.New(mvm, wrapper)

        Initialization()
        DefaultSizes()
    End Sub

    Public Sub New()
        Initialization()
    End Sub

    Private Sub Initialization()
        CurrentState = "Normal"
        Me.DetailInfoType = DetailPanelType.RecordingInfo
        ' Every history selection change from the base class runs HistoryItemChanged, so switching
        ' items stops whatever is playing.
        AddHandler MyBase.HistorySelectionChanged, AddressOf Me.HistoryItemChanged

    End Sub

    Private Sub DefaultSizes()
        Me.DefaultWidth = 350
        Me.DefaultHeight = 65
        Width = DefaultWidth
        Height = DefaultHeight
    End Sub


    Private Sub HistoryItemChanged()
        ' The null-conditional chain makes a missing selection, call detail or file name count as
        ' no recording.
        If Not String.IsNullOrWhiteSpace(MVM.MySelectedContactHistory?.CallDetail?.RecordingFileName) Then
            HasRecording = True
        Else
            HasRecording = False
        End If

        TotalTime = ""


        ' The player is closed before the timer is disposed; a tick that still runs afterwards
        ' sees a Nothing Source and does not re-arm.
        Me.mediaPlayer?.Close()
        StopMedia()

    End Sub

    Private Function CanOpenRecording() As Boolean
        Return True
    End Function
    Public ReadOnly Property OpenRecording As ICommand
        Get
            Return New RelayCommand(AddressOf OpenRecordingMethod, AddressOf CanOpenRecording)
        End Get
    End Property
    Private Sub OpenRecordingMethod()
        If Not String.IsNullOrWhiteSpace(MVM.MySelectedContactHistory?.CallDetail?.RecordingFileName) Then
            ' Handlers are removed from the old player before it is replaced, so its late events
            ' no longer reach this panel.
            If Me.mediaPlayer IsNot Nothing Then
                RemoveHandler Me.mediaPlayer.MediaOpened, AddressOf Me.mediaPlayer_MediaOpened
                RemoveHandler Me.mediaPlayer.MediaEnded, AddressOf Me.mediaPlayer_MediaClosed

                TotalTime = ""
                Me.mediaPlayer?.Close()
                StopMedia()
            End If

            Me.mediaPlayer = New MediaPlayer
            AddHandler Me.mediaPlayer.MediaOpened, AddressOf Me.mediaPlayer_MediaOpened
            AddHandler Me.mediaPlayer.MediaEnded, AddressOf Me.mediaPlayer_MediaClosed

            Dim filename = MVM.MySelectedContactHistory.CallDetail.RecordingFileName
            ' The MP3 name is tried only when the .wav path does not exist, e.g. C:\rec\a.wav
            ' becomes C:\rec\a.mp3, and Replace changes every ".wav" in the path.
            If Not IO.File.Exists(filename) Then filename = filename.Replace(".wav", ".mp3")
            ' New Uri needs an absolute path here; a relative string throws UriFormatException.
            Me.mediaPlayer.Open(New Uri(filename))
            Me.mediaPlayer.Play()
        End If

    End Sub

    ''' <summary>
    ''' The end of playback goes through the same reset as a selection change.
    ''' </summary>
    Private Sub mediaPlayer_MediaClosed(sender As Object, e As EventArgs)
        StopMedia()

    End Sub
    Private Sub StopMedia()
        CurrentTime = ""
        CurrentState = "Normal"

        Try
            recordTimer?.Dispose()
        Catch ex As Exception
            logger.Error(ex, "An error occurred while disposing the timer.")
        End Try

    End Sub
    Private Sub mediaPlayer_MediaOpened(sender As Object, e As EventArgs)
        Try

            ' A due time of 0 with an infinite period fires a single tick at once; each tick
            ' schedules the next, so ticks never overlap.
            Me.recordTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf recordTimer_tick), Nothing, 0, Timeout.Infinite)
            ' NaturalDuration has a time span only after MediaOpened; any failure here is logged
            ' and CurrentState stays unchanged.
            MainViewModel.Current.RecordingDuration = New Duration(Me.mediaPlayer.NaturalDuration.TimeSpan)
            CurrentState = "Start"
        Catch ex As Exception
            logger.Error(ex, $"{NameOf(mediaPlayer_MediaOpened)}")

        End Try
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread, so player reads and property updates go through the
    ''' dispatcher.
    ''' </summary>
    Private Sub recordTimer_tick(ByVal sender As Object)
        Application.Current.Dispatcher.Invoke(
        Sub()
            If Me.mediaPlayer.Source IsNot Nothing Then
                ' The mm\:ss format shows only the minute and second parts, so 75 seconds displays
                ' as "01:15" and 1:02:05 as "02:05".
                CurrentTime = $"{Me.mediaPlayer.Position.ToString("mm\:ss")}"
                TotalTime = $"{Me.mediaPlayer.NaturalDuration.TimeSpan.ToString("mm\:ss")}"
                Try
                    ' Schedules another single tick 500 ms later; Change on a timer already
                    ' disposed by StopMedia throws and is logged here.
                    recordTimer.Change(500, Timeout.Infinite)
                Catch ex As Exception
                    logger.Error(ex, "An error occurred while changing the timer.")
                End Try
            Else
                ' With no source the text is cleared and the timer is not re-armed, which ends the
                ' tick loop.
                CurrentTime = ""
                TotalTime = ""
            End If


        End Sub)

    End Sub
    Private _currentTime As String
    Public Property CurrentTime As String
        Get
            Return _currentTime
        End Get
        Set(value As String)
            _currentTime = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _totalTime As String

    Public Property TotalTime As String
        Get
            Return _totalTime
        End Get
        Set(value As String)
            _totalTime = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _currentState As String
    ''' <summary>
    ''' Holds "Normal" when idle or stopped and "Start" once media has opened; like the time
    ''' properties, it raises PropertyChanged on every assignment.
    ''' </summary>
    Public Property CurrentState As String
        Get
            Return _currentState
        End Get
        Set(value As String)
            _currentState = value
            RaisePropertyChanged()
        End Set
    End Property

End Class
