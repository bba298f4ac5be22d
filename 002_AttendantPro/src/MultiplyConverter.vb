' Multi-value converter that returns the product of every bound Double, skipping values of any
' other type. For example, 2.0, "x" and 0.5 give 1.0, and with no Double at all the result is 1.0.
Imports System.Globalization
Imports System.Windows.Data

Public Class MultiplyConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        Dim produkt As Double = 1.0

        For i As Integer = 0 To values.Length - 1
            If TypeOf values(i) Is Double Then
                produkt *= CType(values(i), Double)
            End If
        Next

        Return produkt

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New Exception("Not implemented")
    End Function
End Class
