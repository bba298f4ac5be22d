Imports System.Globalization

Public Interface IDetailsViewModel
    Property Mode As PanelMode
    Sub RefreshViews()
    Function GetCollection() As List(Of DetailPanelWrapper)
End Interface

''' <summary>True gives Collapsed, anything else Visible.</summary>
Public Class InverseBooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any value that is not a Boolean, including Nothing, falls through to Visible; only a
        ' boxed True collapses the element.
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only Visibility.Visible maps back to False, so Collapsed, Hidden or a value that is not
        ' a Visibility all give True.
        Return Not Visibility.Visible.Equals(value)
    End Function
End Class

''' <summary>A number above zero gives Visible, anything else Collapsed.</summary>
Public Class GreaterThanZeroToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' IsNumeric also accepts numeric strings, so "3" passes and CDbl turns it into 3, giving
        ' Visible; "0", "-2" and Nothing give Collapsed.
        Return If(IsNumeric(value) AndAlso CDbl(value) > 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The converter works one way only, so a two-way binding that writes back will throw here.
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>Visible when the value's name equals the converter parameter, else Collapsed.</summary>
Public Class EnumToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value's text is compared without regard to case, so an enum value Edit with
        ' parameter "edit" gives Visible.
        Return If(value IsNot Nothing AndAlso String.Equals(value.ToString(), CStr(parameter), StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
