Imports MelteTro

Public Class MelteTroTests

    <Fact>
    Public Sub DecodeKeyString_GivesTheFiveFields()
        ' The five fields are separated by semicolons, in this order: name, domain, expiry, major
        ' version and trial flag. The expected expiry reads the date as month/day/year with a
        ' 12-hour clock.
        Dim key = AttendantProKeyHelpers.DecodeKeyString("TestApp;example.test;3/7/2001 1:02:03 PM;2;True")
        Assert.Equal("TestApp", key.AppName)
        Assert.Equal("example.test", key.SipDomain)
        Assert.Equal(New DateTime(2001, 3, 7, 13, 2, 3), key.ExpireDate)
        Assert.Equal(2, key.AppMajorVersion)
        Assert.True(key.IsTrial)
    End Sub

    <Fact>
    Public Sub DecodeKeyString_MalformedGivesNothing()
        ' Both an unparsable date and too few fields give Nothing rather than an exception.
        Assert.Null(AttendantProKeyHelpers.DecodeKeyString("TestApp;example.test;not a date"))
        Assert.Null(AttendantProKeyHelpers.DecodeKeyString("TestApp;example.test"))
    End Sub

    <Fact>
    Public Sub EncryptThenDecrypt_GivesTheTextBack()
        Dim secret = "a test secret of its own"
        ' The same secret is used both ways. The cipher must differ from the plain text, and
        ' decrypting it must return the original.
        Dim cipher = Crypto.EncryptStringAES("plain text", secret)
        Assert.NotEqual("plain text", cipher)
        Assert.Equal("plain text", Crypto.DecryptStringAES(cipher, secret))
    End Sub

    <Fact>
    Public Sub EncryptAndDecrypt_EmptyArgumentsThrow()
        ' Encryption throws ArgumentNullException for an empty text or an empty secret, and
        ' decryption throws it for an empty cipher. Empty strings are not treated as null.
        Assert.Throws(Of ArgumentNullException)(Function() Crypto.EncryptStringAES("", "secret"))
        Assert.Throws(Of ArgumentNullException)(Function() Crypto.EncryptStringAES("text", ""))
        Assert.Throws(Of ArgumentNullException)(Function() Crypto.DecryptStringAES("", "secret"))
    End Sub

    <Fact>
    Public Sub IsValidEmail_AcceptsGoodAndRefusesBad()
        Dim validator As New EmailAddressValidator
        Assert.True(validator.IsValidEmail("someone@example.com"))
        ' The doubled @ and the empty string are both refused.
        Assert.False(validator.IsValidEmail("someone@@example"))
        Assert.False(validator.IsValidEmail(""))
    End Sub

End Class
