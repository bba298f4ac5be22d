' Code-behind for a resource dictionary's event handlers. The context menu handlers for group,
' contact card and conversation history rows mark the event handled to stop the default menu, ask
' the row's view model to fill the menu, and then open the row's ContextMenu themselves. The menu
' is placed at the mouse, or below the row when opened from the keyboard. Other handlers swallow
' double clicks, track scroll following and run a search button's command on Enter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MahApps.Metro.Controls

Partial Public Class ResourceDictionaryHelper

    ''' <summary>
    ''' Carried between ScrollChanged events: HelperFunctions.IMConsultScrollChanges receives the
    ''' previous value and returns the new one.
    ''' </summary>
    Dim AutoScroll As Boolean = False

    Public Sub SwallowDoubleClick(sender As Object, e As MouseButtonEventArgs)
        e.Handled = True
    End Sub
    Private Enum CMOriginator
        GroupContact
        SearchContact
    End Enum


    Private Sub Group_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        e.Handled = True
        Dim element = TryCast(sender, ListBoxItem)
        If element IsNot Nothing Then
            Dim contactgroup = TryCast(element.DataContext, ContactGroupBase)
            If contactgroup IsNot Nothing Then
                ' The menu opens only when BuildContextMenu returns True, so a group with nothing
                ' to offer shows no menu.
                If contactgroup.BuildContextMenu Then OpenContextMenuAndPosition(element, e)
            End If
        End If
    End Sub

    Private Sub GroupContactCard_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        e.Handled = True
        ContactCard_ContextMenuOpening(sender, e, CMOriginator.GroupContact)
    End Sub

    Private Sub SearchContactCard_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        e.Handled = True
        ContactCard_ContextMenuOpening(sender, e, CMOriginator.SearchContact)
    End Sub


    Private Sub ContactCard_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs, cmo As CMOriginator)
        Dim element = TryCast(sender, ListBoxItem)
        If element IsNot Nothing Then
            Dim cvm = TryCast(element.DataContext, ContactViewModel)
            ' cvm, Cvm and CVM are one variable, because Visual Basic names are case-insensitive.
            If Cvm IsNot Nothing Then
                Dim cmBuilt As Boolean = False
                Select Case cmo
                    Case CMOriginator.GroupContact
                        cmBuilt = CVM.Add_GroupContact_ContextMenuItems(ContextMenuSource.ContactGroups)

                    Case CMOriginator.SearchContact
                        cmBuilt = CVM.Add_SearchContact_ContextMenuItems(ContextMenuSource.ContactSearch)
                End Select
                If cmBuilt Then OpenContextMenuAndPosition(element, e)
            End If
        End If
    End Sub

    Private Sub ConversationContactCard_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        e.Handled = True
        Dim element = TryCast(sender, ListBoxItem)
        If element IsNot Nothing Then
            Dim cvm = TryCast(element.DataContext, ConversationHistoryViewModel)
            If cvm IsNot Nothing Then
                ' The returned value is not checked here, so the menu opens whenever the row has a
                ' ConversationHistoryViewModel.
                cvm.CVM.Add_SearchContact_ContextMenuItems(ContextMenuSource.ConversationHistory)
                OpenContextMenuAndPosition(element, e)
            End If
        End If
    End Sub

    Private Sub OpenContextMenuAndPosition(sourceRow As ListBoxItem, e As ContextMenuEventArgs)
        sourceRow.ContextMenu.PlacementTarget = sourceRow
        sourceRow.ContextMenu.Placement = If(IsOpenViaKeyboard(e), Primitives.PlacementMode.Bottom, Primitives.PlacementMode.MousePoint)
        sourceRow.ContextMenu.IsOpen = True
    End Sub

    Private Function IsOpenViaKeyboard(e As ContextMenuEventArgs) As Boolean
        ' A menu opened from the keyboard reports negative cursor coordinates, such as -1, which
        ' is how it is told apart from a mouse click.
        Return e.CursorLeft < 0 OrElse e.CursorTop < 0
    End Function

    Private Sub ListView_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        AutoScroll = HelperFunctions.IMConsultScrollChanges(sender, e, AutoScroll)
    End Sub

#Region "SearchBox"
    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Enter Then
            Dim tBox = TryCast(sender, TextBox)
            ' The search box's Tag holds its button; the null-conditional calls make Enter a no-op
            ' when the box, the button or its command is missing.
            Dim btn = TryCast(tBox?.Tag, Button)
            btn?.Command?.Execute(Nothing)
        End If

    End Sub
#End Region
End Class
