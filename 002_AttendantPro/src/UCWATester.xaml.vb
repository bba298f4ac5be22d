' Window that creates a UcwaApp when it loads and routes the app's event-notification, error and
' progress callbacks into two text blocks. Notifications replace the events block, while progress
' and error lines are appended to the status block. The sign-in button signs in, reports the
' result, then reads, sets and rereads the forwarding settings. Closing the window disposes the
' transport's client.
Imports System.Threading

Public Class UCWATester
    Inherits APMetroWindow

    Public Property UcwaApp As UcwaApp

    Private Sub UCWATester_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Initialize the UCWA instance.
        UcwaApp = New UcwaApp(True)

        If (UcwaApp IsNot Nothing) Then
            ' Subscribe to events
            AddHandler UcwaApp.OnEventNotificationsReceived, AddressOf ProcessEventNotifications
            AddHandler UcwaApp.OnErrorReported, AddressOf ReportError
            AddHandler UcwaApp.OnProgressReported, AddressOf ReportProgress
        End If
    End Sub

    Private Sub UCWATester_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        'Close and dispose the connection.
        UcwaApp.Transport.Client.Dispose()
    End Sub

    Private Sub ProcessEventNotifications(events As UcwaEventsData)
        Dim eventData As String = $"{DateTime.Now}{vbCrLf}{events.OuterXml}{vbCrLf}"

        ShowEventNotifications(eventData)
    End Sub

    ''' <summary>
    ''' Assigning replaces the text instead of appending, so only the latest notification batch
    ''' stays visible.
    ''' </summary>
    Private Sub ShowEventNotifications(eventData As String)
        ' Make Sure you invoke to the main UI Thread
        Dispatcher.Invoke(Sub() textBlockEvents.Text = eventData)
    End Sub

    ''' <summary>
    ''' Status defaults to OK, so plain progress messages show as [OK].
    ''' </summary>
    Private Sub ReportProgress(msg As String, Optional status As Net.HttpStatusCode = Net.HttpStatusCode.OK)
        Dim opStatus As String = $"{DateTime.Now}: [{status}] {msg}{vbCrLf}"

        ShowOpStatus(opStatus)
    End Sub

    Private Sub ReportError(e As System.Exception)
        Dim opStatus = $"{DateTime.Now}: {e.Message}{vbCrLf}{e.StackTrace}{vbCrLf}"

        ShowOpStatus(opStatus)
    End Sub

    Private Sub ShowOpStatus(msg As String)
        ' Make Sure you invoke to the main UI Thread
        Dispatcher.Invoke(Sub() textBlockStatus.Text += msg)
    End Sub
    Private Async Sub btn_Signin_Click(sender As Object, e As RoutedEventArgs) Handles btn_Signin.Click


        Dim ret As Net.HttpStatusCode = Await UcwaApp.SignIn(txb_SipAddress.Text)

        ReportProgress($"SignIn Status: IsSignedIn={UcwaApp.IsSignedIn}", ret)

        ' Stops when sign-in produced no Me, after the sign-in status has already been logged.
        If UcwaApp?.Me Is Nothing Then Return

        Dim forwarding = Await UcwaApp?.Me?.GetForwardingSetting(Nothing)

        Dim unanswered = Await UcwaApp?.Me?.GetForwardingUnansweredCallHandling(Nothing)

        ReportProgress($"forwarding: {forwarding}; unansweredcall: {unanswered}")

        ' Forwarding is set with a Nothing argument, and the reads below show the values
        ' afterwards.
        Await UcwaApp?.Me?.SetForwarding(Nothing)

        forwarding = Await UcwaApp?.Me?.GetForwardingSetting(Nothing)

        unanswered = Await UcwaApp?.Me?.GetForwardingUnansweredCallHandling(Nothing)

        ReportProgress($"forwarding: {forwarding}; unansweredcall: {unanswered}")



    End Sub
End Class
