Imports System.Text.RegularExpressions
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo

Public NotInheritable Class TimeZoneNameConverter
    ''' <summary>
    ''' The id of the system time zone whose id, standard, daylight or display name equals the
    ''' given name when spaces and case are ignored ("PacificStandard Time" gives "Pacific Standard
    ''' Time"). A blank name gives the local zone; an unknown name is returned as it is.
    ''' </summary>
    Public Shared Function myMapTimeZoneId(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return TimeZoneInfo.Local.Id
        Dim key = Squash(name)
        For Each tz In TimeZoneInfo.GetSystemTimeZones()
            If {tz.Id, tz.StandardName, tz.DaylightName, tz.DisplayName}.Any(Function(n) Squash(n) = key) Then Return tz.Id
        Next
        Return name
    End Function

    Private Shared Function Squash(s As String) As String
        Return Regex.Replace(If(s, String.Empty), "\s", String.Empty).ToLowerInvariant()
    End Function
End Class

Public NotInheritable Class LyncTimeZoneConverter
    ''' <summary>
    ''' The Windows zone for a contact's TimeZone information: a zone name, or a timeZone XML
    ''' block whose bias (minutes to add to local time for UTC) picks the first zone with that
    ''' offset. Nothing when it is empty or matches no zone.
    ''' </summary>
    Public Shared Function GetWindowsTimeZoneFromLyncTimeZone(lyncTimeZone As Object) As TimeZoneInfo
        Dim s = TryCast(lyncTimeZone, String)
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Try
            If s.TrimStart().StartsWith("<") Then
                Dim bias = XElement.Parse(s).Descendants().FirstOrDefault(Function(x) x.Name.LocalName.Equals("bias", StringComparison.OrdinalIgnoreCase))
                If bias Is Nothing Then Return Nothing
                Dim offset = TimeSpan.FromMinutes(-CInt(bias.Value))
                Return TimeZoneInfo.GetSystemTimeZones().FirstOrDefault(Function(tz) tz.BaseUtcOffset = offset)
            End If
            Return TimeZoneInfo.FindSystemTimeZoneById(TimeZoneNameConverter.myMapTimeZoneId(s))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

Public NotInheritable Class LyncModelExceptionHelper
    ''' <summary>True when the exception, or one it wraps, comes from the Lync client SDK.</summary>
    Public Shared Function IsLyncException(ex As Exception) As Boolean
        Do While ex IsNot Nothing
            If If(ex.GetType().Namespace, String.Empty).StartsWith("Microsoft.Lync.Model") OrElse ex.Source = "Microsoft.Lync.Model" Then Return True
            ex = ex.InnerException
        Loop
        Return False
    End Function
End Class

Public NotInheritable Class ChannelAction_Extension
    ''' <summary>
    ''' Starting to receive the other side's video: an action the SDK's enum only lists as
    ''' reserved (the first one, after Start, Stop and SendDtmf).
    ''' </summary>
    Public Const ReceiveVideo As ChannelAction = CType(3, ChannelAction)
End Class

''' <summary>The value of a contact's AutomaticLocation information.</summary>
Public Class AutomaticLocation
    Public Property Location As String

    Public Overrides Function ToString() As String
        Return Location
    End Function
End Class

''' <summary>A contact that can be called: what a transfer target needs.</summary>
Public MustInherit Class ContactBase
    Inherits ObservableObject

    Public MustOverride ReadOnly Property Uri As String
    Public MustOverride ReadOnly Property Initialization As Task
    Public MustOverride Function CanStartCallExecute(callType As ContactCallType) As Boolean
    Public MustOverride Sub StartCall(callType As ContactCallType)
End Class

''' <summary>
''' The other party of a conversation: one contact (peer to peer), or, built with no contact,
''' a conference of several, which has no contact and an empty name.
''' </summary>
Public Class ConversationContact
    Public ReadOnly Property Contact As Contact
    Public ReadOnly Property CVM As ContactViewModel
    Public ReadOnly Property DisplayName As String = String.Empty
    Public ReadOnly Property ContactType As ConversationContactType = ConversationContactType.Conference

    Public Sub New()
    End Sub

    Public Sub New(contact As Contact, mvm As MainViewModel)
        Me.Contact = contact
        ContactType = ConversationContactType.PeerToPeer
        If contact Is Nothing Then Exit Sub
        CVM = New ContactViewModel(contact, mvm)
        Dim name = TryCast(contact.GetContactInformation(ContactInformationType.DisplayName), String)
        DisplayName = If(String.IsNullOrWhiteSpace(name), contact.Uri, name)
    End Sub
End Class

''' <summary>One instant message shown in a conversation, with the participant who sent it.</summary>
Public Class InstantMessage
    Public ReadOnly Property Message As String
    Public ReadOnly Property Participant As Participant

    Public Sub New(message As String, participant As Participant)
        Me.Message = message
        Me.Participant = participant
    End Sub
End Class
