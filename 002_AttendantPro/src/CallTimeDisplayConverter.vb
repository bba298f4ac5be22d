' Formats a DateTime for display: a time from today shows as a short time, any other day as a
' short date, both in the current thread culture rather than the culture passed to the binding.
Imports System.Globalization
Imports System.Windows.Data

Public Class CallTimeDisplayConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Try
            Dim dt As DateTime = CType(value, DateTime)

            ' For example, 09:15 today shows as a time such as 9:15 AM under en-US, while
            ' yesterday at 09:15 shows as a date.
            If dt.Date = (Today().Date) Then
                Return dt.ToShortTimeString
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
