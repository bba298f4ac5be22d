' Lets a Button open a folder picker and write the chosen path into a view-model property.
' OnAttached subscribes to Click and OnDetaching unsubscribes, and SetterName picks the target
' property by name through reflection on the button's DataContext.
Imports System.Reflection

Namespace AttachedBehaviors

    Public Class FolderDialogBehavior
        Inherits Interactivity.Behavior(Of Controls.Button)

        Public Property SetterName As String

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            AddHandler AssociatedObject.Click, AddressOf OnClick
        End Sub

        Private Sub OnClick(sender As Object, e As RoutedEventArgs)
            Dim dialog As New Forms.FolderBrowserDialog()

            If dialog.ShowDialog() = Forms.DialogResult.OK Then
                If AssociatedObject.DataContext IsNot Nothing Then
                    Dim vm = AssociatedObject.DataContext
                    ' The name match is case-sensitive, and the property must be public, readable
                    ' and writable. First throws InvalidOperationException when no property
                    ' matches, so SetterName must name an existing property exactly.
                    Dim prop = vm.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public).Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.Name.Equals(SetterName)).First()
                    prop.SetValue(vm, dialog.SelectedPath)
                End If
            End If
        End Sub

        Protected Overrides Sub OnDetaching()
            MyBase.OnDetaching()
            RemoveHandler AssociatedObject.Click, AddressOf OnClick
        End Sub

    End Class

End Namespace
