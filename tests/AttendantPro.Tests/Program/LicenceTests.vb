<Collection("AttendantPro.Application")>
Public Class LicenceTests

    ' The check as RefreshApp runs it at sign-in: with no key, or a key that cannot be read, the program stays unregistered.
    <Theory>
    <InlineData("")>
    <InlineData("not-a-key")>
    Public Sub ValidateKey_LeavesTheProgramUnregistered(key As String)
        Dim main = TheProgram.Main
        Dim settings = AttendantPro.My.MySettings.Default
        Dim saved = settings.AuthorizationKey
        Try
            settings.AuthorizationKey = key
            Dim vm As New AttendantPro.AuthKeyViewModel(AttendantPro.AuthKeyViewModel.AppsFeaturesEnum.AttendantPro, main.SelfContactVM.Uri, main.GetSipDomainOfCurrentUser)
            Assert.False(vm.Registered)
            Assert.Null(vm.APKey)
        Finally
            settings.AuthorizationKey = saved
        End Try
    End Sub

End Class
