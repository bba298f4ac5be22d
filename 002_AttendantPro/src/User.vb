''' <summary>
''' Holds the href of the user link in a discovery response's _links.
''' </summary>
Public Class User
    Public Property href As String
End Class
