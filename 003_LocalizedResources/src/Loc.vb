Imports System.Windows.Markup

''' <summary>
''' XAML markup extension {Loc Key}: the string table's text for the key, written without the
''' leading underscore of the table's names ({Loc Hold} reads _Hold). An unknown key shows itself.
''' </summary>
<MarkupExtensionReturnType(GetType(String))>
Public Class Loc
    Inherits MarkupExtension

    Public Sub New(key As String)
        Me.Key = key
    End Sub

    <ConstructorArgument("key")>
    Public Property Key As String

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return If(LocalizedStrings.ResourceManager.GetString("_" & Key, LocalizedStrings.Culture), Key)
    End Function
End Class
