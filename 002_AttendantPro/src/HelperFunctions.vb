Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Infralution.Localization.Wpf
Imports Microsoft.Win32
Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports NLog.Targets.Wrappers

Module HelperFunctions
    Private appLogger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' These keys must match the keys used in the merged theme dictionaries, because custom layouts
    ''' only replace entries that already exist.
    ''' </summary>
    Private Const CCT1 As String = "CustomContactTemplate1"
    Private Const CCT2 As String = "CustomContactTemplate2"
    Private Const CCT3 As String = "CustomContactTemplate3"
    Private Const CLCT As String = "CustomListContactTemplate"
    Friend Const configsection_userSettings As String = "userSettings"
    Friend Const configContext_GroupName As String = "GroupName"


    ''' <summary>
    ''' Returns a string value that's not null or empty.
    ''' </summary>
    ''' <param name="arguments"></param>
    ''' <returns></returns>
    Public Function ReturnFirstNonEmptyString(ParamArray arguments As String()) As String
        For Each arg In arguments
            ' Nothing and empty strings are skipped, but a whitespace-only string is returned.
            If Not String.IsNullOrEmpty(arg) Then Return arg
        Next
        Return String.Empty
    End Function

    Friend Function IsValidRegex(pattern As String) As Boolean
        If String.IsNullOrEmpty(pattern) Then Return False

        Try
            ' Running against an empty string checks the pattern without needing a match. An
            ' ArgumentException means the pattern is invalid.
            Regex.Match(String.Empty, pattern)
        Catch ex As ArgumentException
            Return False
        End Try

        Return True
    End Function

    Friend Function IsValidRegex(pattern As String, replacement As String) As Boolean
        If String.IsNullOrEmpty(pattern) Then Return False

        Try
            Regex.Replace(String.Empty, pattern, replacement)
        Catch ex As ArgumentException
            Return False
        End Try

        Return True
    End Function

    Friend Function ApplyPhonePattern(number As String) As String
        Try
            Return Regex.Replace(number, My.Settings.PhoneNumberPattern, My.Settings.PhoneNumberTranslation)
        Catch ex As ArgumentException
            appLogger.Error(ex, "Error normalizing phone number.")
            ' If the configured pattern is invalid, the fallback only strips a leading plus, so
            ' +4412345 becomes 4412345.
            Return If(number Is Nothing, String.Empty, Regex.Replace(number, "^\+(.*)$", "$1"))
        End Try
    End Function

    Friend Function RemoveSipProtocolFromString(sipaddress As String) As String
        ' The whole address is lowercased and every "sip:" is removed, not only a leading one.
        ' SIP:AB becomes ab.
        Return sipaddress.ToLower().Replace("sip:", Nothing)
    End Function

    Friend Function ReplacePlaceholdersInString(inputstring As String, dict As Dictionary(Of String, String)) As String
        Dim templatestringSB = New StringBuilder(inputstring)
        For Each kvp As KeyValuePair(Of String, String) In dict
            ' Keys are replaced in dictionary order, so text inserted by one value can be replaced
            ' again by a later key.
            templatestringSB.Replace(kvp.Key, kvp.Value)
        Next

        Return templatestringSB.ToString()
    End Function

    Friend Sub GenerateEmail(emailaddress As String)
        GenerateEmail(emailaddress, Nothing)
    End Sub

    Friend Sub GenerateEmail(emailaddress As String, subject As String)
        GenerateEmail(emailaddress, subject, Nothing)
    End Sub

    Friend Sub GenerateEmail(emailaddress As String, subject As String, body As String)
        GenerateEmail(emailaddress, subject, body, Nothing, Nothing)
    End Sub

    Friend Sub GenerateEmail(emailaddress As List(Of String), subject As String, body As String, cc As List(Of String), bcc As List(Of String))
        ' All three lists must be non-null, because String.Join throws here, outside the try of
        ' the overload it calls.
        GenerateEmail(String.Join(";", emailaddress), subject, body, String.Join(";", cc), String.Join(";", bcc))
    End Sub

    Friend Sub GenerateEmail(emailaddress As String, subject As String, body As String, cc As String, bcc As String)
        Try
            ' The address, subject and body are URL-encoded. Cc and bcc go in as given. Line
            ' breaks in the body, and the %0A that callers already put for them, become %0A.
            Dim sbemailrequest = New StringBuilder(String.Format("mailto:{0}", WebUtility.UrlEncode(emailaddress)))

            ' This check ignores whitespace, but the checks below only skip empty strings. A
            ' subject of " " is still added when the body has text.
            If Not String.IsNullOrWhiteSpace(subject) _
                OrElse Not String.IsNullOrWhiteSpace(body) _
                OrElse (Not String.IsNullOrWhiteSpace(cc)) _
                OrElse (Not String.IsNullOrWhiteSpace(bcc)) _
            Then
                Dim paramlist As New List(Of String)
                If Not String.IsNullOrEmpty(subject) Then
                    paramlist.Add(String.Format("subject={0}", Uri.EscapeDataString(subject)))
                End If
                If Not String.IsNullOrEmpty(body) Then
                    paramlist.Add(String.Format("body={0}", Uri.EscapeDataString(body.Replace(Environment.NewLine, vbLf)).Replace("%250A", "%0A")))
                End If
                If Not String.IsNullOrEmpty(cc) Then
                    paramlist.Add(String.Format("cc={0}", cc))
                End If
                If Not String.IsNullOrEmpty(bcc) Then
                    paramlist.Add(String.Format("bcc={0}", bcc))
                End If
                sbemailrequest.Append("?").Append(String.Join("&", paramlist))
            End If

            appLogger.Trace("Generating email:  {0}", sbemailrequest.ToString())
            ' The mailto URI is handed to the shell's registered mail handler. Failures are
            ' logged, not raised.
            Process.Start(sbemailrequest.ToString())
        Catch ex As Exception
            appLogger.Error(ex, "{0} - Problem generating email.", "GenerateEmail")
        End Try
    End Sub

    Friend Sub SetAutoStartApplication(autostart As Boolean)
        Try
            If (autostart) Then
                ' The path is quoted so that a path containing spaces starts correctly. A missing
                ' Run key makes OpenSubKey return Nothing, and the resulting error is only logged.
                Using rkApp As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                    rkApp.SetValue("AttendantPro", """" & Reflection.Assembly.GetEntryAssembly.Location & """")
                End Using
            Else
                Using rkApp As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                    ' Passing False means removing an entry that was never written is a no-op.
                    rkApp.DeleteValue("AttendantPro", False)
                End Using
            End If
        Catch ex As Exception
            appLogger.Error(ex, String.Format("error in {0}", "SetAutoStartApplication"))
        End Try
    End Sub

    Friend Sub SetAppTheme(win As Window)
        SetAppTheme(win.Resources)
    End Sub

    Friend Sub SetAppTheme(rd As ResourceDictionary)
        ' These paths must stay textually identical to the Source values in the XAML that merges
        ' them, since the match is a plain string comparison.
        Dim LyncStyle As String = String.Format("/{0};component/Styles/Lync2013/Lync2013.xaml", "AttendantPro")
        Dim Skype4BStyle As String = String.Format("/{0};component/Styles/Skype4B/Skype4B.xaml", "AttendantPro")
        Dim Skype4B2016Style As String = String.Format("/{0};component/Styles/Skype4B_2016/Skype4B_2016.xaml", "AttendantPro")
        Dim TeamsV1Style As String = String.Format("/{0};component/Styles/TeamsV1/TeamsV1.xaml", "AttendantPro")

        Dim MouseStyle As String = String.Format("/{0};component/Styles/TouchMouse/Mouse.xaml", "AttendantPro")
        Dim TouchStyle As String = String.Format("/{0};component/Styles/TouchMouse/Touch.xaml", "AttendantPro")

        Dim SizeSet1_NormalStyle As String = String.Format("/{0};component/Styles/Sizing/SizeSet1_Normal.xaml", "AttendantPro")
        Dim SizeSet2_LargeStyle As String = String.Format("/{0};component/Styles/Sizing/SizeSet2_Large.xaml", "AttendantPro")
        Dim SizeSet3_XLargeStyle As String = String.Format("/{0};component/Styles/Sizing/SizeSet3_XLarge.xaml", "AttendantPro")

        Dim UISkins = {LyncStyle, Skype4BStyle, Skype4B2016Style, TeamsV1Style}

        Dim stylestoload As String = Nothing

        Select Case My.Settings.UISkin
            Case UISkinOptions.Lync2013
                stylestoload = LyncStyle
            Case UISkinOptions.SkypeForBusiness2015
                stylestoload = Skype4BStyle
            Case UISkinOptions.SkypeForBusiness2016
                stylestoload = Skype4B2016Style
            Case UISkinOptions.TeamsV1
                stylestoload = TeamsV1Style
        End Select

        ReplaceResourceDictionary(rd, UISkins, stylestoload)

        Dim TouchVsMouseStyles = {MouseStyle, TouchStyle}
        If Not My.Settings.EnableTouchUI Then
            stylestoload = MouseStyle
        Else
            stylestoload = TouchStyle
        End If
        ReplaceResourceDictionary(rd, TouchVsMouseStyles, stylestoload)

        Dim UISizes = {SizeSet1_NormalStyle, SizeSet2_LargeStyle, SizeSet3_XLargeStyle}
        Select Case My.Settings.AppSizeSet
            Case AppSizeSetEnum.Normal
                stylestoload = SizeSet1_NormalStyle
            Case AppSizeSetEnum.Large
                stylestoload = SizeSet2_LargeStyle
            Case AppSizeSetEnum.XLarge
                stylestoload = SizeSet3_XLargeStyle
        End Select
        ReplaceResourceDictionary(rd, UISizes, stylestoload)

    End Sub

    ''' <summary>
    ''' Finds a resource dictionary which matches listtoreplace. If it finds the resource, replaces it with the resource found in newrd.
    ''' </summary>
    ''' <param name="rd"></param>
    ''' <param name="listtoreplace"></param>
    ''' <param name="newrd"></param>
    Private Sub ReplaceResourceDictionary(rd As ResourceDictionary, listtoreplace As IEnumerable(Of String), newrd As String)
        ' The dictionaries are matched on Source.OriginalString, exactly as built in SetAppTheme,
        ' so every merged dictionary is expected to have a Source. Only the first match is
        ' replaced. If none of the listed sources is merged, nothing is added.
        Dim rdoriginal As ResourceDictionary = rd.MergedDictionaries.FirstOrDefault(Function(md) listtoreplace.Contains(md.Source.OriginalString))

        If rdoriginal IsNot Nothing Then
            If rdoriginal.Source.OriginalString <> newrd Then
                Dim indexoforiginaltoreplace = rd.MergedDictionaries.IndexOf(rdoriginal)
                If indexoforiginaltoreplace <> -1 Then
                    ' Replacing at the same index keeps the merge order, and the order decides
                    ' which dictionary wins when keys collide.
                    rd.MergedDictionaries(indexoforiginaltoreplace) = New ResourceDictionary With {.Source = New Uri(newrd, UriKind.RelativeOrAbsolute)}
                End If
            End If
        End If
    End Sub

    Friend Sub LoadCustomTemplates(rd As ResourceDictionary)
        Try
            Dim CustomDataTemplate1 = My.Settings.CustomContactLayout1
            Dim CustomDataTemplate2 = My.Settings.CustomContactLayout2
            Dim CustomDataTemplate3 = My.Settings.CustomContactLayout3
            Dim CustomListDataTemplate = My.Settings.CustomListContactLayout

            Dim validCT1 = Not String.IsNullOrEmpty(CustomDataTemplate1)
            Dim validCT2 = Not String.IsNullOrEmpty(CustomDataTemplate2)
            Dim validCT3 = Not String.IsNullOrEmpty(CustomDataTemplate3)
            Dim validCLT = Not String.IsNullOrEmpty(CustomListDataTemplate)

            ' When all four layout settings are empty, the dictionary is not touched.
            If validCT1 OrElse validCT2 OrElse validCT3 OrElse validCLT Then

                Dim templatedictionary As ResourceDictionary
                Dim ct As DataTemplate

                ' The four swaps are batched between BeginInit and EndInit.
                rd.BeginInit()

                If validCT1 Then
                    ct = ParseDataTemplate(CustomDataTemplate1)
                    If ct IsNot Nothing Then
                        ' Only the first merged dictionary that already holds the key is changed.
                        ' If no dictionary defines the key, the custom template is dropped without
                        ' a log entry.
                        For Each templatedictionary In rd.MergedDictionaries
                            If templatedictionary.Contains(CCT1) Then
                                templatedictionary.Remove(CCT1)
                                templatedictionary.Add(CCT1, ct)
                                Exit For
                            End If
                        Next
                    End If
                End If

                If validCT2 Then
                    ct = ParseDataTemplate(CustomDataTemplate2)
                    If ct IsNot Nothing Then
                        For Each templatedictionary In rd.MergedDictionaries
                            If templatedictionary.Contains(CCT2) Then
                                templatedictionary.Remove(CCT2)
                                templatedictionary.Add(CCT2, ct)
                                Exit For
                            End If
                        Next
                    End If
                End If

                If validCT3 Then
                    ct = ParseDataTemplate(CustomDataTemplate3)
                    If ct IsNot Nothing Then
                        For Each templatedictionary In rd.MergedDictionaries
                            If templatedictionary.Contains(CCT3) Then
                                templatedictionary.Remove(CCT3)
                                templatedictionary.Add(CCT3, ct)
                                Exit For
                            End If
                        Next
                    End If
                End If

                If validCLT Then
                    ct = ParseDataTemplate(CustomListDataTemplate)
                    If ct IsNot Nothing Then
                        For Each templatedictionary In rd.MergedDictionaries
                            If templatedictionary.Contains(CLCT) Then
                                templatedictionary.Remove(CLCT)
                                templatedictionary.Add(CLCT, ct)
                                Exit For
                            End If
                        Next
                    End If
                End If

                rd.EndInit()


            End If
        Catch ex As Exception
            appLogger.Error(ex, "Error loading custom XAML.")
        End Try
    End Sub

    Private Function ParseDataTemplate(CustomDataTemplate As String) As DataTemplate
        Dim dt As DataTemplate = Nothing
        Try
            ' Only this exact attribute text, with double quotes and no extra spaces, is
            ' rewritten. The added assembly name lets XamlReader.Parse resolve local types at run
            ' time.
            dt = TryCast(XamlReader.Parse(CustomDataTemplate.Replace("xmlns:local=""clr-namespace:AttendantPro""", "xmlns:local=""clr-namespace:AttendantPro;assembly=AttendantPro""")), DataTemplate)
            If dt IsNot Nothing Then
                Try
                    ' LoadContent builds the template now, so a broken layout is rejected here
                    ' instead of failing when it is rendered. A rejected template leaves the
                    ' built-in one in place.
                    dt.LoadContent()
                Catch ex As Exception
                    appLogger.Error(ex, "Error loading content in custom DataTemplate.")
                    dt = Nothing
                End Try
            End If
        Catch ex As Exception
            appLogger.Error(ex, "Error parsing custom DataTemplate.")
            dt = Nothing
        End Try
        Return dt
    End Function

#Region "Config file handling"
    Friend Sub FixConfigSections()
        ' Both the local and the roaming user files are checked, because either one can lack the
        ' section.
        FixConfigSections(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal))
        FixConfigSections(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoaming))
    End Sub


    ''' <summary>
    ''' Will add a missing configuration section. This could happen when a previous version of the application is an earlier version and is missing the settings
    ''' and the new version has the missing settings. This prevents the "Configuration System failed to initialize" error when starting with the New version.
    ''' </summary>
    ''' <param name="config"></param>
    ''' <remarks>https://stackoverflow.com/questions/50681085/configurationerrorsexception-while-opening-appconfig-with-configurationmanager</remarks>
    Private Sub FixConfigSections(config As Configuration)
        Try
            If Not String.IsNullOrEmpty(config?.FilePath) Then
                'the FilePath exists only if a config file has already been created for a previous version
                Dim previousVersionFilePath As String = GetPreviousVersionSettingsFilePath(config)

                If Not String.IsNullOrEmpty(previousVersionFilePath) AndAlso File.Exists(previousVersionFilePath) Then
                    'Found a settings file for a previous version
                    'Add missing section

                    Dim doc As XDocument = XDocument.Load(previousVersionFilePath)
                    ' The group and section names are placed inside the XPath quotes as they are,
                    ' so they must not contain a single quote.
                    Dim sectionGroupElementPath = String.Format("//configSections/sectionGroup[@name='{0}']", configsection_userSettings)
                    Dim sectionElementName = My.Settings.Context(configContext_GroupName).ToString()
                    Dim sectionElementPath = String.Format("{0}/section[@name='{1}']", sectionGroupElementPath, sectionElementName)

                    Dim sectionElement = doc.XPathSelectElement(sectionElementPath)
                    If sectionElement Is Nothing Then
                        'add missing section element
                        Dim newsectionElement = <section name=<%= sectionElementName %> type="System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" allowExeDefinition="MachineToLocalUser" requirePermission="false"/>
                        ' If the userSettings group itself is missing, nothing is added, but the
                        ' file is still saved. The previous-version file is the one rewritten, not
                        ' the current one.
                        doc.XPathSelectElement(sectionGroupElementPath)?.Add(newsectionElement)
                    End If

                    'update previous settings file with missing section
                    doc.Save(previousVersionFilePath)
                End If
            End If
        Catch ex As Exception
            appLogger.Error(ex, "Error fixing user.config file.")
        End Try
    End Sub

#Region "Get Prior Version Settings File"

    ''' <summary>
    ''' ConfigurationManager's GetExeConfiguration will throw a ConfigurationErrorsException if the existing config file is 
    ''' missing one or more of the SectionGroups. This will search the siblings of the configDir directory and find an earlier 
    ''' version' that may have the missing SectionGroup.
    ''' 
    ''' Keep in mind that config file section missing is usually an issue only when the user of a given version updates to
    ''' a later version that has new settings. This is because an config section was added or renamed or removed. Also, the
    ''' configuration system just calls an XmlTextReader to read default settings from the xml to create a new config entry 
    ''' and will throw an error if the structure of the section is different.
    ''' </summary>
    ''' <param name="configLevel"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' LocalApplicationData
    ''' e.g. For _Microsoft Word_
    ''' C:\Users\&lt;username&gt;\AppData\Local\Microsoft\Office\14.0
    ''' In Windows 7 the settings are stored in 
    ''' C:\Users\&lt;username&gt;\AppData\Local
    ''' In Windows 8 the settings are stored in 
    ''' C:\Users\&lt;username&gt;\AppData\Local\Packages\&lt;app_id&gt;\Settings
    ''' </remarks>
    Friend Function GetPreviousVersionSettingsFilePath(configLevel As ConfigurationUserLevel) As String
        Return GetPreviousVersionSettingsFilePath(ConfigurationManager.OpenExeConfiguration(configLevel))
    End Function

    Friend Function GetPreviousVersionSettingsFilePath(config As Configuration) As String
        Return GetPreviousVersionSettingsFilePath(config.FilePath)
    End Function

    Friend Function GetPreviousVersionSettingsFilePath(currentVersionSettingsFilePath As String) As String
        Dim settingsfilepath As String = String.Empty

        If Not String.IsNullOrEmpty(currentVersionSettingsFilePath) Then
            Dim current_version_dir As DirectoryInfo = Directory.GetParent(currentVersionSettingsFilePath)

            Dim configDirVersion As Version = CreateVersion(current_version_dir.Name)

            Dim previousVersion As Version = Nothing
            Dim previousConfigVersionDir As DirectoryInfo = Nothing
            Dim previousConfigVersionSettingsFile As String = Nothing

            If configDirVersion Is Nothing Then
                Return Nothing
            End If

            Dim appSettingsDir As DirectoryInfo = Directory.GetParent(current_version_dir.FullName)
            If appSettingsDir.Exists Then
                For Each d As DirectoryInfo In appSettingsDir.GetDirectories()
                    Dim dirversion As Version = CreateVersion(d.Name)
                    ' Folder names that do not parse as versions are skipped. The current and
                    ' newer folders are excluded by the strict comparison.
                    If dirversion IsNot Nothing AndAlso dirversion < configDirVersion Then
                        If previousVersion Is Nothing Then
                            previousVersion = dirversion
                            previousConfigVersionDir = d
                        Else
                            If dirversion > previousVersion Then
                                previousVersion = dirversion
                                previousConfigVersionDir = d
                            End If
                        End If
                    End If
                Next

                If previousConfigVersionDir IsNot Nothing Then
                    previousConfigVersionSettingsFile = Path.Combine(previousConfigVersionDir.FullName,
                                                                     Path.GetFileName(currentVersionSettingsFilePath))
                End If

                ' File.Exists returns False for Nothing, so the case where no earlier folder was
                ' found needs no separate check.
                If File.Exists(previousConfigVersionSettingsFile) Then
                    settingsfilepath = previousConfigVersionSettingsFile
                End If

            End If
        End If

        Return settingsfilepath
    End Function

    ''' <summary>
    ''' Will retrieve the settings file path for the previous version based on the existing config path.
    ''' </summary>
    ''' <param name="config"></param>
    ''' <returns></returns>
    Public Function GetPreviousSettingsVersion(config As Configuration) As Version
        Dim configVersionCurrent As String = String.Empty

        ' This is where the code is going to do all the work. Get the user.config file
        ' It will most likely be at something like
        '       C:\\Users\{username}\AppData\Local\{companyname}\{assemblyname}\{version}\user.config
        If Not String.IsNullOrEmpty(config.FilePath) Then
            Try
                ' Get the directory for the current version user.config file - this will likely be something like
                ' C:\Users\{username}\AppData\Local\{companyname}\{assemblyname}\{version}
                Dim configDir_current_version As DirectoryInfo = Directory.GetParent(config.FilePath)

                Dim configDir_version As Version = CreateVersion(configDir_current_version.Name)
                Dim previousVersion As Version = Nothing

                If configDir_version Is Nothing Then
                    Return Nothing
                End If

                ' Need to go up one more directory to look at all the other versions Like:
                ' C:\Users\{username}\AppData\Local\{companyname}\{assemblyname}
                Dim appSettingsDir As DirectoryInfo = Directory.GetParent(configDir_current_version.FullName)
                If appSettingsDir.Exists Then
                    ' Loop through each directory in the appSettingsDir. Each directory is a different version
                    For Each d As DirectoryInfo In appSettingsDir.GetDirectories()

                        ' I'm going to extract the previous version by the directory name instead of getting the version
                        ' from the user.config file. This is because the user.config file may not exist for the
                        ' previous version if the person running the new version of the app has never actually 
                        ' run the previous version before
                        Dim dirversion As Version = CreateVersion(d.Name)
                        If dirversion IsNot Nothing Then

                            ' If I find a version that is less than config version and higher than the previous version
                            ' then set that version as the previous version
                            If dirversion < configDir_version Then
                                If previousVersion Is Nothing Then
                                    previousVersion = dirversion
                                Else
                                    If dirversion > previousVersion Then
                                        previousVersion = dirversion
                                    End If
                                End If
                            End If
                        End If
                    Next

                    Return previousVersion
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Version parsing needs two to four numeric parts. "2.0.5" parses, while "2" or "v2" give
    ''' Nothing instead of throwing.
    ''' </summary>
    Private Function CreateVersion(name As String) As Version
        Dim parsedVersion As Version = Nothing
        Try
            parsedVersion = New Version(name)
        Catch eArg As ArgumentException
            parsedVersion = Nothing
        Catch eOv As OverflowException
            parsedVersion = Nothing
        Catch eFormat As FormatException
            parsedVersion = Nothing
        Catch ex As Exception
            parsedVersion = Nothing
        End Try
        Return parsedVersion
    End Function
