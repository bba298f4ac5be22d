Imports System.Net
Imports System.Xml.Serialization
Imports Microsoft.Exchange.WebServices.Autodiscover

''' <summary>
''' Autodiscover lookups beside the managed API's own: the user settings the connection needs, and the plain-XML (POX)
''' request that names the Exchange server of a mailbox (used for the public folder mailboxes).
''' </summary>
Public Class AutodiscoverRaw
    ''' <summary>
    ''' The root and the error answer both live in this namespace, and the error answer's element
    ''' shares the local name "Response" with the Outlook answer, so the namespace alone decides
    ''' which field of AutodiscoverResponseXml receives it.
    ''' </summary>
    Private Const ResponseNs As String = "http://schemas.microsoft.com/exchange/autodiscover/responseschema/2006"
    ''' <summary>
    ''' Sent as AcceptableResponseSchema, so a successful answer's Response element arrives in this
    ''' namespace and lands in OutlookData.
    ''' </summary>
    Private Const OutlookNs As String = "http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a"
    Private Shared logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' All three settings come back in one request; exceptions from the managed API are not caught
    ''' here, unlike in AutodiscoverPOX.
    ''' </summary>
    Public Shared Function GetAutodiscoverUserSettings(adService As AutodiscoverService, emailAddress As String) As GetUserSettingsResponse
        Return adService.GetUserSettings(emailAddress, UserSettingName.InternalEwsUrl, UserSettingName.ExternalEwsUrl, UserSettingName.PublicFolderInformation)
    End Function

    ''' <summary>
    ''' Nothing when the request fails; an answer Exchange refused comes back with ErrorResponse set.
    ''' </summary>
    Public Function AutodiscoverPOX(url As String, emailAddress As String, authInfo As EWSAuthInfo) As AutodiscoverResponseXml
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "text/xml; charset=utf-8"
            request.UserAgent = Application.GetUserAgentString()
            ' A Nothing authInfo throws here and ends in the Catch, so the function returns
            ' Nothing.
            request.UseDefaultCredentials = authInfo.UseDefault
            ' A bearer token wins over Basic credentials: when Token is set, BasicCredentials is
            ' never applied.
            If Not String.IsNullOrEmpty(authInfo.Token) Then
                request.Headers(HttpRequestHeader.Authorization) = $"Bearer {authInfo.Token}"
            ElseIf authInfo.BasicCredentials IsNot Nothing Then
                request.Credentials = authInfo.BasicCredentials
            End If
            ' The embedded email address is escaped by the XML literal, so characters such as "&"
            ' cannot break the request body.
            Dim body = <?xml version="1.0" encoding="utf-8"?>
                       <Autodiscover xmlns="http://schemas.microsoft.com/exchange/autodiscover/outlook/requestschema/2006">
                           <Request>
                               <EMailAddress><%= emailAddress %></EMailAddress>
                               <AcceptableResponseSchema><%= OutlookNs %></AcceptableResponseSchema>
                           </Request>
                       </Autodiscover>
            Using requestStream = request.GetRequestStream()
                body.Save(requestStream)
            End Using
            ' GetResponse throws WebException on a non-success HTTP status, and XmlSerializer
            ' throws when the root is not Autodiscover in ResponseNs; both end in the Catch and
            ' return Nothing.
            Using response = request.GetResponse(), responseStream = response.GetResponseStream()
                Return CType(New XmlSerializer(GetType(AutodiscoverResponseXml)).Deserialize(responseStream), AutodiscoverResponseXml)
            End Using
        Catch ex As Exception
            logger.Error(ex, "POX autodiscover at {0} for {1} failed.", url, emailAddress)
            Return Nothing
        End Try
    End Function

    <XmlRoot("Autodiscover", [Namespace]:=ResponseNs)>
    Public Class AutodiscoverResponseXml
        ''' <summary>
        ''' Only one of these two fields is filled for a given answer; the other stays Nothing, so
        ''' callers test each before use.
        ''' </summary>
        <XmlElement("Response", [Namespace]:=OutlookNs)> Public OutlookData As OutlookResponseXml
        <XmlElement("Response", [Namespace]:=ResponseNs)> Public ErrorResponse As ErrorResponseXml
    End Class

    <XmlType([Namespace]:=ResponseNs)>
    Public Class ErrorResponseXml
        Public [Error] As ErrorXml
    End Class

    <XmlType([Namespace]:=ResponseNs)>
    Public Class ErrorXml
        Public ErrorCode As String
        Public Message As String
    End Class

    <XmlType([Namespace]:=OutlookNs)>
    Public Class OutlookResponseXml
        Public User As UserXml
        Public Account As AccountXml
    End Class

    <XmlType([Namespace]:=OutlookNs)>
    Public Class UserXml
        Public DisplayName As String
        Public AutoDiscoverSMTPAddress As String
    End Class

    <XmlType([Namespace]:=OutlookNs)>
    Public Class AccountXml
        ''' <summary>
        ''' Each Protocol element sits directly under Account with no wrapper element, and each one
        ''' becomes one item of this list.
        ''' </summary>
        <XmlElement("Protocol")> Public Protocol As List(Of ProtocolXml)
    End Class

    <XmlType([Namespace]:=OutlookNs)>
    Public Class ProtocolXml
        Public Type As String
        Public Server As String
    End Class
End Class
