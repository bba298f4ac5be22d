' Shortens a string to its first line for one-way display, cutting at the first carriage return or
' line feed. For example, Hi followed by CR LF and there becomes Hi; text without breaks, or empty
' text, comes back unchanged.
Imports System.Globalization
Imports System.Windows.Data

Public Class SingleLineConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String AndAlso targetType Is GetType(String) Then
            Dim str As String = DirectCast(value, String)
            If Not String.IsNullOrEmpty(str) Then
                Dim i As Integer = str.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Cr, ControlChars.Lf})
                If i >= 0 Then
                    Return str.Substring(0, i)
                End If
            End If
            Return str
        Else
            ' A Nothing value also lands here, because TypeOf Nothing Is String is False.
            Throw New InvalidOperationException("The target and value must be a String")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
