' Wraps a response-group agent for display, exposing its name and SIP address, and builds a
' diagnostics text from the agent's identity plus the contact's availability when a contact is
' attached.
Imports RGSClient

Public Class AcdAgentView
    Private ReadOnly agent As RGS.AcdAgent
    Public ReadOnly Property Contact As ContactViewModel
        Get
            Return m_Contact
        End Get
    End Property

    ''' <summary>
    ''' Builds one value per line (display name, SIP address, Id), adding the availability line only
    ''' when m_Contact is not Nothing.
    ''' </summary>
    Public ReadOnly Property Diagnostics As String
        Get
            Dim sb As New Text.StringBuilder
            sb.AppendLine(agent.DisplayName)
            sb.AppendLine(agent.SipAddress)
            sb.AppendLine(agent.Id.ToString)
            If m_Contact IsNot Nothing Then
                sb.AppendLine(m_Contact.AvailabilityString.ToString)
            End If
            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return agent.DisplayName
        End Get
    End Property

    Public ReadOnly Property SipAddress As String
        Get
            Return agent.SipAddress
        End Get
    End Property

    Private Sub New(agent As RGS.AcdAgent)
        Me.agent = agent
    End Sub
    ''' <summary>
    ''' The constructor is private, so this is the only way to create a view.
    ''' </summary>
    Friend Shared Function Create(agent As RGS.AcdAgent) As AcdAgentView
        Return New AcdAgentView(agent)
    End Function

    Public Function HasContact() As Boolean
        Return m_Contact IsNot Nothing
    End Function

    Private m_Contact As ContactViewModel

    Public Overrides Function ToString() As String
        Return agent.DisplayName
    End Function

End Class
