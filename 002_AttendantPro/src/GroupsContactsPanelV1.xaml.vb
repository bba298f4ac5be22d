' Code-behind for a panel of contact groups. Double-clicking a group passes it to
' MainViewModel.Current.GroupDoubleClick. While a new group is being added, the in-place EditBox
' bound to that group is switched into edit mode as soon as it loads. The view model's
' AddingNewGroup flag and the group's IsRenaming flag together decide which box opens.
Imports TalsaRen
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Interactivity
Imports NLog
Imports InplaceEditBoxLib.Views
Imports InplaceEditBoxLib.Events
Imports System.Windows.Input

Public Class GroupsContactsPanelV1
    Inherits APUserControl

#Region "Logging"
    Private logger As Logger = LogManager.GetCurrentClassLogger()
    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, String.Empty, ll, ls)
    End Sub
#End Region

    ''' <summary>
    ''' Acts only when the event source is a ListBox whose selected item is a ContactGroupBase. Any
    ''' other source or selection is ignored.
    ''' </summary>
    Private Sub Group_DoubleClick(sender As Object, e As MouseButtonEventArgs) Handles GroupList.MouseDoubleClick
        Dim lb As ListBox = TryCast(e.Source, ListBox)
        If lb IsNot Nothing Then
            Dim selectedGroup As ContactGroupBase = TryCast(lb.SelectedItem, ContactGroupBase)
            If selectedGroup IsNot Nothing Then
                MainViewModel.Current.GroupDoubleClick(selectedGroup)
            End If
        End If
    End Sub

    Private Sub EditBox_Loaded(sender As Object, e As RoutedEventArgs)
        If MainViewModel.Current.AddingNewGroup Then
            Dim lEditBox As EditBox = TryCast(e.Source, EditBox)
            If lEditBox IsNot Nothing Then
                Dim lGroup As LyncContactGroup = TryCast(lEditBox.DataContext, LyncContactGroup)
                If lGroup IsNot Nothing Then
                    If lGroup.IsRenaming Then
                        ' Both flags are cleared before edit mode starts, so EditBoxes that load
                        ' later do not reopen editing. While AddingNewGroup is set, only a group
                        ' flagged IsRenaming reacts.
                        MainViewModel.Current.AddingNewGroup = False
                        lGroup.IsRenaming = False
                        lGroup.RequestEditMode(RequestEditEvent.StartEditMode)
                    End If
                End If
            End If
        End If
    End Sub

End Class
