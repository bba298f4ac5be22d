' Drives the settings window: it wires every named hotkey editor to APHotkeyManager and the
' per-shortcut editor to ShortcutManager, inserts template placeholders at the caret, prints the
' hotkey list, passes the password to the view model and opens a CRM sign-in dialog.
' APHotkeyManager is disabled at the end of Loaded and re-enabled on Closed, after the selected
' public and personal contact folders are saved through EWSManager. Every feature hotkey takes the
' same path. Capturing a shortcut saves it, unregisters the function and registers it again.
' Clearing the text saves an empty shortcut and unregisters it. Toggling the editor's checkbox
' re-registers the function from what the manager already stores.
Imports System.Windows
Imports System.Windows.Controls
Imports BondTech.HotKeyManagement.WPF._4
Imports Microsoft.Lync.Model

''' <summary>
''' Expects its DataContext to be a SettingsWindowViewModel for the folder lists, while the password
''' handler reaches the view model's SecurePassword member only through late binding.
''' </summary>
Public Class SettingsWindow

    ''' <summary>
    ''' Runs after the window has closed; both folder selections are saved before hotkeys are
    ''' switched back on, and re-enabling here pairs with the disable at the end of
    ''' SettingsWindow_Loaded, so the manager is off for exactly the time the window is open.
    ''' </summary>
    Private Sub SettingsWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        SaveCheckedPFFolders()
        SaveCheckedPersonalContactFolders()
        APHotkeyManager.Current.Enabled = True
    End Sub

    Private Sub SaveCheckedPFFolders()
        ' The selection is read from PFList.Result only after IsCompleted is true, so if the
        ' public folder list had not finished loading when the window closed, no selection is
        ' saved for it.
        If DirectCast(DataContext, SettingsWindowViewModel).PFList.IsCompleted Then
            EWSManager.Current.SaveSelectedPFFolders(DirectCast(DataContext, SettingsWindowViewModel).PFList.Result)
        End If
    End Sub

    Private Sub SaveCheckedPersonalContactFolders()
        ' Same completion guard as the public folder list: personal contact folders that never
        ' finished loading leave their saved selection untouched.
        If DirectCast(DataContext, SettingsWindowViewModel).PersonalContactFolderList.IsCompleted Then
            EWSManager.Current.SaveSelectedPersonalContactFolders(DirectCast(DataContext, SettingsWindowViewModel).PersonalContactFolderList.Result)
        End If
    End Sub

    ''' <summary>
    ''' Attaches four handlers to each named editor: HotKeyIsSet on its HKC stores and registers a
    ''' captured shortcut, TextChanged catches the box being cleared, and IGH's Checked and
    ''' Unchecked share one handler that re-registers the function; the disable of the manager comes
    ''' only after all of them are attached.
    ''' </summary>
    Private Sub SettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        AddHandler hk_answer.HKC.HotKeyIsSet, AddressOf Set_hkAnswer
        AddHandler hk_answer.HKC.TextChanged, AddressOf Remove_hkAnswer
        AddHandler hk_answer.IGH.Checked, AddressOf hkAnswer_Checked
        AddHandler hk_answer.IGH.Unchecked, AddressOf hkAnswer_Checked

        AddHandler hk_hold.HKC.HotKeyIsSet, AddressOf Set_hkHold
        AddHandler hk_hold.HKC.TextChanged, AddressOf Remove_hkHold
        AddHandler hk_hold.IGH.Checked, AddressOf hkhold_Checked
        AddHandler hk_hold.IGH.Unchecked, AddressOf hkhold_Checked

        AddHandler hk_retrieve.HKC.HotKeyIsSet, AddressOf Set_hkRetrieve
        AddHandler hk_retrieve.HKC.TextChanged, AddressOf Remove_hkRetrieve
        AddHandler hk_retrieve.IGH.Checked, AddressOf hkretrieve_Checked
        AddHandler hk_retrieve.IGH.Unchecked, AddressOf hkretrieve_Checked

        AddHandler hk_disconnect.HKC.HotKeyIsSet, AddressOf Set_hkDisconnect
        AddHandler hk_disconnect.HKC.TextChanged, AddressOf Remove_hkDisconnect
        AddHandler hk_disconnect.IGH.Checked, AddressOf hkdisconnect_Checked
        AddHandler hk_disconnect.IGH.Unchecked, AddressOf hkdisconnect_Checked

        AddHandler hk_park.HKC.HotKeyIsSet, AddressOf Set_hkPark
        AddHandler hk_park.HKC.TextChanged, AddressOf Remove_hkPark
        AddHandler hk_park.IGH.Checked, AddressOf hkpark_Checked
        AddHandler hk_park.IGH.Unchecked, AddressOf hkpark_Checked

        AddHandler hk_grabfocus.HKC.HotKeyIsSet, AddressOf Set_hkGrabFocus
        AddHandler hk_grabfocus.HKC.TextChanged, AddressOf Remove_hkGrabFocus
        AddHandler hk_grabfocus.IGH.Checked, AddressOf hkgrabfocus_Checked
        AddHandler hk_grabfocus.IGH.Unchecked, AddressOf hkgrabfocus_Checked

        AddHandler hk_transfer_blind.HKC.HotKeyIsSet, AddressOf Set_hktransfer_blind
        AddHandler hk_transfer_blind.HKC.TextChanged, AddressOf Remove_hktransfer_blind
        AddHandler hk_transfer_blind.IGH.Checked, AddressOf hktransfer_blind_Checked
        AddHandler hk_transfer_blind.IGH.Unchecked, AddressOf hktransfer_blind_Checked

        AddHandler hk_transfer_safe.HKC.HotKeyIsSet, AddressOf Set_hktransfer_safe
        AddHandler hk_transfer_safe.HKC.TextChanged, AddressOf Remove_hktransfer_safe
        AddHandler hk_transfer_safe.IGH.Checked, AddressOf hktransfer_safe_Checked
        AddHandler hk_transfer_safe.IGH.Unchecked, AddressOf hktransfer_safe_Checked

        AddHandler hk_transfer_consult.HKC.HotKeyIsSet, AddressOf Set_hktransfer_consult
        AddHandler hk_transfer_consult.HKC.TextChanged, AddressOf Remove_hktransfer_consult
        AddHandler hk_transfer_consult.IGH.Checked, AddressOf hktransfer_consult_Checked
        AddHandler hk_transfer_consult.IGH.Unchecked, AddressOf hktransfer_consult_Checked

        AddHandler hk_transfer_imconsult.HKC.HotKeyIsSet, AddressOf Set_hktransfer_imconsult
        AddHandler hk_transfer_imconsult.HKC.TextChanged, AddressOf Remove_hktransfer_imconsult
        AddHandler hk_transfer_imconsult.IGH.Checked, AddressOf hktransfer_imconsult_Checked
        AddHandler hk_transfer_imconsult.IGH.Unchecked, AddressOf hktransfer_imconsult_Checked

        AddHandler hk_transfer_add.HKC.HotKeyIsSet, AddressOf Set_hktransfer_add
        AddHandler hk_transfer_add.HKC.TextChanged, AddressOf Remove_hktransfer_add
        AddHandler hk_transfer_add.IGH.Checked, AddressOf hktransfer_add_Checked
        AddHandler hk_transfer_add.IGH.Unchecked, AddressOf hktransfer_add_Checked

        ' The TextChanged handler for this editor is named Remove_hktransfer_individual, yet it
        ' clears HotkeyTransferParkForIndividual like the other handlers wired here.
        AddHandler hk_transfer_parkforindividual.HKC.HotKeyIsSet, AddressOf Set_hktransfer_parkforindividual
        AddHandler hk_transfer_parkforindividual.HKC.TextChanged, AddressOf Remove_hktransfer_individual
        AddHandler hk_transfer_parkforindividual.IGH.Checked, AddressOf hktransfer_parkforindividual_Checked
        AddHandler hk_transfer_parkforindividual.IGH.Unchecked, AddressOf hktransfer_parkforindividual_Checked

        AddHandler hk_selectdial.HKC.HotKeyIsSet, AddressOf Set_hkselectdial
        AddHandler hk_selectdial.HKC.TextChanged, AddressOf Remove_hkselectdial
        AddHandler hk_selectdial.IGH.Checked, AddressOf hkselectdial_Checked
        AddHandler hk_selectdial.IGH.Unchecked, AddressOf hkselectdial_Checked

        AddHandler hk_startstoprecording.HKC.HotKeyIsSet, AddressOf Set_hkstartstoprecording
        AddHandler hk_startstoprecording.HKC.TextChanged, AddressOf Remove_hkstartstoprecording
        AddHandler hk_startstoprecording.IGH.Checked, AddressOf hkstartstoprecording_Checked
        AddHandler hk_startstoprecording.IGH.Unchecked, AddressOf hkstartstoprecording_Checked

        AddHandler hk_rgssigninall.HKC.HotKeyIsSet, AddressOf Set_hkrgssigninall
        AddHandler hk_rgssigninall.HKC.TextChanged, AddressOf Remove_hkrgssigninall
        AddHandler hk_rgssigninall.IGH.Checked, AddressOf hkrgssigninall_Checked
        AddHandler hk_rgssigninall.IGH.Unchecked, AddressOf hkrgssigninall_Checked

        AddHandler hk_rgssignoutall.HKC.HotKeyIsSet, AddressOf Set_hkrgssignoutall
        AddHandler hk_rgssignoutall.HKC.TextChanged, AddressOf Remove_hkrgssignoutall
        AddHandler hk_rgssignoutall.IGH.Checked, AddressOf hkrgssignoutall_Checked
        AddHandler hk_rgssignoutall.IGH.Unchecked, AddressOf hkrgssignoutall_Checked

        AddHandler hk_SwitchPanelPerson.HKC.HotKeyIsSet, AddressOf Set_hkSwitchPanelPerson
        AddHandler hk_SwitchPanelPerson.HKC.TextChanged, AddressOf Remove_hkSwitchPanelPerson
        AddHandler hk_SwitchPanelPerson.IGH.Checked, AddressOf hkSwitchPanelPerson_Checked
        AddHandler hk_SwitchPanelPerson.IGH.Unchecked, AddressOf hkSwitchPanelPerson_Checked

        AddHandler hk_SwitchPanelConvHist.HKC.HotKeyIsSet, AddressOf Set_hkSwitchPanelConvHist
        AddHandler hk_SwitchPanelConvHist.HKC.TextChanged, AddressOf Remove_hkSwitchPanelConvHist
        AddHandler hk_SwitchPanelConvHist.IGH.Checked, AddressOf hkSwitchPanelConvHist_Checked
        AddHandler hk_SwitchPanelConvHist.IGH.Unchecked, AddressOf hkSwitchPanelConvHist_Checked

        ' Unlike the feature editors above, these handlers name no fixed function; each finds the
        ' LyncShortcut_ShortcutMenu to act on by walking DataContext from the sender, and
        ' registers through ShortcutManager instead of APHotkeyManager.
        AddHandler hk_ShortcutHotkey.HKC.HotKeyIsSet, AddressOf Set_hkshortcuthotkey
        AddHandler hk_ShortcutHotkey.HKC.TextChanged, AddressOf Remove_hkshortcuthotkey
        AddHandler hk_ShortcutHotkey.IGH.Checked, AddressOf hkshortcuthotkey_Checked
        AddHandler hk_ShortcutHotkey.IGH.Unchecked, AddressOf hkshortcuthotkey_Checked

        ' Keeps the feature hotkeys switched off while shortcuts are edited in this window; the
        ' Closed handler turns them back on.
        APHotkeyManager.Current.Enabled = False
    End Sub

#Region "Hotkeys"
    ''' <summary>
    ''' Handles a freshly captured shortcut. The setting is persisted first, then the function's
    ''' current registration is released before the new one is attempted. The stored value stays
    ''' even if registration fails; only hkea.Cancel reports that failure back to the capture
    ''' control.
    ''' </summary>
    Private Sub SaveHotkey(ByVal hkf As APHotkeyManager.HotkeyFunction, ByVal hkea As HotKeyIsSetEventArgs)
        SaveHotkeySetting(hkf, hkea.Shortcut)
        UnRegisterHotKey(hkf)
        RegisterHotKey(hkf, hkea)
    End Sub
    ''' <summary>
    ''' Clearing path: stores the given shortcut (every caller passes String.Empty) and unregisters
    ''' without registering again, so the function is left with no active hotkey.
    ''' </summary>
    Private Sub RemoveHotKey(ByVal hkf As APHotkeyManager.HotkeyFunction, ByVal Shortcut As String)
        SaveHotkeySetting(hkf, Shortcut)
        UnRegisterHotKey(hkf)
    End Sub
    ''' <summary>
    ''' Re-registers a function from whatever APHotkeyManager now holds for it, after its checkbox
    ''' toggles; the old registration is released first, and the Boolean result of registering is
    ''' not checked here.
    ''' </summary>
    Private Sub Switch_GlobalLocal_Hotkey(ByVal hkf As APHotkeyManager.HotkeyFunction)
        UnRegisterHotKey(hkf)
        RegisterHotKey(hkf)
    End Sub
    ''' <summary>
    ''' Every write of a feature hotkey passes through here, either a newly captured shortcut or
    ''' String.Empty for a cleared one.
    ''' </summary>
    Private Sub SaveHotkeySetting(ByVal hkf As APHotkeyManager.HotkeyFunction, ByVal Shortcut As String)
        APHotkeyManager.Current.SaveHotkeyShortcut(hkf, Shortcut)
    End Sub
    ''' <summary>
    ''' Register_HotKeyFunction receives only the function, so it must take the shortcut from
    ''' APHotkeyManager's own state, which is why SaveHotkey saves before calling this; a False
    ''' result sets hkea.Cancel to True so the HotKeyControl learns the shortcut was not accepted.
    ''' </summary>
    Private Sub RegisterHotKey(ByVal hkf As APHotkeyManager.HotkeyFunction, ByVal hkea As HotKeyIsSetEventArgs)
        Dim HotkeyRegisteredSuccessful As Boolean = APHotkeyManager.Current.Register_HotKeyFunction(hkf)
        hkea.Cancel = Not HotkeyRegisteredSuccessful
    End Sub
    ''' <summary>
    ''' Overload for re-registration when there is no HotKeyIsSetEventArgs to cancel; the Boolean
    ''' result is discarded.
    ''' </summary>
    Private Sub RegisterHotKey(ByVal hkf As APHotkeyManager.HotkeyFunction)
        APHotkeyManager.Current.Register_HotKeyFunction(hkf)
    End Sub
    Private Sub UnRegisterHotKey(ByVal hkf As APHotkeyManager.HotkeyFunction)
        APHotkeyManager.Current.UnRegister_HotKeyFunction(hkf)
    End Sub
    ''' <summary>
    ''' Each Set_ handler below only maps one editor's HotKeyIsSet to its HotkeyFunction value and
    ''' shares SaveHotkey. A new function needs a Set_, a Remove_ and a _Checked handler plus four
    ''' AddHandler lines in SettingsWindow_Loaded.
    ''' </summary>
    Private Sub Set_hkAnswer(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyAnswer, e)
    End Sub
    Private Sub Set_hkHold(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyHold, e)
    End Sub
    Private Sub Set_hkRetrieve(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyRetrieve, e)
    End Sub
    Private Sub Set_hkDisconnect(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyDisconnect, e)
    End Sub
    Private Sub Set_hkPark(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyPark, e)
    End Sub
    Private Sub Set_hkGrabFocus(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyGrabFocus, e)
    End Sub
    Private Sub Set_hktransfer_blind(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferBlind, e)
    End Sub
    Private Sub Set_hktransfer_safe(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferSafe, e)
    End Sub
    Private Sub Set_hktransfer_consult(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferConsult, e)
    End Sub
    Private Sub Set_hktransfer_imconsult(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferIMConsult, e)
    End Sub
    Private Sub Set_hktransfer_add(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferAddPerson, e)
    End Sub
    Private Sub Set_hktransfer_parkforindividual(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferParkForIndividual, e)
    End Sub
    Private Sub Set_hkselectdial(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeySelectDial, e)
    End Sub
    Private Sub Set_hkstartstoprecording(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyStartStopRecording, e)
    End Sub
    Private Sub Set_hkrgssigninall(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyRGSSignInAll, e)
    End Sub
    Private Sub Set_hkrgssignoutall(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyRGSSignOutAll, e)
    End Sub
    Private Sub Set_hkSwitchPanelPerson(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyPanelPerson, e)
    End Sub
    Private Sub Set_hkSwitchPanelConvHist(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)
        SaveHotkey(APHotkeyManager.HotkeyFunction.HotkeyPanelConversationHistory, e)
    End Sub
    ''' <summary>
    ''' The sender is the editor's HotKeyControl; its DataContext is the APHotkeyControl editor, and
    ''' that editor's DataContext is the LyncShortcut_ShortcutMenu being edited, so one handler
    ''' serves whichever shortcut the editor is bound to.
    ''' </summary>
    Private Sub Set_hkshortcuthotkey(ByVal sender As Object, ByVal e As HotKeyIsSetEventArgs)

        Dim hkc = DirectCast(sender, HotKeyControl)
        Dim hotkeyEditor = DirectCast(hkc.DataContext, APHotkeyControl)
        Dim shortcut = DirectCast(hotkeyEditor.DataContext, LyncShortcut_ShortcutMenu)

        ' An editor bound to no shortcut leaves nothing to register. Otherwise the captured text
        ' is stored on the shortcut before registering, because RegisterShortcutHotkey gets only
        ' the shortcut object. A False result sets e.Cancel, as SaveHotkey does for feature
        ' hotkeys.
        If shortcut IsNot Nothing Then
            shortcut.Hotkey = e.Shortcut
            ShortcutManager.Current.UnregisterShortcutHotkey(shortcut)
            e.Cancel = Not ShortcutManager.Current.RegisterShortcutHotkey(shortcut)
        End If

    End Sub

    ''' <summary>
    ''' Fires on every text change but acts only when the box is empty or whitespace, meaning the
    ''' user cleared it; non-empty text is left to the HotKeyIsSet handler. sender is typed Object,
    ''' so .Text is resolved by late binding at run time, and the same holds in each Remove_ handler
    ''' below.
    ''' </summary>
    Private Sub Remove_hkAnswer(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyAnswer, String.Empty)
    End Sub
    Private Sub Remove_hkHold(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyHold, String.Empty)
    End Sub
    Private Sub Remove_hkRetrieve(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyRetrieve, String.Empty)
    End Sub
    Private Sub Remove_hkDisconnect(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyDisconnect, String.Empty)
    End Sub
    Private Sub Remove_hkPark(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyPark, String.Empty)
    End Sub
    Private Sub Remove_hkGrabFocus(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyGrabFocus, String.Empty)
    End Sub
    Private Sub Remove_hktransfer_blind(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyTransferBlind, String.Empty)
    End Sub
    Private Sub Remove_hktransfer_safe(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyTransferSafe, String.Empty)
    End Sub
    Private Sub Remove_hktransfer_consult(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyTransferConsult, String.Empty)
    End Sub
    Private Sub Remove_hktransfer_imconsult(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyTransferIMConsult, String.Empty)
    End Sub
    Private Sub Remove_hktransfer_add(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyTransferAddPerson, String.Empty)
    End Sub
    ''' <summary>
    ''' Despite its shorter name, this clears HotkeyTransferParkForIndividual; SettingsWindow_Loaded
    ''' wires it to hk_transfer_parkforindividual.
    ''' </summary>
    Private Sub Remove_hktransfer_individual(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyTransferParkForIndividual, String.Empty)
    End Sub
    Private Sub Remove_hkselectdial(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeySelectDial, String.Empty)
    End Sub
    Private Sub Remove_hkstartstoprecording(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyStartStopRecording, String.Empty)
    End Sub
    Private Sub Remove_hkrgssigninall(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyRGSSignInAll, String.Empty)
    End Sub
    Private Sub Remove_hkrgssignoutall(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyRGSSignOutAll, String.Empty)
    End Sub
    Private Sub Remove_hkSwitchPanelPerson(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyPanelPerson, String.Empty)
    End Sub
    Private Sub Remove_hkSwitchPanelConvHist(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then RemoveHotKey(APHotkeyManager.HotkeyFunction.HotkeyPanelConversationHistory, String.Empty)
    End Sub
    ''' <summary>
    ''' Uses the same DataContext chain as Set_hkshortcuthotkey; on clearing, the shortcut's Hotkey
    ''' is blanked on the object itself and its registration dropped, with no separate settings call
    ''' as the feature hotkeys have.
    ''' </summary>
    Private Sub Remove_hkshortcuthotkey(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(sender.Text) Then

            Dim hkc = DirectCast(sender, HotKeyControl)
            Dim hotkeyEditor = DirectCast(hkc.DataContext, APHotkeyControl)
            Dim shortcut = DirectCast(hotkeyEditor.DataContext, LyncShortcut_ShortcutMenu)
            If shortcut IsNot Nothing Then
                shortcut.Hotkey = String.Empty
                ShortcutManager.Current.UnregisterShortcutHotkey(shortcut)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shared by Checked and Unchecked, so toggling either way re-registers the function. An editor
    ''' with no shortcut text is skipped because there is nothing to register; this test uses
    ''' IsNullOrEmpty, while the Remove_ handlers use IsNullOrWhiteSpace.
    ''' </summary>
    Private Sub hkAnswer_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_answer.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyAnswer)
        End If
    End Sub
    Private Sub hkhold_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_hold.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyHold)
        End If
    End Sub
    Private Sub hkretrieve_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_retrieve.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyRetrieve)
        End If
    End Sub
    Private Sub hkdisconnect_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_disconnect.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyDisconnect)
        End If
    End Sub
    Private Sub hkpark_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_park.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyPark)
        End If
    End Sub
    Private Sub hkgrabfocus_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_grabfocus.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyGrabFocus)
        End If
    End Sub
    Private Sub hktransfer_blind_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_transfer_blind.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferBlind)
        End If
    End Sub
    Private Sub hktransfer_safe_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_transfer_safe.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferSafe)
        End If
    End Sub
    Private Sub hktransfer_consult_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_transfer_consult.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferConsult)
        End If
    End Sub
    Private Sub hktransfer_imconsult_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_transfer_imconsult.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferIMConsult)
        End If
    End Sub
    Private Sub hktransfer_add_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_transfer_add.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferAddPerson)
        End If
    End Sub
    Private Sub hktransfer_parkforindividual_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_transfer_parkforindividual.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyTransferParkForIndividual)
        End If
    End Sub
    Private Sub hkselectdial_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_selectdial.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeySelectDial)
        End If
    End Sub
    Private Sub hkstartstoprecording_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_startstoprecording.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyStartStopRecording)
        End If
    End Sub
    Private Sub hkrgssigninall_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_rgssigninall.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyRGSSignInAll)
        End If
    End Sub
    Private Sub hkrgssignoutall_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_rgssignoutall.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyRGSSignOutAll)
        End If
    End Sub
    Private Sub hkSwitchPanelPerson_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_SwitchPanelPerson.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyPanelPerson)
        End If
    End Sub
    Private Sub hkSwitchPanelConvHist_Checked(sender As Object, e As RoutedEventArgs)
        If Not String.IsNullOrEmpty(hk_SwitchPanelConvHist.HKC.Text) Then
            Switch_GlobalLocal_Hotkey(APHotkeyManager.HotkeyFunction.HotkeyPanelConversationHistory)
        End If
    End Sub
    ''' <summary>
    ''' Here the sender is the editor's CheckBox, whose DataContext is the APHotkeyControl; that
    ''' editor's own DataContext supplies the shortcut. The result of RegisterShortcutHotkey is
    ''' ignored, as in Switch_GlobalLocal_Hotkey.
    ''' </summary>
    Private Sub hkshortcuthotkey_Checked(sender As Object, e As RoutedEventArgs)
        Dim hotkeyEditor = DirectCast(DirectCast(sender, CheckBox).DataContext, APHotkeyControl)
        If Not String.IsNullOrEmpty(hotkeyEditor.HKC.Text) Then
            Dim shortcut = DirectCast(hotkeyEditor.DataContext, LyncShortcut_ShortcutMenu)
            If shortcut IsNot Nothing Then
                ShortcutManager.Current.UnregisterShortcutHotkey(shortcut)
                ShortcutManager.Current.RegisterShortcutHotkey(shortcut)
            End If
        End If
    End Sub
#End Region

#Region "Template placeholders"
    ''' <summary>
    ''' Each Insert button passes the placeholder text plus the text boxes that may receive it; only
    ''' whichever of those boxes has focus gets the insertion.
    ''' </summary>
    Private Sub InsertPlaceholder_Email_Click(sender As Object, e As RoutedEventArgs)
        InsertPlaceHolderInTextBox(EmailPlaceholders.Text, New TextBox() {EmailSubject, EmailBody})
    End Sub
    Private Sub InsertPlaceholder_ParkFor_Click(sender As Object, e As RoutedEventArgs)
        InsertPlaceHolderInTextBox(ParkForPlaceholders.Text, New TextBox() {ParkForSubject, ParkForMessage})
    End Sub
    Private Sub InsertPlaceholder_IMConsult_Click(sender As Object, e As RoutedEventArgs)
        InsertPlaceHolderInTextBox(IMConsultPlaceholders.Text, New TextBox() {IMConsult_CallerInfo})
    End Sub
    Private Sub InsertPlaceholder_RecordingFilename_Click(sender As Object, e As RoutedEventArgs)
        InsertPlaceHolderInTextBox(RecordingFilenamePlaceholders.Text, New TextBox() {RecordingFilename})
    End Sub
    Private Sub InsertPlaceholder_CallerInfo_Click(sender As Object, e As RoutedEventArgs)
        InsertPlaceHolderInTextBox(CallerInfoPlaceholders.Text, New TextBox() {BaseLookupURL})
    End Sub
    Private Sub btn_InsertContactLayoutPlaceholder_Click(sender As Object, e As RoutedEventArgs)
        ' SelectedItem?.Tag yields Nothing when no placeholder is selected, and
        ' InsertPlaceHolderInTextBox then does nothing; the Tag object is converted to String when
        ' passed.
        InsertPlaceHolderInTextBox(ContactLayoutPlaceholders.SelectedItem?.Tag, New TextBox() {ConfigurableContactLayout_TextLine1, ConfigurableContactLayout_TextLine2, ConfigurableContactLayout_TextLine3})
    End Sub
    Private Sub btn_InsertContactLayoutButtonPlaceholder_Click(sender As Object, e As RoutedEventArgs)
        InsertPlaceHolderInTextBox(ContactLayoutButtonPlaceholders.SelectedItem?.Tag, New TextBox() {ConfigurableContactLayout_ButtonList})
    End Sub
    ''' <summary>
    ''' Inserts at the caret of the focused box in tblist and leaves the caret just past the
    ''' inserted text. Example: text "Hi there", caret 3, placeholder "{Name}" gives "Hi
    ''' {Name}there" with the caret at 3 + 6 = 9. An empty or Nothing placeholder changes nothing.
    ''' </summary>
    Private Sub InsertPlaceHolderInTextBox(ByVal placeholder As String, ByVal tblist As TextBox())
        If Not String.IsNullOrEmpty(placeholder) Then
            ' SingleOrDefault returns Nothing when none of the listed boxes is focused, so a click
            ' with no target box changes nothing; it would throw if more than one reported
            ' IsFocused.
            Dim focusedTb As TextBox = tblist.SingleOrDefault(Function(t) t.IsFocused)
            If focusedTb IsNot Nothing Then
                ' The caret index is read before Text is replaced so it can be set explicitly
                ' afterwards, one placeholder length further on.
                Dim index As Integer = focusedTb.CaretIndex
                focusedTb.Text = focusedTb.Text.Insert(index, placeholder)
                focusedTb.CaretIndex = index + placeholder.Length
            End If
        End If
    End Sub

#End Region

#Region "Print Hotkey List"
    ''' <summary>
    ''' Prints only when ShortcutManager has a custom shortcut list and the user confirms the print
    ''' dialog. GetValueOrDefault turns a Nothing dialog result into False, treated like Cancel.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        If ShortcutManager.Current.CustomShortcutsList IsNot Nothing Then
            Dim PrintDialog As Controls.PrintDialog = New Controls.PrintDialog()
            If PrintDialog.ShowDialog().GetValueOrDefault() = True Then
                ' The ShortcutList window is created only as a visual to print, with its feature
                ' grid bound to APHotkeyManager and its shortcut grid to ShortcutManager; it is
                ' never shown.
                Dim SLWin = New ShortcutList
                SLWin.dg_featurehotkeys.DataContext = APHotkeyManager.Current
                SLWin.dg_shortcuthotkeys.DataContext = ShortcutManager.Current
                PrintDialog.PrintVisual(SLWin, "Attendant Pro Hotkey List")
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' PasswordBox offers its password only through properties, not a binding, so each change
    ''' copies SecurePassword onto the view model by hand. DataContext is typed Object here, so
    ''' SecurePassword is found by late binding, and nothing happens before a DataContext is set.
    ''' </summary>
    Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If DataContext IsNot Nothing Then
            DataContext.SecurePassword = DirectCast(sender, System.Windows.Controls.PasswordBox).SecurePassword
        End If
    End Sub

    ''' <summary>
    ''' Friend so other code in the assembly can open the settings on a given shortcut: it selects
    ''' the tab whose selected value is "QASM", selects that shortcut in the list, and leaves the
    ''' cursor in the name box with its text selected for overtyping.
    ''' </summary>
    Friend Sub EditQASMShortcut(shortcut As LyncShortcut_ShortcutMenu)
        tbctrl_Settings.SelectedValue = "QASM"
        ShortcutMenuListView.Focus()
        ShortcutMenuListView.SelectedItem = shortcut
        ' Forces layout after the tab switch so the newly selected tab's content, including
        ' txbShortcutName, is laid out before focus is moved into it.
        tbctrl_Settings.UpdateLayout()
        txbShortcutName.Focus()
        txbShortcutName.SelectAll()
    End Sub

    ''' <summary>
    ''' Shows a modal CrmLogin built on CRMManager's connection manager;
    ''' ctrl_ConnectionToCrmCompleted closes it when the connection completes, which ends
    ''' ShowDialog.
    ''' </summary>
    Private Sub SignInToCRM_Click(sender As Object, e As RoutedEventArgs)
        Dim crmlogin = New CrmLogin(CRMManager.Current.CRMConnMgr)
        AddHandler crmlogin.ConnectionToCrmCompleted, AddressOf ctrl_ConnectionToCrmCompleted
        crmlogin.ShowDialog()

        Dim islogin = If(crmlogin?.CrmConnectionMgr?.CrmSvc?.IsReady, False)
    End Sub

    ''' <summary>
    ''' The TypeOf check ignores any sender that is not a CrmLogin. Dispatcher.Invoke runs Close on
    ''' this window's dispatcher thread whichever thread raised the event, since a WPF window can
    ''' only be closed from the thread that owns it.
    ''' </summary>
    Private Sub ctrl_ConnectionToCrmCompleted(sender As Object, e As EventArgs)
        If TypeOf sender Is CrmLogin Then
            Dispatcher.Invoke(Sub()
                                  DirectCast(sender, CrmLogin).Close()
                              End Sub)
        End If
    End Sub

End Class