#End Region

#End Region

#Region "config file import function"
    Friend Sub ImportXMLToConfig(settingsfiletoimport As String)
        Dim cfg_local = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal)
        Dim cfg_roam = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoaming)

        Dim importdoc = XDocument.Load(settingsfiletoimport)

        ' The local file receives every setting only when no roaming file exists and the app is
        ' ClickOnce deployed. Otherwise each file gets only its own level's settings.
        ImportSettingsToUserConfig(cfg_local, importdoc, Not cfg_roam?.HasFile AndAlso MainViewModel.Current.IsClickOnceDeployed)
        ImportSettingsToUserConfig(cfg_roam, importdoc)
        ' The cached section must be refreshed before Reload, or My.Settings reads the old values
        ' back from memory.
        ConfigurationManager.RefreshSection(configsection_userSettings)

        My.Settings.Reload()
    End Sub

    Private Sub ImportSettingsToUserConfig(config As Configuration, settingstoimport_xml As XDocument, Optional importallsettings As Boolean = False)
        ' A level that has no file on disk yet is left untouched, so nothing is created for it.
        If config.HasFile AndAlso File.Exists(config.FilePath) Then
            Dim sectionGroupName As String = My.Settings.Context(configContext_GroupName).ToString()

            Dim userGroup = config.GetSectionGroup(configsection_userSettings)
            Dim userSection As ConfigurationSection = userGroup.Sections(sectionGroupName)

            ' Parsing the raw section lets single setting nodes be swapped. Settings that are
            ' absent from the import file keep their current values.
            Dim targetsectionxml = XDocument.Parse(userSection.SectionInformation.GetRawXml())

            Dim importlevelisuserroaming As Object = config.EvaluationContext.HostingContext.UserLevel = ConfigurationUserLevel.PerUserRoaming
            For Each setting As SettingsPropertyValue In My.Settings.PropertyValues
                ' Each setting goes only to the file whose level matches its roaming flag. With
                ' importallsettings set, every setting also goes to this file. The comparison is
                ' between an Object and a Boolean, so it is evaluated late-bound.
                If importlevelisuserroaming = IsRoamingSetting(setting.Property) OrElse importallsettings Then
                    Dim xpath As String = String.Format("//{0}/setting[@name='{1}']", sectionGroupName, setting.Name)

                    Dim xelementfromimportsettings = settingstoimport_xml.XPathSelectElement(xpath)

                    If xelementfromimportsettings IsNot Nothing Then
                        Dim xelementtoreplace = targetsectionxml.XPathSelectElement(xpath)

                        If xelementtoreplace IsNot Nothing Then
                            ' The element still belongs to the import document, so LINQ to XML
                            ' inserts a copy and leaves the import document as it was.
                            xelementtoreplace.ReplaceWith(xelementfromimportsettings)
                        Else
                            ' The raw section XML must have a root element named after the
                            ' settings group. Otherwise Element returns Nothing and Add throws.
                            targetsectionxml.Element(sectionGroupName).Add(xelementfromimportsettings)
                        End If
                    End If
                End If
            Next

            userSection.SectionInformation.SetRawXml(targetsectionxml.ToString())
            config.Save(ConfigurationSaveMode.Modified)
        End If
    End Sub

    Friend Function IsRoamingSetting(setting As SettingsProperty) As Boolean
        Dim sma = TryCast(setting.Attributes(GetType(SettingsManageabilityAttribute)), SettingsManageabilityAttribute)
        Return sma IsNot Nothing AndAlso (sma.Manageability And SettingsManageability.Roaming) = 0
    End Function
