' Base window for the app that applies the app theme when it loads and reapplies it whenever the
' UISkin, EnableTouchUI or AppSizeSet setting changes. Loaded subscribes to
' My.Settings.PropertyChanged and Closed unsubscribes, so the window stops receiving settings
' changes once it closes. IsFinishedOpening becomes True once the content has first rendered.
Imports System.Windows
Imports MahApps.Metro.Controls

Public Class APMetroWindow
    Inherits MetroWindow
    ''' <summary>
    ''' Registered with a default of False, so bindings read False until ContentRendered sets it.
    ''' </summary>
    Public Shared ReadOnly IsFinishedOpeningProperty As DependencyProperty = DependencyProperty.Register("IsFinishedOpening", GetType(Boolean), GetType(APMetroWindow), New PropertyMetadata(False))

    Public Property IsFinishedOpening As Boolean
        Get
            Return GetValue(IsFinishedOpeningProperty)
        End Get
        Set
            SetValue(IsFinishedOpeningProperty, Value)
        End Set
    End Property
    Public Sub New()
    End Sub
    Private Sub APMetroWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        IsFinishedOpening = True
    End Sub
    Private Sub APMetroWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HelperFunctions.SetAppTheme(Me)
        ' Removing before adding keeps exactly one subscription even if Loaded is raised more than
        ' once for the same window.
        RemoveHandler My.Settings.PropertyChanged, AddressOf MySettingsPropertyChanged
        AddHandler My.Settings.PropertyChanged, AddressOf MySettingsPropertyChanged
    End Sub
    Private Sub APMetroWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler My.Settings.PropertyChanged, AddressOf MySettingsPropertyChanged
    End Sub
    Private Sub MySettingsPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName

            Case NameOf(My.Settings.UISkin)
                HelperFunctions.SetAppTheme(Me)
            Case NameOf(My.Settings.EnableTouchUI)
                HelperFunctions.SetAppTheme(Me)
            Case NameOf(My.Settings.AppSizeSet)
                HelperFunctions.SetAppTheme(Me)
        End Select
    End Sub
End Class
