' Data types for shortcuts shown in menus and conversations: a base adding a hotkey, a
' per-instance id and a composed tooltip; two subclasses exposing the inherited Action as a WPF
' command; a template pairing a description with a menu shortcut; and a holder for search filters.
' The hotkey class listens to its own PropertyChanged to keep Tooltip in step.
Imports System.ComponentModel
Imports System.Windows.Input
Imports Humanizer
Imports MicroMvvm

Public Class LyncShortcutWithHotkey
    Inherits LyncShortcuts
    Public Sub New()
        ' Subscribing to its own event means any Name, Description or Hotkey change, whether
        ' raised here or by the base class, is followed by a Tooltip notification.
        AddHandler PropertyChanged, AddressOf MyPropertyChanged
    End Sub

    Private _hotkey As String
    Public Property Hotkey As String
        Get
            Return _hotkey
        End Get
        Set(value As String)
            _hotkey = value
            RaisePropertyChanged("Hotkey")
        End Set
    End Property

    Private _hotkeyisglobal As Boolean = False
    Public Property HotkeyIsGlobal As Boolean
        Get
            Return _hotkeyisglobal
        End Get
        Set(value As Boolean)
            _hotkeyisglobal = value
            RaisePropertyChanged("HotkeyIsGlobal")
        End Set
    End Property

    ''' <summary>
    ''' Initialised once per instance at construction; with no setter, the id stays the same for the
    ''' object's life.
    ''' </summary>
    Private _UID As String = GenerateId()
    Public ReadOnly Property UID As String
        Get
            Return _UID
        End Get
    End Property

    Public ReadOnly Property HotKeyNameUID As String
        Get
            ' Dehumanize turns a name such as "Call back" into "CallBack", giving e.g.
            ' "CallBack_3f2a..." with the id appended so two shortcuts with the same name still
            ' differ.
            Return $"{Name.Dehumanize()}_{UID}"
        End Get
    End Property


    Public ReadOnly Property Tooltip As String
        Get
            ' With Name "Transfer", Hotkey "Ctrl+T" and Description "Blind transfer" this gives
            ' "Transfer (Ctrl+T)", a CRLF, then "Blind transfer"; an empty hotkey or description
            ' drops its part.
            Return $"{Name}{If(String.IsNullOrEmpty(Hotkey), String.Empty, $" ({Hotkey})")}{If(String.IsNullOrEmpty(Description), String.Empty, $"{vbCrLf}{Description}")}"
        End Get
    End Property

    Private Function GenerateId() As String
        ' Takes the first 8 of the GUID's 16 bytes as an Int64 and formats it as lowercase hex
        ' without padding, so the length varies and negative values print as 16 digits.
        Return BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0).ToString("x")
    End Function

    Private Sub MyPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Name" OrElse e.PropertyName = "Description" OrElse e.PropertyName = "Hotkey" Then
            RaisePropertyChanged("Tooltip")
        End If
    End Sub
End Class

Public Class LyncShortcut_ShortcutMenu
    Inherits LyncShortcutWithHotkey


    Public Sub New()

    End Sub

    Private Sub ExecuteActionExecute()
        If Not Action Is Nothing Then
            Action.Execute()
        End If
    End Sub

    Private Function CanExecuteAction() As Boolean
        Return True
    End Function

    Public ReadOnly Property ExecuteAction As ICommand
        Get
            ' A new RelayCommand is built on every read; CanExecute always returns True, and
            ' running it does nothing when Action is Nothing.
            Return New RelayCommand(AddressOf ExecuteActionExecute, AddressOf CanExecuteAction)
        End Get
    End Property
End Class


Public Class LyncShortcut_Conversation
    Inherits LyncShortcutWithHotkey


    Public Sub New()

    End Sub

    Private Sub ExecuteActionExecute(cvm As ConversationViewModel)
        ' The command parameter is taken as the ConversationViewModel; an Action that does not
        ' implement IQASM_Action_Conversation is silently ignored.
        If Not Action Is Nothing AndAlso TypeOf Action Is IQASM_Action_Conversation Then
            CType(Action, IQASM_Action_Conversation).Execute(cvm)
        End If
    End Sub

    Private Function CanExecuteAction(cvm As ConversationViewModel) As Boolean
        Return True
    End Function

    Public ReadOnly Property ExecuteAction As ICommand
        Get
            Return New RelayCommand(Of ConversationViewModel)(AddressOf ExecuteActionExecute, AddressOf CanExecuteAction)
        End Get
    End Property
End Class

Public Class LyncShortcut_ShortcutMenu_Template
    Public Property TemplateDescription As String

    Public Property TemplateShortcut As LyncShortcut_ShortcutMenu
End Class

Public Class AdvancedSearchFilters
    ''' <summary>
    ''' Known filters are keyed by ContactExternalSearchFields values, the rest by a free-form field
    ''' name string; both map to a string value.
    ''' </summary>
    Public Property KnownSearchFilters As Dictionary(Of ContactExternalSearchFields, String)
    Public Property UnknownSearchFilters As Dictionary(Of String, String)


End Class
