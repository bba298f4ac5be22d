''' <summary>
''' Groups the self, user and xframe links of a discovery JSON response.
''' </summary>
Public Class _Links
    Public Property self As Self
    Public Property user As User
    Public Property xframe As Xframe
End Class
