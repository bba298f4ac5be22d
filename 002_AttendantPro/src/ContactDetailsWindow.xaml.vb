' On load, sets tab order, copies the view model's CVM into every detail wrapper, then refreshes
' the views.
Imports System.ComponentModel
Imports System.Windows
Imports NLog

Public Class ContactDetailsWindow
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    Private Sub ContactDetailsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

    End Sub


    Private Sub ContactDetailsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            PanelContactDetails.SetTabIndex()
            ' DataContext must already be a ContactDetailsViewModel. Any failure is logged rather
            ' than rethrown, so the window still opens.
            Dim cdvm As ContactDetailsViewModel = DataContext
            For Each vm As DetailPanelWrapper In cdvm.Details
                vm.CVM = cdvm.CVM
            Next
            cdvm.RefreshViews()
        Catch ex As Exception
            logger.Error(ex, $"An error in {NameOf(ContactDetailsWindow_Loaded)}")
        End Try

    End Sub
End Class
