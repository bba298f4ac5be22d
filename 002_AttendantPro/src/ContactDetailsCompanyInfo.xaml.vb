' Scrolls by the raw wheel delta and marks the event handled, so parent controls never receive it.
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ContactDetailsCompanyInfo

    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim scv = DirectCast(sender, ScrollViewer)
        scv.ScrollToVerticalOffset(scv.VerticalOffset - e.Delta)
        e.Handled = True
    End Sub
End Class
