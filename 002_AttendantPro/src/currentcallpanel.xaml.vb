' Handles the call panel's list scrolling and text entry: scroll events update a stored
' auto-scroll flag, and Enter runs the send button's command.
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class CurrentCallPanel
    Dim AutoScroll As Boolean = False

    Private Sub ListView_ScrollChanged(ByVal sender As Object, ByVal e As ScrollChangedEventArgs)
        AutoScroll = HelperFunctions.IMConsultScrollChanges(sender, e, AutoScroll)
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            ' The ?. operator skips the call when no command is bound, and Nothing is passed as
            ' the command parameter.
            sendButton.Command?.Execute(Nothing)

        End If
    End Sub

End Class
