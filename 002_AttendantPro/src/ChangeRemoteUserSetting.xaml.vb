' Dialog that lets the user change a contact's personal note and presence through
' RemoteCommandManager.Current. On load it captures the contact's current note and availability
' and shows them in the editors. On OK it sends only the values that differ from the contact. It
' subscribes to My.Settings changes on load and unsubscribes on close, so the settings object does
' not keep the closed window referenced.
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Lync.Model

Public Class ChangeRemoteUserSetting
    ''' <summary>
    ''' Must be assigned before the window loads, because the Loaded handler reads it without a null
    ''' check.
    ''' </summary>
    Friend Contact As ContactViewModel
    Private CurrentNote As String
    Private CurrentPresence As ContactAvailability
    Private Sub ChangeRemoteUserSetting_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler My.Settings.PropertyChanged, AddressOf MyPropertyChanged
    End Sub

    Private Sub ChangeRemoteUserSetting_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Set on every close, so ShowDialog returns True however the window is dismissed.
        DialogResult = True
    End Sub

    Private Sub ChangeRemoteUserSetting_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler My.Settings.PropertyChanged, AddressOf MyPropertyChanged
        DataContext = RemoteCommandManager.Current
        ContactInfo.DataContext = Contact
        CurrentNote = Contact.PersonalNote
        CurrentPresence = Contact.Availability
        NewNote.Text = CurrentNote
        ' Presence is selected by enum name, so the list's values must match
        ' ContactAvailability.ToString text.
        Me.NewPresence.SelectedValue = CurrentPresence.ToString()
    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' The comparison ignores case, so changing only the note's capitalisation sends no update.
        If Not NewNote.Text.Equals(Contact.PersonalNote, StringComparison.InvariantCultureIgnoreCase) Then
            RemoteCommandManager.Current.ChangeRemoteUsersNote(Contact.Uri, NewNote.Text)
        End If
        If NewPresence.SelectedValue IsNot Nothing AndAlso Not NewPresence.SelectedValue.Equals(Contact.Availability.ToString()) Then
            ' "Reset" is handled before Enum.Parse, which accepts only ContactAvailability names,
            ' and maps to the separate Reset option.
            If NewPresence.SelectedValue.Equals("Reset") Then
                RemoteCommandManager.Current.ChangeRemoteUsersPresence(Contact.Uri, ChangeRemoteUserPresence.PresenceOptions.Reset)
            Else
                RemoteCommandManager.Current.ChangeRemoteUsersPresence(Contact.Uri, _
                                                                   [Enum].Parse(GetType(ContactAvailability), NewPresence.SelectedValue))
            End If

        End If
    End Sub

    Private Sub MyPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(My.Settings.UISkin)
            Case NameOf(My.Settings.EnableTouchUI)
            Case NameOf(My.Settings.AppSizeSet)
        End Select

    End Sub
End Class
