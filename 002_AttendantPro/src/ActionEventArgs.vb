''' <summary>
''' Generic EventArgs that carries an action value of type T and whether that action succeeded. Both
''' are fixed at construction and exposed through read-only properties.
''' </summary>
Public Class ActionEventArgs(Of T)
    Inherits EventArgs

    Private ReadOnly m_action As T
    Private ReadOnly succeeded As Boolean
    Public Sub New(ByVal action As T, ByVal succeeded As Boolean)
        m_action = action
        Me.succeeded = succeeded
    End Sub

    Public ReadOnly Property Action As T
        Get
            Return m_action
        End Get
    End Property

    Public ReadOnly Property IsSucceeded As Boolean
        Get
            Return succeeded
        End Get
    End Property
End Class
