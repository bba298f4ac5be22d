' Backs a settings window: most properties read and write the application's user settings directly
' and raise change notifications so bound controls and dependent values refresh. The call-routing
' section keeps a rule list in which selecting a rule renders its forward targets as text, and
' editing that text parses it back into the rule and persists the whole list. Commands open
' folders and files in the shell, manage saved alternate credentials, request admin consent for
' modern-auth apps, and import or export the user settings file. The constructor loads embedded
' image names and starts two asynchronous contact-folder queries, whose results bindings pick up
' when they finish.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Configuration
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml.XPath
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Microsoft.Win32
Imports MicroMvvm
Imports Nito.AsyncEx
Imports NLog

Public Class SettingsWindowViewModel
    Inherits ObservableObject

#Region ".  Member Variables  ."
    'Passwords are set directly for AP.  Encrypt/decrypt is handled in other part of app.

    Private Const filedialogfilter As String = "Config file (*{0})|*{0}"

    Dim logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#End Region

    Public Property RefreshPFContacts As IAsyncCommand

    ''' <summary>
    ''' Computed on every read from the three phone-number settings, so the user can check a pattern
    ''' and translation live. Each of the three setters below raises this property's change event. A
    ''' non-blank test number that the pattern does not match yields "No matches." rather than the
    ''' unchanged input. An invalid pattern or a null test number throws inside the Try, and the
    ''' exception message is shown as the result. Example: pattern (\d{3})(\d{4}) with translation
    ''' $1-$2 turns 5551234 into 555-1234.
    ''' </summary>
    Public Property PhoneNumberTestTranslated As String
        Get
            Try
                If Not String.IsNullOrWhiteSpace(PhoneNumberTest) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(PhoneNumberTest, My.Settings.PhoneNumberPattern) Then
                    Return "No matches."
                End If
                Return System.Text.RegularExpressions.Regex.Replace(PhoneNumberTest, PhoneNumberPattern, PhoneNumberTranslation)
            Catch ex As Exception
                Return ex.Message
            End Try

        End Get
        Set(value As String)
            ' The setter ignores its value and only raises the change event, so bindings re-read
            ' the computed getter.
            RaisePropertyChanged("PhoneNumberTestTranslated")
        End Set
    End Property

    Public Property PhoneNumberPattern As String
        Get
            Return My.Settings.PhoneNumberPattern
        End Get
        Set(value As String)
            ' Writes straight into My.Settings, which keeps the change in memory until settings
            ' are saved. The second notification refreshes the live test result.
            My.Settings.PhoneNumberPattern = value
            RaisePropertyChanged("PhoneNumberPattern")
            RaisePropertyChanged("PhoneNumberTestTranslated")
        End Set
    End Property

    Public Property PhoneNumberTranslation As String
        Get
            Return My.Settings.PhoneNumberTranslation
        End Get
        Set(value As String)
            My.Settings.PhoneNumberTranslation = value
            RaisePropertyChanged("PhoneNumberTranslation")
            RaisePropertyChanged("PhoneNumberTestTranslated")
        End Set
    End Property

    Public Property PhoneNumberTest As String
        Get
            Return My.Settings.PhoneNumberTest
        End Get
        Set(value As String)
            My.Settings.PhoneNumberTest = value
            RaisePropertyChanged("PhoneNumberTest")
            RaisePropertyChanged("PhoneNumberTestTranslated")
        End Set
    End Property

    Public ReadOnly Property FIPSEnabled As Boolean
        Get
            Dim isFipsEnabled As Boolean = False
            Try

                ' A missing key or value makes GetValue return Nothing, which converts to False. A
                ' non-zero DWORD converts to True. Any exception, such as denied registry access,
                ' falls through to the Catch and also yields False.
                isFipsEnabled = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Lsa\FipsAlgorithmPolicy\", "Enabled", Nothing)
                Return isFipsEnabled
            Catch ex As Exception
                Return isFipsEnabled
            End Try
        End Get
    End Property

    Private _securepassword As Security.SecureString
    ''' <summary>
    ''' Write-only from outside because the getter is private. Each set stores the value both in the
    ''' field and in the alternate EWS password setting.
    ''' </summary>
    Public Property SecurePassword As Security.SecureString
        Private Get
            Return _securepassword
        End Get
        Set(ByVal value As Security.SecureString)
            _securepassword = value
            My.Settings.EWSService_SecureAlternatePassword = value
        End Set
    End Property


    Private _ImageList As List(Of String)

    ''' <summary>
    ''' Filled once in the constructor from the embedded resource names. It raises no change event,
    ''' so it has to be assigned before bindings first read it.
    ''' </summary>
    Public Property ImageList As List(Of String)
        Get
            Return _ImageList
        End Get
        Set(ByVal value As List(Of String))
            _ImageList = value
        End Set
    End Property

