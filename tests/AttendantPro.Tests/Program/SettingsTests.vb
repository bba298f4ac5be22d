Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Public Class SettingsTests

    ' On Windows ConfigurationManager's per-user configuration is the file the settings provider writes; Mono names it by
    ' a placeholder folder instead, so the test links that folder to the provider's. Gives the local user.config.
    <DllImport("libc")>
    Private Shared Function symlink(target As String, linkPath As String) As Integer
    End Function

    ''' <summary>
    ''' For the roaming level, then roaming-and-local, asks SettingsFileRecovery for the user.config
    ''' path ConfigurationManager uses. If that folder is missing, it finds the one user.config the
    ''' provider wrote under the matching special folder and links its folder there. Returns the
    ''' path for the last level, the local file.
    ''' </summary>
    Private Shared Function JoinUserConfigs() As String
        Dim localFile As String = Nothing
        For Each level In {ConfigurationUserLevel.PerUserRoaming, ConfigurationUserLevel.PerUserRoamingAndLocal}
            localFile = GetType(AttendantPro.SettingsFileRecovery).GetMethod("GetUserSettingsFile", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {level})
            Dim folder = Path.GetDirectoryName(localFile)
            If Directory.Exists(folder) Then Continue For
            Dim root = Environment.GetFolderPath(If(level = ConfigurationUserLevel.PerUserRoaming, Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.LocalApplicationData))
            ' Single throws unless exactly one user.config lies under the root.
            Dim written = Directory.GetFiles(root, "user.config", SearchOption.AllDirectories).Single()
            ' Only the parent is made, because the link itself is created at folder.
            Directory.CreateDirectory(Path.GetDirectoryName(folder))
            symlink(Path.GetDirectoryName(written), folder)
        Next
        Return localFile
    End Function

    <Fact>
    Public Sub Export_WritesEverySettingButTheDoNotExportOnes_AndLeavesTheStoredSettingsAsTheyWere()
        Dim settings = AttendantPro.My.MySettings.Default
        Dim savedPattern = settings.PhoneNumberPattern
        Try
            ' The new pattern is set but never saved: the export must carry it while the
            ' user.config text stays the same.
            settings.PhoneNumberPattern = "^00(\d+)$"
            Dim stored = JoinUserConfigs()
            Dim before = File.ReadAllText(stored)
            ' The window's constructor lists the program's image resources and loads Exchange folders; its commands need neither.
            Dim vm = CType(FormatterServices.GetUninitializedObject(GetType(AttendantPro.SettingsWindowViewModel)), AttendantPro.SettingsWindowViewModel)
            vm.ExportConfig.Execute(Nothing)

            ' The export goes to the user's Personal folder as AttendantProSettings.config.
            Dim exported = XDocument.Load(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "AttendantProSettings.config"))
            ' Maps each setting's name attribute to its value text; ToDictionary throws if a name
            ' appears twice.
            Dim values = exported.Descendants("setting").ToDictionary(Function(s) s.@name, Function(s) s.<value>.Value)
            Assert.Equal("^00(\d+)$", values("PhoneNumberPattern"))
            For Each p As SettingsProperty In settings.Properties
                ' The inequality acts as exclusive or: each property is exported exactly when it
                ' lacks DoNotExportSettingAttribute.
                Assert.True(p.Attributes.ContainsKey(GetType(AttendantPro.DoNotExportSettingAttribute)) <> values.ContainsKey(p.Name), p.Name)
            Next
            Assert.Equal(before, File.ReadAllText(stored))
        Finally
            settings.PhoneNumberPattern = savedPattern
        End Try
    End Sub

    <Fact>
    Public Sub Export_ThatCannotBeWritten_StillLeavesTheStoredSettingsAsTheyWere()
        Dim settings = AttendantPro.My.MySettings.Default
        Dim savedPattern = settings.PhoneNumberPattern
        ' A folder where the export file should go makes the last save fail.
        Dim target = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "AttendantProSettings.config")
        If File.Exists(target) Then File.Delete(target)
        Directory.CreateDirectory(target)
        Try
            settings.PhoneNumberPattern = "^00(\d+)$"
            JoinUserConfigs()
            ' Every user.config under both roots is read, so a write to any of them fails the
            ' comparison.
            Dim stored = {Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.LocalApplicationData}.
                SelectMany(Function(f) Directory.GetFiles(Environment.GetFolderPath(f), "user.config", SearchOption.AllDirectories)).ToArray()
            Dim before = stored.Select(AddressOf File.ReadAllText).ToArray()
            Dim vm = CType(FormatterServices.GetUninitializedObject(GetType(AttendantPro.SettingsWindowViewModel)), AttendantPro.SettingsWindowViewModel)
            ' Writing over the folder at target throws UnauthorizedAccessException.
            Assert.Throws(Of UnauthorizedAccessException)(Sub() vm.ExportConfig.Execute(Nothing))
            Assert.Equal(before, stored.Select(AddressOf File.ReadAllText))
        Finally
            ' The non-recursive delete is enough because the folder made at target is empty.
            Directory.Delete(target)
            settings.PhoneNumberPattern = savedPattern
        End Try
    End Sub

    ''' <summary>
    ''' The "tel:" prefix is removed, then the rule applied: "+442071234567" becomes "0" +
    ''' "2071234567". A number the pattern does not match comes back unchanged, as does a sip
    ''' address. The unparsable "^\+(" still gives 4412345, and Nothing gives "".
    ''' </summary>
    <Theory>
    <InlineData("^\+(.*)$", "$1", "tel:+4412345", "4412345")>
    <InlineData("^\+44(\d+)$", "0$1", "tel:+442071234567", "02071234567")>
    <InlineData("^\+1(\d{10})$", "$1", "tel:+4412345", "+4412345")>
    <InlineData("^\+(.*)$", "$1", "sip:reception@example.test", "reception@example.test")>
    <InlineData("^\+(", "$1", "tel:+4412345", "4412345")>
    <InlineData("^\+(.*)$", "$1", Nothing, "")>
    Public Sub CallerNumber_FollowsThePhoneNumberRule(pattern As String, translation As String, uri As String, expected As String)
        Dim settings = AttendantPro.My.MySettings.Default
        Dim savedPattern = settings.PhoneNumberPattern, savedTranslation = settings.PhoneNumberTranslation
        Try
            settings.PhoneNumberPattern = pattern
            settings.PhoneNumberTranslation = translation
            ' GetOtherPartyPhoneNumber reads the pattern and translation from the settings at the
            ' time of the call.
            Assert.Equal(expected, AttendantPro.HelperFunctions.GetOtherPartyPhoneNumber(uri))
        Finally
            settings.PhoneNumberPattern = savedPattern
            settings.PhoneNumberTranslation = savedTranslation
        End Try
    End Sub

    <Theory>
    <InlineData("+442071234567", "02071234567")>
    <InlineData("+15551234567", "No matches.")>
    <InlineData("", "")>
    Public Sub SettingsWindowTester_ShowsTheTranslatedNumber(number As String, shown As String)
        Dim settings = AttendantPro.My.MySettings.Default
        ' The Finally restores these three settings, which the view model's setters write through
        ' to.
        Dim saved = {settings.PhoneNumberPattern, settings.PhoneNumberTranslation, settings.PhoneNumberTest}
        Dim vm = CType(FormatterServices.GetUninitializedObject(GetType(AttendantPro.SettingsWindowViewModel)), AttendantPro.SettingsWindowViewModel)
        Try
            vm.PhoneNumberPattern = "^\+44(\d+)$"
            vm.PhoneNumberTranslation = "0$1"
            vm.PhoneNumberTest = number
            ' "+442071234567" gives "0" + "2071234567". "+15551234567" does not match
            ' "^\+44(\d+)$" and shows "No matches.", and an empty number shows nothing.
            Assert.Equal(shown, vm.PhoneNumberTestTranslated)
        Finally
            settings.PhoneNumberPattern = saved(0)
            settings.PhoneNumberTranslation = saved(1)
            settings.PhoneNumberTest = saved(2)
        End Try
    End Sub

End Class
