' Contact group backed by a saved-search shortcut, whose name serves as the group name. Its
' contact list is produced by running the shortcut's search string, and it offers context menu
' commands for group IM, a conference call and renaming. Renaming is a two-step flow:
' StartRenameGroup asks for in-place edit mode, then RenameGroup receives the new name and writes
' it to the shortcut. A read-only flag set at construction disables both rename commands.
Imports System.Xml.Serialization
Imports System.DirectoryServices
Imports System.Threading
Imports System.ComponentModel
Imports InplaceEditBoxLib.Events
Imports System.Windows.Data
Imports InplaceEditBoxLib.ViewModels
Imports System.Web
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports LocalizedResources
Imports MicroMvvm

Friend Class SavedSearchContactGroup
    Inherits ContactGroupBase

    ''' <summary>
    ''' Set only when the shortcut's Action is a SavedSearch; otherwise it stays Nothing and
    ''' SearchString returns Nothing.
    ''' </summary>
    Private _savedsearchaction As SavedSearch
    Private _contactList As ContactListViewModelBase
    Private _savedSearch As LyncShortcut_ShortcutMenu
    ''' <summary>
    ''' A Nothing shortcut leaves the group name Nothing, and the name is editable unless the
    ''' three-argument constructor says otherwise.
    ''' </summary>
    Public Sub New(saved_search As LyncShortcut_ShortcutMenu, ByRef mvm As MainViewModel)
        Me.SavedSearch = saved_search
        If saved_search IsNot Nothing AndAlso TypeOf saved_search.Action Is SavedSearch Then
            Me._savedsearchaction = TryCast(saved_search?.Action, SavedSearch)
        End If
        _groupname = saved_search?.Name
        _isGroupNameReadOnly = False
        _mvm = mvm

    End Sub

    Public Sub New(saved_search As LyncShortcut_ShortcutMenu, ByRef mvm As MainViewModel, GroupNameIsReadOnly As Boolean)

        ' Chains to the two-argument constructor, then overrides the read-only flag it set to
        ' False.
        Me.New(saved_search, mvm)
        _isGroupNameReadOnly = GroupNameIsReadOnly

    End Sub
    Public Overrides ReadOnly Property ContactList As ContactListViewModelBase
        Get
            ' Each read builds a new search list from the current SearchString with no
            ' cancellation and replaces the cached list, so every access runs the search again.
            _contactList = New ContactSearchListViewModelV2(SearchString, CancellationToken.None, False)


            Return _contactList
        End Get
    End Property


    Public Overrides ReadOnly Property ContactListNoRefresh As ContactListViewModelBase
        Get
            ' Reuses the last list built, reading ContactList (and so searching) only when none
            ' exists yet.
            Return If(Me._contactList, ContactList)
        End Get
    End Property

    Public Property SavedSearch As LyncShortcut_ShortcutMenu
        Get
            Return Me._savedSearch
        End Get
        Private Set(value As LyncShortcut_ShortcutMenu)
            _savedSearch = value
            RaisePropertyChanged("SavedSearch")
        End Set
    End Property

    Public Overrides ReadOnly Property LyncContactGroup As Object
        Get
            Return _savedSearch
        End Get
    End Property

    Public ReadOnly Property SearchString As String
        Get
            Return _savedsearchaction?.SearchString
        End Get
    End Property
    Public ReadOnly Property GroupName As String
        Get
            ' Each read configures a notification chain from SavedSearch's Name to GroupName, so a
            ' renamed shortcut can notify bindings of GroupName.
            myNotificationChainManager.CreateOrGet(NameOf(GroupName)).Configure(Function(cn) cn.[On](Function() SavedSearch, Function(s) s.Name)).Finish(False)

            Return _savedSearch?.Name
        End Get

    End Property
    Public Overrides Function BuildContextMenu() As Boolean
        ' A fresh collection is built on every call; EnableCollectionSynchronization lets WPF
        ' bindings accept changes to it made from other threads under the given lock.
        _cvsContextMenuItems = New CollectionViewSource
        _contextMenuItems = New ObservableCollection(Of ContextMenuItemViewModel)

        BindingOperations.EnableCollectionSynchronization(_contextMenuItems, _contextMenuItemslock)

        _contextMenuItems.Add(New ContextMenuItemViewModel With {
                           .Command = StartGroupIM,
                           .DisplayName = LocalizedStrings._IM,
                           .IconUri = New Uri("/images/EndpointIcons/IM-icon.png", UriKind.RelativeOrAbsolute)})

        _contextMenuItems.Add(New ContextMenuItemViewModel With {
                              .Command = StartGroupCall,
                              .DisplayName = LocalizedStrings._StartAConferenceCall,
                              .IconUri = New Uri("/images/EndpointIcons/IM-icon.png", UriKind.RelativeOrAbsolute)})

        ' A Nothing entry is added between the call commands and the rename command, and it is
        ' counted like the others.
        _contextMenuItems.Add(Nothing)
        _contextMenuItems.Add(New ContextMenuItemViewModel With {
                          .Command = StartRenameGroup,
                          .DisplayName = LocalizedStrings._RenameGroup})

        CvsContextMenuItems.Source = _contextMenuItems
        ' Four entries are always added, so this always returns True.
        Return _contextMenuItems.Count > 0

    End Function

    Private Sub StartRenameGroupExecute()
        logger.Trace($"{NameOf(StartRenameGroupExecute)} - {GroupName}")
        ' Only requests in-place editing; the actual new name arrives later through RenameGroup,
        ' and the result here is only logged.
        Dim success = Me.RequestEditMode(RequestEditEvent.StartEditMode)
        logger.Info($"{NameOf(StartRenameGroupExecute)} - {GroupName} - Success: {success}")
    End Sub

    Public ReadOnly Property StartRenameGroup As ICommand
        Get
            Return New RelayCommand(AddressOf StartRenameGroupExecute, AddressOf CanRenameGroupExecute)
        End Get

    End Property


    Private Sub RenameGroupExecute(it As Object)
        logger.Info($"{NameOf(RenameGroupExecute)} - {GroupName}")
        ' Expects a Tuple of the new name and an object; any other argument, an empty name or a
        ' missing shortcut changes nothing, while Tuple("Sales", x) sets the shortcut name, which
        ' GroupName then reports as "Sales".
        Dim st = TryCast(it, Tuple(Of String, Object))
        If st IsNot Nothing Then
            Dim nGroupName = st.Item1
            If Not String.IsNullOrEmpty(nGroupName) AndAlso _savedSearch IsNot Nothing Then
                _savedSearch.Name = nGroupName
            End If


        End If


    End Sub

    Private Function CanRenameGroupExecute() As Boolean
        ' Shared by StartRenameGroup and RenameGroup, so the read-only flag disables both.
        Return Not _isGroupNameReadOnly
    End Function

    Public Overloads ReadOnly Property RenameGroup As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf RenameGroupExecute, AddressOf CanRenameGroupExecute)

        End Get

    End Property

    ''' <summary>
    ''' Comparing with a shortcut delegates to the wrapped saved search, so a group can be matched
    ''' by its shortcut; any other object falls back to reference identity.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is LyncShortcut_ShortcutMenu Then
            Return Me.SavedSearch.Equals(obj)
        End If
        Return ReferenceEquals(Me, obj)
    End Function

End Class
