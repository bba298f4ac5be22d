' Main application window that connects global and local hotkeys to call-control commands on the
' shared MainViewModel, and that saves and restores the contact-details column widths through
' My.Settings. On load it closes the splash screen and takes the view model singleton. It then
' initializes APHotkeyManager with this window, registers every HotkeyFunction plus
' ShortcutManager's keys, and subscribes to the press events. Both press events lead into
' ExecuteHotkeyAction, which maps a hotkey name to a command wrapper, a panel switch or a
' shortcut. On closing, the widths are written back, and recording, the EWSManager subscription
' and the app timeline are shut down.
Imports MahApps.Metro.Controls
Imports System.Windows.Controls.Primitives
Imports TalsaRen
Imports System.ComponentModel
Imports BondTech.HotKeyManagement.WPF._4
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Interop
Imports System.Windows
Imports RGSClient
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Windows.Controls

''' <summary>
'''     Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow
    Inherits APMetroWindow

    ''' <summary>
    ''' Class logger for this window; LogUserAction and LogEvent route through LoggingHelper with
    ''' it, while errors are written to it directly.
    ''' </summary>
    Dim logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Set only in MainWindow_Loaded from MainViewModel.Current; the hotkey, panel and size
    ''' handlers all read it, so it is assigned before the hotkey press events are subscribed.
    ''' </summary>
    Dim _mvm As MainViewModel

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' The splash screen is closed with a 500 ms fade only if the application still holds
            ' one.
            If (Application.splashsc IsNot Nothing) Then
                Application.splashsc.Close(TimeSpan.FromMilliseconds(500))
            End If

            logger.Trace("MainWindow_Loaded: Enter")

            Dim h As Help = New Help()

            ' From here on, settings changes reach MyPropertyChanged, so toggling AutoStartApp
            ' later reapplies auto start.
            AddHandler My.Settings.PropertyChanged, AddressOf MyPropertyChanged

            _mvm = MainViewModel.Current

            ' register for shortcut handling.
            APHotkeyManager.Current.Initialize(Me)

            ' Initialize with this window runs before registration, and each value of
            ' HotkeyFunction is registered. A new enum member is therefore registered
            ' automatically, but it also needs a matching Case in ExecuteHotkeyAction or it falls
            ' through to ShortcutManager.
            For Each hkf As APHotkeyManager.HotkeyFunction In [Enum].GetValues(GetType(APHotkeyManager.HotkeyFunction))
                APHotkeyManager.Current.Register_HotKeyFunction(hkf)
            Next

            ' Register for Shortcut Manager Keys.
            ShortcutManager.Current.RegisterShortcutHotkeys()

            ' Global and local presses are both handled, and both end in ExecuteHotkeyAction.
            AddHandler APHotkeyManager.Current.HotKeyManager.GlobalHotKeyPressed, AddressOf GlobalHotKeyPressed
            AddHandler APHotkeyManager.Current.HotKeyManager.LocalHotKeyPressed, AddressOf LocalHotKeyPressed

            ' Set auto start app.
            HelperFunctions.SetAutoStartApplication(My.Settings.AutoStartApp)

            ' Restores the column widths saved by MainWindow_Closing; each column is looked up by
            ' name inside PanelContactDetails and skipped when the lookup does not yield a
            ' ColumnDefinition.
            Dim contactsPanel As MainWindowGroupContactsPanel = GetGroupContactsPanel()

            If contactsPanel IsNot Nothing Then
                Dim infoPanelColumn As ColumnDefinition
                infoPanelColumn = TryCast(contactsPanel.PanelContactDetails.FindName("ContactDetails_InfoPanel"), ColumnDefinition)
                If infoPanelColumn IsNot Nothing Then
                    infoPanelColumn.Width = My.Settings.ContactDetails_InfoPanelSize
                End If
                Dim orgPanelColumn As ColumnDefinition
                orgPanelColumn = TryCast(contactsPanel.PanelContactDetails.FindName("ContactDetails_OrgPanel"), ColumnDefinition)
                If orgPanelColumn IsNot Nothing Then
                    orgPanelColumn.Width = My.Settings.ContactDetails_OrgPanelSize
                End If
            End If
            Me.TitleAlignment = Windows.HorizontalAlignment.Center

            logger.Trace("MainWindow_Loaded: Exit")
        Catch exp As Exception
            ' Any failure is logged and the remaining setup steps are skipped; a throw while
            ' registering hotkeys, for example, leaves the settings handler attached but the press
            ' events unsubscribed.
            logger.Error(exp, $"Error in {NameOf(MainWindow_Loaded)}")
        End Try
    End Sub

    Private Sub MainWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        On Error Resume Next
        Err.Clear()
    End Sub

