' Lets the user resize pinned list items by dragging thumbs, in a vertical layout (pinnedItems,
' tabControlV) or a horizontal one (pinnedItemsH, tabControlH). Each drag splits the thumb's
' movement between the dragged item and the item after it. Guards keep items at a 25 px floor and
' keep free space for the tab control: 280 px tall or 200 px wide while it is visible, 2 px while
' it is collapsed. After load, a refresh event on the selected conversation wrapper runs
' ExpandWidth, which either stretches the last pinned item or selects the first tab. Exceptions in
' the handlers are caught and logged with NLog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports NLog

Public Class MainWindowConversationHistoryPanel
    Inherits APUserControl
    ''' <summary>
    ''' Shared by all three handlers for trace output and for logging caught exceptions.
    ''' </summary>
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Each thumb's Tag must hold its ListBoxItem, or the drag is ignored. With VerticalChange 10,
    ''' the item gains 5 px and the next item loses 5 px, so the boundary between them tracks the
    ''' pointer.
    ''' </summary>
    Private Sub ItemBottomThumbDragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs)
        Try
            Dim resizeThumb As Primitives.Thumb = TryCast(sender, Primitives.Thumb)
            If resizeThumb Is Nothing Then
                Exit Sub
            End If
            Dim listBoxItem As ListBoxItem = TryCast(resizeThumb.Tag, ListBoxItem)
            If listBoxItem Is Nothing Then
                Exit Sub
            End If
            ' CType throws if the helper returns something other than a ListBoxItem, and the Catch
            ' below logs it. Nothing means the dragged item has no next sibling.
            Dim nextSibling As ListBoxItem = CType(HelperFunctions.GetNextSibling(pinnedItems, listBoxItem), ListBoxItem)
            Dim heightChangeAmount = e.VerticalChange / 2 ' we need to divide the change by two because we are splitting it between the two items. If we didn't divide by two, we would actually move two pixels for every one drag
            Dim newHeight = listBoxItem.ActualHeight + heightChangeAmount
            ' This reads Height, the value set by earlier drags, not ActualHeight. An item that
            ' was never resized has a NaN Height, and that comparison is False, so this check does
            ' not stop it.
            If listBoxItem.Height <= 25 AndAlso e.VerticalChange < 0 Then
                Exit Sub
            End If
            If nextSibling IsNot Nothing AndAlso nextSibling.Height <= 25 AndAlso e.VerticalChange > 0 Then
                Exit Sub
            End If
            Dim topGridHeight As Double = grid.ActualHeight
            Dim pinnedHeight As Double = pinnedRow.ActualHeight
            logger.Trace($"topGrid height: {topGridHeight}; pinnedHeight: {pinnedHeight}")
            ' A visible tab control needs 280 px below the pinned row. Growth is blocked when free
            ' space is at or below that and either the sibling is already at the floor or there is
            ' no sibling to take space from.
            If tabControlV.Visibility = Visibility.Visible Then
                logger.Trace("tabControlV is visible")
                If nextSibling IsNot Nothing AndAlso topGridHeight - pinnedHeight <= 280 AndAlso nextSibling.ActualHeight <= 25 AndAlso e.VerticalChange > 0 Then
                    Exit Sub
                End If
                If topGridHeight - pinnedHeight <= 280 AndAlso e.VerticalChange > 0 AndAlso nextSibling Is Nothing Then
                    Exit Sub
                End If
            Else
                ' With the tab control collapsed, only a 2 px margin is kept, and this applies
                ' only to the last item.
                If topGridHeight - pinnedHeight <= 2 AndAlso e.VerticalChange > 0 AndAlso nextSibling Is Nothing Then
                    Exit Sub
                End If
            End If
            listBoxItem.Height = newHeight
            ' IIf evaluates both branches and returns Object, so CInt converts the chosen reserve
            ' back to Integer.
            Dim nextSiblingMinHeight As Integer = CInt(IIf(tabControlV.Visibility = Visibility.Visible, 280, 0))
            If nextSibling IsNot Nothing Then
                Dim nextNewHeight = nextSibling.ActualHeight - heightChangeAmount
                ' Example: grid 800, pinned 600, sibling 200, change +10 gives nextNewHeight 190.
                ' The space left is 800 - (600 - 200 + 190) = 210, which is <= 280, so
                ' nextNewHeight stays 190, since it is not below the 25 px floor.
                If topGridHeight - (pinnedHeight - nextSibling.ActualHeight + nextNewHeight) <= nextSiblingMinHeight Then
                    ' A pinned row taller than the grid means content already overflows, so the
                    ' sibling drops straight to the 25 px floor.
                    If pinnedHeight > topGridHeight Then
                        nextNewHeight = 25
                    Else
                        nextNewHeight = Math.Max(25, nextNewHeight)
                    End If
                End If
                ' Outside the reserve branch nextNewHeight is not clamped, so a negative value is
                ' replaced by 25 here.
                nextSibling.Height = CDbl(IIf(nextNewHeight < 0, 25, nextNewHeight))
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("An error occurred in the {0} method in {1}", NameOf(ItemBottomThumbDragDelta), NameOf(MainWindowConversationHistoryPanel)))
        End Try
    End Sub

    ''' <summary>
    ''' Same logic as ItemBottomThumbDragDelta, but for widths against hScrollViewer and
    ''' pinnedColumnH, with a 200 px reserve.
    ''' </summary>
    Private Sub ItemBottomThumbDragDeltaHorizontal(ByVal sender As Object, ByVal e As DragDeltaEventArgs)
        Try
            Dim resizeThumb As Primitives.Thumb = TryCast(sender, Primitives.Thumb)
            ' The event is marked handled before any guard, so it stops routing even when the drag
            ' is ignored.
            e.Handled = True
            If resizeThumb Is Nothing Then
                Exit Sub
            End If
            Dim listBoxItem As ListBoxItem = TryCast(resizeThumb.Tag, ListBoxItem)
            If listBoxItem Is Nothing Then
                Exit Sub
            End If
            Dim nextSibling As ListBoxItem = CType(HelperFunctions.GetNextSibling(pinnedItemsH, listBoxItem), ListBoxItem)
            Dim widthChangeAmount = e.HorizontalChange / 2 ' we need to divide the change by two because we are splitting it between the two items. If we didn't divide by two, we would actually move two pixels for every one drag
            Dim newWidth = listBoxItem.ActualWidth + widthChangeAmount
            If listBoxItem.Width <= 25 AndAlso e.HorizontalChange < 0 Then
                Exit Sub
            End If
            If nextSibling IsNot Nothing AndAlso nextSibling.Width <= 25 AndAlso e.HorizontalChange > 0 Then
                Exit Sub
            End If
            Dim topGridWidth As Double = hScrollViewer.ActualWidth
            Dim pinnedWidth As Double = pinnedColumnH.ActualWidth
            logger.Trace($"topGrid width: {topGridWidth}; pinnedWidth: {pinnedWidth}")
            If tabControlH.Visibility = Visibility.Visible Then
                If nextSibling IsNot Nothing AndAlso topGridWidth - pinnedWidth <= 200 AndAlso nextSibling.ActualWidth <= 25 AndAlso e.HorizontalChange > 0 Then
                    Exit Sub
                End If
                If topGridWidth - pinnedWidth <= 200 AndAlso e.HorizontalChange > 0 AndAlso nextSibling Is Nothing Then
                    Exit Sub
                End If
            Else
                If topGridWidth - pinnedWidth <= 2 AndAlso e.HorizontalChange > 0 AndAlso nextSibling Is Nothing Then
                    Exit Sub
                End If
            End If
            listBoxItem.Width = newWidth
            Dim nextSiblingMinWidth As Integer = CInt(IIf(tabControlH.Visibility = Visibility.Visible, 200, 0))
            If nextSibling IsNot Nothing Then
                Dim nextNewWidth = nextSibling.ActualWidth - widthChangeAmount
                ' When the space left falls to the reserved width, the sibling width comes from the
                ' free space minus the reserved width. Example: viewport 1000, pinned 700, tab
                ' shown gives |1000 - 700 - 200| = 100.
                If topGridWidth - (pinnedWidth - nextSibling.ActualWidth + nextNewWidth) <= nextSiblingMinWidth Then
                    If pinnedWidth > topGridWidth Then
                        nextNewWidth = 25
                    Else
                        ' Unlike the vertical handler, this value can fall below 25, because only
                        ' a negative result is replaced at the assignment below.
                        nextNewWidth = Math.Abs(topGridWidth - pinnedWidth - nextSiblingMinWidth)
                    End If
                End If
                logger.Trace($"nextNewWidth: {nextNewWidth}; changeAmount: {widthChangeAmount}; nextSiblingCurrentWidth: {nextSibling.ActualWidth}")
                nextSibling.Width = CDbl(IIf(nextNewWidth < 0, 25, nextNewWidth))
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("An error occurred in the {0} method in {1}", NameOf(ItemBottomThumbDragDeltaHorizontal), NameOf(MainWindowConversationHistoryPanel)))
        End Try
    End Sub

    ''' <summary>
    ''' The handler is attached only when DataContext is a MainViewModel whose
    ''' SelectedConversationWrapper is non-null at load time. A wrapper selected later is not
    ''' subscribed by this code.
    ''' </summary>
    Private Sub APUserControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim cdvm As ConversationDetailsViewModel = TryCast(DataContext, MainViewModel)?.SelectedConversationWrapper
        If cdvm IsNot Nothing Then
            AddHandler cdvm.RefreshConversationHistoryViewsEvent, AddressOf ExpandWidth
        End If
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it, and any exception that escapes would go unobserved;
    ''' the Try/Catch keeps failures in the log.
    ''' </summary>
    Private Async Sub ExpandWidth()
        Try
            ' Free space is measured before the delays, so the sizes set below use layout values
            ' from before the wait.
            Dim availableHeight = pinnedAndUnpinned.ActualHeight - pinnedRow.ActualHeight
            If Not My.Settings.CallDetailsVertical Then
                Dim availableWidth = totalWidth.ActualWidth - pinnedColumnH.ActualWidth
                Await Task.Delay(100) ' It seems like the binding or something doesn't have time to resolve when we call this from a new unselected conversation. This delay will give it time.
                ' With totalWidth 900 and pinnedColumnH 600, availableWidth is 300, and the last
                ' pinned item's width is set to 298.
                If tabControlH.Visibility = Visibility.Collapsed AndAlso availableWidth > 2 Then
                    Dim lastPinned = CType(HelperFunctions.GetLastItem(pinnedItemsH), ListBoxItem)
                    If lastPinned Is Nothing Then
                        Return
                    End If
                    lastPinned.Width = availableWidth - 2
                ElseIf tabControlH.SelectedItem Is Nothing AndAlso tabControlH.Items.Count > 0 Then
                    tabControlH.SelectedIndex = 0
                End If
            Else
                ' The vertical path waits 80 ms instead of 100 ms, then selects the first tab
                ' before it checks visibility.
                Await Task.Delay(80)
                If tabControlV.SelectedItem Is Nothing AndAlso tabControlV.Items.Count > 0 Then
                    tabControlV.SelectedIndex = 0
                End If
                ' The height is filled the same way as the width above, keeping a 2 px margin.
                If tabControlV.Visibility = Visibility.Collapsed AndAlso availableHeight > 2 Then
                    Dim lastPinned = CType(HelperFunctions.GetLastItem(pinnedItems), ListBoxItem)
                    If lastPinned Is Nothing Then
                        Return
                    End If
                    lastPinned.Height = availableHeight - 2
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("An error occurred in the {0} method in {1}", NameOf(ExpandWidth), NameOf(MainWindowConversationHistoryPanel)))
        End Try
    End Sub
End Class
