' Holds the display label, key text and global flag of one hotkey. Every setter raises a change
' notification so that bound views update.
Imports MicroMvvm

Public Class HotkeyViewModel : Inherits ObservableObject
    Public Property HotkeyLabel As String
        Get
            Return _HotkeyLabel
        End Get
        Set
            _HotkeyLabel = Value
            RaisePropertyChanged
        End Set
    End Property
    Private _HotkeyLabel As String

    Public Property Hotkey As String
        Get
            Return _Hotkey
        End Get
        Set
            _Hotkey = Value
            RaisePropertyChanged
        End Set
    End Property
    Private _Hotkey As String

    ''' <summary>
    ''' Notifications are raised on each assignment, even when the value is unchanged.
    ''' </summary>
    Public Property IsGlobalHotkey As Boolean
        Get
            Return _IsGlobalHotkey
        End Get
        Set
            _IsGlobalHotkey = Value
            RaisePropertyChanged
        End Set
    End Property
    Private _IsGlobalHotkey As Boolean
End Class