#End Region

#Region "Trace Logging Enable/Disable"
    Friend Sub EnableTraceLogging(enabletracing As Boolean)
        ' Both this lookup and the rule lookup below match on the name file_trace. That is the
        ' name given to the async wrapper, not the name of the inner file target.
        Dim tracetarget = LogManager.Configuration.ConfiguredNamedTargets.FirstOrDefault(Function(t As Target) t.Name = "file_trace")

        If enabletracing AndAlso tracetarget Is Nothing Then
            Dim wrappername = String.Format("{0}_wrapped", "file_trace")
            ' Archiving happens daily, named by date in yyyyMMdd form, with at most 6 archives
            ' kept beside the current trace.log.
            Dim tracefiletarget As New FileTarget(wrappername) With {
                .FileName = "${var:logdir}/trace.log",
                .Layout = "${longdate} ${pad:padding=-5:inner=${level:uppercase=true}} ${pad:padding=3:inner=${threadid}} ${pad:padding=-35:inner=${logger}} ${pad:padding=-5:inner=${event-properties:item=Source}} ${pad:padding=-32:inner=${event-properties:item=ItemId}} ${message} ${exception}",
                .ArchiveFileName = "${var:logdir}/trace.{#}.log",
                .ArchiveNumbering = ArchiveNumberingMode.Date,
                .ArchiveEvery = FileArchivePeriod.Day,
                .ArchiveDateFormat = "yyyyMMdd",
                .MaxArchiveFiles = 6
            }
            ' The async wrapper moves file writes off the logging thread.
            tracetarget = New AsyncTargetWrapper("file_trace", tracefiletarget)
            LogManager.Configuration.AddTarget("tracefilewrapper", tracetarget)
        End If

        ' Only a catch-all "*" rule that writes to file_trace counts as the trace rule.
        Dim traceloggingrule As LoggingRule = LogManager.Configuration.LoggingRules.FirstOrDefault(Function(r As LoggingRule) r.LoggerNamePattern = "*" AndAlso r.Targets.Any(Function(t As Target) t.Name = "file_trace"))

        ' Turning tracing off removes the rule only. The target and the lowered GlobalThreshold
        ' stay as they were.
        If enabletracing = False AndAlso traceloggingrule IsNot Nothing Then
            LogManager.Configuration.LoggingRules.Remove(traceloggingrule)
        ElseIf enabletracing Then
            If traceloggingrule IsNot Nothing Then
                traceloggingrule.EnableLoggingForLevels(LogLevel.Trace, LogLevel.Fatal)
            ElseIf tracetarget IsNot Nothing Then
                LogManager.Configuration.AddRuleForAllLevels(tracetarget, "*")
            End If
            ' Without lowering the global threshold, trace events would be dropped before they
            ' reach the rule.
            LogManager.GlobalThreshold = LogLevel.Trace
        End If

        ' Loggers already created, such as appLogger, only see the new rules after this call.
        LogManager.ReconfigExistingLoggers()
    End Sub
