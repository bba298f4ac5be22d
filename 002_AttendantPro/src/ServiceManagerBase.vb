''' <summary>
''' Base of the service managers (CRM, EWS, UCWA): the connection status and its message, with change notification.
''' </summary>
Public MustInherit Class ServiceManagerBase
    Inherits ObservableObject

    Private _connectionStatus As ConnectionStatus = ConnectionStatus.NotConfigured
    Private _connectionStatusMessage As String

    Public ReadOnly Property ConnectionStatus As ConnectionStatus
        Get
            Return _connectionStatus
        End Get
    End Property

    Public ReadOnly Property ConnectionStatusMessage As String
        Get
            Return _connectionStatusMessage
        End Get
    End Property

    Protected Sub SetConnectionStatus(status As ConnectionStatus, Optional message As String = Nothing)
        _connectionStatus = status
        _connectionStatusMessage = message
        RaisePropertyChanged(NameOf(ConnectionStatus))
        RaisePropertyChanged(NameOf(ConnectionStatusMessage))
    End Sub
End Class
