''' <summary>
''' Rewrites an expression tree by replacing each parameter node that is a key in subst with its
''' mapped expression; parameters without an entry, and all other nodes, go through the base visitor
''' unchanged.
''' </summary>
Friend Class SubstExpressionVisitor
    Inherits Linq.Expressions.ExpressionVisitor
    Public subst As Dictionary(Of Linq.Expressions.Expression, Linq.Expressions.Expression)

    Public Sub New()
        subst = New Dictionary(Of Linq.Expressions.Expression, Linq.Expressions.Expression)
    End Sub

    Protected Overrides Function VisitParameter(node As Linq.Expressions.ParameterExpression) As Linq.Expressions.Expression
        Dim newValue As Linq.Expressions.Expression = Nothing
        If (subst.TryGetValue(node, newValue)) Then Return newValue
        Return node
    End Function

End Class
