Imports LocalizedResources

''' <summary>The main window's toolbar and context-menu texts (read with x:Static), from the string table.</summary>
Public NotInheritable Class Strings
    ''' <summary>
    ''' Each auto-property initializer runs once, when the class is first used. The texts therefore
    ''' come from the string table at that moment and do not follow a later change of UI culture.
    ''' </summary>
    Public Shared ReadOnly Property AppToolbar_Contacts_Visual As String = LocalizedStrings._Contacts
    Public Shared ReadOnly Property AppToolbar_History_Visual As String = LocalizedStrings._History
    Public Shared ReadOnly Property MainWindowContextMenu_Settings_Header As String = LocalizedStrings._Settings
    ''' <summary>
    ''' Menu headers are bound by property name through x:Static, so renaming a property here breaks
    ''' the XAML that references it.
    ''' </summary>
    Public Shared ReadOnly Property MainWindowContextMenu_OpenCurrentLogFolder_Header As String = LocalizedStrings._OpenFolder_LogFiles
    Public Shared ReadOnly Property MainWindowContextMenu_DeleteOldLogFiles_Header As String = LocalizedStrings._DeleteOldLogFiles
    Public Shared ReadOnly Property MainWindowContextMenu_RefreshPresence_Header As String = LocalizedStrings._RefreshPresence
End Class
