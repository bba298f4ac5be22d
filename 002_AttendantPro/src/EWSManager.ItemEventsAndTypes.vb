' Reacts to Exchange item notifications by the kind of folder being watched. For a contact folder,
' it loads the changed contact and pushes its note to each matching contact view model in the UI
' and to the matching contact database entries. The file also holds a SOAP proxy binding that adds
' a bearer token and request-correlation headers to each call and logs requests, responses and
' headers (with Authorization masked) when tracing is on. A listener forwards managed-API traces
' to NLog, and the remaining classes carry folder, availability and authentication data.
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net
Imports System.Net.Http
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.VisualBasic
Imports CBase = AttendantPro.EWS_WebService.BaseRequestType
Imports CBaseRM = AttendantPro.EWS_WebService.BaseResponseMessageType
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography.X509Certificates
Imports System.DirectoryServices.AccountManagement

Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase
    Implements IAsyncInitialization

    ''' <summary>
    ''' Sort processing by different queues
    ''' </summary>
    Private Enum AP_EWSFolderType
        ''' <summary>
        ''' Each watched folder carries one of these values, and HandleItemEvent chooses its
        ''' handling from it.
        ''' </summary>
        Voicemail
        APContact
        Calendar
    End Enum

    ''' <summary>
    ''' NotSet is the first member, so it is the default value of an uninitialised field of this
    ''' type.
    ''' </summary>
    Private Enum EWSAutomaticAuthMethod
        NotSet
        Basic
        OAuth
    End Enum

    Private Enum BasicCredentialsTypeEnum
        NotSet
        ForceDefault
        ForceAlternate
    End Enum

    ''' <summary>
    ''' Async Sub, so the caller cannot await it and any exception would be lost; the Try therefore
    ''' logs everything here. Only APContact folders cause any work; Voicemail and Calendar events
    ''' are ignored.
    ''' </summary>
    Private Async Sub HandleItemEvent(ie As ItemEvent, watchedFolder As EWSFolder)
        logger.Trace("EWSManager-HandleItemEvent: Enter")
        Try
            Select Case watchedFolder.Type
                Case AP_EWSFolderType.Voicemail
                'Do nothing
                Case AP_EWSFolderType.APContact
                    ' The contact is loaded on the thread pool, and the result is awaited before
                    ' the note update begins.
                    Dim contact = Await Task.Run(Async Function() Await LoadOutlookContact(ie.ItemId))
                    ' UpdateContactNote is also Async Sub and is not awaited, so this handler can
                    ' log its exit before the update finishes.
                    UpdateContactNote(contact)

                Case AP_EWSFolderType.Calendar
                'Do nothing
            End Select
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error handling EWS Item Event.", ex)
        Finally
            logger.Trace("EWSManager-HandleItemEvent: Exit")
        End Try
    End Sub

    ''' <summary>
    ''' The contact's DisplayName is the key compared against Uri and SipURI everywhere below. The
    ''' method gathers each matching view model from four UI sources, so one view model may be added
    ''' and refreshed more than once.
    ''' </summary>
    Private Async Sub UpdateContactNote(contact As Contact)
        logger.Trace("EWSManager-UpdateContactNote: Enter")
        Try


            Dim uri = contact.DisplayName
            logger.Debug("UpdateContactNote: Enter, uri={0}", uri)

            Dim contacts As New List(Of ContactViewModel)

            'main left hand table                        
            Dim selcon = MainViewModel.Current.SelectedContact_Global
            If selcon IsNot Nothing AndAlso selcon.Uri = uri Then
                contacts.Add(selcon)
            End If

            Dim currentCon = MainViewModel.Current.CurrentConversation
            ' The participant view model must have finished initialising before its Uri is
            ' compared or it is refreshed.
            If currentCon IsNot Nothing AndAlso currentCon.MainParticipant IsNot Nothing AndAlso currentCon.MainParticipant.CVM IsNot Nothing AndAlso
                    currentCon.MainParticipant.CVM.Initialization.IsCompleted AndAlso
                    currentCon.MainParticipant.CVM.Uri = uri Then
                contacts.Add(MainViewModel.Current.CurrentConversation.MainParticipant.CVM)
            End If

            Dim grplist = MainViewModel.Current.SelectedGroup?.ContactListNoRefresh?.ListofContactViewModels
            If grplist IsNot Nothing Then
                For Each item In grplist
                    If item.Uri = uri Then
                        contacts.Add(item)
                    End If
                Next
            End If

            Dim searchlist = MainViewModel.Current.ContactSearchListV2?.ListofContactViewModels
            If searchlist IsNot Nothing Then
                For Each item In searchlist
                    If item.Uri = uri Then
                        contacts.Add(item)
                    End If
                Next
            End If

            Dim cdblist = ListOfEWSContactDBViewModel.Where(Function(cdb) cdb.SipURI = uri).ToList
            ' If nothing matches, the method returns before the second Exchange load, so events
            ' for contacts not on screen cost no further request.
            If contacts.Count <= 0 AndAlso cdblist.Count <= 0 Then
                Exit Sub
            End If

            ' The contact is loaded again here, this time for its note, and both refresh loops
            ' below read from that second load.
            Dim ocon = Await LoadOutlookContactNote(contact)
            Dim note = ParseEWSContactDBFromContact(ocon).ContactNote
            For Each con In contacts
                ' Each refresh has its own Try, so one failing view model does not stop the others
                ' from updating.
                Try
                    con.RefreshEWSContactNote(note)
                Catch ex As Exception
                    LoggingHelper.LogException(logger, "Error updating contact note from EWS.", ex)
                End Try
            Next

            Dim ewscondb = ParseEWSContactDBFromContact(ocon)
            For Each cdb In cdblist
                Try
                    cdb.Refresh(ewscondb)
                Catch ex As Exception
                    LoggingHelper.LogException(logger, "Error updating Contact DB from EWS.", ex)
                End Try
            Next
        Catch ex As Exception
            LoggingHelper.LogException(logger, "Error updating contact note from EWS.", ex)
        Finally
            logger.Trace("EWSManager-UpdateContactNote: Exit")
        End Try

    End Sub

End Class


''' <summary>
''' The SOAP proxy binding used for direct EWS web-service calls; the Trace overloads are public and
''' are called from outside the request pipeline.
''' </summary>
Public Class MyExchangeServiceBinding
    Inherits EWS_WebService.ExchangeServiceBinding

    Private mylogger As NLog.Logger = NLog.LogManager.GetLogger("EWS.ProxyClasses")

    Public Property OAuthToken As String
    Public Property TraceEnabled As Boolean

    Protected Overrides Function GetReaderForMessage(message As SoapClientMessage, bufferSize As Integer) As XmlReader
        Dim baseReader As XmlReader = MyBase.GetReaderForMessage(message, bufferSize)
        Dim reader As XmlTextReader = TryCast(baseReader, XmlTextReader)
        If reader IsNot Nothing Then
            ' With normalization off, the reader passes character data through without the
            ' line-ending normalization and character-range checks that would otherwise apply to
            ' it.
            reader.Normalization = False
        End If
        Return baseReader
    End Function

    Protected Overrides Function GetWebRequest(uri As System.Uri) As System.Net.WebRequest

        Dim request As WebRequest = MyBase.GetWebRequest(uri)
        ' A bearer token replaces Windows default credentials only when a token is set; with an
        ' empty token, the base request's authentication is kept.
        If (Not String.IsNullOrEmpty(OAuthToken)) Then
            request.UseDefaultCredentials = False
            request.Headers(HttpRequestHeader.Authorization) = String.Format("Bearer {0}", OAuthToken)
        End If
        ' A fresh GUID is sent with each request, and return-client-request-id asks the server to
        ' echo it back so the traced request and its response can be correlated.
        request.Headers("client-request-id") = Guid.NewGuid().ToString()
        request.Headers("return-client-request-id") = "true"
        Return request
    End Function

    ''' <summary>
    ''' Headers are traced on both sides of the base call; if the base call throws, the response
    ''' trace is skipped.
    ''' </summary>
    Protected Overrides Function GetWebResponse(request As WebRequest) As WebResponse
        TraceRequestHeaders(request)
        Dim response = MyBase.GetWebResponse(request)
        TraceResponseHeaders(response)
        Return response
    End Function

    ''' <summary>
    ''' The XmlSerializer is built and run only when tracing is on, so disabled tracing costs
    ''' nothing beyond a flag check.
    ''' </summary>
    Public Sub Trace(request As AttendantPro.EWS_WebService.BaseRequestType)
        If (TraceEnabled) Then
            Using sw = New StringWriter()
                Dim serializer As New XmlSerializer(request.GetType)
                serializer.Serialize(sw, request)
                mylogger.Trace("EWSProxyRequest, {0}{1}{0}", vbCrLf, sw.ToString)
            End Using
        End If
    End Sub

    Public Sub Trace(request As AttendantPro.EWS_WebService.BaseResponseMessageType)
        If (TraceEnabled) Then
            Using sw = New StringWriter()
                Dim serializer As New XmlSerializer(request.GetType)
                serializer.Serialize(sw, request)
                mylogger.Trace("EWSProxyResponse, {0}{1}{0}", vbCrLf, sw.ToString)
            End Using
        End If
    End Sub

    Public Sub Trace(request As AttendantPro.EWS_WebService.ResponseMessageType)
        If (TraceEnabled) Then
            Using sw = New StringWriter()
                Dim serializer As New XmlSerializer(request.GetType)
                serializer.Serialize(sw, request)
                mylogger.Trace("EWSProxyResponse, {0}{1}{0}", vbCrLf, sw.ToString)
            End Using
        End If

    End Sub

    Public Sub TraceRequestHeaders(request As WebRequest)
        If (Not TraceEnabled) Then Exit Sub

        ' The CType throws InvalidCastException if the request is not an HttpWebRequest.
        Dim headerString = FormatHttpRequestHeaders(CType(request, HttpWebRequest))
        mylogger.Trace("EWSProxyRequestHttpHeaders, {0}", headerString)
    End Sub

    Private Function FormatHttpRequestHeaders(request As HttpWebRequest) As String
        Dim sb = New System.Text.StringBuilder
        sb.AppendLine
        ' First line resembles an HTTP request line, e.g. "POST /EWS/Exchange.asmx", holding the
        ' path only, without host or query.
        sb.AppendLine($"{request.Method} {request.RequestUri.AbsolutePath}")

        FormatHttpHeaders(sb, request.Headers)

        Return sb.ToString
    End Function

    Public Sub TraceResponseHeaders(response As WebResponse)
        If (Not TraceEnabled) Then Exit Sub

        Dim headerString = FormatHttpResponseHeaders(CType(response, HttpWebResponse))
        mylogger.Trace("EWSProxyResponseHttpHeaders, {0}", headerString)
    End Sub

    Private Function FormatHttpResponseHeaders(response As HttpWebResponse) As String
        Dim sb = New System.Text.StringBuilder
        sb.AppendLine
        ' Produces a status line such as "HTTP/1.1 200 OK", using the numeric status code.
        sb.AppendLine($"HTTP/{response.ProtocolVersion} {CInt(response.StatusCode)} {response.StatusDescription}")
        FormatHttpHeaders(sb, response.Headers)
        Return sb.ToString
    End Function

    Private Sub FormatHttpHeaders(sb As Text.StringBuilder, headers As WebHeaderCollection)
        For Each k As String In headers.Keys
            ' The Authorization value (bearer token or basic credentials) is replaced with *** in
            ' every trace, whatever the header's case.
            If String.Equals(k, "Authorization", StringComparison.OrdinalIgnoreCase) Then
                sb.AppendLine($"{k}: ***")
            Else
                sb.AppendLine($"{k}: {headers(k)}")
            End If
        Next
    End Sub
End Class

''' <summary>
''' Sends each managed-API trace to the EWS.ManagedAPI NLog logger at Trace level, joining type and
''' message with a comma.
''' </summary>
Public Class EWSTraceListener
    Implements ITraceListener
    Private mylogger As NLog.Logger = NLog.LogManager.GetLogger("EWS.ManagedAPI")

    Public Sub Trace(traceType As String, traceMessage As String) Implements ITraceListener.Trace
        mylogger.Trace(String.Format("{0}, {1}", traceType, traceMessage))
    End Sub
End Class

''' <summary>
''' Class containing Id and Folder Name
''' </summary>
Public Class EWSContactPublicFolder
    Public Property Id As FolderId
    Public Property SmtpAddress As String
    Public Property Name As String
    Public Property IsSelected As Boolean
    Public Property TotalCount As Integer


