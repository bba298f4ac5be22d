' Supplies the button tooltip text and the contact lookup helpers of the main view model. Each
' tooltip property pairs a localized action label with its hotkey through BuildTooltipForButtons.
' The hotkey is read from My.Settings on every get, so a changed hotkey shows on the next read.
' GetContact resolves a search term either by a direct SIP URI lookup or by a basic search, and
' GetContactAsList wraps its single result for callers that expect a list.
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows

Imports TalsaRen.Model
Imports TalsaRen.Repository

Imports CredentialManagement

Imports Humanizer
Imports LocalizedResources
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports Microsoft.Lync.Model.Delegation
Imports Microsoft.Win32
Imports NAudio.Wave

Imports Nito.AsyncEx.Synchronous

Imports NLog

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Mutable Variables"


#End Region 'Mutable Variables

#Region "Immutable Variables"


#Region "Long Form Variables"

#End Region 'Long Form Variables

#Region "Delegator Property Methods"


#End Region 'Delegator Property Methods

#Region "ProgramaticHotkeyOutput"

    Public ReadOnly Property Park_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._Park, My.Settings.HotkeyPark)
        End Get
    End Property

    Public ReadOnly Property ParkFor_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._ParkFor, My.Settings.HotkeyTransferParkForIndividual)
        End Get
    End Property

    Public ReadOnly Property LyncTransfer_Tooltip As String
        Get
            ' Uses the same blind-transfer hotkey setting as BlindTransfer_Tooltip, so both
            ' buttons show the same key text.
            Return BuildTooltipForButtons(LocalizedStrings._Transfer, My.Settings.HotkeyTransferBlind)
        End Get
    End Property

    Public ReadOnly Property BlindTransfer_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._BlindTransferExplain, My.Settings.HotkeyTransferBlind)
        End Get
    End Property

    Public ReadOnly Property SafeTransfer_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._SafeTransferExplain, My.Settings.HotkeyTransferSafe)
        End Get
    End Property

    Public ReadOnly Property ConsultTransfer_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._ConsultTransferExplain, My.Settings.HotkeyTransferConsult)
        End Get
    End Property

    Public ReadOnly Property IMConsultTransfer_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._IMConsultTransferExplain, My.Settings.HotkeyTransferIMConsult)
        End Get
    End Property

    Public ReadOnly Property AddPerson_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._InviteNewUser, My.Settings.HotkeyTransferAddPerson)
        End Get
    End Property

    Public ReadOnly Property Mute_Tooltip As String
        Get
            ' The hotkey here is a fixed literal rather than a setting, so this tooltip always
            ' carries the parenthesised key.
            Return BuildTooltipForButtons(LocalizedStrings._Mute, "Win+F4")
        End Get
    End Property

    Public ReadOnly Property Disconnect_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._Disconnect, My.Settings.HotkeyDisconnect)
        End Get
    End Property

    Public ReadOnly Property PanelContacts_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._Contacts, My.Settings.HotkeyPanelPerson)
        End Get
    End Property

    Public ReadOnly Property PanelHistory_Tooltip As String
        Get
            Return BuildTooltipForButtons(LocalizedStrings._History, My.Settings.HotkeyPanelConversationHistory)
        End Get
    End Property

    Private Function BuildTooltipForButtons(action As String, hotkey As String) As String
        ' Appends the hotkey in parentheses only when it is non-empty. For example, action "Park"
        ' with hotkey "Ctrl+P" gives "Park (Ctrl+P)", while a Nothing or empty hotkey gives just
        ' "Park" with no trailing space.
        Return $"{action}{If(String.IsNullOrEmpty(hotkey), String.Empty, $" ({hotkey})")}"
    End Function


#End Region 'ProgramaticHotkeyOutput


#End Region 'Immutable Variables

#Region "Mutable Properties"

#End Region 'Mutable Properties

#Region "My Event Subs"



#End Region 'My Event Subs

#Region "Notification Chain"


#End Region 'Notification Chain
#Region "Old Commands"


#End Region 'Old Commands

#Region "New Commands"

#End Region 'New Commands

#Region "Comand Delegate Methods"

#End Region 'Comand Delegate Methods

#Region "ATWork Methods"

    ''' <summary>
    ''' Returns Nothing rather than an empty list when no contact is found, so callers must check
    ''' for Nothing before enumerating. A found contact yields a one-element list.
    ''' </summary>
    Friend Async Function GetContactAsList(searchterm As String) As Task(Of List(Of ContactViewModel))
        Dim contact As ContactViewModel = Await GetContact(searchterm)
        If contact Is Nothing Then Return Nothing
        Return New List(Of ContactViewModel) From {contact}

    End Function

    Friend Async Function GetContact(searchterm As String) As Task(Of ContactViewModel)
        Dim contact As ContactViewModel = Nothing
        ' Nothing, empty or whitespace-only terms end the lookup at once, without touching the
        ' client or the search.
        If String.IsNullOrWhiteSpace(searchterm) Then
            Return Nothing
        End If
        ' The prefix check lowercases the term first, so "SIP:" and "Sip:" also take the direct
        ' URI path. The term is passed on with its original casing.
        If searchterm.ToLower.StartsWith("sip:") Then
            Dim retcon As Contact = Nothing

            Try

                ' The null-conditional chain yields Nothing when the client or its contact manager
                ' is absent. The empty Catch turns any lookup exception into Nothing as well, so a
                ' failed URI lookup returns Nothing instead of throwing.
                retcon = client?.ContactManager?.GetContactByUri(searchterm)
            Catch ex As Exception

            End Try


            If retcon IsNot Nothing Then
                contact = New ContactViewModel(retcon, Me)
            End If


        Else


            ' Any term without the SIP prefix, such as a display name, goes to the basic
            ' single-contact search instead.
            contact = Await SearchForSingleContactBasic(searchterm)


        End If
        Return contact

    End Function

#End Region 'ATWork Methods



End Class 'MainViewModel
