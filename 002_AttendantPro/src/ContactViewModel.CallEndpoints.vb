' Exposes a contact's IM, video and call commands plus per-type call tooltips, all derived from
' the Endpoints list of ContactEndpointViewModel items. GetContactEndpoint is the single selection
' rule: StartCall and every tooltip getter go through it, so a tooltip names the same endpoint
' that a call of that type would dial. Each command and tooltip getter first registers, through
' myNotificationChainManager, that its value depends on Endpoints, and only then builds its
' result. Calls and video are handed to _mvm, and most command paths catch exceptions and log them
' through LogContactToNLog.
Imports System.Collections.Immutable
Imports System.Windows.Input
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports NLog

Partial Public Class ContactViewModel
    Inherits ObservableObject

#Region "NotificationChainManagers"

#End Region

    ''' <summary>
    ''' Enabled only when at least one endpoint is a SIP address; any exception, including the one
    ''' LINQ raises when Endpoints is Nothing, turns into False so the button is simply disabled.
    ''' </summary>
    Private Function CanStartIMExecute() As Boolean
        Dim result As Boolean = False
        Try
            result = (From contactep In Endpoints Where contactep.IsSipAddress = True).Count > 0
        Catch ex As Exception
            Return False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' A fresh RelayCommand is returned on every read, pairing StartIMExecute with the SIP-address
    ''' check above.
    ''' </summary>
    Public ReadOnly Property StartIM As ICommand
        Get
            myNotificationChainManager.CreateOrGet("StartIM").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return New MicroMvvm.RelayCommand(AddressOf StartIMExecute, AddressOf CanStartIMExecute)
        End Get
    End Property

    ''' <summary>
    ''' Walks Endpoints in list order and starts video with the first SIP endpoint only; Exit For
    ''' keeps several SIP endpoints from starting several sessions. Exceptions are logged as errors
    ''' and not rethrown.
    ''' </summary>
    Private Sub StartVideoExecute()
        Try
            For Each endpointItem In Endpoints
                If endpointItem.IsSipAddress Then
                    LogUserAction($"{NameOf(StartVideoExecute)} - {endpointItem.Uri}")
                    _mvm.StartVideoAsync(endpointItem.Uri)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartVideoExecute)} Exception.", LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same SIP-address rule as CanStartIMExecute, so IM and video are enabled or disabled
    ''' together.
    ''' </summary>
    Private Function CanStartVideoExecute() As Boolean
        Dim result As Boolean = False
        Try
            result = (From contactep In Endpoints Where contactep.IsSipAddress = True).Count > 0
        Catch ex As Exception
            Return False
        End Try
        Return result
    End Function

    Public ReadOnly Property StartVideo As ICommand
        Get
            myNotificationChainManager.CreateOrGet("StartVideo").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return New MicroMvvm.RelayCommand(AddressOf StartVideoExecute, AddressOf CanStartVideoExecute)
        End Get
    End Property

    ''' <summary>
    ''' The argument arrives as Object from the command parameter; anything that is not a
    ''' ContactEndpoint, including Nothing, is ignored without logging.
    ''' </summary>
    Private Sub StartEndpointCallExecute(ce As Object)
        Dim ceTyped As ContactEndpoint = TryCast(ce, ContactEndpoint)
        If ceTyped IsNot Nothing Then
            LogUserAction($"{NameOf(StartEndpointCallExecute)} - {ceTyped.Uri}.")
            _mvm.StartCall(ceTyped, Me, True, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Always enabled; the type check happens inside the execute method instead.
    ''' </summary>
    Private Function CanStartEndpointCallExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property StartEndpointCall As ICommand
        Get
            Return New MicroMvvm.RelayCommand(Of Object)(AddressOf StartEndpointCallExecute, AddressOf CanStartEndpointCallExecute)
        End Get
    End Property

    ''' <summary>
    ''' If GetContactEndpoint finds no endpoint for CallType, the method returns quietly with
    ''' nothing logged or dialed.
    ''' </summary>
    Sub StartCall(CallType As ContactCallType)
        Try

            Dim endpoint As ContactEndpoint = GetContactEndpoint(CallType)
            If endpoint IsNot Nothing Then
                LogContactToNLog($"{NameOf(StartCall)} {NameOf(CallType)}: {CallType.ToString}  EndpointUri:{endpoint?.Uri}", LogLevel.Info, LoggingHelper.LogSource.Sub)
                _mvm.StartCall(endpoint, Me, True, String.Empty)
            End If

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartCall)} Exception.", LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Smart needs only a non-empty list, because GetContactEndpoint falls back to the first
    ''' endpoint for Smart; every other type needs an endpoint whose GetEndpointType equals
    ''' CallType. A Nothing list yields False.
    ''' </summary>
    Function CanStartCallExecute(CallType As ContactCallType) As Boolean
        Dim result As Boolean = False
        Try
            If Endpoints IsNot Nothing Then
                If CallType = ContactCallType.Smart Then
                    result = Endpoints.Count > 0
                Else
                    result = (From contactep In Endpoints Where contactep.GetEndpointType = CallType).Count > 0
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return result
    End Function

    Function GetContactEndpoint(CallType As ContactCallType) As ContactEndpoint
        Dim defaultCep As ContactEndpointViewModel = Nothing
        If Endpoints IsNot Nothing Then
            If CallType = ContactCallType.Smart Then
                ' Example: for [Mobile, Work, Lync] the loop below returns Lync; for [Mobile,
                ' Home] no preferred type matches, so index 0 (Mobile) is used. A single endpoint
                ' is taken whatever its type, and an empty list matches no case and leaves
                ' Nothing.
                Select Case Endpoints?.Count
                    Case 1
                        defaultCep = Endpoints?(0)
                    Case Is > 1
                        ' Preference order is Lync, then Work, then Other; Mobile, Home and
                        ' Voicemail are reached only through the index-0 fallback.
                        For Each ccType In {ContactCallType.Lync, ContactCallType.Work, ContactCallType.Other}
                            defaultCep = Endpoints?.FirstOrDefault(Function(contactep) contactep.GetEndpointType = ccType)
                            If defaultCep IsNot Nothing Then
                                Exit For
                            End If
                        Next
                        If defaultCep Is Nothing Then
                            defaultCep = Endpoints?(0)
                        End If
                End Select
            Else
                ' For a specific type, the first matching endpoint in list order wins.
                defaultCep = Endpoints.Where(Function(contactep) contactep.GetEndpointType = CallType).FirstOrDefault
            End If
        End If
        ' Unwraps the view model to its underlying ContactEndpoint, or Nothing when no endpoint
        ' was chosen.
        Return If(defaultCep Is Nothing, Nothing, defaultCep.ContactEndpoint)

    End Function

    ''' <summary>
    ''' Maps this view model's call types onto the Lync ContactEndpointType values; Smart and any
    ''' unlisted value fall through to Invalid.
    ''' </summary>
    Private Function TranslateCallTypes(CallType As ContactCallType) As ContactEndpointType

        Select Case CallType
            Case ContactCallType.Lync
                Return ContactEndpointType.Lync
            Case ContactCallType.Work
                Return ContactEndpointType.WorkPhone
            Case ContactCallType.Mobile
                Return ContactEndpointType.MobilePhone
            Case ContactCallType.Voicemail
                Return ContactEndpointType.VoiceMail
            Case ContactCallType.Other
                Return ContactEndpointType.OtherPhone
            Case ContactCallType.Home
                Return ContactEndpointType.HomePhone
            Case Else
                Return ContactEndpointType.Invalid
        End Select
    End Function

    Public ReadOnly Property CallLyncTooltip As String

        Get
            myNotificationChainManager.CreateOrGet("CallLyncTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            ' When the contact has no Lync endpoint, Nothing is what gets passed to the converter.
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Lync))
        End Get

    End Property

    Public ReadOnly Property CallWorkTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("CallWorkTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Work))
        End Get
    End Property

    Public ReadOnly Property CallMobileTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("CallMobileTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Mobile))
        End Get
    End Property

    Public ReadOnly Property CallVoicemailTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("CallVoicemailTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Voicemail))
        End Get
    End Property

    Public ReadOnly Property CallOtherTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("CallOtherTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Other))
        End Get
    End Property

    Public ReadOnly Property CallHomeTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("CallHomeTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Home))
        End Get
    End Property
    ''' <summary>
    ''' Follows the same Smart preference as StartCall(Smart), so the tooltip shows the endpoint
    ''' that would actually be dialed.
    ''' </summary>
    Public ReadOnly Property SmartCallTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("SmartCallTooltip").Configure(Function(cn) cn.On(Of IImmutableList(Of ContactEndpointViewModel))(Function() Endpoints)).Finish()
            Return LyncHelpers.ConvertEndpointUriToFriendlyUri(GetContactEndpoint(ContactCallType.Smart))
        End Get
    End Property

End Class
