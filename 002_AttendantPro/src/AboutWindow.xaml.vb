Class AboutWindow

    Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        ' Opens the link with the system's default handler. Handled stops WPF from navigating
        ' itself.
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Check to see if the FIPS policy is enabled in Windows
            Dim FIPSpolicy As Boolean = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Lsa\FipsAlgorithmPolicy\", "Enabled", Nothing)
            Me.lbl_FIPSEnabled.Content = FIPSpolicy
        Catch ex As Exception
            Me.lbl_FIPSEnabled.Content = String.Empty
        End Try
    End Sub

End Class
