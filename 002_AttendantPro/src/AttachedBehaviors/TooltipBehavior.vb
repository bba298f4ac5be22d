' Makes the main view model refresh its redial tooltip just before the tooltip of the attached
' element opens, so the tooltip shows current data.
Namespace AttachedBehaviors

    Public Class TooltipBehavior
        Inherits Interactivity.Behavior(Of FrameworkElement)

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            AddHandler AssociatedObject.ToolTipOpening, AddressOf OnTooltipOpening
        End Sub

        Private Sub OnTooltipOpening(sender As Object, e As ToolTipEventArgs)
            ' Runs on every opening and relies on MainViewModel.Current being set before any
            ' tooltip opens.
            MainViewModel.Current.RefreshRedialTooltip()
        End Sub

        Protected Overrides Sub OnDetaching()
            MyBase.OnDetaching()
            RemoveHandler AssociatedObject.ToolTipOpening, AddressOf OnTooltipOpening
        End Sub

    End Class

End Namespace
