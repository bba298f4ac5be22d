' Code-behind for the search-results list. Callers can move keyboard focus to the first result, or
' act on the selected result or the first one, and Enter inside the list does the same. Acting on
' a result goes through MainViewModel.Current.ContactDblClickOREnter with one item. A focus
' handler writes the list's selection back through its SelectedItem binding.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Lync.Model
Imports System.Windows
Imports System.Windows.Interactivity
Imports NLog
Imports System.Windows.Input

''' <summary> A user control that displays the search results set
Public Class SearchResultsListV1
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

    'Be sure to keep in sync with MainView
#Region "Private"
    ''' <summary>
    ''' Pushes the list's SelectedItem through its binding to the source on focus. This only runs
    ''' when the sender's type is exactly ListView.
    ''' </summary>
    Private Sub ListView_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If sender.[GetType]() Is GetType(ListView) Then
            Dim lv As ListView = CType(sender, ListView)
            lv.GetBindingExpression(Selector.SelectedItemProperty).UpdateSource()
        End If
    End Sub
#End Region

#Region "Publics"
    ''' <summary>
    ''' Returns True whenever the list is focusable and nothing throws, even if no row container
    ''' exists to focus. Returns False if the list cannot take focus or the lookup throws.
    ''' </summary>
    Public Function SetFocusOnFirstItem() As Boolean
        ' Inspired by: http://www.wpftutorial.net/ListView.html
        Dim rval As Boolean = False
        If Me.ContactSearchListView.Focusable Then
            Me.ContactSearchListView.Focus()
            Try

                ' ContainerFromIndex returns Nothing when the list is empty or the first row's
                ' container has not been generated yet, for example under virtualization. That is
                ' why Focus is called with the null-conditional operator.
                Dim lvitem As ListViewItem = CType(Me.ContactSearchListView.ItemContainerGenerator.
                                     ContainerFromIndex(0), ListViewItem)

                lvitem?.Focus()
                rval = True
            Catch ex As Exception
                logger.[Error](ex, String.Format("{0} Exception.", "SetFocusOnFirstItem"))
            End Try
        End If
        Return rval
    End Function

    ''' <summary> Select the first or selected contact and call him/her
    Public Function CallFirstOrSelected() As Boolean
        LogUserAction("Call first or selected search result.")
        Dim rblnCalled As Boolean = False

        ' Takes the first selected result, or the first row when nothing is selected. For example,
        ' with three results and none selected, Items(0) is passed on. Returns True only when an
        ' item was handed on. An empty list or a Nothing item gives False.
        If Me.ContactSearchListView.Items.Count > 0 Then
            ' Set the selected item as the first item
            Dim lItem As ContactViewModel = If(Me.ContactSearchListView.SelectedItems.Count > 0,
                Me.ContactSearchListView.SelectedItems(0),
                Me.ContactSearchListView.Items(0))
            If lItem IsNot Nothing Then
                MainViewModel.Current.ContactDblClickOREnter(lItem)
                rblnCalled = True
            End If
        End If

        Return rblnCalled
    End Function
#End Region


#Region "Event Handlers"
    Private Sub ContactSearchListView_KeyDown(sender As Object, e As KeyEventArgs) Handles ContactSearchListView.KeyDown
        Try
            ' Only a bare Enter counts. It acts on the first selected result, or with no selection
            ' it selects row 0 so the next Enter acts on it. Exceptions are discarded.
            If Keyboard.Modifiers = ModifierKeys.None And e.Key = Key.Enter Then
                ' Note if you press enter then (while paused) the click event will be called twice by the pager
                If Me.ContactSearchListView.SelectedItems.Count > 0 Then
                    MainViewModel.Current.ContactDblClickOREnter(Me.ContactSearchListView.SelectedItems(0))
                ElseIf Me.ContactSearchListView.Items.Count > 0 Then
                    Me.ContactSearchListView.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
