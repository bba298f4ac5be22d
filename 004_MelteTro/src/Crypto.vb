Imports NLog
Imports System.IO
Imports System.Security.Cryptography

Public Class Crypto

    ''' <summary>
    ''' Both methods derive keys from this same fixed salt, so one secret yields one key and IV in
    ''' each; changing it leaves earlier ciphertexts undecryptable.
    ''' </summary>
    Private Shared _salt As Byte() = Text.Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")

    ''' <summary>
    ''' Encrypts plainText with a key and IV derived from sharedSecret and returns the ciphertext as
    ''' Base64, which DecryptStringAES reverses only with the same secret. Null or empty arguments
    ''' throw before the Try, while any later failure is logged, shown in a message box, and yields
    ''' Nothing.
    ''' </summary>
    Public Shared Function EncryptStringAES(plainText As String, sharedSecret As String) As String

        Dim logger As NLog.Logger = LogManager.GetCurrentClassLogger
        logger.Trace("Encrypting String")

        If String.IsNullOrEmpty(plainText) Then
            Throw New ArgumentNullException("plainText")
        End If

        If String.IsNullOrEmpty(sharedSecret) Then
            Throw New ArgumentNullException("sharedSecret")
        End If

        Dim outStr As String = Nothing ' Encrypted string to return
        Dim aesAlg As RijndaelManaged = Nothing ' RijndaelManaged object used to encrypt the data.

        Try
            ' generate the key for encrypting.....
            logger.Trace("Generating decryption key")
            ' Rfc2898DeriveBytes is a PBKDF2 byte stream: successive GetBytes calls return
            ' successive bytes, so the key and IV below come from one continuous sequence.
            Dim key As New Rfc2898DeriveBytes(sharedSecret, _salt)
            logger.Trace("Generated decryption key")

            ' Create a RijndaelManaged object
            logger.Trace("Create CryptoAlgorithm object")
            aesAlg = New RijndaelManaged

            logger.Trace("RijndaelManaged: Set Key")
            ' With the default 256-bit key size this takes the first 32 derived bytes; the IV must
            ' be read after it, in this order, to match DecryptStringAES.
            aesAlg.Key = key.GetBytes(aesAlg.KeySize / 8)

            logger.Trace("RijndaelManaged: Set IV")
            ' The default 128-bit block size gives a 16-byte IV, the next 16 bytes of the same
            ' derivation.
            aesAlg.IV = key.GetBytes(aesAlg.BlockSize / 8)

            ' Create an encryptor to perform the stream transform.
            logger.Trace("RijndaelManaged: CreateEncryptor from Key and IV")
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for encryption.
            logger.Trace("Create new MemoryStream()")
            Using msEncrypt As New MemoryStream

                logger.Trace("Create new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)")
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    logger.Trace("Create new StreamWriter(csEncrypt)")
                    Using swEncrypt As New StreamWriter(csEncrypt)

                        'Write all data to the stream.
                        logger.Trace("Write all data to the stream")
                        swEncrypt.Write(plainText)

                    End Using
                End Using

                ' return encrypted string.
                logger.Trace("Convert ToBase64String")
                ' ToArray is read only after the writer and CryptoStream are disposed, because
                ' disposing them flushes the text and writes the final padded block; reading
                ' earlier would lose the tail of the ciphertext.
                outStr = Convert.ToBase64String(msEncrypt.ToArray())

            End Using

        Catch ex As System.Exception
            logger.ErrorException(ex.Message, ex)
            MsgBox(ex.Message)

        Finally

            ' Clear the RijndaelManaged object.
            If Not aesAlg Is Nothing Then
                ' Runs on success and on failure alike, releasing the algorithm's resources.
                aesAlg.Clear()
            End If
        End Try

        Return outStr

    End Function

    ''' <summary>
    ''' Reverses EncryptStringAES: decodes the Base64, then decrypts with the key and IV derived in
    ''' the same order from sharedSecret and the shared salt. Malformed Base64 or a padding failure
    ''' from a wrong secret is caught, logged and shown, and Nothing is returned.
    ''' </summary>
    Public Shared Function DecryptStringAES(cipherText As String, sharedSecret As String) As String

        Dim logger As NLog.Logger = LogManager.GetCurrentClassLogger
        logger.Trace("Decrypting String")

        ' argument checking
        If String.IsNullOrEmpty(cipherText) Then
            Throw New ArgumentNullException("cipherText")
        End If

        If String.IsNullOrEmpty(sharedSecret) Then
            Throw New ArgumentNullException("sharedSecret")
        End If

        ' RijndaelManaged object used to decrypt the data.
        Dim aesAlg As RijndaelManaged = Nothing

        ' Decrypted string to return
        Dim plaintext As String = Nothing

        Try
            ' generate the key for decrypter
            logger.Trace("Generating decryption key")
            Dim key As New Rfc2898DeriveBytes(sharedSecret, _salt)
            logger.Trace("Generated decryption key")

            ' Create a RijndaelManaged object
            logger.Trace("Create RijndaelManaged object")
            aesAlg = New RijndaelManaged

            logger.Trace("RijndaelManaged: Set Key")
            aesAlg.Key = key.GetBytes(aesAlg.KeySize / 8)

            logger.Trace("RijndaelManaged: Set IV")
            ' Key first, then IV, exactly as in EncryptStringAES; reading them in the other order
            ' would derive different values and decryption would fail.
            aesAlg.IV = key.GetBytes(aesAlg.BlockSize / 8)

            ' Create a decrytor to perform the stream transform.
            logger.Trace("RijndaelManaged: CreateDecryptor from Key and IV")
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            logger.Trace("Convert FromBase64String to Bytes")
            Dim bytes As Byte() = Convert.FromBase64String(cipherText)

            logger.Trace("Create new MemoryStream(bytes)")
            Using msDecrypt As New MemoryStream(bytes)
                'Create the streams used for decryption.
                logger.Trace("Create new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)")
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)

                    logger.Trace("Create new StreamReader(csDecrypt)")
                    Using srDecrypt As New StreamReader(csDecrypt)

                        ' Read the decrypted bytes from the decrypting stream
                        ' and place them in a string.
                        logger.Trace("Read the decrypted bytes from the decrypting stream and place them in a string")
                        ' ReadToEnd pulls the whole stream through the decryptor, which strips the
                        ' padding from the final block.
                        plaintext = srDecrypt.ReadToEnd()

                    End Using
                End Using
            End Using

        Catch ex As Exception
            logger.ErrorException(ex.Message, ex)
            MsgBox(ex.Message)

        Finally

            ' Clear the RijndaelManaged object.
            If Not aesAlg Is Nothing Then
                aesAlg.Clear()
            End If
        End Try

        Return plaintext

    End Function


End Class
