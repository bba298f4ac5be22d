''' <summary>
''' Holds the href of the xframe link in a discovery response's _links.
''' </summary>
Public Class Xframe
    Public Property href As String
End Class
