Imports System.Collections.ObjectModel
Imports Microsoft.Lync.Model
Imports NLog

Public NotInheritable Class ChangeRemoteUserPresence
    Public Enum PresenceOptions
        ''' <summary>Back to the presence the user's client works out by itself.</summary>
        Reset
    End Enum
End Class

''' <summary>
''' Changes other users' presence and note through the bot at the BotSipAddress setting: each
''' change goes to the bot as an IM "SetPresence {uri} {availability|Reset}" or
''' "SetNote {uri} {note}", and the bot's IMs back are its replies, kept in RemoteCommands rather
''' than shown in the chat.
''' </summary>
Public NotInheritable Class RemoteCommandManager
    Inherits ObservableObject

    Private Shared ReadOnly logger As Logger = LogManager.GetCurrentClassLogger()
    Public Shared ReadOnly Property Current As New RemoteCommandManager

    ''' <summary>The commands sent and the bot's replies, oldest first.</summary>
    Public ReadOnly Property RemoteCommands As New ObservableCollection(Of String)

    Private Sub New()
    End Sub

    Public Sub ChangeRemoteUsersNote(uri As String, note As String)
        SendToBot($"SetNote {uri} {note}")
    End Sub

    Public Sub ChangeRemoteUsersPresence(uri As String, availability As ContactAvailability)
        SendToBot($"SetPresence {uri} {availability}")
    End Sub

    Public Sub ChangeRemoteUsersPresence(uri As String, presence As ChangeRemoteUserPresence.PresenceOptions)
        SendToBot($"SetPresence {uri} {presence}")
    End Sub

    Private Sub SendToBot(command As String)
        Dim bot = My.Settings.BotSipAddress
        If String.IsNullOrWhiteSpace(bot) Then
            logger.Warn("Remote command not sent, no bot address is set: {0}", command)
            Exit Sub
        End If
        logger.Info("Remote command to {0}: {1}", bot, command)
        RemoteCommands.Add(command)
        Call MainViewModel.Current.StartHtmlIMAsync({bot}, Net.WebUtility.HtmlEncode(command), "Remote command", True)
    End Sub

    ''' <summary>
    ''' True when the IM came from the bot, which makes it a reply to a remote command: it is kept
    ''' here and not shown in the chat. Without a bot address, or from anyone else, False.
    ''' </summary>
    Public Function ProcessRemoteCommand(message As String, Optional fromUri As String = Nothing) As Boolean
        Dim bot = My.Settings.BotSipAddress
        If String.IsNullOrWhiteSpace(bot) OrElse String.IsNullOrWhiteSpace(fromUri) Then Return False
        If Not String.Equals(HelperFunctions.RemoveSipProtocolFromString(fromUri), HelperFunctions.RemoveSipProtocolFromString(bot), StringComparison.OrdinalIgnoreCase) Then Return False
        logger.Info("Remote command reply from {0}: {1}", bot, message)
        If Application.Current Is Nothing Then RemoteCommands.Add(message) Else Application.Current.Dispatcher.Invoke(Sub() RemoteCommands.Add(message))
        Return True
    End Function
End Class
