' Handles a button click on a conversation detail view. When the button's data context is a
' conversation history view model, it adds contact-search context menu items through that model.
' Any other data context is logged as an error.
Imports NLog
Imports System.Windows
Imports System.Windows.Controls

Public Class ConversationDetailUserInfo
    Inherits APUserControl

    Private logger As Logger = LogManager.GetCurrentClassLogger()

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        Dim b As Button = TryCast(sender, Button)

        ' Senders that are not buttons are ignored silently, while a button with the wrong data
        ' context is logged.
        If b IsNot Nothing Then

            Dim vm As ConversationHistoryViewModel = TryCast(b.DataContext, ConversationHistoryViewModel)

            If vm IsNot Nothing Then
                vm.CVM.Add_SearchContact_ContextMenuItems(ContextMenuSource.ConversationHistory)
            Else
                logger.Error($"The button datacontext for {NameOf(ConversationDetailUserInfo)} is not of type {NameOf(ConversationHistoryViewModel)}")
            End If

        End If

    End Sub

End Class
