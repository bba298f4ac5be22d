' Formats a DateTime as a date only: a value from today is replaced by the localized Today string,
' and any other day shows as a short date in the current culture.
Imports System.Globalization
Imports System.Windows.Data

Public Class DateOnlyConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Try
            Dim dt As DateTime = CType(value, DateTime)

            If dt.Date = (Today().Date) Then
                Return LocalizedResources.LocalizedStrings._ContactDetails_Today
            Else
                Return dt.ToShortDateString
            End If
        Catch ex As Exception
            ' Any failed conversion, such as a non-date value, gives an empty string instead of a
            ' binding error.
            Return ""
        End Try


    End Function

    Private Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
