' Exposes the main view model's contact groups to the UI through a CollectionViewSource view. It
' also keeps one contact list view model that is refilled with whichever group the user selects.
' Selecting a group runs Fill with that group and MainViewModel.Current, so the list always
' reflects the latest non-empty selection.
Imports System.ComponentModel
Imports System.Windows.Data
Imports LocalizedResources
Imports LyncClientAsyncExtensionMethods
Imports MicroMvvm
Public Class GroupsContactsViewModel
    Inherits ObservableObject

    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New()
        ' MainViewModel.Current must already hold its group collection when this is constructed,
        ' because the source is captured once here.
        _cvsContactGroup = New CollectionViewSource With {.Source = MainViewModel.Current._contactgroups}
    End Sub

#Region "Contact Groups List"
    Private _cvsContactGroup As CollectionViewSource
    Private Property CvsContactGroups As CollectionViewSource
        Get
            Return _cvsContactGroup
        End Get
        Set(value As CollectionViewSource)
            _cvsContactGroup = value
        End Set
    End Property

    Public ReadOnly Property ContactGroups As ICollectionView
        Get
            Return CvsContactGroups?.View
        End Get
    End Property

    Private _selectedGroup As LyncContactGroup
    Public Property SelectedGroup As LyncContactGroup
        Get
            Return _selectedGroup
        End Get
        Set(value As LyncContactGroup)
            ' Clearing the selection is ignored, so the previous group and its contact list stay
            ' shown.
            If value Is Nothing Then Return
            _selectedGroup = value
            RaisePropertyChanged
            ''user selected something, fill the contact list

            If ContactGroupList Is Nothing Then ContactGroupList = New ContactListViewModel
            ' The existing list view model is refilled in place rather than replaced, so bindings
            ' to ContactGroupList stay valid.
            ContactGroupList.Fill(SelectedGroup, MainViewModel.Current)

            logger.Trace("MainViewModel: Finished creating new ContactListViewModel")
        End Set
    End Property

    Private _contactGroupList As New ContactListViewModel
    Public Property ContactGroupList As ContactListViewModel
        Get
            Return _contactGroupList
        End Get
        Set(value As ContactListViewModel)
            ' Assigning the same instance does nothing and raises no notification. A different
            ' instance clears the old list before it is replaced.
            If Not _contactGroupList.Equals(value) Then
                If _contactGroupList IsNot Nothing Then _contactGroupList.Clear()
                _contactGroupList = value
                RaisePropertyChanged
            End If
        End Set
    End Property


#End Region

End Class
