''' <summary>
''' Root object of a discovery JSON response, holding its _links section.
''' </summary>
Public Class LyncDiscoverJsonResponse
    Public Property _links As _Links
End Class
