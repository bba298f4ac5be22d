' Attached to a Button, this opens the button's context menu below it on a normal left click, so
' the menu acts as a drop-down instead of needing a right-click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity

Namespace AttachedBehaviors
''' <summary>Adds the Ability to open up the Context menu of a button on a single click</summary>
Public Class DropDownButtonBehavior
    Inherits Behavior(Of Button)

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' Registered with handledEventsToo set to True, so the menu still opens when another
        ' handler has already marked Click as handled.
        AssociatedObject.AddHandler(Button.ClickEvent, New RoutedEventHandler(AddressOf AssociatedObject_Click), True)
    End Sub

    Private Sub AssociatedObject_Click(sender As Object, e As RoutedEventArgs)
        Dim owner As Button = TryCast(sender, Button)

        If owner Is Nothing OrElse owner.ContextMenu Is Nothing Then Return
        owner.ContextMenu.PlacementTarget = owner
        owner.ContextMenu.Placement = Primitives.PlacementMode.Bottom
        owner.ContextMenu.IsOpen = True
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        AssociatedObject.RemoveHandler(Button.ClickEvent, New RoutedEventHandler(AddressOf AssociatedObject_Click))
    End Sub
End Class
End Namespace
