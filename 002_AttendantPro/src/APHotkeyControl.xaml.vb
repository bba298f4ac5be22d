' Exposes four WPF dependency properties so XAML can bind a hotkey string, its label text, the
' label column width and a global-hotkey flag on this control. Each CLR property only reads or
' writes its backing dependency property through GetValue and SetValue, so bindings, styles and
' code all see the same stored value.
Imports System.Windows

Public Class APHotkeyControl
    ''' <summary>
    ''' The metadata passes Nothing as the change callback, so setting Hotkey runs no code here and
    ''' the default is Nothing.
    ''' </summary>
    Public Shared ReadOnly HotkeyProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Hotkey), GetType(String), GetType(APHotkeyControl), New PropertyMetadata(DirectCast(Nothing, PropertyChangedCallback)))

    Public Shared ReadOnly HotkeyLabelProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(HotkeyLabel), GetType(String), GetType(APHotkeyControl), New PropertyMetadata(DirectCast(Nothing, PropertyChangedCallback)))

    ''' <summary>
    ''' Unlike the others, this property has an explicit default of 150 pixels, used until XAML or a
    ''' binding sets another width.
    ''' </summary>
    Public Shared ReadOnly HotkeyLabelWidthProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(HotkeyLabelWidth), GetType(GridLength), GetType(APHotkeyControl),
        New PropertyMetadata(New GridLength(150)))

    Public Shared ReadOnly IsGlobalHotkeyProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsGlobalHotkey), GetType(Boolean), GetType(APHotkeyControl), New PropertyMetadata(DirectCast(Nothing, PropertyChangedCallback)))

    Public Property Hotkey As String
        Get
            Return CStr(GetValue(HotkeyProperty))
        End Get
        Set(value As String)
            SetValue(HotkeyProperty, value)
        End Set
    End Property

    Public Property HotkeyLabel As String
        Get
            Return CStr(GetValue(HotkeyLabelProperty))
        End Get
        Set(value As String)
            SetValue(HotkeyLabelProperty, value)
        End Set
    End Property

    Public Property HotkeyLabelWidth As GridLength
        Get
            Return DirectCast(GetValue(HotkeyLabelWidthProperty), GridLength)
        End Get
        Set(value As GridLength)
            SetValue(HotkeyLabelWidthProperty, value)
        End Set
    End Property

    Public Property IsGlobalHotkey As Boolean
        Get
            ' With no explicit default, an unset value is False, so CBool returns False.
            Return CBool(GetValue(IsGlobalHotkeyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsGlobalHotkeyProperty, value)
        End Set
    End Property

End Class