#Region ".  Intelligent Call Routing  ."
    ''' <summary>
    ''' Parses the text form of a rule's forward targets. Entries are separated by ";" and each
    ''' entry is "target[,endpointType]", with empty pieces dropped. Example: "u1,Smart;;u2" gives
    ''' two entries; u2 has no type and defaults to Smart. Null or empty input gives an empty list,
    ''' never Nothing.
    ''' </summary>
    Private Function BuildForwardList(forwardSettings As String) As List(Of ForwardToUser)
        Dim forwardList As List(Of ForwardToUser) = New List(Of ForwardToUser)()

        If Not String.IsNullOrEmpty(forwardSettings) Then
            Dim forwardToUsers As String() = forwardSettings.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            For Each forwardToUserString As String In forwardToUsers
                Dim parts As String() = forwardToUserString.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                If parts.Count >= 1 Then
                    Dim forwardToUser As ForwardToUser = New ForwardToUser()

                    forwardToUser.Uri = parts(0)

                    If parts.Count >= 2 Then
                        ' The property is passed ByRef, so VB copies the result back. A type name
                        ' that does not parse (case-sensitive) therefore leaves EndpointType at
                        ' the enum's default value, not at Smart.
                        [Enum].TryParse(parts(1), forwardToUser.EndpointType)
                    Else
                        forwardToUser.EndpointType = ContactCallType.Smart
                    End If

                    forwardList.Add(forwardToUser)
                End If
            Next
        End If

        Return forwardList
    End Function

    ''' <summary>
    ''' Inverse of BuildForwardList. Each target becomes "target,type;", so a list of u1 and u2
    ''' renders as "u1,Smart;u2,Smart;". The trailing ";" is dropped again by RemoveEmptyEntries
    ''' when parsed, so the text round-trips. A null list gives "".
    ''' </summary>
    Private Function BuildStringFromForwardList(list As List(Of ForwardToUser))
        Dim result As String = ""

        If Not list Is Nothing Then
            For Each user In list
                result += user.Uri
                If Not String.IsNullOrWhiteSpace(user.EndpointType) Then
                    result += String.Format(",{0};", user.EndpointType)
                Else
                    result += ";"
                End If
            Next
        End If

        Return result
    End Function

    Private _callRoutingForwardTo As String
    ''' <summary>
    ''' Text view of the selected rule's forward targets. Setting it re-parses the text into that
    ''' rule and saves the whole rule list to settings, so every edit persists immediately.
    ''' </summary>
    Public Property CallRoutingForwardTo As String
        Get
            Return _callRoutingForwardTo
        End Get
        Set(value As String)
            _callRoutingForwardTo = value
            RaisePropertyChanged("CallRoutingForwardTo")
            ' A Nothing value or no selection only updates the text. An empty string still clears
            ' the selected rule's targets.
            If Not value Is Nothing AndAlso Not SelectedCallRoutingRule Is Nothing Then
                SelectedCallRoutingRule.ForwardToList = BuildForwardList(value)
                My.Settings.IntellgentCallRouting_Rules = CallRoutingRuleList.ToList()
            End If


        End Set
    End Property

    Private _selectedCallRoutingRule As IntelligentCallRoutingRule
    Public Property SelectedCallRoutingRule As IntelligentCallRoutingRule
        Get
            Return _selectedCallRoutingRule
        End Get
        Set(value As IntelligentCallRoutingRule)
            ' The field is assigned before CallRoutingForwardTo is set, so the rendered text is
            ' parsed back into the newly selected rule and not the previous one. Selecting a rule
            ' therefore also normalises its forward list and saves the rule list.
            _selectedCallRoutingRule = value
            RaisePropertyChanged("SelectedCallRoutingRule")
            If Not _selectedCallRoutingRule Is Nothing Then
                CallRoutingForwardTo = BuildStringFromForwardList(_selectedCallRoutingRule.ForwardToList)
            End If

        End Set
    End Property


    Private _callRoutingRuleList As ObservableCollection(Of IntelligentCallRoutingRule)
    ''' <summary>
    ''' Every assignment persists a List snapshot of the collection to settings. Callers reassign
    ''' the same instance after Add or Remove to raise the change event and save again.
    ''' </summary>
    Public Property CallRoutingRuleList As ObservableCollection(Of IntelligentCallRoutingRule)
        Get
            Return _callRoutingRuleList
        End Get
        Set(value As ObservableCollection(Of IntelligentCallRoutingRule))
            _callRoutingRuleList = value
            RaisePropertyChanged("CallRoutingRuleList")
            My.Settings.IntellgentCallRouting_Rules = value.ToList()
        End Set
    End Property

    Private Sub AddCallRoutingRuleExecute()
        ' A new rule defaults to forwarding, with placeholder text for the caller pattern that the
        ' user is expected to replace.
        Dim newRule As IntelligentCallRoutingRule = New IntelligentCallRoutingRule()
        newRule.CallRoutingAction = CallRoutingActionType.Forward
        newRule.CallerMatchRegex = "Enter a number"
        CallRoutingRuleList.Add(newRule)
        ' Selecting the rule renders its empty forward list as "", which also gives it an empty
        ' list rather than Nothing.
        SelectedCallRoutingRule = newRule
        CallRoutingRuleList = CallRoutingRuleList
    End Sub

    Private Function CanAddCallRoutingRuleExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each read of this property builds a new RelayCommand. The same pattern is used for every
    ''' command below, and none keeps state between executions.
    ''' </summary>
    Public ReadOnly Property AddCallRoutingRule() As ICommand
        Get
            Return New RelayCommand(AddressOf AddCallRoutingRuleExecute, AddressOf CanAddCallRoutingRuleExecute)
        End Get
    End Property

    ''' <summary>
    ''' The selection still refers to the removed rule afterwards. Clearing CallRoutingForwardTo
    ''' therefore writes an empty target list into that removed rule, and saves a list that no
    ''' longer contains it.
    ''' </summary>
    Private Sub RemoveCallRoutingRuleExecute()
        If Not SelectedCallRoutingRule Is Nothing Then
            CallRoutingRuleList.Remove(SelectedCallRoutingRule)
            CallRoutingRuleList = CallRoutingRuleList
            CallRoutingForwardTo = ""
        End If
    End Sub

    Private Function CanRemoveCallRoutingRuleExecute() As Boolean
        Return Not SelectedCallRoutingRule Is Nothing
    End Function

    Public ReadOnly Property RemoveCallRoutingRule() As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveCallRoutingRuleExecute, AddressOf CanRemoveCallRoutingRuleExecute)
        End Get
    End Property