#Region "Hotkey Manager"

    ''' <summary>
    ''' Logs the press as a user action and passes the hotkey's name on; the null-conditional access
    ''' yields Nothing when the event args or hotkey are missing.
    ''' </summary>
    Private Sub GlobalHotKeyPressed(sender As Object, e As GlobalHotKeyEventArgs)
        Dim name As String = e?.HotKey?.Name

        LogUserAction($"Global hotkey executed: {name}")

        ExecuteHotkeyAction(name)
    End Sub

    ''' <summary>
    ''' Same path as GlobalHotKeyPressed, differing only in the logged text.
    ''' </summary>
    Private Sub LocalHotKeyPressed(sender As Object, e As LocalHotKeyEventArgs)
        Dim name As String = e?.HotKey?.Name

        LogUserAction($"Local hotkey executed: {name}")

        ExecuteHotkeyAction(name)
    End Sub

    ''' <summary>
    ''' Matching ignores letter case: the incoming name and each HotkeyFunction name are lowered
    ''' before comparing, so a hotkey named hotkeyhold runs HoldCurrent. Names not matched here,
    ''' including user shortcuts, go to ShortcutManager.
    ''' </summary>
    Private Sub ExecuteHotkeyAction(name As String)
        logger.Trace($"Hotkey executed: {name}")

        Select Case name.ToLower
            Case APHotkeyManager.HotkeyFunction.HotkeyAnswer.ToString.ToLower
                AnswerIncoming()
            Case APHotkeyManager.HotkeyFunction.HotkeyHold.ToString.ToLower
                HoldCurrent()
            Case APHotkeyManager.HotkeyFunction.HotkeyRetrieve.ToString.ToLower
                RetrieveHold()
            Case APHotkeyManager.HotkeyFunction.HotkeyDisconnect.ToString.ToLower
                DisconnectCurrent()
            Case APHotkeyManager.HotkeyFunction.HotkeyPark.ToString.ToLower
                ParkCurrent()
            Case APHotkeyManager.HotkeyFunction.HotkeyGrabFocus.ToString.ToLower
                GrabFocusFromAnywhere()
            Case APHotkeyManager.HotkeyFunction.HotkeyTransferBlind.ToString.ToLower
                TransferCurrent_Blind()
            Case APHotkeyManager.HotkeyFunction.HotkeyTransferSafe.ToString.ToLower
                TransferCurrent_Safe()
            Case APHotkeyManager.HotkeyFunction.HotkeyTransferConsult.ToString.ToLower
                TransferCurrent_Consult()
            Case APHotkeyManager.HotkeyFunction.HotkeyTransferIMConsult.ToString.ToLower
                TransferCurrent_IMConsult()
            Case APHotkeyManager.HotkeyFunction.HotkeyTransferAddPerson.ToString.ToLower
                TransferCurrent_Add()
            Case APHotkeyManager.HotkeyFunction.HotkeyTransferParkForIndividual.ToString.ToLower
                TransferCurrent_ParkFor()
            ' CallTransfer and DepartmentSearch are matched as plain strings rather than
            ' HotkeyFunction members, so these actions run only for hotkeys arriving under exactly
            ' these names, in any letter case.
            Case "CallTransfer".ToLower
                LyncTransferCurrent()
            Case APHotkeyManager.HotkeyFunction.HotkeySelectDial.ToString.ToLower
                SelectDial()
            Case APHotkeyManager.HotkeyFunction.HotkeyStartStopRecording.ToString.ToLower
                ' Recording and RGS actions call their managers directly, without the CanExecute
                ' check or click sound that the command wrappers use.
                _mvm.StartStopRecordingFromShortcut()
            Case APHotkeyManager.HotkeyFunction.HotkeyRGSSignInAll.ToString.ToLower
                RGSManager.Current.SignInAll
            Case APHotkeyManager.HotkeyFunction.HotkeyRGSSignOutAll.ToString.ToLower
                RGSManager.Current.SignOutAll
            Case APHotkeyManager.HotkeyFunction.HotkeyPanelPerson.ToString.ToLower
                SwitchToPersonPanel
            Case APHotkeyManager.HotkeyFunction.HotkeyPanelConversationHistory.ToString.ToLower
                SwitchToConversationHistoryPanel
            Case "DepartmentSearch".ToLower
                AddDepartmentSearch
            Case Else
                ShortcutManager.Current.ExecuteHotkeyShortcut(name)
        End Select

    End Sub

    ''' <summary>
    ''' Works on Application.Current.MainWindow: Activate raises it, and a minimized window is
    ''' restored to Normal before the search box is focused.
    ''' </summary>
    Private Sub GrabFocusFromAnywhere()
        Try
            logger.Debug("Grab focus from anywhere.")
            ' Raise windows in case the window is behind other windows.
            Application.Current.MainWindow.Activate()
            If Application.Current.MainWindow.WindowState = WindowState.Minimized Then
                Application.Current.MainWindow.WindowState = WindowState.Normal
            End If

            ' Set focus to the search input field if possible.
            Dim searchInput As TextBox = GetGroupContactsPanel()?.searchInput
            ' The Person panel holds the search box, so the view switches there first if
            ' conversation history is showing; nothing is focused when the box is absent or not
            ' focusable.
            If searchInput IsNot Nothing AndAlso searchInput.Focusable Then
                If (_mvm.TopPanel <> APPanel.Person) Then
                    SwitchToPersonPanel()
                End If

                searchInput.Focus()
            End If
        Catch e As Exception
            logger.Error(e, $"{NameOf(GrabFocusFromAnywhere)} Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Pattern shared by the call-control wrappers below: read the command from the view model and,
    ''' only when CanExecute(Nothing) is true, play the Click1 sound and execute. A hotkey with
    ''' nothing to act on therefore stays silent.
    ''' </summary>
    Private Sub AnswerIncoming()

        Dim cmd As ICommand = _mvm.AnswerIncoming

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub HoldCurrent()
        Dim cmd As ICommand = _mvm.HoldCurrent

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub RetrieveHold()
        Dim cmd As ICommand = _mvm.RetrieveHold

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub TransferCurrent_Blind()

        Dim cmd As ICommand = _mvm.TransferCurrent_Blind

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub TransferCurrent_Safe()

        Dim cmd As ICommand = _mvm.TransferCurrent_Safe

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub TransferCurrent_Consult()

        Dim cmd As ICommand = _mvm.TransferCurrent_Consult

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub TransferCurrent_IMConsult()

        Dim cmd As ICommand = _mvm.TransferCurrent_IMConsult

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub TransferCurrent_Add()

        Dim cmd As ICommand = _mvm.TransferCurrent_Add

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub TransferCurrent_ParkFor()

        Dim cmd As ICommand = _mvm.TransferCurrent_ParkFor

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub DisconnectCurrent()

        Dim cmd As ICommand = _mvm.DisconnectCurrent

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    Private Sub ParkCurrent()

        Dim cmd As ICommand = _mvm.ParkCurrent

        If cmd.CanExecute(Nothing) Then
            Sounds.PlaySound(Sounds.SoundEnum.Click1)
            cmd.Execute(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other wrappers, this one executes without a click sound.
    ''' </summary>
    Private Sub LyncTransferCurrent()
        Dim cmd As ICommand = _mvm.LyncTransferCurrent

        If cmd.CanExecute(Nothing) Then
            cmd.Execute(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sends Ctrl+C to whichever window has focus so its selected text lands on the clipboard, then
    ''' puts that text into the search box and brings this window forward. SendWait blocks until the
    ''' keystroke is processed. If the copy put nothing new on the clipboard, whatever text was
    ''' already there is used.
    ''' </summary>
    Private Sub SelectDial()
        LogUserAction("Select Dial.")
        System.Windows.Forms.SendKeys.SendWait("^c")

        If My.Computer.Clipboard.ContainsText Then
            Dim searchInput As TextBox = GetGroupContactsPanel()?.searchInput

            If searchInput IsNot Nothing Then
                Dim selText As String = My.Computer.Clipboard.GetText()
                searchInput.Text = selText
                LogUserAction("Grab Focus for Select Dial.")
                GrabFocusFromAnywhere()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a department filter template and selects its placeholder so typing replaces it. The
    ''' prefix " department:(" is 13 characters and "&lt;department&gt;" is 12, so for existing text
    ''' "smith" (length 5) the selection starts at 18 and covers 12 characters. Nothing happens
    ''' while the user has text selected.
    ''' </summary>
    Private Sub AddDepartmentSearch()
        Dim searchInput As TextBox = GetGroupContactsPanel()?.searchInput

        If searchInput IsNot Nothing Then
            Dim txt As String = searchInput.Text
            If searchInput.SelectedText.Length = 0 Then
                searchInput.AppendText(" department:(<department>)")
                searchInput.Select(txt.Length + 13, 12)
                searchInput.Focus()
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns the XAML-named groupsPanel element; callers still guard against Nothing.
    ''' </summary>
    Private Function GetGroupContactsPanel() As MainWindowGroupContactsPanel
        Return Me.groupsPanel
    End Function

    ''' <summary>
    ''' Only AutoStartApp leads to work here; UISkin, EnableTouchUI and AppSizeSet changes are
    ''' matched but take no action.
    ''' </summary>
    Private Sub MyPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case (NameOf(My.Settings.UISkin))
            Case (NameOf(My.Settings.EnableTouchUI))
            Case (NameOf(My.Settings.AppSizeSet))
            Case (NameOf(My.Settings.AutoStartApp))
                Call HelperFunctions.SetAutoStartApplication(My.Settings.AutoStartApp)
        End Select
    End Sub

#Region "Private Subs"

    ''' <summary>
    ''' The event name is padded to 50 characters so messages line up; an event named Connected is
    ''' followed by 41 padding spaces and one separator before the message.
    ''' </summary>
    Private Sub LogEvent(eventname As String, message As String)
        LogWindowToNLog($"{eventname.PadRight(50)} {message}", NLog.LogLevel.Info, LoggingHelper.LogSource.Event)
    End Sub

    Private Sub LogUserAction(message As String)
        LogWindowToNLog(message, NLog.LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    ''' <summary>
    ''' Common sink for both logging helpers, passing an empty string after the message and tagging
    ''' the entry with its LogSource.
    ''' </summary>
    Private Sub LogWindowToNLog(message As String, ll As NLog.LogLevel, ls As LoggingHelper.LogSource)
        LoggingHelper.LogToNLog(logger, message, "", ll, ls)
    End Sub

    ''' <summary>
    ''' Opens the link's absolute URI with the system's default handler through Process.Start and
    ''' marks the event handled so the window does not navigate itself.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        System.Diagnostics.Process.Start(e.Uri.AbsoluteUri)
        e.Handled = True
    End Sub

    ''' <summary>The context menu's "open current log folder": the folder the settings window's command opens.</summary>
    Private Sub OpenCurrentLogFolder_Click(sender As Object, e As RoutedEventArgs)
        SettingsWindowViewModel.OpenWindowsExplorer_LogFilesExecute()
    End Sub

    ''' <summary>
    ''' The context menu's "delete old log files": the archives that NLog.config's file targets write
    ''' in its log folder (AttendantPro.yyyyMMdd.log, trace.yyyyMMdd.log). The current
    ''' AttendantPro.log and trace.log stay.
    ''' </summary>
    Private Sub DeleteOldLogFiles_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The folder comes from the logdir variable in the NLog configuration, rendered with a
            ' null event since no log entry is involved. A missing variable or a file that cannot
            ' be deleted throws, which ends the loop with earlier deletions kept and logs the
            ' error instead of the success message.
            Dim folder As String = NLog.LogManager.Configuration.Variables("logdir").Render(NLog.LogEventInfo.CreateNullEvent())
            For Each archive As String In System.IO.Directory.GetFiles(folder, "AttendantPro.*.log").Concat(System.IO.Directory.GetFiles(folder, "trace.*.log"))
                System.IO.File.Delete(archive)
            Next
            LogUserAction("Old log files deleted.")
        Catch exp As Exception
            logger.Error(exp, $"Error in {NameOf(DeleteOldLogFiles_Click)}")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the width restore in MainWindow_Loaded so the user's column sizes persist, then
    ''' stops recording, closes the EWSManager subscription connection and shuts down the app
    ''' timeline. Because this is an Async Sub and e.Cancel is never set, closing goes on without
    ''' waiting for ShutDownApp to finish.
    ''' </summary>
    Private Async Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim contactsPanel As MainWindowGroupContactsPanel = GetGroupContactsPanel()

        If contactsPanel IsNot Nothing Then
            Dim infoPanelColumn As ColumnDefinition
            infoPanelColumn = TryCast(contactsPanel.PanelContactDetails.FindName("ContactDetails_InfoPanel"), ColumnDefinition)
            If infoPanelColumn IsNot Nothing Then
                My.Settings.ContactDetails_InfoPanelSize = infoPanelColumn.Width
            End If
            Dim orgPanelColumn As ColumnDefinition
            orgPanelColumn = TryCast(contactsPanel.PanelContactDetails.FindName("ContactDetails_OrgPanel"), ColumnDefinition)
            If orgPanelColumn IsNot Nothing Then
                My.Settings.ContactDetails_OrgPanelSize = orgPanelColumn.Width
            End If
        End If

        RecordingManager.Current.Shutdown()
        EWSManager.Current.CloseAndClearSubscriptionConnection(True)

        Await AppTimeLineManager.Current.ShutDownApp()
    End Sub

#End Region

#Region "Right Panel"

    Private Sub RadioButton_Click(sender As Object, e As RoutedEventArgs)
        SwitchToPersonPanel()
    End Sub

    ''' <summary>
    ''' Acts only when conversation history is the top panel, so repeated presses do not replay the
    ''' RightReplace transition.
    ''' </summary>
    Private Sub SwitchToPersonPanel()
        If _mvm.TopPanel = APPanel.ConversationHistory Then
            _mvm.TopPanel = APPanel.Person
            transitioning.Transition = TransitionType.RightReplace
            transitioning.ReloadTransition()
        End If
    End Sub

    Private Sub HistoryRadioButton_Click(sender As Object, e As RoutedEventArgs)
        SwitchToConversationHistoryPanel()
    End Sub

    ''' <summary>
    ''' Counterpart of SwitchToPersonPanel: it slides the other way with LeftReplace and acts only
    ''' from the Person panel.
    ''' </summary>
    Private Sub SwitchToConversationHistoryPanel()
        If (_mvm.TopPanel = APPanel.Person) Then
            _mvm.TopPanel = APPanel.ConversationHistory
            transitioning.Transition = TransitionType.LeftReplace
            transitioning.ReloadTransition()
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Only width changes matter, and only while the contact details panel is shown; the selected
    ''' contact's views are then refreshed for the new width. The null-conditional calls make a size
    ''' change before _mvm is set, or with no contact selected, do nothing.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            If e.WidthChanged AndAlso My.Settings.ShowContactDetailsPanel Then
                e.Handled = True
                _mvm?.SelectedContactWrapper?.RefreshViews()
            End If
        Catch exp As Exception
            logger.Error(exp, $"An error in {NameOf(MainWindow_SizeChanged)}")
        End Try

    End Sub

End Class
