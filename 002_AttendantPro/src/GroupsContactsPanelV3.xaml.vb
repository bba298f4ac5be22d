' Handles events for a panel that lists contact groups in the GroupList ComboBox. A double-click
' passes the selected group to the main view model. The back and forward buttons step through the
' selection and wrap around at either end. When the main view model flags a new group, a loaded
' edit box for that group is put straight into edit mode.
Option Strict On
Imports InplaceEditBoxLib.Events
Imports InplaceEditBoxLib.Views
Imports NLog
Imports System.Windows
Imports System.Windows.Controls

Public Class GroupsContactsPanelV3
    Inherits APUserControl

    Private logger As Logger = LogManager.GetCurrentClassLogger


    Private Sub Group_DoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles GroupList.MouseDoubleClick

        Dim c As ComboBox = TryCast(e.Source, ComboBox)
        If c IsNot Nothing Then

            ' Nothing happens if no item is selected or the item is not a ContactGroupBase.
            Dim g As ContactGroupBase = TryCast(c.SelectedItem, ContactGroupBase)
            If g IsNot Nothing Then MainViewModel.Current.GroupDoubleClick(g)

        End If

    End Sub


    ' When "New group" clicked:
    ' When the Editbox supplied by the Custom Add-in is loaded, it must be put into edit mode if applicable
    Private Sub EditBox_Loaded(sender As Object, e As RoutedEventArgs)

        ' The flag is cleared by the first matching edit box, so later loads of other edit boxes
        ' do not start editing again.
        If MainViewModel.Current.AddingNewGroup Then

            Dim editBox = TryCast(e.Source, EditBox)
            If editBox IsNot Nothing Then
                Dim g = TryCast(editBox.DataContext, LyncContactGroup)
                If g IsNot Nothing AndAlso g.IsRenaming Then
                    MainViewModel.Current.AddingNewGroup = False 'clear flag
                    g.IsRenaming = False ' Important to clear this out first
                    g.RequestEditMode(RequestEditEvent.StartEditMode) ' BAM! Put in edit mode now that UI is loaded
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Routes user actions to NLog at Info level, tagged with the User source.
    ''' </summary>
    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, "", ll, ls)
    End Sub

    Private Sub Button_Click_MoveBack(sender As Object, e As RoutedEventArgs)
        ' Wraps backwards, so with 5 items, index 0 or no selection (-1) both become 4, and index
        ' 3 becomes 2.
        GroupList.SelectedIndex = If(GroupList.SelectedIndex <= 0, GroupList.Items.Count - 1, GroupList.SelectedIndex - 1)
    End Sub

    Private Sub Button_Click_MoveForward(sender As Object, e As RoutedEventArgs)
        ' Wraps forwards, so with 5 items, index 4 becomes 0 and no selection (-1) becomes 0.
        GroupList.SelectedIndex = If(GroupList.SelectedIndex = GroupList.Items.Count - 1, 0, GroupList.SelectedIndex + 1)
    End Sub

    Private Sub ComboBoxItem_RequestBringIntoView(sender As Object, e As RequestBringIntoViewEventArgs)
        ' Marking the request handled keeps the surrounding scroll viewer from scrolling to the
        ' item.
        e.Handled = True

    End Sub

End Class
