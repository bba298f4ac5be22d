Imports System.Xml.Serialization
Imports Microsoft.Lync.Model

''' <summary>
''' What a shortcut does. Actions are saved with the shortcuts as XML, so every kind is named here
''' for the serializer.
''' </summary>
<Serializable()>
<XmlInclude(GetType(ExecuteURLorEXE)), XmlInclude(GetType(CallContact)), XmlInclude(GetType(ChangeCallForwarding))>
<XmlInclude(GetType(ChangePresence)), XmlInclude(GetType(SavedConversation)), XmlInclude(GetType(SavedSearch)), XmlInclude(GetType(GroupVoicemail))>
Public MustInherit Class LyncAction
    Inherits ObservableObject

    ''' <summary>
    ''' One logger per instance, named after the runtime type's full name, so log entries show the
    ''' concrete action, such as CallContact. The field is not public, so XmlSerializer ignores it
    ''' and it is never saved.
    ''' </summary>
    Protected ActionLogger As NLog.Logger = NLog.LogManager.GetLogger(Me.GetType.FullName)

    ''' <summary>Set by each kind's constructor; shown, never saved.</summary>
    Protected _actiondescription As String
    ''' <summary>
    ''' A read-only property, which XmlSerializer skips; that is why the description is not saved.
    ''' </summary>
    Public ReadOnly Property ActionDescription As String
        Get
            Return _actiondescription
        End Get
    End Property

    ''' <summary>
    ''' Runs the action's effect and returns no result. Each override decides for itself whether
    ''' failures are caught.
    ''' </summary>
    Public MustOverride Sub Execute()
End Class

''' <summary>A conversation shortcut's action: it runs on the current conversation.</summary>
Public Interface IQASM_Action_Conversation
    ''' <summary>
    ''' Lets a shortcut act on the conversation passed in rather than starting something new.
    ''' </summary>
    Sub Execute(cvm As ConversationViewModel)
End Interface

''' <summary>Starts a program, document or URL, with optional arguments.</summary>
Public Class ExecuteURLorEXE
    Inherits LyncAction
    Private _urlorexe As String
    Public Property URLorEXE As String
        Get
            Return _urlorexe
        End Get
        Set(value As String)
            _urlorexe = value
            RaisePropertyChanged("URLorEXE")
        End Set
    End Property
    Private _arguments As String
    Public Property Arguments As String
        Get
            Return _arguments
        End Get
        Set(value As String)
            _arguments = value
            RaisePropertyChanged("Arguments")
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to rebuild the action on load. This
    ''' one also sets the description, because the description is not saved.
    ''' </summary>
    Public Sub New()
        _actiondescription = "Execute a URL or EXE"
    End Sub
    Public Overrides Sub Execute()
        ' A blank or whitespace-only target does nothing and logs nothing.
        If String.IsNullOrWhiteSpace(URLorEXE) Then Return
        Try
            ActionLogger.Info($"Execute ExecuteURLorEXE Action - {URLorEXE} {Arguments}")
            ' Nothing in Arguments becomes an empty string. A start failure is logged and not
            ' rethrown, so a bad shortcut does not end the caller.
            Process.Start(URLorEXE, If(Arguments, String.Empty))
        Catch ex As Exception
            ActionLogger.Error(ex, $"ExecuteURLorEXE: cannot start {URLorEXE}")
        End Try
    End Sub
End Class

''' <summary>
''' Calls a SIP address or number and sends the DTMF once connected. A call in transfer mode is
''' transferred to it instead; as a conversation action it blind-transfers that conversation.
''' </summary>
Public Class CallContact
    Inherits LyncAction
    Implements IQASM_Action_Conversation
    Private _sipuri As String
    Public Property SipURI As String
        Get
            Return _sipuri
        End Get
        Set(value As String)
            _sipuri = value
            RaisePropertyChanged("SipURI")
        End Set
    End Property
    Private _dtmf As String
    Public Property DTMF As String
        Get
            Return _dtmf
        End Get
        Set(value As String)
            _dtmf = value
            RaisePropertyChanged("DTMF")
        End Set
    End Property
    Public Sub New()
        _actiondescription = "Call a Contact"
    End Sub
    ''' <summary>
    ''' Builds a new endpoint on each call, looking the contact up by SipURI and creating the
    ''' endpoint for that same URI. Errors from the lookup are not caught here.
    ''' </summary>
    Private Function GetEndpoint() As ContactEndpoint
        Return MainViewModel.Current.client.ContactManager.GetContactByUri(SipURI).CreateContactEndpoint(SipURI)
    End Function
    Public Overrides Sub Execute()
        ' Uses IsNullOrEmpty, so a whitespace-only SipURI continues to the lookup, unlike the
        ' whitespace test in ExecuteURLorEXE.
        If String.IsNullOrEmpty(SipURI) Then Return
        ActionLogger.Info($"Execute CallContact Action - {SipURI}")
        ' DTMF is passed as stored, including Nothing.
        MainViewModel.Current.StartCall(GetEndpoint(), Nothing, True, DTMF)
    End Sub
    ''' <summary>
    ''' Overloads the parameterless override, and Implements binds the interface method to it. It
    ''' returns quietly when either the URI or the conversation is missing.
    ''' </summary>
    Public Overloads Sub Execute(cvm As ConversationViewModel) Implements IQASM_Action_Conversation.Execute
        If String.IsNullOrEmpty(SipURI) OrElse cvm Is Nothing Then Return
        ActionLogger.Info($"Execute CallContact Action on a conversation - transfer to {SipURI}")
        cvm.TransferCall(GetEndpoint())
    End Sub
