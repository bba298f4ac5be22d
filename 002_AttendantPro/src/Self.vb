''' <summary>
''' Holds the href of the self link in a discovery response's _links.
''' </summary>
Public Class Self
    Public Property href As String
End Class
