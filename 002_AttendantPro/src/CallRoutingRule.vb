Imports TalsaRen

Public Class CallRoutingRule

    ''' <summary>
    ''' Pattern tested against incoming callers; a match applies this rule's action.
    ''' </summary>
    Public Property CallerMatchRegex As String

    Public Property CallRoutingAction As CallRoutingActionType
    ''' <summary>
    ''' This is a list of extension to forward to
    ''' Used in conjunction with <see cref="CallRoutingActionType.FordwardToList" />
    ''' </summary>
    Public Property ForwardToList As List(Of ForwardToUser)
End Class