#End Region

    Public Function CreateConversationHistory(callDetailRecord As TalsaRen.Model.CallDetailRecord) As ConversationHistoryViewModel
        ' Only the exact, case-sensitive value "IN" selects the caller. Any other direction looks
        ' up the callee, so the lookup always targets the other party.
        Dim sipurilookup = If(callDetailRecord.CallDirection = "IN", callDetailRecord.CallerUri, callDetailRecord.CalleeUri)
        Return New ConversationHistoryViewModel(sipurilookup, MainViewModel.Current, callDetailRecord)
    End Function

    Public Function GetContactDoubleClickCallType(lContactViewModel As ContactViewModel) As ContactCallType
        Dim lContactDoubleClickActionSetting As String = My.Settings.ContactDoubleClickAction
        Dim desiredcalltype As ContactCallType = ContactCallType.Smart

        If Not String.IsNullOrWhiteSpace(lContactDoubleClickActionSetting) Then
            desiredcalltype = Translate_ContactDoubleClickActionSetting_to_ContactCallType(lContactDoubleClickActionSetting)
        End If

        ' A configured action that cannot start a call for this contact falls back to Smart.
        If Not lContactViewModel.CanStartCallExecute(desiredcalltype) Then
            'if the default for a double-click will not produce a call (ie, no work number,  etc) revert to smart
            desiredcalltype = ContactCallType.Smart
        End If

        Return desiredcalltype
    End Function

    Friend Function Translate_ContactDoubleClickActionSetting_to_ContactCallType(ContactDoubleClickActionSetting As String) As ContactCallType
        Dim _ContactCallType As ContactCallType

        ' Matching is exact and case-sensitive. Unknown text maps to Smart.
        Select Case ContactDoubleClickActionSetting
            Case "Lync Phone"
                _ContactCallType = ContactCallType.Lync
            Case "Work"
                _ContactCallType = ContactCallType.Work
            Case "Mobile"
                _ContactCallType = ContactCallType.Mobile
            Case "Voice Mail"
                _ContactCallType = ContactCallType.Voicemail
            Case "Smart"
                _ContactCallType = ContactCallType.Smart
            Case Else
                _ContactCallType = ContactCallType.Smart
        End Select

        Return _ContactCallType

    End Function

    Public Function GetOtherPartyPhoneNumber(uri As String) As String
        Dim pstnnumber As String = String.Empty

        If Not String.IsNullOrEmpty(uri) Then
            ' Only the first "tel:" is removed, with case-sensitive comparison.
            pstnnumber = ApplyPhonePattern(Replace(uri, "tel:", String.Empty, , 1, CompareMethod.Binary))
            appLogger.Trace("Cleaned phone number for Lookup URL: {0}", pstnnumber)
        End If

        ' A Nothing result makes the condition false, so no strip is attempted.
        If pstnnumber?.StartsWith("sip:") Then
            pstnnumber = Replace(pstnnumber, "sip:", String.Empty, , 1, CompareMethod.Binary)
        End If

        ' If cleaning left nothing, the pattern is applied to the raw URI instead.
        If String.IsNullOrEmpty(pstnnumber) Then
            pstnnumber = ApplyPhonePattern(uri)
        End If

        Return pstnnumber
    End Function


    ''' <summary>
    ''' Returns a message to be sent via IM in the consultation room between a provider and a customer when initiating a call.
    ''' </summary>
    ''' <param name="messagetype"></param>
    ''' <param name="template"></param>
    ''' <param name="cvm"></param>
    ''' <returns></returns>
    Public Function GenerateCallerInfoMessage(messagetype As CallerInfoMessageType, template As String, cvm As ConversationViewModel) As String
        appLogger.Debug("{0}: Generate message for {1} using template {2}", "GenerateCallerInfoMessage", messagetype, template)

        ' A missing template or conversation gives an empty message.
        If cvm IsNot Nothing AndAlso template IsNot Nothing Then
            Dim dictionarypairs As New Dictionary(Of String, String)
            dictionarypairs.Add("{callername}", cvm.MainParticipantDisplayName.ToString)
            dictionarypairs.Add("{callernumber}", cvm.MainParticipantEndpointLive)
            ' Date and time use the UI culture's short patterns, "d" and "t".
            dictionarypairs.Add("{calldate}", Now.ToString("d", CultureManager.UICulture))
            dictionarypairs.Add("{calltime}", Now.ToString("t", CultureManager.UICulture))
            ' StringBuilder.Replace treats a Nothing value as empty, so a missing note just blanks
            ' its placeholder.
            dictionarypairs.Add("{exchangenote}", cvm.ExchangeNote)

            If messagetype = CallerInfoMessageType.ParkFor Then
                ' The # in the orbit URI is encoded as %23 so it survives inside the href.
                ' Templates of other types leave a {parkorbit} placeholder as literal text.
                dictionarypairs.Add("{parkorbit}", String.Format("<a href=""{0}"">{1}</a>", Replace(cvm.SafeRetrieveOrbitUri, "#", "%23"), cvm.FriendlyOrbit))
            End If

            Dim templateStringSB As New StringBuilder(template)

            For Each kvp As KeyValuePair(Of String, String) In dictionarypairs
                appLogger.Trace($"  CallerInfoMessage placeholder:  {kvp.Key} = {kvp.Value}")
                templateStringSB.Replace(kvp.Key, kvp.Value)
            Next

            appLogger.Debug("{0}: Generated message for {1} : {2}", "GenerateCallerInfoMessage", messagetype, templateStringSB.ToString)
            Return templateStringSB.ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Adds an item to the collection if the item's type doesn't exist in the collection.
    ''' </summary>
    ''' <param name="collection"></param>
    ''' <param name="item"></param>
    ''' <returns>Returns true if item was added. False if not.</returns>
    ''' <remarks>Used by MainViewModel for by the main panel.</remarks>
    Public Function AddIfDoesntExistInCollection(collection As ObservableCollection(Of DetailPanelWrapper), item As DetailPanelWrapper) As Boolean
        Try
            ' Uniqueness is by runtime type, so a second instance of the same panel type is
            ' rejected even if its content differs.
            If Not collection.Any(Function(c) c.GetType Is item.GetType) Then
                collection.Add(item)
                Return True
            End If
        Catch ex As Exception
            appLogger.Error(ex, String.Format("Error: {0}", "AddIfDoesntExistInCollection"))
            Return False
        End Try

        Return False
    End Function

    Public Function GetNextSibling(itemsControl As ItemsControl, sibling As DependencyObject) As DependencyObject
        Try
            Dim collectioncount = itemsControl.Items.Count
            Dim foundcontrol As Boolean = False
            For i = 0 To collectioncount - 1
                ' ContainerFromIndex returns Nothing for items whose containers have not been
                ' generated, so with virtualization the result can be Nothing.
                Dim itemcontainer = itemsControl.ItemContainerGenerator.ContainerFromIndex(i)

                'iterate through the collection until the returned item is the same as the sibling parameter.
                'then return the next item in collection.
                If foundcontrol Then
                    Return itemcontainer
                End If

                If itemcontainer Is sibling Then
                    foundcontrol = True
                End If
            Next
        Catch ex As Exception
            appLogger.Error(ex, String.Format("An error in {0}", "GetNextSibling"))
        End Try

        Return Nothing
    End Function

    Public Function GetPreviousSibling(itemsControl As ItemsControl, sibling As DependencyObject) As DependencyObject
        Try
            Dim collectioncount = itemsControl.Items.Count
            For i = 0 To collectioncount - 1
                Dim itemcontainer = itemsControl.ItemContainerGenerator.ContainerFromIndex(i)

                'iterate through the collection until the returned item is the same as the sibling parameter.
                'then return the next object above that sibling.
                If itemcontainer Is sibling AndAlso i > 0 Then
                    ' The first item has no previous sibling, so it falls through to Nothing.
                    Return itemsControl.ItemContainerGenerator.ContainerFromIndex(i - 1)
                End If
            Next
        Catch ex As Exception
            appLogger.Error(ex, String.Format("An error in {0}", "GetPreviousSibling"))
        End Try

        Return Nothing
    End Function

    Public Function GetLastItem(listView As ItemsControl) As DependencyObject
        Try
            Dim collectioncount = listView.Items.Count

            Dim lastitem As DependencyObject = Nothing
            For i = 0 To collectioncount - 1
                ' The container at the last index is returned, and it can be Nothing if that row
                ' was never generated.
                lastitem = listView.ItemContainerGenerator.ContainerFromIndex(i)
            Next

            Return lastitem
        Catch ex As Exception
            appLogger.Error(ex, String.Format("An error in {0}", "GetLastItem"))
        End Try

        Return Nothing
    End Function


    Friend Function IMConsultScrollChanges(sender As Object, e As ScrollChangedEventArgs, _autoScroll As Boolean) As Boolean
        ' This cast chain assumes the ListView template's first visual child is a Border whose
        ' first child is the ScrollViewer. Any other template makes CType throw
        ' InvalidCastException here, and nothing in this method catches it.
        Dim listScrollViewer As ScrollViewer = CType(VisualTreeHelper.GetChild(CType(VisualTreeHelper.GetChild(CType(sender, ListView), 0), Border), 0), ScrollViewer)

        Dim retAutoScroll As Boolean = _autoScroll

        'listen for a change.
        If e.ExtentHeightChange = 0.0 Then
            'change came from user initiating
            If listScrollViewer.VerticalOffset = listScrollViewer.ScrollableHeight Then
                retAutoScroll = True
            Else
                retAutoScroll = False
            End If
        End If

        ' When the whole extent equals the change, the list went from empty to filled in one step,
        ' so auto-scroll is switched on for the first batch.
        If e.ExtentHeight = e.ExtentHeightChange Then
            retAutoScroll = True
        End If

        ' The view jumps to the end only when content actually grew and auto-scroll is on. A user
        ' scroll, or growth while the user is reading older rows, falls through to row snapping.
        If retAutoScroll AndAlso e.ExtentHeightChange <> 0.0 Then
            'scroll to end
            listScrollViewer.ScrollToVerticalOffset(listScrollViewer.ExtentHeight)
        Else
            Dim itemheight As Integer = 43
            ' This snaps the offset to the nearest multiple of the 43-unit row height, rounding
            ' halves upward. Offset 100 gives 100/43 = 2.33, so 86. Offset 107.5 gives 2.5, so
            ' 129.
            Dim position As Double = Math.Round((listScrollViewer.VerticalOffset / itemheight), 0, MidpointRounding.AwayFromZero) * itemheight

            ' If snapping lands at or past the scrollable end, the view scrolls to the bottom and
            ' the method returns early without tracing the position.
            If position >= listScrollViewer.ScrollableHeight Then
                listScrollViewer.ScrollToBottom()
                Return retAutoScroll
            End If

            appLogger.Trace($"ScrollViewer position: {position}")

            listScrollViewer.ScrollToVerticalOffset(position)
        End If

        Return retAutoScroll
    End Function


    ''' <summary>
    ''' Iterates through a search string provided by the user to decode filters into search field-name/search term pairs.
    ''' </summary>
    ''' <returns>A dictionary object of SearchField-SearchTerm pairs.</returns>
    Friend Function DecodeSearchString(searchString As String) As (normalizedSearchQuery As String, searchFilters As Dictionary(Of String, String))
        ' Item2 stays Nothing when the input is empty or holds no filters.
        Dim returnValue As (String, Dictionary(Of String, String)) = (String.Empty, Nothing)

        If Not String.IsNullOrEmpty(searchString) Then
            ' The pattern matches word:(term), where the term cannot contain ")". For "a
            ' title:(Boss) b", the query becomes "a  b" with two inner spaces, since Trim only
            ' removes outer spaces, and the filters are {title: Boss}.
            Dim pattern As String = String.Format("(?<{0}>\w+):\((?<{1}>(?:[^)])*)\)", "searchField", "searchTerm")

            Dim normalizedSearchQuery = Regex.Replace(searchString, pattern, String.Empty)

            returnValue.Item1 = normalizedSearchQuery.Trim(" "c)

            Dim matches = Regex.Matches(searchString, pattern)

            If matches.Count > 0 Then
                Dim searchFilters As New Dictionary(Of String, String)

                For Each filterMatch As Match In matches
                    ' A field that repeats with the same spelling keeps its last term. Keys
                    ' are case-sensitive, so title and Title are both kept.
                    searchFilters(filterMatch.Groups("searchField").Value) =
                                      filterMatch.Groups("searchTerm").Value
                Next

                returnValue.Item2 = searchFilters
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Takes a Dictionary of search fields parsed from a string and parses it into an AdvancedSearchFilters object to use in a search.
    ''' </summary>
    ''' <param name="searchFiltersDictionary"></param>
    ''' <returns></returns>
    Friend Function BuildAdvancedSearchFilters(searchFiltersDictionary As Dictionary(Of String, String)) As AdvancedSearchFilters
        Dim knownSearchFilters As Dictionary(Of ContactExternalSearchFields, String) = New Dictionary(Of ContactExternalSearchFields, String)
        Dim unknownSearchFilters As Dictionary(Of String, String) = New Dictionary(Of String, String)

        If searchFiltersDictionary?.Count > 0 Then
            ' Filters with an empty term are dropped.
            For Each kvp In searchFiltersDictionary.Where(Function(si) String.IsNullOrEmpty(si.Value) = False)
                Dim key = kvp.Key

                'replace normalized field names with ContactExternalSearchFields enum value names
                Select Case key.ToLower
                    Case "title"
                        key = ContactExternalSearchFields.JobTitle.ToString
                    Case "locationname"
                        key = ContactExternalSearchFields.Location.ToString
                End Select

                Dim csf As ContactExternalSearchFields

                If [Enum].TryParse(key, True, csf) Then
                    appLogger.Trace($"Add to Known Search Fields: {csf} - {kvp.Value}")
                    ' Two inputs that map to the same field, such as title and JobTitle, keep
                    ' the later term.
                    knownSearchFilters(csf) = kvp.Value
                Else
                    appLogger.Trace($"Add to Unknown Search Fields: {csf} - {kvp.Value}")
                    unknownSearchFilters.Add(key, kvp.Value)
                End If
            Next
        End If

        Return New AdvancedSearchFilters() With {.KnownSearchFilters = knownSearchFilters,
                                                 .UnknownSearchFilters = unknownSearchFilters}
    End Function


    ''' <summary>
    ''' Hashes a SIP address using MD5 (only the part before the @ sign, if there is one),
    ''' to store as a HashKey value.
    ''' Used within APContactCard object.
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    Friend Function GetHashedSipAddress(input As String) As String
        Dim sip As String = String.Empty
        Dim atsign As String = "@"

        If Not String.IsNullOrWhiteSpace(input) Then
            If input.IndexOf(atsign, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Only the first @ splits the input. The part after it is kept as given, and only
                ' the part before it is hashed.
                Dim sipparts As String() = input.Split(atsign.ToCharArray(), 2)
                sip = String.Join(atsign, {GetMd5Hash(sipparts(0)), sipparts(1)})
            Else
                sip = GetMd5Hash(input)
            End If
        End If

        Return sip
    End Function

    ''' <summary>
    ''' Generates an MD5 Hash for a string.
    ''' Used within APContactCard object.
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    Friend Function GetMd5Hash(ByVal input As String) As String
        ' Create a new instance of the MD5 object.
        Try
            Using md5Hash As MD5 = MD5.Create()
                ' Convert the input string to a byte array and compute the hash.
                Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))

                ' Create a new StringBuilder to collect the bytes
                ' and create a string.
                Dim sBuilder As New StringBuilder()

                ' Loop through each byte of the hashed data  
                ' and format each one as a hexadecimal string.
                For i As Integer = 0 To data.Length - 1
                    ' Each byte becomes two lowercase hex digits, so the 16-byte MD5 gives 32
                    ' characters.
                    sBuilder.Append(data(i).ToString("x2"))
                Next i

                ' Return the hexadecimal string.
                Return sBuilder.ToString()
            End Using
        Catch ex As Exception
            ' Errors give Nothing and are logged only at Trace level.
            appLogger.Trace(ex, String.Format("Error: {0}", "GetMd5Hash"))
            Return Nothing
        End Try
    End Function

    ' Verify a hash against a string.
    Friend Function VerifyMd5Hash(input As String, hash As String) As Boolean
        ' Hash the input.
        Dim hashOfInput As String = GetMd5Hash(input)

        ' Create a StringComparer an compare the hashes.
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase

        ' The comparison ignores case, so both upper- and lowercase hex hashes match.
        If 0 = comparer.Compare(hashOfInput, hash) Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Enum CallerInfoMessageType
        EmailCallBack
        ParkFor
        IMConsult
    End Enum

End Module
