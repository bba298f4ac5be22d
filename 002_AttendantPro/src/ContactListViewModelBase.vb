' Abstract base for a WPF-bound contact list. It keeps ContactViewModel items in an
' ObservableCollection behind a CollectionViewSource that sorts by DisplayName, and subclasses
' supply the raw contact and view-model lists.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports MicroMvvm

Public MustInherit Class ContactListViewModelBase
    Inherits ObservableObject

    Protected _contactlist As ObservableCollection(Of ContactViewModel) = New ObservableCollection(Of ContactViewModel)
    Private _cvscontactlist As CollectionViewSource = New CollectionViewSource

    Friend Property CvsContactList As CollectionViewSource
        Get
            Return _cvscontactlist
        End Get
        Set(cvs As CollectionViewSource)
            _cvscontactlist = cvs
        End Set
    End Property

    Public ReadOnly Property ContactList As ICollectionView
        Get
            Return CvsContactList?.View
        End Get
    End Property

    Private Shared _contactlistlock As New Object

    Friend MustOverride ReadOnly Property ListofContacts As List(Of Microsoft.Lync.Model.Contact)

    Friend MustOverride ReadOnly Property ListofContactViewModels As List(Of ContactViewModel)

    Protected Sub New()
        CvsContactList.Source = _contactlist
        ' Live sorting moves an item to its new place when its DisplayName changes, so the list
        ' needs no manual re-sort.
        CvsContactList.IsLiveSortingRequested = True
        CvsContactList.SortDescriptions.Add(New SortDescription("DisplayName", ListSortDirection.Ascending))
        ' The lock lets bound views stay consistent when the collection is changed off the UI
        ' thread, and it is shared by every list.
        BindingOperations.EnableCollectionSynchronization(_contactlist, _contactlistlock)
    End Sub

    Public Sub UpdateAwayTimeForEachContact()

        ' Refreshes each contact through its timer-driven update. Changing _contactlist during
        ' this loop would throw.
        For Each contact In _contactlist
            contact.UpdateContactProperties_FromTimer()
        Next

    End Sub


End Class
