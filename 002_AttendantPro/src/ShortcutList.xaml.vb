Imports System.Windows

Partial Public Class ShortcutList
    'When the ShortcutList is loaded, set the DataContext to the ShortcutManager so it can data bind to the hotkeys
    Private Sub ShortcutList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Use the Shortcut Manager's hotkey list to bind to the datagrid
        DataContext = ShortcutManager.Current
    End Sub

End Class

''' <summary>
''' Fixed set of shortcut entries shown in the printout grid.
''' </summary>
Public Class ShortcutLists_Printout
    Inherits MicroMvvm.ObservableObject

    'Get a List of all the shortcuts that are configured to (all) work from the Global Shortcut Menu
    Public ReadOnly Property ShortcutMenuShortcuts As List(Of LyncShortcut_ShortcutMenu)
        Get
            ' A new list is built on every read, so changes made to the returned entries are gone
            ' on the next read.
            Dim shortcuts As New List(Of LyncShortcut_ShortcutMenu)
            ' The doubled quotes pass the search folder path as one quoted argument to Outlook.
            Dim shortcut = New LyncShortcut_ShortcutMenu With {
                    .Name = "Missed Conversations",
                    .Description = "Open Missed Conversations in Outlook",
                    .Icon = "pack://application:,,,/AttendantPro;component/Images/history-icon.png",
                    .Hotkey = "Shift + Control + F3",
                    .HotkeyIsGlobal = True,
                    .Action = New ExecuteURLorEXE With {.URLorEXE = "outlook", .Arguments = "/select ""outlook:Search Folders/Missed Conversations"" /recycle"}
                }
            shortcuts.Add(shortcut)

            ' No Hotkey is set, so this entry has no key combination.
            shortcut = New LyncShortcut_ShortcutMenu With {
                    .Name = "Missed Calls",
                    .Description = "Open Missed Calls in Outlook",
                    .Icon = "pack://application:,,,/AttendantPro;component/Images/history-icon.png",
                    .Action = New ExecuteURLorEXE With {.URLorEXE = "outlook", .Arguments = "/select ""outlook:Search Folders/Missed Calls"" /recycle"}
                }
            shortcuts.Add(shortcut)

            shortcut = New LyncShortcut_ShortcutMenu With {
                    .Name = "Call John",
                    .Description = "Call or transfer to John Doe",
                    .Icon = "pack://application:,,,/AttendantPro;component/Images/EndpointIcons/otherphone-icon.png",
                    .Hotkey = "Shift + Control + F4",
                    .Action = New CallContact With {.SipURI = "somebody@sample.example"}
                }
            shortcuts.Add(shortcut)
            Return shortcuts
        End Get
    End Property

    Public ReadOnly Property HotkeyList As List(Of FeatureHotkey)
        Get
            Return APHotkeyManager.Current.HotkeyList
        End Get
    End Property
End Class
