' Base user control that themes its own Resources when loaded and reapplies the theme on UISkin,
' EnableTouchUI or AppSizeSet changes. It subscribes to My.Settings.PropertyChanged on Loaded and
' unsubscribes on Unloaded.
Imports System.Windows
Imports System.Windows.Controls

Public Class APUserControl
    Inherits UserControl
    Private Sub APUserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' In the designer, theming and the settings subscription are skipped, so design-time
        ' rendering does not touch My.Settings.
        If Not ComponentModel.DesignerProperties.GetIsInDesignMode(New DependencyObject()) Then
            HelperFunctions.SetAppTheme(Resources)
            AddHandler My.Settings.PropertyChanged, AddressOf MySettingsPropertyChanged
        End If

    End Sub
    Private Sub APUserControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler My.Settings.PropertyChanged, AddressOf MySettingsPropertyChanged
    End Sub

    Private Sub MySettingsPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName

            Case NameOf(My.Settings.UISkin)
                HelperFunctions.SetAppTheme(Resources)
            Case NameOf(My.Settings.EnableTouchUI)
                HelperFunctions.SetAppTheme(Resources)
            Case NameOf(My.Settings.AppSizeSet)
                HelperFunctions.SetAppTheme(Resources)
        End Select
    End Sub
End Class
