' Abstract view model for one contact group in the list, which can be renamed in place and sorted
' by name. Subclasses supply equality, the member lists, the context menu and the Lync group
' object. The two commands share one member filter: each member's Initialization is awaited, and
' then a contact is kept only when two contact-information values match fixed codes. Group IM then
' sends the members' "sip:" URIs to the main view model, and group call resolves a Smart endpoint
' for each member first. Both commands use _mvm, which is never assigned in this class.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Input
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports InplaceEditBoxLib.ViewModels
Imports InplaceEditBoxLib.ViewModels.Base
Imports Microsoft.Lync.Model
Imports MicroMvvm
Imports NLog

Public MustInherit Class ContactGroupBase
    Inherits EditInPlaceViewModel
    Implements IComparable

    Protected logger As Logger = LogManager.GetCurrentClassLogger

    Protected _mvm As MainViewModel

    ''' <summary>
    ''' Tracks property dependencies declared on this object so that a change to one property can
    ''' raise notifications for the properties derived from it.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As New NotificationChainManager()

    Protected Sub New()
        ' Observe must come before any dependency is declared, and the default call turns each
        ' dependent property name into a PropertyChanged event on this object.
        myNotificationChainManager.Observe(Me)
        myNotificationChainManager.AddDefaultCall(Sub(sender As Object, notifyingProperty As String,
                                                     dependentProperty As String)
                                                      Me.RaisePropertyChanged(dependentProperty)
                                                  End Sub)
    End Sub

    Protected _contextMenuItems As ObservableCollection(Of ContextMenuItemViewModel)

    Protected _cvsContextMenuItems As CollectionViewSource

    Public Property CvsContextMenuItems As CollectionViewSource
        Get
            Return _cvsContextMenuItems
        End Get
        Set
            _cvsContextMenuItems = Value
            RaisePropertyChanged("CvsContextMenuItems")
        End Set
    End Property

    ''' <summary>
    ''' Shared, so one lock object exists for all group instances.
    ''' </summary>
    Protected Shared _contextMenuItemslock As New Object()

    Public ReadOnly Property ContextMenuItems As ICollectionView
        Get
            ' Returns Nothing until a source has been assigned.
            Return CvsContextMenuItems?.View
        End Get
    End Property

    Protected _groupname As String

    Public Property GroupName As String
        Get
            Return _groupname
        End Get
        Set
            _groupname = Value
            RaisePropertyChanged("GroupName")
        End Set
    End Property

    Private _IsRenaming As Boolean

    Public Property IsRenaming As Boolean
        Get
            Return _IsRenaming
        End Get
        Set
            _IsRenaming = Value
            RaisePropertyChanged("IsRenaming")
        End Set
    End Property

    ''' <summary>
    ''' Set only by subclasses, because the public property has no setter.
    ''' </summary>
    Protected _isGroupNameReadOnly As Boolean

    Public ReadOnly Property IsGroupNameReadonly As Boolean
        Get
            Return _isGroupNameReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Sorts groups by name with String.Compare, so "Admin" before "Sales" gives a negative result.
    ''' A non-group argument throws InvalidCastException, and Nothing throws NullReferenceException.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim other = CType(obj, ContactGroupBase)
        Return String.Compare(GroupName, other.GroupName)
    End Function

    Public MustOverride Overrides Function Equals(obj As Object) As Boolean

    Public MustOverride ReadOnly Property ContactList As ContactListViewModelBase

    ''' <summary>
    ''' The group IM and call commands read members through this property rather than ContactList.
    ''' </summary>
    Public MustOverride ReadOnly Property ContactListNoRefresh As ContactListViewModelBase

    ''' <summary>
    ''' The Lync group or saved-search shortcut this group shows; Nothing for groups of other
    ''' sources.
    ''' </summary>
    Public Overridable ReadOnly Property LyncContactGroup As Object
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The base version builds nothing and returns False.
    ''' </summary>
    Public Overridable Function BuildContextMenu() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The group IM and call commands are always enabled.
    ''' </summary>
    Private Function CanStartGroupIMExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property StartGroupIM As ICommand
        Get
            ' Each read creates a new command instance.
            Return New RelayCommand(AddressOf StartGroupIMExecute, AddressOf CanStartGroupIMExecute)
        End Get
    End Property

    Private Function CanStartGroupCallExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property StartGroupCall As ICommand
        Get
            Return New RelayCommand(AddressOf StartGroupCallExecute, AddressOf CanStartGroupCallExecute)
        End Get
    End Property

    Friend Async Function GetGroupIM_URIList() As Task(Of List(Of String))

        Dim uriList As New List(Of String)

        Dim cvmList = Await GetGroupCallorIM_ContactList()

        For Each cvm In cvmList
            If Left(cvm.Uri, 4) = "sip:" Then
                uriList.Add(cvm.Uri)
            End If
        Next
        Return uriList

    End Function

    ''' <summary>
    ''' Returns the members that pass the two contact-information checks, in list order.
    ''' </summary>
    Friend Async Function GetGroupCallorIM_ContactList() As Task(Of List(Of ContactViewModel))

        Dim contactList As New List(Of ContactViewModel)

        Dim cvmList = ContactListNoRefresh.ListofContactViewModels

        ' Every member's Initialization must finish before its contact information is read; a
        ' faulted task is logged and the members are still checked one by one below.
        Dim tlist As List(Of Task) = (From cvm As ContactViewModel In cvmList
                                      Select cvm.Initialization).ToList

        Try
            Await Task.WhenAll(tlist)
        Catch ex As Exception
            logger.Error(ex, "GetGroupCallorIM_ContactList Initialization Exception: ")
        End Try

        For Each cvm In cvmList
            Try
                ' Each member is checked on its own, so an exception logs the error and skips only
                ' that member.
                Dim networkType = CType(cvm.LyncContact.GetContactInformationSafe(CType(24, ContactInformationType)), SourceNetworkType)
                ' The second value must equal 1, and the first value, read as a network type, must
                ' be 1 or 2.
                If CInt(cvm.LyncContact.GetContactInformationSafe(CType(34, ContactInformationType))) = 1 Then
                    If networkType = CType(1, SourceNetworkType) OrElse networkType = CType(2, SourceNetworkType) Then
                        contactList.Add(cvm)
                    End If
                End If
            Catch ex As Exception
                logger.Error(ex, "GetGroupCallorIM_ContactList Exception: ")
            End Try
        Next
        Return contactList

    End Function

    Private Async Sub StartGroupIMExecute()

        logger.Info($"StartGroupIMExecute - {GroupName}")

        Dim uriList As List(Of String) = Await GetGroupIM_URIList()
        ' An empty list starts no conversation.
        If uriList IsNot Nothing AndAlso uriList.Count > 0 Then
            _mvm.StartIMConversationAsync(uriList, Nothing, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Pairs each filtered member with its Smart endpoint. Members that are Nothing, have no
    ''' endpoint or throw are left out, and a call starts only when at least one pair remains.
    ''' </summary>
    Private Async Sub StartGroupCallExecute()

        Dim contactList As New List(Of Tuple(Of Microsoft.Lync.Model.ContactEndpoint, ContactViewModel))

        logger.Info($"StartGroupCallExecute - {GroupName}")

        Dim optionlist = Await GetGroupCallorIM_ContactList()

        For Each opt In optionlist
            Try
                If Not opt Is Nothing Then

                    Dim endpoint = opt.GetContactEndpoint(ContactCallType.Smart)
                    If Not endpoint Is Nothing Then
                        contactList.Add(Tuple.Create(endpoint, opt))
                    End If
                End If
            Catch ex As Exception
                logger.Error(ex, $"StartGroupCallExecute Exception: ")
            End Try
        Next

        If contactList.Count > 0 Then
            _mvm.StartCall(contactList, False, String.Empty)
        End If
    End Sub

End Class
