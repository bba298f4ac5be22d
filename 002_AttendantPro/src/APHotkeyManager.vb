Imports BondTech.HotKeyManagement.WPF._4
Imports Humanizer

''' <summary>
''' Registers the program's hotkeys and the shortcut menu's hotkeys with the main window's
''' HotKeyManager. Each HotkeyFunction is kept in the setting of the same name ("Shift + Control + F3")
''' and its _IsGlobal flag, and is registered under that name, which ExecuteHotkeyAction matches.
''' </summary>
Public NotInheritable Class APHotkeyManager

    Public Enum HotkeyFunction
        HotkeyAnswer
        HotkeyHold
        HotkeyRetrieve
        HotkeyDisconnect
        HotkeyPark
        HotkeyGrabFocus
        HotkeyTransferBlind
        HotkeyTransferSafe
        HotkeyTransferConsult
        HotkeyTransferIMConsult
        HotkeyTransferAddPerson
        HotkeyTransferParkForIndividual
        HotkeySelectDial
        HotkeyStartStopRecording
        HotkeyRGSSignInAll
        HotkeyRGSSignOutAll
        HotkeyPanelPerson
        HotkeyPanelConversationHistory
    End Enum

    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    Private Shared _current As APHotkeyManager

    Public Shared ReadOnly Property Current As APHotkeyManager
        Get
            If _current Is Nothing Then _current = New APHotkeyManager()
            Return _current
        End Get
    End Property

    ''' <summary>Nothing until Initialize; registrations asked for before then are refused.</summary>
    Public ReadOnly Property HotKeyManager As HotKeyManager

    Public Sub Initialize(win As MainWindow)
        _HotKeyManager = New HotKeyManager(win)
    End Sub

    ''' <summary>False gives the global hotkeys back to Windows and ignores every hotkey until set True again.</summary>
    Public Property Enabled As Boolean
        Get
            Return If(HotKeyManager?.Enabled, False)
        End Get
        Set(value As Boolean)
            If HotKeyManager IsNot Nothing Then HotKeyManager.Enabled = value
        End Set
    End Property

    Public ReadOnly Property HotkeyList As List(Of FeatureHotkey)
        Get
            Return [Enum].GetValues(GetType(HotkeyFunction)).Cast(Of HotkeyFunction).Select(Function(hkf) New FeatureHotkey With {
                .Feature = hkf.ToString.Substring("Hotkey".Length).Humanize(LetterCasing.Title),
                .Hotkey = CStr(My.Settings.GetUserSetting(hkf.ToString)),
                .IsGlobal = CBool(My.Settings.GetUserSetting($"{hkf}_IsGlobal"))}).ToList()
        End Get
    End Property

    Public Function Register_HotKeyFunction(hkf As HotkeyFunction) As Boolean
        Return RegisterHotKey(hkf.ToString, CStr(My.Settings.GetUserSetting(hkf.ToString)), CBool(My.Settings.GetUserSetting($"{hkf}_IsGlobal")))
    End Function

    Public Sub UnRegister_HotKeyFunction(hkf As HotkeyFunction)
        UnRegisterHotkey(hkf.ToString, HotKeyManager.CheckKey.Both)
    End Sub

    Public Sub SaveHotkeyShortcut(hkf As HotkeyFunction, shortcut As String)
        My.Settings.SetUserSetting(hkf.ToString, shortcut)
    End Sub

    ''' <summary>
    ''' An empty shortcut registers nothing. A shortcut that is taken, or that Windows refuses, raises
    ''' the already-registered alert; one that cannot be read raises the failure alert.
    ''' </summary>
    Public Function RegisterHotKey(name As String, shortcut As String, isGlobal As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(shortcut) OrElse HotKeyManager Is Nothing Then Return False
        Try
            Dim modifier As ModifierKeys, key As Key
            If Not HotKeyManager.TryParseShortcut(shortcut, modifier, key) Then
                logger.Warn($"Hotkey {name}: cannot read the shortcut '{shortcut}'.")
                AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New HotKeyRegistrationUnregistrationFailureMessage())
                Return False
            End If
            Dim registered = If(isGlobal, HotKeyManager.AddGlobalHotKey(New GlobalHotKey(name, modifier, key)),
                                          HotKeyManager.AddLocalHotKey(New LocalHotKey(name, modifier, key)))
            If Not registered Then
                logger.Warn($"Hotkey {name}: '{shortcut}' is already in use.")
                AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New HotKeyAlreadyRegisteredMessage(shortcut))
            End If
            Return registered
        Catch ex As Exception
            logger.Error(ex, $"Hotkey {name}: registering '{shortcut}' failed.")
            AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New HotKeyRegistrationUnregistrationFailureMessage())
            Return False
        End Try
    End Function

    Public Sub UnRegisterHotkey(name As String, check As HotKeyManager.CheckKey)
        Try
            HotKeyManager?.RemoveHotKey(name, check)
        Catch ex As Exception
            logger.Error(ex, $"Hotkey {name}: unregistering failed.")
            AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New HotKeyRegistrationUnregistrationFailureMessage())
        End Try
    End Sub

End Class

''' <summary>One program hotkey as the printed hotkey list shows it.</summary>
Public Class FeatureHotkey
    Public Property Feature As String
    Public Property Hotkey As String
    Public Property IsGlobal As Boolean
End Class
