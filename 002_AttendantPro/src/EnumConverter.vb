Imports Infralution.Localization.Wpf

Public Class EnumConverter
    Inherits ResourceEnumConverter

    ''' <summary>
    ''' Enum display names are looked up in LocalizedStrings, so they follow the UI culture.
    ''' </summary>
    Public Sub New(mytype As Type)
        MyBase.New(mytype, LocalizedResources.LocalizedStrings.ResourceManager)
    End Sub

    ''' <summary>
    ''' Convert from the Enum to the string for a specific Language Resource
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="culture"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object

        ' For UISkinOptions, the short labels are replaced by the long names before the base
        ' lookup, so both spellings convert to the same member.
        If EnumType.Name = "UISkinOptions" Then
            Select Case value
                Case "S4B 2015"
                    value = "Skype for Business 2015"
                Case "S4B 2016"
                    value = "Skype for Business 2016"
            End Select
        End If

        Return MyBase.ConvertFrom(context, culture, value)

    End Function

End Class
