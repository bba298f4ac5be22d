' NLog log receiver target that builds its WCF client with a binding matched to the endpoint's
' scheme, so the endpoint may use HTTPS. Each client it creates closes itself once a batch of log
' messages has been sent.
Imports System.ServiceModel
Imports NLog
Imports NLog.Targets
Imports NLog.LogReceiverService

Public Class LogReceiverWebServiceTargetHTTPS
    Inherits LogReceiverWebServiceTarget
    Protected Overrides Function CreateWcfLogReceiverClient() As WcfLogReceiverClient

        Dim address = New EndpointAddress(EndpointAddress)

        Dim binding As HttpBindingBase

        ' Any scheme other than https gets a plain BasicHttpBinding; BasicHttpsBinding adds
        ' transport security.
        If address.Uri.Scheme <> Uri.UriSchemeHttps Then
            binding = New BasicHttpBinding()
        Else
            binding = New BasicHttpsBinding()
        End If

        Dim client = New WcfLogReceiverClient(False, binding, address)

        AddHandler client.ProcessLogMessagesCompleted, AddressOf ClientOnProcessLogMessagesCompleted
        Return client

    End Function

    Private Sub ClientOnProcessLogMessagesCompleted(sender As Object, asyncCompletedEventArgs As System.ComponentModel.AsyncCompletedEventArgs)
        Dim client As WcfLogReceiverClient = TryCast(sender, WcfLogReceiverClient)

        ' Only a client that is still open is closed, so a client that has faulted or already
        ' closed is left alone.
        If client IsNot Nothing AndAlso client.State = CommunicationState.Opened Then
            client.Close()
        End If

    End Sub

End Class
