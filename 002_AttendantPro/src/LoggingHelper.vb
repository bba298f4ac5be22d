' Helpers that write structured NLog events with extra properties: SipDomain and AppName for
' exceptions, and Source and ItemId for general messages. Each logging routine catches its own
' errors, so a logging failure does not reach the caller. HandleConversationExceptions sorts Lync
' SDK exceptions, logging client and model exceptions as warnings and anything else as an error
' through LogException.
Imports Microsoft.Lync.Model
Imports NLog
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices


Module LoggingHelper


    ''' <summary>
    ''' Written into the Source property of each LogToNLog event by name.
    ''' </summary>
    Public Enum LogSource
        User
        [Event]
        [Sub]
    End Enum

    Public Sub LogException(log As Logger, message As String, ex As Exception, sipdomain As String)
        Try
            Dim theLogEvent As New LogEventInfo(LogLevel.Error, log.Name, message)
            theLogEvent.Exception = ex
            theLogEvent.Properties("SipDomain") = sipdomain
            theLogEvent.Properties("AppName") = "AttendantPro"
            log.Log(theLogEvent)
        Catch e As Exception
            ' Swallow, so we don't cause the program issue by executing this.
        End Try

    End Sub

    Public Sub LogException(log As Logger, message As String, ex As Exception)
        ' The SIP domain is read from the current WPF Application's Properties under the key
        ' SipDomain and passed on as text.
        Dim sipdomain = System.Windows.Application.Current.Properties("SipDomain")
        LogException(log, message, ex, sipdomain)
    End Sub


    <Extension> Public Sub LogToNLog(log As Logger, message As String, itemid As String, ll As LogLevel, ls As LogSource)
        ' Passes Nothing for the exception, so no exception is attached to the event.
        LogToNLog(log, message, itemid, ll, ls, Nothing)
    End Sub

    <Extension> Public Sub LogToNLog(log As Logger, message As String, itemid As String, ll As LogLevel, ls As LogSource, ex As Exception)
        Try
            Dim theLogEvent As New LogEventInfo(ll, log.Name, message)
            theLogEvent.Properties("Source") = ls.ToString
            theLogEvent.Properties("ItemId") = itemid
            If Not (ex Is Nothing) Then
                theLogEvent.Exception = ex
            End If
            log.Log(theLogEvent)
        Catch e As Exception
            ' Swallow, so we don't cause the program issue by executing this.
        End Try

    End Sub

    ''' <summary>
    ''' Handle the common Conversation exceptions.
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <param name="logger"></param>
    ''' <param name="memberName">The name of the calling method. Do not add a value for this parameter.</param>
    Public Sub HandleConversationExceptions(ex As Exception, logger As Logger, <CallerMemberName> Optional memberName As String = Nothing)
        ' Order matters: LyncClientException is checked first, then the model helper, and
        ' UnauthorizedAccessException is logged at error level like a generic exception but with
        ' its own message.
        If TypeOf (ex) Is LyncClientException Then
            logger.Warn(ex, "{0}: LyncClientException Exception.", memberName)
        ElseIf LyncModelExceptionHelper.IsLyncException(ex) Then
            logger.Warn(ex, "{0}: LyncModelExceptionHelper Exception.", memberName)
        ElseIf TypeOf (ex) Is UnauthorizedAccessException Then
            LogException(logger, $"{memberName}: Exception from Lync Client SDK.", ex)
        Else
            LogException(logger, $"{memberName}: Generic Exception.", ex)
        End If

    End Sub

End Module