End Class

''' <summary>Turns call forwarding off, to voicemail, or to a custom destination (through UCWA).</summary>
Public Class ChangeCallForwarding
    Inherits LyncAction
    Private _forwardingtype As ForwardingTypeEnum
    Public Property ForwardingType As ForwardingTypeEnum
        Get
            Return _forwardingtype
        End Get
        Set(value As ForwardingTypeEnum)
            _forwardingtype = value
            RaisePropertyChanged("ForwardingType")
        End Set
    End Property
    Private _customdestination As String
    Public Property CustomDestination As String
        Get
            Return _customdestination
        End Get
        Set(value As String)
            _customdestination = value
            RaisePropertyChanged("CustomDestination")
        End Set
    End Property
    Public Sub New()
        _actiondescription = "Change Call Forwarding"
    End Sub
    ''' <summary>
    ''' As an Async Sub, Execute returns at the first Await and callers cannot wait for it. The Try
    ''' must therefore stay around the Await: an exception escaping an Async Sub is raised on the
    ''' synchronization context instead of reaching the caller.
    ''' </summary>
    Public Overrides Async Sub Execute()
        Try
            ActionLogger.Info($"Execute ChangeCallForwarding Action - {ForwardingType} {CustomDestination}")
            ' Nothing in CustomDestination is sent as an empty string, whatever the forwarding
            ' type.
            Dim result = Await UCWAManager.Current.SetMyCallForwarding(ForwardingType, If(CustomDestination, String.Empty))
            ' A Nothing result and an unsuccessful status are handled alike: a warning is logged
            ' and no exception is thrown.
            If result Is Nothing OrElse Not result.IsSuccessStatus Then ActionLogger.Warn($"ChangeCallForwarding: forwarding was not changed to {ForwardingType}.")
        Catch ex As Exception
            ActionLogger.Error(ex, "ChangeCallForwarding failed.")
        End Try
    End Sub
End Class

''' <summary>Publishes the chosen presence; None resets it to the automatic state.</summary>
Public Class ChangePresence
    Inherits LyncAction
    Private _presence As ContactAvailability
    Public Property Presence As ContactAvailability
        Get
            Return _presence
        End Get
        Set(value As ContactAvailability)
            _presence = value
            RaisePropertyChanged("Presence")
        End Set
    End Property
    Public Sub New()
        _actiondescription = "Change Presence"
    End Sub
    Public Overrides Sub Execute()
        ActionLogger.Info($"Execute ChangePresence Action - {Presence}")
        ' Publishes only the availability entry, as a one-item dictionary.
        MainViewModel.Current.SendPublishRequest(New Dictionary(Of PublishableContactInformationType, Object) From {
            {PublishableContactInformationType.Availability, Presence}})
    End Sub
End Class

''' <summary>Starts an IM conversation with the saved participants (separated by ; or ,), subject and first message.</summary>
Public Class SavedConversation
    Inherits LyncAction
    Private _participantlist As String
    Public Property ParticipantList As String
        Get
            Return _participantlist
        End Get
        Set(value As String)
            _participantlist = value
            RaisePropertyChanged("ParticipantList")
        End Set
    End Property
    Private _subject As String
    Public Property Subject As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
            RaisePropertyChanged("Subject")
        End Set
    End Property
    Private _firstmessage As String
    Public Property FirstMessage As String
        Get
            Return _firstmessage
        End Get
        Set(value As String)
            _firstmessage = value
            RaisePropertyChanged("FirstMessage")
        End Set
    End Property
    Public Sub New()
        _actiondescription = "Start a Saved Conversation"
    End Sub
    Public Overrides Async Sub Execute()
        ' Worked example: "a; ,b ;" splits into "a", " " and "b ", with the empty tail removed.
        ' Trimming turns the middle entry into an empty string, which the Where drops, leaving 2
        ' participants. Duplicates are kept.
        Dim participants = If(ParticipantList, String.Empty).Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Trim).Where(Function(p) p.Length > 0).ToList()
        ' With no usable participant, it returns without logging or starting anything.
        If participants.Count = 0 Then Return
        Try
            ActionLogger.Info($"Execute SavedConversation Action - {participants.Count} participants")
            ' Nothing in FirstMessage or Subject becomes an empty string. The Await sits inside
            ' the Try so that a failure is logged rather than escaping this Async Sub.
            Await MainViewModel.Current.StartHtmlIMAsync(participants, If(FirstMessage, String.Empty), If(Subject, String.Empty))
        Catch ex As Exception
            ActionLogger.Error(ex, "SavedConversation failed.")
        End Try
    End Sub
End Class
