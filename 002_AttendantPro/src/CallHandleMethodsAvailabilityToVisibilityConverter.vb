' Converts a CallHandleMethodsAvailability value into a Visibility for one-way WPF bindings;
' converting back is not supported.
Imports System.Windows
Imports System.Windows.Data

Public Class CallHandleMethodsAvailabilityToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is CallHandleMethodsAvailability AndAlso targetType Is GetType(Visibility) Then
            ' Collapsed is the starting value, so every member except Visible hides the element
            ' rather than reserving its space.
            Dim vis As Visibility = Visibility.Collapsed
            If DirectCast(value, CallHandleMethodsAvailability) = CallHandleMethodsAvailability.Visible Then
                vis = Visibility.Visible
            End If
            Return vis
        Else
            ' This is also thrown when the bound value is Nothing or of another type, not only for
            ' a wrong target type.
            Throw New InvalidOperationException("The target must be a Visibility")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class
