' Scrolls the hosting ScrollViewer by the raw wheel delta in the preview phase, then marks the
' event handled so child controls never receive it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports AttendantPro.HelperFunctions

Public Class ContactDetailsRelatedPeople


    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim viewer = CType(sender, ScrollViewer)
        viewer.ScrollToVerticalOffset(viewer.VerticalOffset - e.Delta)
        e.Handled = True
    End Sub

End Class
