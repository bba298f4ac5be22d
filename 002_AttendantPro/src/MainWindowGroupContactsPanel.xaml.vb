Imports System.ComponentModel

''' <summary>
''' The Person panel MainWindow holds as groupsPanel; MainWindow reads its searchInput and the column
''' widths of PanelContactDetails. DefaultGroupLayout picks the group list (Vertical: GroupsContactsPanelV1
''' with ContactsListV1, Horizontal: V2 with ContactsListV2, Dropdown: V3 with ContactsListV2), and
''' ShowContactDetailsPanel shows or hides the contact details.
''' </summary>
Public Class MainWindowGroupContactsPanel

    Public Sub New()
        InitializeComponent()
        ShowGroupLayout()
        ShowContactDetails()
    End Sub

    Private Sub ShowGroupLayout()
        Select Case My.Settings.DefaultGroupLayout
            Case GroupContactLayout.Dropdown
                GroupsPanelHost.Content = New GroupsContactsPanelV3()
                ContactsListHost.Content = New ContactsListV2()
            Case GroupContactLayout.Horizontal
                GroupsPanelHost.Content = New GroupsContactsPanelV2()
                ContactsListHost.Content = New ContactsListV2()
            Case Else
                GroupsPanelHost.Content = New GroupsContactsPanelV1()
                ContactsListHost.Content = New ContactsListV1()
        End Select
    End Sub

    Private Sub ShowContactDetails()
        PanelContactDetails.Visibility = If(My.Settings.ShowContactDetailsPanel, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub MainWindowGroupContactsPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler My.Settings.PropertyChanged, AddressOf MySettings_PropertyChanged
    End Sub

    Private Sub MainWindowGroupContactsPanel_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler My.Settings.PropertyChanged, AddressOf MySettings_PropertyChanged
    End Sub

    Private Sub MySettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(My.Settings.DefaultGroupLayout)
                ShowGroupLayout()
            Case NameOf(My.Settings.ShowContactDetailsPanel)
                ShowContactDetails()
        End Select
    End Sub

End Class
