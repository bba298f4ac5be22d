' Wraps one Lync SDK group for the UI. It supplies a display name, with localized text for the
' favorites and frequent-contacts groups, along with the group type, a lazily filled contact list
' and a context menu of IM, conference call, rename, delete and create commands. Name changes from
' the SDK arrive through NameChanged, are marshalled to the UI dispatcher and go through the
' GroupName setter. Removing and creating groups are delegated to the MainViewModel passed to the
' constructor.
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports System.Windows.Threading
Imports LocalizedResources
Imports LocalizedResources.LocalizedStrings
Imports LyncClientAsyncExtensionMethods
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Group
Imports Microsoft.Lync.Model.Extensibility
Imports MicroMvvm

Public Class LyncContactGroup : Inherits ContactGroupBase
    ''' <summary>
    ''' Replacing the group here neither moves the NameChanged subscription made in the constructor
    ''' nor refreshes GroupName or GroupType.
    ''' </summary>
    Public Property Group As Microsoft.Lync.Model.Group.Group
        Get
            Return _group
        End Get
        Set(value As Microsoft.Lync.Model.Group.Group)
            _group = value
            RaisePropertyChanged
        End Set
    End Property

    Private _group As Microsoft.Lync.Model.Group.Group

    ''' <summary>
    ''' Gives base-class consumers the raw SDK group as Object.
    ''' </summary>
    Public Overrides ReadOnly Property LyncContactGroup As Object
        Get
            Return _group
        End Get
    End Property

    Public Property GroupName As String
        Get
            Return _groupname
        End Get
        Set(value As String)
            ' A value is taken only when the SDK currently allows renaming and the name differs;
            ' otherwise the assignment is ignored. RenameGroup_Actual is not awaited, so the
            ' displayed name changes before the server confirms. Because SDK name changes also
            ' arrive here, they issue a rename with the name just reported.
            If CanRenameGroupExecute() AndAlso value <> _groupname Then
                _groupname = value
                RenameGroup_Actual(value)
                IsRenaming = False
                RaisePropertyChanged
            End If
        End Set
    End Property

    Private _grouptype As GroupType
    Public Property GroupType As GroupType
        Get
            Return _grouptype
        End Get
        Set(value As GroupType)
            _grouptype = value
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' Asks the SDK on each read, and no notification is raised when its answer changes.
    ''' </summary>
    Public ReadOnly Property IsGroupNameReadonly As Boolean
        Get
            Return Not CanRenameGroupExecute()
        End Get
    End Property

    Public Sub New(group As Microsoft.Lync.Model.Group.Group, ByRef mvm As MainViewModel)
        _group = group
        ' GetName replaces special-group names with localized text before anything is displayed.
        _groupname = GetName(group)
        _grouptype = group.Type
        _mvm = mvm
        AddHandler group.NameChanged, AddressOf GroupNameChanged
    End Sub

    Private _contactList As ContactListViewModelBase

    ''' <summary>
    ''' The list is built and filled on first read. Later reads refill it only when TryFillAgain is
    ''' set, and the flag is cleared before Fill so that one request causes one refill.
    ''' </summary>
    Public Overrides ReadOnly Property ContactList As ContactListViewModelBase
        Get

            If _contactList Is Nothing Then
                _contactList = New ContactListViewModel
                DirectCast(_contactList, ContactListViewModel).Fill(Me, _mvm)
            Else
                Dim contactListElement = TryCast(_contactList, ContactListViewModel)
                If contactListElement?.TryFillAgain Then
                    contactListElement.TryFillAgain = False
                    contactListElement.Fill(Me, _mvm)
                End If
            End If
            Return _contactList
        End Get
    End Property

    Public Overrides ReadOnly Property ContactListNoRefresh As ContactListViewModelBase
        Get
            ' Same as ContactList, so this read can also fill or refill the list.
            Return ContactList
        End Get
    End Property


    ''' <summary>
    ''' A FavoritesGroup shows the localized favorites text whatever its SDK name is, and a custom
    ''' group shows its own Name. A Nothing group compares as no type, falls to Case Else and yields
    ''' Nothing.
    ''' </summary>
    Private Function GetName(group As Microsoft.Lync.Model.Group.Group) As String
        Select Case group?.Type
            Case GroupType.FavoritesGroup
                Return _Groups_FavoriteContacts
            Case GroupType.FrequentContactsGroup
                Return _Groups_FrequentContacts
            Case Else
                Return group?.Name
        End Select
    End Function

    Private Sub GroupNameChanged(sender As Object, e As GroupNameChangedEventArgs)
        ' Invoke runs the assignment on the UI thread and blocks the event thread until it
        ' finishes.
        Application.Current.Dispatcher.Invoke(Sub() GroupName = e.NewName)
    End Sub

    ''' <summary>
    ''' Builds a new six-entry collection on each call, with a Nothing entry between the call items
    ''' and the group-management items, so the result is always True. The collection is registered
    ''' with a lock so that it can be changed from other threads.
    ''' </summary>
    Public Overrides Function BuildContextMenu() As Boolean
        _cvsContextMenuItems = New CollectionViewSource()
        _contextMenuItems = New ObservableCollection(Of ContextMenuItemViewModel)()
        BindingOperations.EnableCollectionSynchronization(_contextMenuItems, _contextMenuItemslock)
        _contextMenuItems.Add(New ContextMenuItemViewModel() With {
                                  .Command = StartGroupIM,
                                  .DisplayName = _IM
                              })
        _contextMenuItems.Add(New ContextMenuItemViewModel() With {
                                  .Command = StartGroupCall,
                                  .DisplayName = _StartAConferenceCall
                              })
        _contextMenuItems.Add(Nothing)
        _contextMenuItems.Add(New ContextMenuItemViewModel() With {
                                  .Command = StartRenameGroup,
                                  .DisplayName = _RenameGroup
                              })
        _contextMenuItems.Add(New ContextMenuItemViewModel() With {
                                  .Command = RemoveGroup,
                                  .DisplayName = _DeleteGroup
                              })
        _contextMenuItems.Add(New ContextMenuItemViewModel() With {
                                  .Command = AddGroup,
                                  .DisplayName = _CreateNewGroup
                              })
        CvsContextMenuItems.Source = _contextMenuItems
        Return _contextMenuItems.Count > 0
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' A comparison with an SDK Group delegates to the wrapped group, so a wrapper can be
        ' matched by its SDK group. Any other object uses reference equality.
        If Not TypeOf obj Is Microsoft.Lync.Model.Group.Group Then Return ReferenceEquals(Me, obj)
        Return Group.Equals(obj)
    End Function

    Private Sub StartRenameGroupExecute()
        logger.Trace($"StartRenameGroupExecute - {GroupName}")
        ' Only puts the in-place editor into edit mode; the new name arrives later through the
        ' GroupName setter or the RenameGroup command.
        Dim success = RequestEditMode(InplaceEditBoxLib.Events.RequestEditEvent.StartEditMode)
        logger.Info($"StartRenameGroupExecute - {GroupName} - Success: {success}")
    End Sub

    Public ReadOnly Property StartRenameGroup As System.Windows.Input.ICommand
        Get
            ' Each read creates a new RelayCommand, as do the other command properties.
            Return New RelayCommand(AddressOf StartRenameGroupExecute, AddressOf CanRenameGroupExecute)
        End Get
    End Property

    Private Sub RenameGroupExecute(it As Object)
        logger.Info($"RenameGroupExecute - {GroupName}")
        ' The editor payload carries the new name in Item1. Other payload types and empty names
        ' are ignored, and _groupname is left for the SDK's NameChanged to update.
        Dim payload As Tuple(Of String, Object) = TryCast(it, Tuple(Of String, Object))
        If payload IsNot Nothing Then
            Dim updatedvalue As String = payload.Item1
            If Not String.IsNullOrEmpty(updatedvalue) Then
                RenameGroup_Actual(updatedvalue)
            End If
        End If
    End Sub

    Private Function CanRenameGroupExecute() As Boolean
        Return Group.CanInvoke(GroupAction.RenameGroup)
    End Function

    Public ReadOnly Property RenameGroup As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf RenameGroupExecute, AddressOf CanRenameGroupExecute)
        End Get
    End Property

    Private Sub RemoveGroupExecute()
        logger.Info($"RemoveGroupExecute - {GroupName}")
        ' Removal is done by the main view model, which owns the group collection.
        _mvm.RemoveGroup(Group)
    End Sub

    Private Function CanRemoveGroupExecute() As Boolean
        Return Group.CanInvoke(GroupAction.RemoveGroup)
    End Function

    Public ReadOnly Property RemoveGroup As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveGroupExecute, AddressOf CanRemoveGroupExecute)
        End Get
    End Property

    Private Sub AddGroupExecute()
        logger.Info($"AddGroupExecute")
        _mvm.AddCustomGroup()
    End Sub

    Private Function CanAddGroupExecute() As Boolean
        ' Creating a group is always offered, whatever the state of this group.
        Return True
    End Function

    Public ReadOnly Property AddGroup As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf AddGroupExecute, AddressOf CanAddGroupExecute)
        End Get
    End Property

    ''' <summary>
    ''' Only a CustomGroup has RenameAsync. Exceptions are logged and not rethrown, so callers see
    ''' no failure.
    ''' </summary>
    Private Async Function RenameGroup_Actual(newname As String) As Task

        Try

            Dim customgroup = TryCast(Group, CustomGroup)
            Await customgroup?.RenameAsync(newname)

        Catch ex As Exception
            logger.Error(ex, "RenameGroup_Actual Exception: ")
        End Try

    End Function

End Class
