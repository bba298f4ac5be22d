' Declares attached Brush properties that XAML can set on any element and read back, for example
' from styles and triggers. Each class repeats the same shape: a shared DependencyProperty
' registered with a Nothing default, a Set/Get pair, and a coerce callback. XAML attached-property
' syntax resolves the property through that Set/Get pair. None of the classes reacts to a change
' itself; other markup must read the stored value.
Imports System.ComponentModel

Namespace AttachedBehaviors

    ''' <summary>
    ''' Holds one attached Brush. It has only shared members and is never instantiated.
    ''' </summary>
    Public NotInheritable Class SecondaryFontForeground

        Inherits DependencyObject

        ''' <summary>
        ''' Registered with a Nothing default and no change callback. An element where the property
        ''' is unset returns Nothing, and a change causes no side effect here.
        ''' </summary>
        Public Shared ReadOnly ForegroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Foreground",
        GetType(Media.Brush), GetType(SecondaryFontForeground),
        New PropertyMetadata(Nothing, Nothing,
                             AddressOf ForegroundCoerceValueCallBack))

        Public Shared Sub SetForeground(element As DependencyObject, value As Media.Brush)
            element.SetValue(ForegroundProperty, value)
        End Sub

        Public Shared Function GetForeground(element As DependencyObject) As Media.Brush
            Return DirectCast(element.GetValue(ForegroundProperty), Media.Brush)
        End Function

        ''' <summary>
        ''' Returns the incoming value unchanged, so any Brush that is set is stored exactly as
        ''' given.
        ''' </summary>
        Public Shared Function ForegroundCoerceValueCallBack(d As DependencyObject,
                                                           value As Object) As Object
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Follows the same pattern as SecondaryFontForeground, but stores a brush under the name
    ''' "Fill".
    ''' </summary>
    Public NotInheritable Class ContactButtonColor

        Inherits DependencyObject

        ''' <summary>
        ''' The name "Fill" is also registered by GroupIconColor. The two registrations have
        ''' different owner types, so they do not clash.
        ''' </summary>
        Public Shared ReadOnly FillProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Fill",
        GetType(Media.Brush), GetType(ContactButtonColor),
        New PropertyMetadata(Nothing, Nothing,
                             AddressOf FillCoerceValueCallBack))

        Public Shared Sub SetFill(element As DependencyObject, value As Media.Brush)
            element.SetValue(FillProperty, value)
        End Sub

        ''' <summary>
        ''' DirectCast is safe here because registration limits stored values to Media.Brush or
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetFill(element As DependencyObject) As Media.Brush
            Return DirectCast(element.GetValue(FillProperty), Media.Brush)
        End Function

        Public Shared Function FillCoerceValueCallBack(d As DependencyObject,
                                                           value As Object) As Object
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Has the same shape as ContactButtonColor, with a separate owner type. A value set through
    ''' one class is invisible to the other.
    ''' </summary>
    Public NotInheritable Class GroupIconColor

        Inherits DependencyObject

        Public Shared ReadOnly FillProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Fill",
        GetType(Media.Brush), GetType(GroupIconColor),
        New PropertyMetadata(Nothing, Nothing,
                             AddressOf FillCoerceValueCallBack))

        Public Shared Sub SetFill(element As DependencyObject, value As Media.Brush)
            element.SetValue(FillProperty, value)
        End Sub

        Public Shared Function GetFill(element As DependencyObject) As Media.Brush
            Return DirectCast(element.GetValue(FillProperty), Media.Brush)
        End Function

        ''' <summary>
        ''' This is a pass-through coercion, as in the other classes, and applies no limits.
        ''' </summary>
        Public Shared Function FillCoerceValueCallBack(d As DependencyObject,
                                                           value As Object) As Object
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Is another Foreground brush holder, independent of SecondaryFontForeground and distinguished
    ''' only by its owner type.
    ''' </summary>
    Public NotInheritable Class ClickableFont

        Inherits DependencyObject

        Public Shared ReadOnly ForegroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Foreground",
        GetType(Media.Brush), GetType(ClickableFont),
        New PropertyMetadata(Nothing, Nothing,
                             AddressOf ForegroundCoerceValueCallBack))

        ''' <summary>
        ''' Writes through SetValue, so data binding and styles can supply the value as with any
        ''' dependency property.
        ''' </summary>
        Public Shared Sub SetForeground(element As DependencyObject, value As Media.Brush)
            element.SetValue(ForegroundProperty, value)
        End Sub

        Public Shared Function GetForeground(element As DependencyObject) As Media.Brush
            Return DirectCast(element.GetValue(ForegroundProperty), Media.Brush)
        End Function

        Public Shared Function ForegroundCoerceValueCallBack(d As DependencyObject,
                                                           value As Object) As Object
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Is a further independent Foreground holder with the same registration pattern.
    ''' </summary>
    Public NotInheritable Class DialPadSecondaryFont

        Inherits DependencyObject

        Public Shared ReadOnly ForegroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Foreground",
        GetType(Media.Brush), GetType(DialPadSecondaryFont),
        New PropertyMetadata(Nothing, Nothing,
                             AddressOf ForegroundCoerceValueCallBack))

        Public Shared Sub SetForeground(element As DependencyObject, value As Media.Brush)
            element.SetValue(ForegroundProperty, value)
        End Sub

        Public Shared Function GetForeground(element As DependencyObject) As Media.Brush
            Return DirectCast(element.GetValue(ForegroundProperty), Media.Brush)
        End Function

        Public Shared Function ForegroundCoerceValueCallBack(d As DependencyObject,
                                                           value As Object) As Object
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Is the last Foreground holder and follows the same pattern as the classes above.
    ''' </summary>
    Public NotInheritable Class ConvHistoryIconFont

        Inherits DependencyObject

        Public Shared ReadOnly ForegroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Foreground",
        GetType(Media.Brush), GetType(ConvHistoryIconFont),
        New PropertyMetadata(Nothing, Nothing,
                             AddressOf ForegroundCoerceValueCallBack))

        Public Shared Sub SetForeground(element As DependencyObject, value As Media.Brush)
            element.SetValue(ForegroundProperty, value)
        End Sub

        Public Shared Function GetForeground(element As DependencyObject) As Media.Brush
            Return DirectCast(element.GetValue(ForegroundProperty), Media.Brush)
        End Function

        ''' <summary>
        ''' Returns the value untouched, so no brush is replaced or clamped.
        ''' </summary>
        Public Shared Function ForegroundCoerceValueCallBack(d As DependencyObject,
                                                           value As Object) As Object
            Return value
        End Function

    End Class

End Namespace
