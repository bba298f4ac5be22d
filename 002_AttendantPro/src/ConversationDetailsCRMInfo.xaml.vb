Imports System.Windows
Imports System.Windows.Controls

Public Class ConversationDetailsCrmInfo
    Inherits APUserControl

    ''' <summary>
    ''' Both close buttons share ClosePopup and differ only in the popup name.
    ''' </summary>
    Private Sub CloseAddNotePopup_Click(sender As Object, e As RoutedEventArgs)
        ClosePopup(sender, "Popup_AddNote")
    End Sub

    Private Sub CloseAddPhoneCallPopup_Click(sender As Object, e As RoutedEventArgs)
        ClosePopup(sender, "Popup_AddPhoneCall")
    End Sub

    ''' <summary>
    ''' FindName searches the button's template namescope, so the popup found is the one in that
    ''' button's own list item.
    ''' </summary>
    Private Sub ClosePopup(sender As Object, popupname As String)
        Dim button = TryCast(sender, Button)

        If button IsNot Nothing Then

            'sleeze using late bound to grab refernce, better would be to keep popup in codebehind so it's control.
            Dim p = button?.FindName(popupname)
            ' This call is late bound, so a matching element that is not a Popup fails at run
            ' time.
            If p IsNot Nothing Then p.IsOpen = False

        End If

    End Sub

End Class
