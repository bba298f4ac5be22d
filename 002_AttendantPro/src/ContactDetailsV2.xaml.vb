' Keeps a row of pinned list items and a tab control within one fixed total width. Dragging an
' item's thumb grows that item and shrinks its next sibling by half the drag each.
' ResizeTabControl then gives the tab control the width left past the pinned column, with 160 as
' the floor. Loaded subscribes AdjustWidth to the view model's refresh event. AdjustWidth either
' stretches the last pinned item into the free space when tabs are collapsed, or selects a first
' tab and resizes the tab control. Double-clicking a display name opens a modal settings dialog
' for that contact.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports AttendantPro.HelperFunctions

Public Class ContactDetailsV2
    Inherits APUserControl


    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()


    ''' <summary>
    ''' Splits the drag between the two neighbours, so the row's total stays constant: a drag of +10
    ''' makes widthChange 5, the current item 5 wider and its sibling 5 narrower.
    ''' </summary>
    Private Sub ItemBottomThumbDragDeltaHorizontal(sender As Object, e As DragDeltaEventArgs)
        Try
            Dim thumb As Thumb = TryCast(sender, Thumb)
            e.Handled = True
            If thumb Is Nothing Then Return

            Dim currentItem As ListBoxItem = TryCast(thumb.Tag, ListBoxItem)
            If currentItem Is Nothing Then Return

            Dim nextSibilng As ListBoxItem = DirectCast(GetNextSibling(pinnedItemsH, currentItem), ListBoxItem)

            Dim widthChange As Double = e.HorizontalChange / 2
            Dim newWidth As Double = currentItem.ActualWidth + widthChange

            ' 25 is the smallest width an item may reach; stop shrinking an item already at it, or
            ' growing into a sibling already at it.
            If currentItem.Width <= 25 AndAlso e.HorizontalChange < 0 Then Return
            If nextSibilng IsNot Nothing AndAlso nextSibilng.Width <= 25 AndAlso e.HorizontalChange > 0 Then Return

            ' Free space is the scroll viewer's width minus the pinned column's width; the checks
            ' below compare it with fixed margins.
            Dim gripAreaToScrollAreaWidth As Double = hScrollViewer.ActualWidth
            Dim gripAreaToScrollGripAreaWidth As Double = pinnedColumnH.ActualWidth

            ' With tabs shown, keep at least 180 of free space: at that margin, growing stops when
            ' the sibling is already at its floor or there is no sibling, and only the tab control
            ' is refitted.
            If tabControl.Visibility = Windows.Visibility.Visible Then
                If nextSibilng IsNot Nothing AndAlso
                   gripAreaToScrollAreaWidth - gripAreaToScrollGripAreaWidth <= 180 AndAlso
                   nextSibilng.ActualWidth <= 25 AndAlso
                   e.HorizontalChange > 0 Then
                    'do nothing else
                    ResizeTabControl()
                    Return
                ElseIf gripAreaToScrollAreaWidth - gripAreaToScrollGripAreaWidth <= 180 AndAlso
                       e.HorizontalChange > 0 AndAlso nextSibilng Is Nothing Then
                    'Do nothing more
                    ResizeTabControl()
                    Return
                End If
            Else
                ' With tabs hidden, the last item may grow until only 2 of free space remain;
                ' AdjustWidth leaves the same 2-unit gap.
                If gripAreaToScrollAreaWidth - gripAreaToScrollGripAreaWidth <= 2 AndAlso
                       e.HorizontalChange > 0 AndAlso nextSibilng Is Nothing Then

                    'Do nothing more
                    Return
                End If
            End If

            currentItem.Width = newWidth

            ' The tab control needs 160 of free space only while it is visible; otherwise there is
            ' no limit.
            Dim minWidth As Integer = CInt(IIf(tabControl.Visibility = Visibility.Visible, 160, 0))
            If nextSibilng IsNot Nothing Then
                Dim newSiblingWidth As Double = nextSibilng.ActualWidth - widthChange
                ' Clamps the sibling when the resulting free space would drop to minWidth or
                ' below. Example: free 170, sibling 100, widthChange 15 gives 85 and
                ' 170-100+85=155, so the sibling becomes 100-|170-160|=90 (or 25 if the pinned
                ' column is wider than the viewer).
                If gripAreaToScrollAreaWidth - gripAreaToScrollGripAreaWidth - nextSibilng.ActualWidth + newSiblingWidth <= minWidth AndAlso minWidth > 0 Then
                    If gripAreaToScrollGripAreaWidth > gripAreaToScrollAreaWidth Then
                        newSiblingWidth = 25
                    Else
                        newSiblingWidth = nextSibilng.ActualWidth - Math.Abs(gripAreaToScrollAreaWidth - gripAreaToScrollGripAreaWidth - minWidth)
                    End If
                End If
                ' A negative result falls back to the 25 floor instead of becoming an invalid
                ' width.
                nextSibilng.Width = CDbl(IIf(newSiblingWidth < 0, 25, newSiblingWidth))
                ResizeTabControl()
            Else
                ResizeTabControl()
            End If

        Catch ex As Exception
            logger.Error(ex, String.Format("An error occurred in the {0} event handler of {1}", NameOf(ItemBottomThumbDragDeltaHorizontal), NameOf(ContactDetails)))
        End Try
    End Sub

    ''' <summary>
    ''' Measures against totalWidth, not the scroll viewer, and never sets the width below 160.
    ''' Example: total 900 and pinned 800 gives 100, so the width becomes 160.
    ''' </summary>
    Private Sub ResizeTabControl()
        Try
            If tabControl.Visibility = Windows.Visibility.Visible Then
                Dim gripAreaToScrollAreaWidth = totalWidth.ActualWidth
                Dim gripAreaToScrollGripAreaWidth As Double = pinnedColumnH.ActualWidth
                Dim newWidth As Double = gripAreaToScrollAreaWidth - gripAreaToScrollGripAreaWidth
                tabControl.Width = CDbl(IIf(newWidth < 160, 160, newWidth))
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("An error in {0}", NameOf(ResizeTabControl)))
        End Try
    End Sub

    ''' <summary>
    ''' Ensures a tab is shown by picking the first one when none is selected and tabs exist.
    ''' </summary>
    Public Sub SetTabIndex()
        Try
            If tabControl.SelectedItem Is Nothing AndAlso tabControl.Items.Count > 0 Then tabControl.SelectedIndex = 0
        Catch ex As Exception
            logger.Error(ex, String.Format("An error in {0} Of {1}", NameOf(SetTabIndex), NameOf(ContactDetailsV2)))
        End Try
    End Sub

    ''' <summary>
    ''' Walks every index and keeps the last container it finds, ending with the container for the
    ''' final item. It returns Nothing for an empty list, or when that container has not been
    ''' generated.
    ''' </summary>
    Public Shared Function GetLastItem(listView As ItemsControl) As DependencyObject
        Dim itemCount As Integer = listView.Items.Count
        Dim dObj As DependencyObject = Nothing
        For index As Integer = 0 To itemCount - 1
            dObj = listView.ItemContainerGenerator.ContainerFromIndex(index)
        Next
        Return dObj
    End Function

    ''' <summary>
    ''' AdjustWidth runs whenever the view model raises its refresh event; without a
    ''' ContactDetailsViewModel as DataContext, nothing is subscribed.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        Dim model As ContactDetailsViewModel = TryCast(DataContext, ContactDetailsViewModel)
        If model IsNot Nothing Then
            AddHandler model.RefreshContactViewsEvent, AddressOf AdjustWidth
        End If

    End Sub

    ''' <summary>
    ''' Fills the clicked contact's context menu with contact-group entries; buttons whose
    ''' DataContext is not a ContactViewModel are ignored.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim button As Button = TryCast(sender, Button)
            If Not button Is Nothing Then
                Dim contact As ContactViewModel = TryCast(button.DataContext, ContactViewModel)
                If Not contact Is Nothing Then
                    contact.Add_GroupContact_ContextMenuItems(ContextMenuSource.ContactGroups)
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("An error in {0} in {1}", NameOf(Button_Click), NameOf(ContactDetailsV2)))
        End Try
    End Sub

    Private Sub label_DisplayName_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim contact As ContactViewModel = Nothing
        Try
            'Allow copying from this window
            contact = CType(sender?.DataContext, ContactViewModel)

            If contact IsNot Nothing Then
                ' Logged as a user action before the modal dialog opens; ShowDialog blocks until
                ' it closes.
                LogUserAction($"{NameOf(label_DisplayName_MouseDoubleClick)} - Open {NameOf(ChangeRemoteUserSetting)}")
                Dim win As New ChangeRemoteUserSetting With {
                    .Contact = contact
                }
                win.ShowDialog()
            End If
        Catch ex As Exception
            ' The contact's display name goes with the error when the cast succeeded; otherwise it
            ' is Nothing.
            LoggingHelper.LogToNLog(logger, $"Error opening {NameOf(ChangeRemoteUserSetting)} window.", contact?.DisplayName, NLog.LogLevel.Error, LoggingHelper.LogSource.User)
        End Try
    End Sub

    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, NLog.LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogWindowToNLog(message As String, ll As NLog.LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, "", ll, ls)
    End Sub

    Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Only width changes matter here, and only while the details panel setting is on.
        If e.WidthChanged AndAlso My.Settings.ShowContactDetailsPanel Then
            e.Handled = True
            ResizeTabControl()
        End If
    End Sub

    Private Async Sub AdjustWidth()
        Try
            ' Widths are read before the delay, so the values applied afterwards are those
            ' measured before the wait. Example: total 600 and pinned 400 give an available width
            ' of 200, so the last item becomes 198.
            logger.Trace(String.Format("Hit method {0} in ContactDetailsV2", NameOf(AdjustWidth)))
            Dim totalAreaWidth As Double = totalWidth.ActualWidth
            Dim tabControlWidth As Double = tabControl.ActualWidth
            Dim availableWidth As Double = totalWidth.ActualWidth - pinnedColumnH.ActualWidth
            ' The await resumes on the UI context, so the control properties below are set on the
            ' UI thread.
            Await Task.Delay(70)
            If tabControl.Visibility = Visibility.Collapsed AndAlso availableWidth > 2 Then
                Dim lastItem As ListBoxItem = DirectCast(GetLastItem(pinnedItemsH), ListBoxItem)
                If lastItem Is Nothing Then Return
                lastItem.Width = availableWidth - 2
            Else
                If tabControl.SelectedItem Is Nothing AndAlso tabControl.Items.Count > 0 Then tabControl.SelectedIndex = 0
                ResizeTabControl()
            End If
        Catch ex As Exception
            logger.Error(ex, String.Format("An error occurred in the {0} method of {1}", NameOf(AdjustWidth), NameOf(ContactDetailsV2)))
        End Try
    End Sub

End Class
