Imports System.IO

''' <summary>
''' Who called whom, taken from a conversation when it is built. Inbound the caller is the main
''' participant and the callee is the user, or the person or group the call was for (delegate,
''' team or response-group calls); outbound it is the other way round.
''' </summary>
Public Class ConversationDetails
    Public ReadOnly Property FromName As String
    Public ReadOnly Property FromNumber As String
    Public ReadOnly Property ToName As String
    Public ReadOnly Property ToNumber As String
    Public Property LocalCallDetailId As Integer
    Private ReadOnly _started As Date = Now
    Private _recordingFileName As String

    Public Sub New(cvm As ConversationViewModel)
        Dim otherName = cvm.MainParticipant?.DisplayName
        Dim otherNumber = If(String.IsNullOrEmpty(cvm.MainParticipantEndpoint), cvm.MainParticipantEndpointLive, cvm.MainParticipantEndpoint)
        Dim mvm = MainViewModel.Current
        Dim myName = mvm?.CurrentUserDisplayName
        Dim myNumber = mvm?.SelfContactVM?.Uri
        If cvm.IsRepresentedCall AndAlso cvm.RepresentedByType <> RepresentationEnum.Transfer Then
            myName = cvm.RepresentedByContact?.DisplayName
            myNumber = cvm.RepresentedByURI
        End If
        If cvm.Direction = CallDirection.Outbound Then
            FromName = myName : FromNumber = myNumber : ToName = otherName : ToNumber = otherNumber
        Else
            FromName = otherName : FromNumber = otherNumber : ToName = myName : ToNumber = myNumber
        End If
    End Sub

    ''' <summary>
    ''' The .wav file in the recordings folder named by the Recording_FileName template, whose
    ''' placeholders are {timestamp}, {fromname}, {fromnumber}, {toname} and {tonumber}.
    ''' Characters a file name cannot hold become "_".
    ''' </summary>
    Public ReadOnly Property RecordingFileName As String
        Get
            If _recordingFileName Is Nothing Then
                Dim placeholders As New Dictionary(Of String, String) From {
                    {"{timestamp}", _started.ToString("yyyy-MM-dd HHmmss")},
                    {"{fromname}", FromName}, {"{fromnumber}", FromNumber},
                    {"{toname}", ToName}, {"{tonumber}", ToNumber}}
                Dim name = HelperFunctions.ReplacePlaceholdersInString(If(My.Settings.Recording_FileName, "{timestamp}"), placeholders)
                For Each c In Path.GetInvalidFileNameChars()
                    name = name.Replace(c, "_"c)
                Next
                _recordingFileName = Path.Combine(LyncHelpers.GetFolderPath_Recordings(), name.Trim() & ".wav")
            End If
            Return _recordingFileName
        End Get
    End Property
End Class

Public Class TransferModeChangedEventArgs
    Inherits EventArgs
End Class

Public Class ConversationViewStatusChangedEventArgs
    Inherits EventArgs
End Class

''' <summary>A user an incoming call is forwarded to, and which of the user's numbers.</summary>
Public Class ForwardToUser
    Public Property Uri As String
    Public Property EndpointType As ContactCallType
End Class

''' <summary>
''' A routing rule kept in the settings: a caller whose endpoint matches CallerMatchRegex is
''' forwarded to the first user of ForwardToList.
''' </summary>
Public Class IntelligentCallRoutingRule
    Inherits CallRoutingRule
End Class

''' <summary>The conversation the conversation actions (toolbar, history panel) work on.</summary>
Public Class ConversationActionsViewModel
    Inherits ObservableObject

    Private _selectedConversation As ConversationViewModel
    Public Property SelectedConversation As ConversationViewModel
        Get
            Return _selectedConversation
        End Get
        Set(value As ConversationViewModel)
            _selectedConversation = value
            RaisePropertyChanged(NameOf(SelectedConversation))
        End Set
    End Property
End Class
