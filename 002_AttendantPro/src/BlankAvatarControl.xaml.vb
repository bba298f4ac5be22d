Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Placeholder avatar: an Image with a gray Rectangle over it in a Viewbox; the properties below
''' pass through to those named elements.
''' </summary>
Public Class BlankAvatarControl
    ' We create some Dependency Properties so we can set them from XAML
    Public Shared ReadOnly VectorFillProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("VectorFill", GetType(Stretch), GetType(BlankAvatarControl),
        New PropertyMetadata(Stretch.Fill, AddressOf OnVectorFillChanged))

    ''' <summary>
    ''' Registered as attached, but every callback casts the target to BlankAvatarControl, so set
    ''' these only on this control or an InvalidCastException follows.
    ''' </summary>
    Public Shared ReadOnly ImageFillProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ImageFill", GetType(Stretch), GetType(BlankAvatarControl),
        New PropertyMetadata(Stretch.Uniform, AddressOf OnImageFillChanged))

    Public Shared ReadOnly VectorVerticalAlignmentProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("VectorVerticalAlignment", GetType(VerticalAlignment), GetType(BlankAvatarControl),
        New PropertyMetadata(VerticalAlignment.Center, AddressOf OnVectorVerticalAlignmentChanged))

    ' DependencyProperty callback that sets the Stretch property of the Vector when the VectorFill is set.
    Private Shared Sub OnVectorFillChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Callbacks run only on change, so the metadata default is never pushed; the Rectangle's
        ' Stretch="Fill" in XAML must match it.
        CType(d, BlankAvatarControl).vector.Stretch = DirectCast(e.NewValue, Stretch)
    End Sub

    ''' <summary>Sets the way the Vector is stretched within the Viewbox.</summary>
    Public Property VectorFill As Stretch
        Get
            Return CType(GetValue(VectorFillProperty), Stretch)
        End Get
        Set(value As Stretch)
            SetValue(VectorFillProperty, value)
        End Set
    End Property

    ' DependencyProperty callback that sets the Stretch property of the Image when ImageFill is set.
    Private Shared Sub OnImageFillChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The Image's Stretch="Uniform" in XAML must match this default, which never reaches the
        ' element by callback.
        CType(d, BlankAvatarControl).image.Stretch = DirectCast(e.NewValue, Stretch)
    End Sub

    ''' <summary>Sets the way the Image is stretched within the Viewbox.</summary>
    Public Property ImageFill As Stretch
        Get
            Return CType(GetValue(ImageFillProperty), Stretch)
        End Get
        Set(value As Stretch)
            SetValue(ImageFillProperty, value)
        End Set
    End Property

    ' DependencyProperty callback that sets the VerticalAlignment property of the Vector when the VectorVerticalAlignment is set.
    Private Shared Sub OnVectorVerticalAlignmentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The Rectangle's VerticalAlignment="Center" in XAML must match this default.
        CType(d, BlankAvatarControl).vector.VerticalAlignment = DirectCast(e.NewValue, VerticalAlignment)
    End Sub

    ''' <summary>Sets the vertical alignment of the Vector within the Viewbox.</summary>
    Public Property VectorVerticalAlignment As VerticalAlignment
        Get
            Return CType(GetValue(VectorVerticalAlignmentProperty), VerticalAlignment)
        End Get
        Set(value As VerticalAlignment)
            SetValue(VectorVerticalAlignmentProperty, value)
        End Set
    End Property
End Class
