' Wraps a Stopwatch that starts only when the given logger has trace enabled. Otherwise Stop does
' nothing and ElapsedMilliseconds reads 0, so no timer is created when trace output is off.
Imports NLog

Public Class StopwatchWrapper
    Dim _stopwatch As Stopwatch
    Private Sub Start(ByVal log As Logger)
        If log.IsTraceEnabled Then _stopwatch = Stopwatch.StartNew
    End Sub
    Public Shared Function StartNew(ByVal logger As Logger) As StopwatchWrapper
        Dim wrapper As New StopwatchWrapper
        wrapper.Start(logger)
        Return wrapper
    End Function
    Public Sub [Stop]()
        _stopwatch?.Stop()
    End Sub
    Public ReadOnly Property ElapsedMilliseconds As Long
        Get
            Return If(_stopwatch Is Nothing, 0L, _stopwatch.ElapsedMilliseconds)
        End Get
    End Property
End Class
