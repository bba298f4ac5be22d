' Collects the distinct, sorted values of one contact field for a search dropdown, accumulating
' across SetField calls. Items pairs each value with a "term:value" string, caps the list at the
' configured display count, and puts a too-many notice in front when the collected count exceeds
' that cap.
Imports System.Collections.Immutable
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks
Imports System.Windows
Imports LocalizedResources
Imports MicroMvvm

Public Class SearchDropdownViewModel
    Inherits ObservableObject

    Private toomanymessage As New List(Of String)

    Private ReadOnly searchTerm As String
    Public Sub New(_searchTerm As String)
        Me.searchTerm = _searchTerm
    End Sub
    Private _count As Integer
    Public Property Count As Integer
        Get
            Return _count
        End Get
        Set(value As Integer)
            _count = value
            RaisePropertyChanged()
        End Set
    End Property
    Public ReadOnly Property Items As List(Of Tuple(Of String, String))
        Get
            Dim itemsToTake = My.Settings.Search_DropdownItemsToDisplay

            ' With term "dept", a limit of 2 and values A, B, C, the result is the notice,
            ' ("A","dept:A") and ("B","dept:B"); the notice also gets the term prefix.
            Return toomanymessage.Concat(_items.Take(itemsToTake)).Select(Function(c) Tuple.Create(c, $"{searchTerm}:{c}")).ToList()
        End Get
    End Property
    Private _items As ImmutableList(Of String) = ImmutableList.Create(Of String)()
    Friend Function SetField(contactList As IEnumerable(Of ContactViewModel), itemString As Func(Of ContactViewModel, String)) As Task
        Return Task.Run( _
            Sub()
                ' The union with the existing items makes repeated calls accumulate, and
                ' duplicates collapse ignoring case, so "sales" and "Sales" give one entry.
                _items = contactList.Where(Function(c) Not String.IsNullOrEmpty(itemString(c))).Select(itemString).Union(_items, StringComparer.CurrentCultureIgnoreCase).OrderBy(Function(c) c).ToImmutableList()
                ' Count raises PropertyChanged, so it is set on the UI thread and the comparison
                ' below reads the updated value.
                Application.Current.Dispatcher.Invoke(Sub() Count = _items.Count)
                If Me.Count > My.Settings.Search_DropdownItemsToDisplay Then
                    toomanymessage = New String() {String.Format(LocalizedStrings._TooManyUniqueItems, My.Settings.Search_DropdownItemsToDisplay, Count)}.ToList()
                Else
                    toomanymessage = New List(Of String)
                End If

            End Sub)
    End Function
End Class
