Imports System.Collections
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' WPF binding converter that limits a bound sequence to its first N items, where N comes from a
''' numeric converter parameter; null or empty strings become UnsetValue, any other value passes
''' through, and conversion runs one way only.
''' </summary>
Public Class ConfigurableContactLayoutButtonListValueConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Null and empty strings give UnsetValue, so the binding falls back to its FallbackValue
        ' or default.
        If value Is Nothing Then
            Return DependencyProperty.UnsetValue
        ElseIf TypeOf (value) Is String AndAlso String.IsNullOrEmpty(value) Then
            Return DependencyProperty.UnsetValue
        ElseIf TypeOf (value) Is IEnumerable AndAlso (parameter IsNot Nothing) AndAlso (IsNumeric(parameter)) Then
            ' A XAML ConverterParameter usually arrives as a string, so CType turns "3" into 3.
            Dim num As Integer = CType(parameter, Integer)
            ' This branch also requires the value to be an IEnumerable(Of Object).
            Dim vals = DirectCast(value, IEnumerable(Of Object))
            ' Take is lazy and never overruns: five items with parameter 3 yield three, two items
            ' yield both, and zero or a negative count yields none.
            Return vals.Take(num)
        Else
            ' Any other value passes through unchanged.
            Return value
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Bindings using this converter must stay OneWay, since any write-back throws here.
        Throw New NotImplementedException
    End Function
End Class
