' Abstract observable base for shortcuts, holding a name, icon, description and action and raising
' a property-change notice on each set. The XmlInclude attributes let XmlSerializer handle the
' three derived types when a collection of this base type is serialized. ActionWhich derives the
' action kind from the action's runtime class name, and edits made inside the action are relayed
' as an "Action" change.
Imports System.Xml.Serialization
Imports MicroMvvm

''' <summary>Abstract class to link shortuts with hotkeys and those without.</summary>
<Serializable()>
<XmlInclude(GetType(LyncShortcutWithHotkey))>
<XmlInclude(GetType(LyncShortcut_ShortcutMenu))>
<XmlInclude(GetType(LyncShortcut_Conversation))>
Public MustInherit Class LyncShortcuts
    Inherits ObservableObject

    Private _name As String
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set
            _name = Value
            RaisePropertyChanged("Name")
        End Set
    End Property

    Private _icon As String
    Public Property Icon() As String
        Get
            Return _icon
        End Get
        Set
            _icon = Value
            RaisePropertyChanged("Icon")
        End Set
    End Property

    Private _description As String
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set
            _description = Value
            RaisePropertyChanged("Description")
        End Set
    End Property

    ''' <summary>The kinds of action a shortcut can hold (ActionWhich).</summary>
    Public Enum ContactType
        ''' <summary>
        ''' Enum names must match action class names exactly for ActionWhich to map them.
        ''' </summary>
        None
        ExecuteURLorEXE
        CallContact
        ChangeCallForwarding
        ChangePresence
        SavedConversation
        SavedSearch
        GroupVoicemail
    End Enum

    ''' <summary>The kind of the shortcut's action, named after its class; None without one.</summary>
    Public ReadOnly Property ActionWhich As ContactType
        Get
            Dim kind As ContactType = ContactType.None
            ' A CallContact action parses to ContactType.CallContact; an unmatched class name
            ' fails the parse, which sets kind back to 0, that is None.
            If Action IsNot Nothing Then [Enum].TryParse(Action.GetType().Name, kind)
            Return kind
        End Get
    End Property

    Private _action As LyncAction
    Public Property Action() As LyncAction
        Get
            Return _action
        End Get
        Set
            ' Detaching first stops a replaced action from still raising changes on this shortcut.
            If _action IsNot Nothing Then
                RemoveHandler _action.PropertyChanged, AddressOf Action_PropertyChanged
            End If
            _action = Value
            If _action IsNot Nothing Then
                AddHandler _action.PropertyChanged, AddressOf Action_PropertyChanged
            End If
            RaisePropertyChanged("Action")
        End Set
    End Property

    Private Sub Action_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Listeners of this shortcut see edits inside its action as an Action change.
        RaisePropertyChanged("Action")
    End Sub
End Class
