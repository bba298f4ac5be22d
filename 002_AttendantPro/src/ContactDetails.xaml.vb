Imports NLog
Imports Microsoft.Lync.Model
Imports Microsoft.VisualBasic
Imports System.Windows.Controls

''' <summary> Represents a label with a corresponding Lync info.
Public Class ContactDetails
    Inherits APUserControl

#Region "Logging"
    ''' <summary>
    ''' One logger per instance, named after this class by GetCurrentClassLogger.
    ''' </summary>
    Private logger As Logger = LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' User actions go out at Info level tagged as LoggingHelper.LogSource.User.
    ''' </summary>
    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, String.Empty, ll, ls)
    End Sub
#End Region

    'Be sure to keep in sync with MainView
#Region "Private"
#End Region

#Region "Overrides - Event Handlers - Custom"

#End Region

#Region "Event Handlers"
#End Region

#Region "Publics"
#End Region

#Region "Latest"

#End Region

End Class
