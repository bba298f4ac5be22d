Imports System.Globalization
Imports System.Windows.Data

Public Class ItemCountToBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a boxed Integer is accepted, so a Long or a null count throws. One or more gives
        ' True; zero or a negative count gives False.
        If TypeOf value Is Integer Then
            Dim ret As Boolean = False
            If DirectCast(value, Integer) > 0 Then
                ret = True
            End If
            Return ret
        Else
            Throw New InvalidOperationException("The target must be a Boolean")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
