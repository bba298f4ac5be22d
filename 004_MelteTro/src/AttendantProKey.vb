''' <summary>
''' Holds the five values that AttendantProKeyHelpers joins into and splits from a
''' semicolon-separated key string, in constructor order; the constructor copies each argument into
''' its matching property, and every property stays writable afterwards.
''' </summary>
Public Class AttendantProKey

    Public Property AppName As String
    Public Property SipDomain As String
    Public Property ExpireDate As Date
    Public Property AppMajorVersion As Integer
    Public Property IsTrial As Boolean

    Sub New(ByVal appname As String,
            ByVal sipdomain As String,
            ByVal expirationdate As DateTime,
            ByVal appmajorversion As Integer,
            ByVal IsTrial As Boolean)

        Me.AppName = appname
        Me.SipDomain = sipdomain
        Me.ExpireDate = expirationdate
        Me.AppMajorVersion = appmajorversion
        Me.IsTrial = IsTrial

    End Sub

End Class
