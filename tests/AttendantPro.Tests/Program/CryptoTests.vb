Imports System.Security.Cryptography
Imports Crypto = AttendantPro.Crypto

''' <summary>
''' Checks the two string protections of Crypto: the AES pair keyed by a shared secret, whose
''' failures reach the caller as exceptions, and the per-user DPAPI pair, whose failures come back
''' as an empty value.
''' </summary>
Public Class CryptoTests

    <Fact>
    Public Sub Aes_RoundTripsWithItsSecret_AndOtherwiseTheErrorReachesTheCaller()
        Dim cipher = Crypto.EncryptStringAES("sip:someone@example.test", "shared secret")
        Assert.NotEqual("sip:someone@example.test", cipher)
        Assert.Equal("sip:someone@example.test", Crypto.DecryptStringAES(cipher, "shared secret"))
        ' The same cipher read with a different secret must fail with CryptographicException
        ' rather than return altered text.
        Assert.Throws(Of CryptographicException)(Function() Crypto.DecryptStringAES(cipher, "another secret"))
        ' Input that is not base64 fails before any decryption, as a FormatException.
        Assert.Throws(Of FormatException)(Function() Crypto.DecryptStringAES("not base64!", "shared secret"))
    End Sub

    <Theory>
    <InlineData(True, "", "secret")>
    <InlineData(True, "text", "")>
    <InlineData(False, "", "secret")>
    <InlineData(False, "AAAA", "")>
    Public Sub Aes_EmptyTextOrSecretThrows(encrypt As Boolean, text As String, secret As String)
        ' Both directions reject an empty text or an empty secret with ArgumentNullException, even
        ' though the value is empty rather than Nothing.
        Assert.Throws(Of ArgumentNullException)(Function() If(encrypt, Crypto.EncryptStringAES(text, secret), Crypto.DecryptStringAES(text, secret)))
    End Sub

    <Fact>
    Public Sub Dpapi_RoundTripsForThisUser_AndAnythingUnreadableGivesAnEmptyValue()
        ' The stored value is protected for the current user, so this round trip holds for the
        ' account running the tests.
        Dim stored = Crypto.EncryptString(Crypto.ToSecureString("pa55 wörd"))
        Assert.NotEqual("pa55 wörd", stored)
        Assert.Equal("pa55 wörd", Crypto.ToInsecureString(Crypto.DecryptString(stored)))
        ' Protected without the program's entropy, not base64, or nothing at all: an empty value each time.
        Dim otherEntropy = Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.Unicode.GetBytes("pa55 wörd"), Nothing, DataProtectionScope.CurrentUser))
        Assert.Equal(0, Crypto.DecryptString(otherEntropy).Length)
        Assert.Equal(0, Crypto.DecryptString("not base64!").Length)
        Assert.Equal(0, Crypto.DecryptString(Nothing).Length)
    End Sub

End Class
