' Handles the contact list's keyboard and focus events. Pressing Enter with no modifier keys
' passes the first selected contact to the main view model's double-click-or-Enter handler. When
' nothing is selected, Enter instead selects the first row, so the next Enter acts on it. On
' focus, a ListView pushes its current SelectedItem back to its binding source. The logging
' helpers route messages through LoggingHelper as user-sourced.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ContactsListV2
    Inherits APUserControl

    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Private Sub contactlist_KeyDown(sender As Object, e As KeyEventArgs) Handles contactlist.KeyDown
        logger.Trace($"{NameOf(contactlist_KeyDown)}_Start: {Now:d}   IsRepeat: {e.IsRepeat}")
        Try
            ' Any held modifier key makes Enter do nothing here; other keys pass straight through.
            If (Keyboard.Modifiers = ModifierKeys.None) And (e.Key = Key.Enter) Then
                logger.Debug($"{NameOf(contactlist_KeyDown)}: {Now:d}   SelectedItemCount: {contactlist.SelectedItems.Count}")
                If contactlist.SelectedItems.Count > 0 Then
                    ' Only the first entry of SelectedItems is used, even when several contacts
                    ' are selected.
                    MainViewModel.Current.ContactDblClickOREnter(DirectCast(contactlist.SelectedItems(0), ContactViewModel))
                Else
                    If contactlist.Items.Count > 0 Then
                        contactlist.SelectedIndex = 0
                    End If
                End If
            End If
            logger.Trace($"{NameOf(contactlist_KeyDown)}_End: {Now:d}   IsRepeat: {e.IsRepeat}")
        Catch ex As Exception
            logger.Error(ex, $"{NameOf(contactlist_KeyDown)} Exception")
        End Try
    End Sub

    Private Sub ListView_GotFocus(sender As Object, e As RoutedEventArgs)
        ' The exact type match means subclasses of ListView are skipped.
        If sender.GetType = GetType(ListView) Then
            CType(sender, ListView).GetBindingExpression(Primitives.Selector.SelectedItemProperty).UpdateSource()
        End If
    End Sub

    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, NLog.LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As NLog.LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, "", ll, ls)
    End Sub


End Class
