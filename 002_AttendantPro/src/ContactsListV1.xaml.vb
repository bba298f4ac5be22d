' Code-behind for a WPF contact list. Pressing Enter in the list named contactlist hands the first
' selected contact to the shared MainViewModel.Current through ContactDblClickOREnter. A focus
' handler pushes the list's current selection back through its SelectedItem binding. The logging
' helpers pass messages to LoggingHelper.LogToNLog along with this class's NLog logger.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Lync.Model
Imports System.Windows
Imports System.Windows.Interactivity
Imports NLog
Imports System.Windows.Input

''' <summary> A user control that displays the plain contacts set group-less
Public Class ContactsListV1
    Inherits APUserControl

#Region "Logging"
    Private logger As Logger = LogManager.GetCurrentClassLogger()
    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, String.Empty, ll, ls)
    End Sub
#End Region

    'Be sure to keep in sync with MainView
#Region "Private"
    ''' <summary>
    ''' When the list gains focus, this forces the SelectedItem binding to write its value back to
    ''' the source, so the bound selection matches the list. The check compares exact types, so a
    ''' sender that is a subclass of ListView is ignored.
    ''' </summary>
    Private Sub ListView_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If sender.[GetType]() Is GetType(ListView) Then
            Dim lv As ListView = CType(sender, ListView)
            lv.GetBindingExpression(Selector.SelectedItemProperty).UpdateSource()
        End If
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub contactlist_KeyDown(sender As Object, e As KeyEventArgs) Handles contactlist.KeyDown

        logger.Trace(String.Format("{0}_Start: {1:d}   IsRepeat: {2}", "contactlist_KeyDown", DateAndTime.Now, e.IsRepeat))
        Try

            ' Only a bare Enter counts, and Shift+Enter or Ctrl+Enter fall through. With a
            ' selection, the first selected contact is acted on. With none, row 0 is selected so a
            ' second Enter acts on it. An empty list does nothing.
            If Keyboard.Modifiers = ModifierKeys.None And e.Key = Key.Enter Then
                ' Note if you press enter then (while paused) the click event will be called twice by the pager
                logger.Debug(String.Format("{0}: {1:d}   SelectedItemCount: {2}", "contactlist_KeyDown", DateAndTime.Now, Me.contactlist.SelectedItems.Count))
                If Me.contactlist.SelectedItems.Count > 0 Then
                    MainViewModel.Current.ContactDblClickOREnter(Me.contactlist.SelectedItems(0))
                ElseIf Me.contactlist.Items.Count > 0 Then
                    Me.contactlist.SelectedIndex = 0
                End If
            End If
            logger.Trace(String.Format("{0}_End: {1:d}   IsRepeat: {2}", "contactlist_KeyDown", DateAndTime.Now, e.IsRepeat))
        Catch ex As Exception
            ' The error is logged and swallowed, so a failure in the view-model call stays inside
            ' the key handler.
            logger.Error(ex, String.Format("{0} Exception", "contactlist_KeyDown"))
        End Try
    End Sub
#End Region

End Class
