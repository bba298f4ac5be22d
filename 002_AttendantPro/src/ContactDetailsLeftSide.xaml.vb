' Opens the remote user settings dialog for a contact when its display name is double-clicked. The
' action and any failure are logged through LoggingHelper with this class's NLog logger.
Imports System.Windows.Input
Imports NLog

Public Class ContactDetailsLeftSide
    Private logger As Logger = LogManager.GetCurrentClassLogger()
    Private Sub label_DisplayName_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles label_DisplayName.MouseDoubleClick
        Dim cvm As ContactViewModel = Nothing
        Try
            ' A DataContext that is not a ContactViewModel makes CType throw, and the catch block
            ' logs it as an error.
            cvm = CType(sender?.DataContext, ContactViewModel)

            If cvm IsNot Nothing Then
                LogUserAction($"{NameOf(label_DisplayName_MouseDoubleClick)} - Open {NameOf(ChangeRemoteUserSetting)}")
                ' Contact is set before ShowDialog because the dialog's Loaded handler reads it.
                Dim win = New ChangeRemoteUserSetting With {.Contact = cvm}
                win.ShowDialog()
            End If
        Catch ex As Exception
            LoggingHelper.LogToNLog(logger, $"Error opening {NameOf(ChangeRemoteUserSetting)} window.", cvm?.DisplayName, LogLevel.Error, LoggingHelper.LogSource.User)
        End Try
    End Sub

#Region "Logging"
    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, "", ll, ls)
    End Sub
#End Region
End Class
