' Attached Boolean properties that let a binding move keyboard focus to an element. Setting
' IsFocused to True focuses any UIElement, while IsFocusedAtEnd focuses a TextBox and puts its
' caret after the last character. Focus happens only in the change callbacks, so a property that
' is already True must go back to False before it can focus again.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public NotInheritable Class FocusExtension
    Public Shared ReadOnly IsFocusedProperty As DependencyProperty = _
    DependencyProperty.RegisterAttached("IsFocused", GetType(Boolean), GetType(FocusExtension), New UIPropertyMetadata(False, AddressOf OnIsFocusedPropertyChanged))

    Public Shared ReadOnly IsFocusedAtEndProperty As DependencyProperty = _
    DependencyProperty.RegisterAttached("IsFocusedAtEnd", GetType(Boolean), GetType(FocusExtension), New UIPropertyMetadata(False, AddressOf OnIsFocusedAtEndPropertyChanged))

    <AttachedPropertyBrowsableForType(GetType(TextBoxBase))> _
    Public Shared Function GetIsFocused(ByVal obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsFocusedProperty))
    End Function

    <AttachedPropertyBrowsableForType(GetType(TextBoxBase))> _
    Public Shared Sub SetIsFocused(ByVal obj As DependencyObject, ByVal value As Boolean)
        obj.SetValue(IsFocusedProperty, value)
    End Sub

    Private Shared Sub OnIsFocusedPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' DirectCast throws if the property is attached to a DependencyObject that is not a
        ' UIElement.
        Dim uie = DirectCast(d, UIElement)

        ' A change to False does nothing; focus is never taken away.
        If CBool(e.NewValue) Then
            uie.Focus()
        End If
    End Sub
    <AttachedPropertyBrowsableForType(GetType(TextBoxBase))>
    Public Shared Function GetIsFocusedAtEnd(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsFocusedAtEndProperty))
    End Function

    <AttachedPropertyBrowsableForType(GetType(TextBoxBase))>
    Public Shared Sub SetIsFocusedAtEnd(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsFocusedAtEndProperty, value)
    End Sub

    Private Shared Sub OnIsFocusedAtEndPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' TryCast makes this a no-op on anything other than a TextBox, despite the TextBoxBase
        ' browsable hint.
        Dim txt = TryCast(d, TextBox)

        If txt IsNot Nothing AndAlso CBool(e.NewValue) Then
            txt.Focus()
            ' For example, with the text abc the caret index becomes 3, after the c.
            txt.CaretIndex = txt.Text.Length
        End If
    End Sub

End Class