#End Region

#Region ".  Button Commands  ."
    ''' <summary>
    ''' Expects the owning Window as the command parameter and closes it. Settings edits have
    ''' already been written through by the property setters.
    ''' </summary>
    Private Sub OKButtonExecute(window As Object)
        TryCast(window, Window).Close()
    End Sub

    Private Function CanOKButtonExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OKButton() As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf OKButtonExecute, AddressOf CanOKButtonExecute)
        End Get
    End Property

    Private Sub SetAlternateEWSCredsExecute()
        ' Prompting for and storing the credential is left to the saved-credentials manager; this
        ' command only picks the EWS kind.
        SavedCredsManager.Current.SetCredential(SavedCredsManager.CredType.EWS)
    End Sub

    Private Function CanSetAlternateEWSCredsExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property SetAlternateEWSCreds() As ICommand
        Get
            Return New RelayCommand(AddressOf SetAlternateEWSCredsExecute, AddressOf CanSetAlternateEWSCredsExecute)
        End Get
    End Property

    Private Sub DeleteAlternateEWSCredsExecute()
        SavedCredsManager.Current.DeleteCredential(SavedCredsManager.CredType.EWS)
    End Sub

    Private Function CanDeleteAlternateEWSCredsExecute() As Boolean
        ' Delete is enabled only while a credential of this kind is stored, so the button greys
        ' out after deletion once the command re-queries.
        Return SavedCredsManager.Current.IsCredentialSet(SavedCredsManager.CredType.EWS)
    End Function

    Public ReadOnly Property DeleteAlternateEWSCreds() As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteAlternateEWSCredsExecute, AddressOf CanDeleteAlternateEWSCredsExecute)
        End Get
    End Property
    Private Sub SetAlternateUCWACredsExecute()
        SavedCredsManager.Current.SetCredential(SavedCredsManager.CredType.UCWA)
    End Sub

    Private Function CanSetAlternateUCWACredsExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property SetAlternateUCWACreds() As ICommand
        Get
            Return New RelayCommand(AddressOf SetAlternateUCWACredsExecute, AddressOf CanSetAlternateUCWACredsExecute)
        End Get
    End Property

    Private Sub DeleteAlternateUCWACredsExecute()
        SavedCredsManager.Current.DeleteCredential(SavedCredsManager.CredType.UCWA)
    End Sub

    Private Function CanDeleteAlternateUCWACredsExecute() As Boolean
        Return SavedCredsManager.Current.IsCredentialSet(SavedCredsManager.CredType.UCWA)
    End Function

    Public ReadOnly Property DeleteAlternateUCWACreds() As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteAlternateUCWACredsExecute, AddressOf CanDeleteAlternateUCWACredsExecute)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Lists embedded WPF resources under the images folder, for the image picker. Resource keys
    ''' are read from the compiled "&lt;assembly&gt;.g.resources" stream. Each key is prefixed with
    ''' "/", only names starting with "/images" (case-insensitive) are kept, and the result is
    ''' sorted.
    ''' </summary>
    Public Shared Function GetResourceImageNames() As List(Of String)
        Dim entryAssembly As Assembly = Assembly.GetEntryAssembly()
        Dim rsrcName As String = entryAssembly.GetName().Name + ".g.resources"
        Using resourceStream As Stream = entryAssembly.GetManifestResourceStream(rsrcName)
            Using reader As New ResourceReader(resourceStream)
                ' Example: key "images/logo.png" becomes "/images/logo.png" and is kept, while
                ' "views/main.baml" is dropped. ToList runs the query before the Using blocks
                ' dispose the reader.
                Return (From entry As DictionaryEntry In reader
                        Select name = String.Format("/{0}", CStr(entry.Key))
                        Where name.IndexOf("/images", StringComparison.OrdinalIgnoreCase) = 0
                        Order By name).ToList()
            End Using
        End Using
    End Function

    Private _pflist As INotifyTaskCompletion(Of List(Of EWSContactPublicFolder))
    ''' <summary>
    ''' Wraps the folder query task so bindings can show its status and read its result once it
    ''' completes, without the view model awaiting it.
    ''' </summary>
    Public Property PFList As INotifyTaskCompletion(Of List(Of EWSContactPublicFolder))
        Get
            Return _pflist
        End Get
        Set(ByVal value As INotifyTaskCompletion(Of List(Of EWSContactPublicFolder)))
            _pflist = value
            RaisePropertyChanged("PFList")
        End Set
    End Property

    Private _pcflist As INotifyTaskCompletion(Of List(Of EWSPersonalContactFolder))
    Public Property PersonalContactFolderList As INotifyTaskCompletion(Of List(Of EWSPersonalContactFolder))
        Get
            Return _pcflist
        End Get
        Set(ByVal value As INotifyTaskCompletion(Of List(Of EWSPersonalContactFolder)))
            _pcflist = value
            RaisePropertyChanged("PersonalContactFolderList")
        End Set
    End Property

    Public Sub New()
        ImageList = GetResourceImageNames()
        ' Both EWS folder queries start here and are not awaited. The window opens at once while
        ' they run, and their wrappers raise notifications when they finish.
        PFList = NotifyTaskCompletion.Create(EWSManager.Current.GetAllPFContactFolders())
        PersonalContactFolderList = NotifyTaskCompletion.Create(EWSManager.Current.GetAllPersonalContactFolders())

        ' The rule list is copied from settings into an observable collection. Its setter
        ' immediately writes a snapshot back to settings.
        CallRoutingRuleList = New ObservableCollection(Of IntelligentCallRoutingRule)(My.Settings.IntellgentCallRouting_Rules)
    End Sub

    ''' <summary>
    ''' Read-only from the view because the setter is private; the value lives only in My.Settings.
    ''' </summary>
    Public Property RecordingsFolderPath As String
        Get
            Return My.Settings.RecordingsFolderPath
        End Get
        Private Set(value As String)
            My.Settings.RecordingsFolderPath = value
            RaisePropertyChanged("RecordingsFolderPath")
        End Set
    End Property
    Public Property CallReportingsFolderPath As String
        Get
            Return My.Settings.CallReportingsFolderPath
        End Get
        Private Set(value As String)
            My.Settings.CallReportingsFolderPath = value
            RaisePropertyChanged("CallReportingsFolderPath")
        End Set
    End Property

    Public Property AppTimelineFolderPath As String
        Get
            Return My.Settings.AppTimelineFolderPath
        End Get
        Private Set(value As String)
            My.Settings.AppTimelineFolderPath = value
            RaisePropertyChanged("AppTimelineFolderPath")
        End Set
    End Property

    Public Property SearchSource_CSVNetworkPath() As String
        Get
            Return My.Settings.SearchSource_CSVNetworkPath
        End Get

        Private Set(value As String)
            My.Settings.SearchSource_CSVNetworkPath = value
            RaisePropertyChanged("SearchSource_CSVNetworkPath")
        End Set
    End Property

    Public ReadOnly Property CSVContactsFolderPath_CurrentUser() As String
        Get
            ' Resolved from the helper on each read, so it is not cached and raises no change
            ' event.
            Return LyncHelpers.GetFolderPath_Contacts(FolderType.CurrentUser)
        End Get
    End Property


    Public ReadOnly Property CSVContactsFolderPath_AllUsers() As String
        Get
            Return LyncHelpers.GetFolderPath_Contacts(FolderType.AllUsers)
        End Get

    End Property

    ''' <summary>
    ''' Ensures the user has a copy of the CSV contact template in their contacts folder, then opens
    ''' it with the shell's default handler. An existing copy is never overwritten, so the user's
    ''' edits are kept. If neither the copy nor the bundled source exists, nothing happens.
    ''' </summary>
    Private Sub OpenCSVContactListTemplateExecute()
        Dim userContactsFolder = LyncHelpers.GetFolderPath_Contacts(FolderType.CurrentUser)
        Dim templateFile As String = Path.Combine(userContactsFolder, "CSVContactListTemplate.csv")
        Dim templateSource As String = Path.Combine(My.Application.Info.DirectoryPath, "CSVContactListTemplate.csv")

        If Not File.Exists(templateFile) AndAlso File.Exists(templateSource) Then
            FileCopy(templateSource, templateFile)
        End If

        If File.Exists(templateFile) Then
            System.Diagnostics.Process.Start(templateFile)
        End If

    End Sub

    Private Function CanOpenCSVContactListTemplateExecute() As Boolean
        Return True
    End Function


    Public ReadOnly Property OpenCSVContactListTemplate() As ICommand
        Get
            ' The Execute method takes no parameter. The Of Object command accepts one through VB
            ' delegate relaxation and ignores it.
            Return New RelayCommand(Of Object)(AddressOf OpenCSVContactListTemplateExecute, AddressOf CanOpenCSVContactListTemplateExecute)
        End Get
    End Property

    Private Sub OpenWindowsExplorer_ContactsExecute(foldertype As Object)
        'exit if folder type is unknown
        Dim fType As FolderType
        ' The command parameter is converted to text and parsed as a FolderType name. An
        ' unrecognised name, or a folder the helper cannot resolve, does nothing.
        If [Enum].TryParse(foldertype, fType) Then
            Dim folder As String = LyncHelpers.GetFolderPath_Contacts(fType)
            'exit if folder is unknown
            If Not String.IsNullOrEmpty(folder) Then System.Diagnostics.Process.Start(folder)
        End If
    End Sub

    Private Function CanOpenWindowsExplorer_ContactsExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenWindowsExplorer_Contacts As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf OpenWindowsExplorer_ContactsExecute, AddressOf CanOpenWindowsExplorer_ContactsExecute)
        End Get
    End Property

    ''' <summary>
    ''' Shared so it can also be called outside this window. The logs folder depends on which
    ''' application kind is running; it is created if missing and then opened in the shell. When
    ''' neither kind matches, nothing happens.
    ''' </summary>
    Friend Shared Sub OpenWindowsExplorer_LogFilesExecute()
        If Application.AppIs(Application.Apps.AttendantPro) Then
            Dim folder As String = My.Computer.FileSystem.CombinePath(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Milevex Technologies LLC\Attendant Pro\Logs")
            'exit if path is null
            If Not String.IsNullOrEmpty(folder) Then
                'create the Logs folder if it doesn't exist
                If Not My.Computer.FileSystem.DirectoryExists(folder) Then My.Computer.FileSystem.CreateDirectory(folder)
                'open the Logs folder in windows explorer
                System.Diagnostics.Process.Start(folder)
            End If
        ElseIf Application.AppIs(Application.Apps.CallMonitorPro) Then
            ' This branch resolves the folder through the helper's per-user local base path
            ' instead of the fixed local application data subfolder used above.
            Dim folder As String = My.Computer.FileSystem.CombinePath(LyncHelpers.GetBaseFolderPath(FolderType.CurrentUserLocal), "Logs")
            'exit if path is null
            If Not String.IsNullOrEmpty(folder) Then
                'create the Logs folder if it doesn't exist
                If Not My.Computer.FileSystem.DirectoryExists(folder) Then My.Computer.FileSystem.CreateDirectory(folder)
                'open the Logs folder in windows explorer
                System.Diagnostics.Process.Start(folder)
            End If
        End If
    End Sub

    Private Function CanOpenWindowsExplorer_LogFilesExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenWindowsExplorer_LogFiles() As ICommand
        Get
            Return New RelayCommand(AddressOf OpenWindowsExplorer_LogFilesExecute, AddressOf CanOpenWindowsExplorer_LogFilesExecute)
        End Get
    End Property


    ''' <summary>
    ''' Unlike the logs command, this does not create the folder; an empty path from the helper
    ''' simply does nothing.
    ''' </summary>
    Private Sub OpenWindowsExplorer_CDRExecute()
        Dim folder As String = LyncHelpers.GetFolderPath_CDR()
        'exit if path is null
        If Not String.IsNullOrEmpty(folder) Then
            'open the call reporting folder in windows explorer
            System.Diagnostics.Process.Start(folder)
        End If
    End Sub

    Private Function CanOpenWindowsExplorer_CDRExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property OpenWindowsExplorer_CDR() As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf OpenWindowsExplorer_CDRExecute, AddressOf CanOpenWindowsExplorer_CDRExecute)
        End Get
    End Property

    Private Sub ImportConfigExecute()
        Try
            ' The user-level config is opened only to read its file extension for the dialog
            ' filter. Example: a path ending in user.config gives ".config", and the filter
            ' becomes "Config file (*.config)|*.config".
            Dim userConfig As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal)
            Dim dialog As OpenFileDialog = New OpenFileDialog() With {.Filter = String.Format(filedialogfilter, Path.GetExtension(userConfig.FilePath)), .FileName = String.Format("{0}Settings.config", "AttendantPro"), .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)}
            Dim dialogResult As Boolean? = dialog.ShowDialog()

            ' dialogResult is a nullable Boolean, and a Nothing result is treated as False, so no import
            ' runs.
            If dialogResult Then HelperFunctions.ImportXMLToConfig(dialog.FileName)

        Catch ex As Exception
            ' Any failure is logged and shown to the user. Settings are then reloaded from disk,
            ' which discards in-memory values that a partial import may have changed.
            logger.Error(ex, "Error importing config.")
            MsgBox(ex.Message)
            My.Settings.Reload()
        End Try
    End Sub

    Private Function CanImportConfigExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ImportConfig() As ICommand
        Get
            Return New RelayCommand(AddressOf ImportConfigExecute, AddressOf CanImportConfigExecute)
        End Get
    End Property

    ''' <summary>
    ''' Writes every setting of this settings class to a file the user picks. It saves all settings
    ''' to the user config, builds the export from that file, and then restores the original config
    ''' files. The Finally block runs the restore even when the export throws, and the exception
    ''' still reaches the caller afterwards.
    ''' </summary>
    Private Sub ExportConfigExecute()

        ' Paths and HasFile are captured before anything is saved, so the Finally block knows
        ' which original files existed and need restoring.
        Dim currUserSettings As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal)
        Dim currUserSettingsPath As String = currUserSettings.FilePath
        Dim currUserSettingsHasFile As Boolean = currUserSettings.HasFile

        Dim currRoamingLevel As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoaming)
        Dim currRoamingLevelPath As String = currRoamingLevel.FilePath
        Dim currRoamingLevelHasFile As Boolean = currRoamingLevel.HasFile

        Dim dialog As SaveFileDialog = New SaveFileDialog() With {
            .Filter = String.Format(filedialogfilter, Path.GetExtension(currUserSettingsPath)),
            .FileName = String.Format("{0}Settings.config", "AttendantPro"),
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        }

        Dim dialogResult As Boolean? = dialog.ShowDialog()

        ' A cancelled or closed dialog returns Nothing, which counts as False here. Cancelling
        ' returns before any file is touched.
        If Not dialogResult.GetValueOrDefault() Then
            Return
        End If

        'Create temp file, copy current config file to there
        Dim bakUserSettings As String = Path.GetTempFileName()
        ' GetTempFileName already creates an empty file. The backup is only filled when an
        ' original exists, and only existing originals are restored later.
        If currUserSettingsHasFile Then
            File.Copy(currUserSettingsPath, bakUserSettings, True)
        End If

        'Create temp file, copy current config file to there
        Dim bakRoamingSettings As String = Path.GetTempFileName()
        If currRoamingLevelHasFile Then
            File.Copy(currRoamingLevelPath, bakRoamingSettings, True)
        End If

        Dim bakExportConfigFile As String = Nothing
        Dim updatedFile As String = Nothing
        Try
            'Save all settings
            For Each setting As SettingsPropertyValue In My.Settings.PropertyValues()
                ' Marking every value dirty makes Save write all settings, defaults included, so
                ' the export contains the complete set and not only changed values.
                setting.IsDirty = True
            Next
            My.Settings.Save()

            ' The group name is the section name under which this settings class is stored in the
            ' config XML. The XPath queries below use it as an element name.
            Dim exportGroupName As String = My.Settings.Context("GroupName").ToString()

            'Load the config file, get all setting sections not equal to collection base name, remove collection base.
            Dim currentUserExport As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal)
            ' Re-opened after Save so the roaming file path and HasFile reflect the state just
            ' written.
            currRoamingLevel = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoaming)

            bakExportConfigFile = Path.GetTempFileName()
            File.Copy(currentUserExport.FilePath, bakExportConfigFile, True)

            Dim configFile As XDocument = XDocument.Load(bakExportConfigFile)
            ' Finds every section declared in a sectionGroup except this class's. Example: with
            ' declarations for this class and one other section, only the other is returned.
            Dim otherCollections As List(Of XElement) = configFile.XPathSelectElements(String.Format("//sectionGroup/section[@name!='{0}']", exportGroupName)).ToList()

            For Each collection As XElement In otherCollections
                Dim collectionName As String = collection.Attribute("name").Value
                ' Removes both the other section's settings element and its declaration, leaving
                ' only this class's section in the export document.
                configFile.XPathSelectElement(String.Format("//{0}", collectionName)).Remove()
                collection.Remove()
            Next

            'Write out the updated file temporarily
            'Then load in the current user settings from roaming to ensure they are passed
            'Then remove from the XMLDoc all settings flagged as "Don't Export"
            'Save the updated config file

            'Write updated file to temp
            updatedFile = Path.GetTempFileName()

            ' Roaming-scoped settings are stored in a separate file. They are merged into the
            ' export document so it carries both levels.
            If Not currRoamingLevel Is Nothing AndAlso currRoamingLevel.HasFile Then
                File.Copy(currRoamingLevel.FilePath, updatedFile, True)

                'Load current settings
                Dim xml As XDocument = XDocument.Load(updatedFile)

                'Load selected settings
                Dim setList As IEnumerable(Of XElement) = xml.XPathSelectElements(String.Format("//{0}/setting", exportGroupName))

                For Each setting As XElement In setList
                    Dim settingName As String = setting.Attribute("name")?.Value

                    'Replace existing element, if it exists.  Otherwise, add it
                    Dim targetXPath As String = String.Format("//{0}/setting[@name='{1}']", exportGroupName, settingName)
                    Dim target As XElement = configFile.XPathSelectElement(targetXPath)
                    If Not target Is Nothing Then
                        ' A same-named setting from the roaming file replaces the local one. A
                        ' setting with no match is appended to the group element, and skipped if
                        ' that element is absent.
                        target.ReplaceWith(setting)
                    Else
                        Dim targetGroup As XElement = configFile.XPathSelectElement(String.Format("//{0}", exportGroupName))
                        If Not targetGroup Is Nothing Then
                            targetGroup.Add(setting)
                        End If
                    End If
                Next
            End If

            'Remove "Don't Export Settings"
            For Each setting As SettingsPropertyValue In My.Settings.PropertyValues()
                ' Settings whose property carries DoNotExportSettingAttribute are stripped after
                ' the merge, so a roaming copy cannot bring them back.
                If setting.Property.Attributes.ContainsKey(GetType(DoNotExportSettingAttribute)) Then
                    Dim targetString = String.Format("//{0}/setting[@name='{1}']", exportGroupName, setting.Name)
                    Dim target As XElement = configFile.XPathSelectElement(targetString)
                    If Not target Is Nothing Then
                        target.Remove()
                    End If
                End If
            Next

            'Save the XML to the export location
            configFile.Save(dialog.FileName)
        Finally

            'Replace files
            'Delete current
            'Move new
            If currUserSettingsHasFile Then
                ' Deleting and then moving the backup undoes the Save above, so the on-disk config
                ' returns to its state before export. The move is skipped if the folder no longer
                ' exists.
                If File.Exists(currUserSettingsPath) Then File.Delete(currUserSettingsPath)
                If IO.Directory.Exists(Path.GetDirectoryName(currUserSettingsPath)) Then File.Move(bakUserSettings, currUserSettingsPath)
            End If
            If currRoamingLevelHasFile Then
                If File.Exists(currRoamingLevelPath) Then File.Delete(currRoamingLevelPath)
                If IO.Directory.Exists(Path.GetDirectoryName(currRoamingLevelPath)) Then File.Move(bakRoamingSettings, currRoamingLevelPath)
            End If

            'Delete temp files
            If File.Exists(bakUserSettings) Then File.Delete(bakUserSettings)
            ' File.Exists returns False for Nothing, so temp paths never assigned because of an
            ' early failure are skipped safely. Backups that were moved back are no longer at the
            ' temp path.
            If File.Exists(bakExportConfigFile) Then File.Delete(bakExportConfigFile)
            If File.Exists(bakRoamingSettings) Then File.Delete(bakRoamingSettings)
            If File.Exists(updatedFile) Then File.Delete(updatedFile)

            ' Refreshing the cached section and reloading makes the in-memory settings match the
            ' restored files.
            ConfigurationManager.RefreshSection("userSettings")
            My.Settings.Reload()
        End Try
    End Sub

    Private Function CanExportConfigExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property ExportConfig() As ICommand
        Get
            Return New RelayCommand(AddressOf ExportConfigExecute, AddressOf CanExportConfigExecute)
        End Get
    End Property

    ''' <summary>
    ''' Asks a tenant administrator to grant the configured client app consent for all users. The
    ''' acquired token is discarded; only the consent side effect matters.
    ''' </summary>
    Private Sub RequestO365OAuthAdminConsentExecute()
        Try
            Dim authContext As New AuthenticationContext("https://login.windows.net/common/oauth2")
            ' The resource is the Graph endpoint cut down to scheme, host and port, so any path in
            ' the setting is dropped. A relative value makes GetLeftPart throw, which is caught
            ' and logged.
            Dim endpoint As String = New Uri(My.Settings.O365_GraphEndpoint, UriKind.RelativeOrAbsolute).GetLeftPart(UriPartial.Authority)
            ' The extra query parameter "prompt=admin_consent" turns the sign-in into an
            ' admin-consent prompt. Failures, a cancelled prompt among them, are only logged and
            ' nothing is shown to the user.
            authContext.AcquireToken(endpoint, My.Settings.O365OAuth_ClientID, New Uri(My.Settings.O365OAuth_RedirectURI), PromptBehavior.Auto, UserIdentifier.AnyUser, "prompt=admin_consent")
        Catch ex As Exception
            logger.Error(ex, "Error prompting for admin consent.")
        End Try
    End Sub

    Private Function CanRequestO365OAuthAdminConsentExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property RequestO365OAuthAdminConsent() As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf RequestO365OAuthAdminConsentExecute, AddressOf CanRequestO365OAuthAdminConsentExecute)
        End Get
    End Property

    Private Sub RequestEWSModernAuthAdminConsentExecute()
        Try
            'Prompt for UCMA / EWS Admin Consent
            Dim authContext As New AuthenticationContext("https://login.windows.net/common/oauth2")
            ' Same flow as the Graph consent above, but the resource comes from the EWS OAuth URL
            ' setting and the EWS modern-auth client ID and redirect URI.
            Dim endpoint As String = New Uri(My.Settings.EWS_DefaultOAuthURL, UriKind.RelativeOrAbsolute).GetLeftPart(UriPartial.Authority)
            authContext.AcquireToken(endpoint, My.Settings.EWS_ModernAuthClientID, New Uri(My.Settings.EWS_ModernAuthRedirectURI), PromptBehavior.Auto, UserIdentifier.AnyUser, "prompt=admin_consent")

        Catch ex As Exception
            logger.Error(ex, "Error prompting for admin consent.")
        End Try
    End Sub

    Private Function CanRequestEWSModernAuthAdminConsentExecute() As Boolean
        Return True
    End Function

    Public ReadOnly Property RequestEWSModernAuthAdminConsent() As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf RequestEWSModernAuthAdminConsentExecute, AddressOf CanRequestEWSModernAuthAdminConsentExecute)
        End Get
    End Property


End Class
