' Exposes a VectorFill brush on the control and copies each new value onto the Fill of its element
' named vector. The CLR property and markup both go through the same dependency property, so the
' change callback keeps the element in step.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DistributionIconControl
    Inherits UserControl


    ''' <summary>
    ''' The default is Nothing, so the callback first runs when a brush is assigned, and the element
    ''' keeps its own fill until then.
    ''' </summary>
    Public Shared ReadOnly VectorFillProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "VectorFill",
        GetType(Brush),
        GetType(DistributionIconControl),
        New PropertyMetadata(Nothing, AddressOf OnVectorFillChanged)
        )

    Private Shared Sub OnVectorFillChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        CType(d, DistributionIconControl).vector.Fill = e.NewValue

    End Sub

    Public Property VectorFill As Brush
        Get
            Return GetValue(VectorFillProperty)
        End Get
        Set(value As Brush)
            SetValue(VectorFillProperty, value)
        End Set
    End Property

End Class
