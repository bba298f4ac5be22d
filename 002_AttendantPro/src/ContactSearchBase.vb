''' <summary>
''' Holds one settable search value string and has no other members.
''' </summary>
Public Class ContactSearchBase

    Public Property SearchValue As String


End Class