End Class

''' <summary>
''' Class Personal Public Folder Data
''' </summary>
Public Class EWSPersonalContactFolder
    Public Property Id As FolderId
    Public Property Name As String
    Public Property IsSelected As Boolean
    Public Property TotalCount As Integer


End Class

Public Class EWSContactAvailability
    Public Property Subject As String
    ''' <summary>
    ''' When there is no subject, the free/busy status name is shown instead, e.g. "Busy".
    ''' </summary>
    Public ReadOnly Property DisplaySubject As String
        Get
            If String.IsNullOrEmpty(Subject) Then
                Return FreeBusyStatus.ToString
            Else
                Return Subject
            End If
        End Get
    End Property
    Public Property Start As DateTime
    Public Property OrigStart As DateTime
    Public ReadOnly Property DisplayStart As DateTime
        Get
            Return OrigStart
        End Get
    End Property
    Public Property [End] As DateTime
    Public Property OrigEnd As DateTime
    Public ReadOnly Property DisplayEnd As DateTime
        Get
            ' An end exactly at midnight is shown one second earlier, so an event ending at 00:00
            ' of the next day displays as 23:59:59 of its own day.
            If OrigEnd = OrigEnd.Date Then
                Return OrigEnd.AddSeconds(-1)
            End If
            Return OrigEnd
        End Get
    End Property
    Public Property FreeBusyStatus As LegacyFreeBusyStatus
    Public Property CalculatedAllDay As Boolean
    Public Property EWSAllDay As Boolean

    Public ReadOnly Property IsSingleAllDayEvent As Boolean
        Get
            If (Not EWSAllDay) Then Return False
            ' True only for an EWS all-day event spanning exactly 24 hours; a two-day all-day
            ' event gives 48 and returns false.
            Return (OrigEnd - OrigStart).TotalHours = 24
        End Get
    End Property

    Public Shadows ReadOnly Property Tooltip As String
        Get
            Dim duration As String = String.Empty
            If IsSingleAllDayEvent Then
                duration = LocalizedResources.LocalizedStrings._AllDay
            ElseIf EWSAllDay Then
                duration = String.Format("{0}-{1}", DisplayStart.ToShortDateString, DisplayEnd.ToShortDateString)
            ElseIf CalculatedAllDay OrElse OrigStart.Date <> OrigEnd.AddSeconds(-1).Date Then
                duration = String.Format("{0}-{1}", DisplayStart.ToString, DisplayEnd.ToString)
            Else
                duration = String.Format("{0}-{1}", DisplayStart.ToShortTimeString, DisplayEnd.ToShortTimeString)
            End If

            ' Empty parts are dropped, so a 10:00–11:00 busy slot with no subject reads like
            ' "10:00 AM-11:00 AM - Busy" (the time format depends on culture).
            Return String.Join(" - ", {duration, Subject, FreeBusyStatus}.Where(Function(s) Not String.IsNullOrEmpty(s)))
        End Get
    End Property

    ''' <summary>
    ''' Always DateTime.MaxValue; nothing in this class changes it.
    ''' </summary>
    Public ReadOnly Property LargeDateTime As DateTime = DateTime.MaxValue

    Public Overrides Function ToString() As String
        Return Me.Tooltip
    End Function

End Class

''' <summary>
''' Holds one of three ways to authenticate: the default network identity, explicit basic
''' credentials, or a token string.
''' </summary>
Public Class EWSAuthInfo
    ''' <summary>
    ''' Whether to use default network authorization.
    ''' </summary>
    Public Property UseDefault As Boolean = False

    ''' <summary>
    ''' Credentials to use if not the default.
    ''' </summary>
    Public Property BasicCredentials As System.Net.NetworkCredential = Nothing

    ''' <summary>
    ''' Auth token of some kind.
    ''' </summary>
    Public Property Token As String = Nothing
End Class
