Imports System.Reflection
Imports MelteTro

Public Class LicenceTests

    Private Const Domain As String = "example.test"

    ' A key string of the program's own form, encrypted the way the check decrypts it. Each case below gets every field
    ' right but the one its refusal branch checks, so every key built here is one the check refuses.
    Private Shared Function KeyFor(appName As String, sipDomain As String, expires As Date, major As Integer) As String
        Dim secret = GetType(AttendantPro.AuthKeyViewModel).GetField("sk", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim plain = AttendantProKeyHelpers.EncodeKeyString(New AttendantProKey(appName, sipDomain, expires, major, False))
        Return AttendantPro.Crypto.EncryptStringAES(plain, secret)
    End Function

    <Theory>
    <InlineData("no key", False)>
    <InlineData("malformed", False)>
    <InlineData("another SIP domain", True)>
    <InlineData("expired", True)>
    <InlineData("older major version", True)>
    <InlineData("another program", True)>
    Public Sub ValidateKey_LeavesTheProgramUnregistered(refusal As String, decoded As Boolean)
        Dim app As New AttendantPro.Application()
        Dim major = AttendantPro.Application.GetAppVersion().Major
        Dim key As String = ""
        Select Case refusal
            Case "malformed" : key = "not-a-key"
            Case "another SIP domain" : key = KeyFor("AttendantPro", "other.example", Date.Now.AddYears(1), major)
            Case "expired" : key = KeyFor("AttendantPro", Domain, Date.Now.AddDays(-1), major)
            Case "older major version" : key = KeyFor("AttendantPro", Domain, Date.Now.AddYears(1), major - 1)
            Case "another program" : key = KeyFor("CallMonitorPro", Domain, Date.Now.AddYears(1), major)
        End Select
        Dim settings = AttendantPro.My.MySettings.Default
        Dim saved = settings.AuthorizationKey
        Try
            settings.AuthorizationKey = key
            Dim vm As New AttendantPro.AuthKeyViewModel(AttendantPro.AuthKeyViewModel.AppsFeaturesEnum.AttendantPro, "someone@" & Domain, Domain)
            Assert.False(vm.Registered)
            ' A decoded key shows the refusal came from its own branch, not from a failure to read the key.
            Assert.Equal(decoded, vm.APKey IsNot Nothing)
        Finally
            settings.AuthorizationKey = saved
        End Try
    End Sub

End Class
