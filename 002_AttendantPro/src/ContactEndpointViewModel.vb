' Wraps a Lync ContactEndpoint. It exposes the endpoint's Uri and DisplayName, plus a type that
' comes either from the endpoint or from the caller. That type is mapped to ContactCallType so the
' app can check whether a requested kind of call can reach this endpoint.
Imports Lync = Microsoft.Lync.Model

Public Class ContactEndpointViewModel
    Private _contactendpoint As Lync.ContactEndpoint
    Private _type As Lync.ContactEndpointType

    Public Sub New(cep As Lync.ContactEndpoint)
        Me._contactendpoint = cep
        Me._type = cep.Type
        ' IsSipAddress is computed once here from the Uri, using a case-sensitive prefix test.
        ' Example: "sip:ann@x" gives True, and "tel:+15551234" gives False.
        IsSipAddress = If(Left(Uri, 4) = "sip:", True, False)
    End Sub

    ''' <summary>
    ''' The given type replaces the endpoint's own Type. It then decides GetEndpointType and
    ''' CanStartCall.
    ''' </summary>
    Public Sub New(cep As Lync.ContactEndpoint, type As Lync.ContactEndpointType)
        Me._contactendpoint = cep
        Me._type = type
        IsSipAddress = If(Left(Uri, 4) = "sip:", True, False)
    End Sub

    Public ReadOnly Property ContactEndpoint As Lync.ContactEndpoint
        Get
            Return _contactendpoint
        End Get
    End Property

    Public ReadOnly Property Type As Lync.ContactEndpointType
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Read from the wrapped endpoint on every access, unlike IsSipAddress, which stays at its
    ''' constructor value.
    ''' </summary>
    Public ReadOnly Property Uri As String
        Get
            Return Me.ContactEndpoint.Uri
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return Me.ContactEndpoint.DisplayName
        End Get
    End Property

    Public Property IsSipAddress As Boolean

    ''' <summary>
    ''' The call type that reaches this endpoint; conferencing and other endpoints count as Other.
    ''' </summary>
    Public Function GetEndpointType() As ContactCallType
        Select Case Type
            Case Lync.ContactEndpointType.Lync : Return ContactCallType.Lync
            Case Lync.ContactEndpointType.WorkPhone : Return ContactCallType.Work
            Case Lync.ContactEndpointType.MobilePhone : Return ContactCallType.Mobile
            Case Lync.ContactEndpointType.HomePhone : Return ContactCallType.Home
            Case Lync.ContactEndpointType.VoiceMail : Return ContactCallType.Voicemail
            Case Else : Return ContactCallType.Other
        End Select
    End Function

    ''' <summary>
    ''' True when a call of this type goes to this endpoint; a smart call may go to any endpoint.
    ''' </summary>
    Public Function CanStartCall(callType As ContactCallType) As Boolean
        ' Example: Work matches a WorkPhone endpoint but not a MobilePhone one. Smart returns True
        ' for either.
        Return callType = ContactCallType.Smart OrElse GetEndpointType() = callType
    End Function

End Class
