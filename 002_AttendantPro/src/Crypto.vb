Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Two schemes: AES keyed from a shared secret, and DPAPI bound to the current Windows user.
''' </summary>
Public Class Crypto

#Region "AES"

    ''' <summary>
    ''' The salt used in Authentication encryption. 
    ''' </summary>
    ''' <remarks>Using the same salt is not very secure.</remarks>
    Private Shared _salt As Byte() = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")

    ''' <summary>
    ''' Encrypts your Data.
    ''' </summary>
    ''' <param name="plainText">Data that needs to be encrypted.</param>
    ''' <param name="sharedSecret">Authentication data that is used to encrypt your data.</param>
    Public Shared Function EncryptStringAES(plainText As String, sharedSecret As String) As String
        ' An empty string is rejected too, and reported as ArgumentNullException.
        If String.IsNullOrEmpty(plainText) Then Throw New ArgumentNullException("plainText")
        If String.IsNullOrEmpty(sharedSecret) Then Throw New ArgumentNullException("sharedSecret")

        Dim cipherText As String = Nothing
        Dim aesAlg As RijndaelManaged = Nothing

        Try
            ' generate the key from the shared secret and the salt
            Dim key As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(sharedSecret, _salt)

            ' create RijndaelManaged object
            aesAlg = New RijndaelManaged()
            ' Key and IV come from one derived byte stream, in this order. With the default
            ' sizes the first 32 bytes (256 / 8) are the key and the next 16 (128 / 8) are the
            ' IV. DecryptStringAES must draw them in the same order.
            aesAlg.Key = key.GetBytes(CInt(aesAlg.KeySize / 8))
            aesAlg.IV = key.GetBytes(CInt(aesAlg.BlockSize / 8))

            ' create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' create the streams used for encryption.
            Using msEncrypt As New MemoryStream()
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)

                        'Write all data to the stream.
                        swEncrypt.Write(plainText)
                    End Using
                End Using

                ' Read only after the writer and CryptoStream are disposed, because disposal
                ' flushes the final padded block.
                cipherText = Convert.ToBase64String(msEncrypt.ToArray())
            End Using
        Finally
            ' clear the RijndaelManaged object
            If aesAlg IsNot Nothing Then aesAlg.Clear()
        End Try

        Return cipherText
    End Function


    ''' <summary>
    ''' Decrypts your data.
    ''' </summary>
    ''' <param name="cipherText">Data that needs to be decrypted.</param>
    ''' <param name="sharedSecret">Authentication data that is used to decrypt your data.</param>
    Public Shared Function DecryptStringAES(cipherText As String, sharedSecret As String) As String
        If String.IsNullOrEmpty(cipherText) Then Throw New ArgumentNullException("cipherText")
        If String.IsNullOrEmpty(sharedSecret) Then Throw New ArgumentNullException("sharedSecret")

        Dim aesAlg As RijndaelManaged = Nothing
        Dim plaintext As String = Nothing

        ' Errors from Base64 decoding or decryption are not caught here and reach the caller.
        Try
            ' generate the key from the shared secret and the salt 
            Dim key As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(sharedSecret, _salt)

            ' create a RijndaelManaged objct 
            aesAlg = New RijndaelManaged()
            ' Must match the derivation order in EncryptStringAES, or the key and IV will
            ' differ.
            aesAlg.Key = key.GetBytes(CInt(aesAlg.KeySize / 8))
            aesAlg.IV = key.GetBytes(CInt(aesAlg.BlockSize / 8))

            ' create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            ' create the streams used for decryption 
            Dim bytes As Byte() = Convert.FromBase64String(cipherText)
            Using msDecrypt As New MemoryStream(bytes)
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt)

                        ' read the decrypted bytes from the decrypting stream and place them in a string 
                        plaintext = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        Finally
            ' clear the RijndaelManaged object 
            If aesAlg IsNot Nothing Then aesAlg.Clear()
        End Try

        Return plaintext
    End Function

#End Region

#Region "DPAPI"

    Public Shared Function EncryptString(input As SecureString) As String
        ' The text is encoded as UTF-16 and _salt is passed as DPAPI entropy. Unprotecting
        ' needs the same Windows user and the same entropy bytes.
        Dim encryptedData As String = Convert.ToBase64String(ProtectedData.Protect(Encoding.Unicode.GetBytes(ToInsecureString(input)), _salt, DataProtectionScope.CurrentUser))
        Return encryptedData
    End Function

    ''' <summary>
    ''' Returns an empty SecureString both for Nothing and for any failure, so callers cannot
    ''' tell a failure from an empty value.
    ''' </summary>
    Public Shared Function DecryptString(encryptedData As String) As SecureString
        Try
            If encryptedData IsNot Nothing Then
                Dim decryptedData As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), _salt, DataProtectionScope.CurrentUser)
                ' Must decode as UTF-16 to match EncryptString.
                Return ToSecureString(Encoding.Unicode.GetString(decryptedData))
            End If
            Return New SecureString()
        Catch e As Exception
            Return New SecureString()
        End Try
    End Function

    Public Shared Function ToSecureString(input As String) As SecureString
        Dim secure As New SecureString()
        For Each c As Char In input
            secure.AppendChar(c)
        Next
        ' The result cannot be modified after this.
        secure.MakeReadOnly()
        Return secure
    End Function

    Public Shared Function ToInsecureString(input As SecureString) As String
        Dim returnValue As String = String.Empty
        ' The unmanaged BSTR is zeroed before it is freed. The returned managed string still
        ' holds the text.
        Dim ptr As IntPtr = Marshal.SecureStringToBSTR(input)
        Try
            returnValue = Marshal.PtrToStringBSTR(ptr)
        Finally
            Marshal.ZeroFreeBSTR(ptr)
        End Try
        Return returnValue
    End Function

#End Region


End Class
