' Marker attribute for settings properties that adds no members to SettingAttribute.
Imports System.Configuration

<AttributeUsage(AttributeTargets.Property)>
Public NotInheritable Class DoNotExportSettingAttribute
    Inherits SettingAttribute
End Class
