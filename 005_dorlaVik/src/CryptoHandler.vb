Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Static helpers for two symmetric schemes, with ciphertext always carried as Base64 text. AES
''' takes its key and IV from a password through Rfc2898DeriveBytes. TripleDES takes a fixed key and
''' IV, each derived by hashing a string.
''' </summary>
Friend Class CryptoHandler
    ''' <summary>
    ''' This value is UTF-8 encoded and used as the Rfc2898DeriveBytes salt, not as the AES IV
    ''' itself, so encrypt and decrypt must get the same value or decryption fails.
    ''' </summary>
    Const MS_initVector As String = "1928abef"

    ''' <summary>
    ''' Uses the class default salt; text produced here must be read back with the two-argument
    ''' DecryptAES or with MS_initVector passed explicitly.
    ''' </summary>
    Protected Friend Shared Function EncryptAES(psUTF8String As String, psPassword As String) As String
        Return EncryptAES(psUTF8String, psPassword, MS_initVector)
    End Function
    ''' <summary>
    ''' The text is UTF-8 encoded, encrypted, and returned as Base64. Any exception inside,
    ''' including a Nothing password or text, is replaced by a generic exception, so callers see no
    ''' inner cause.
    ''' </summary>
    Protected Friend Shared Function EncryptAES(psUTF8String As String, psPassword As String, psInitVector As String) As String

        Dim loCryptoProvider As AesCryptoServiceProvider
        Dim loCryptoStream As CryptoStream = Nothing
        Dim loMemoryStream As MemoryStream = Nothing
        loCryptoProvider = Nothing

        Try

            Dim result As Byte()

            Dim loPasswordBytes = Encoding.UTF8.GetBytes(psPassword)
            Dim loTextBytes = Encoding.UTF8.GetBytes(psUTF8String)
            Dim loInitVectorBytes = Encoding.UTF8.GetBytes(psInitVector)

            loCryptoProvider = New AesCryptoServiceProvider()
            ' The same derived byte stream supplies the key and then the IV, so the order of the
            ' next two lines must match in EncryptAES and DecryptAES.
            Dim loDeriveBytes As New Rfc2898DeriveBytes(psPassword, loInitVectorBytes)

            ' A new AesCryptoServiceProvider has a 32-byte key and a 16-byte IV. Derived bytes
            ' 0-31 therefore become the key and bytes 32-47 become the IV.
            loCryptoProvider.Key = loDeriveBytes.GetBytes(loCryptoProvider.Key.Length)
            loCryptoProvider.IV = loDeriveBytes.GetBytes(loCryptoProvider.IV.Length)

            loMemoryStream = New MemoryStream()
            loCryptoStream = New CryptoStream(loMemoryStream, loCryptoProvider.CreateEncryptor(), CryptoStreamMode.Write)
            loCryptoStream.Write(loTextBytes, 0, loTextBytes.Length)
            ' FlushFinalBlock writes the last block with padding, so a 5-byte input yields 16
            ' bytes of ciphertext and 24 Base64 characters. Without it the final block would be
            ' missing.
            loCryptoStream.FlushFinalBlock()
            loCryptoStream.Close()

            ' MemoryStream.ToArray still returns the written bytes after the CryptoStream has
            ' closed the underlying stream.
            result = loMemoryStream.ToArray()

            loMemoryStream.Close()

            Return Convert.ToBase64String(result)
        Catch ex As Exception
            Throw New Exception("Error while Encrypting")
        Finally
            ' Clear runs on both success and failure, so the derived key material is released
            ' either way.
            If loCryptoProvider IsNot Nothing Then loCryptoProvider.Clear()
        End Try

    End Function
    Protected Friend Shared Function DecryptAES(psBase64String As String, psPassword As String) As String
        Return DecryptAES(psBase64String, psPassword, MS_initVector)
    End Function
    ''' <summary>
    ''' Reverses EncryptAES and expects Base64 made with the same password and salt. Nothing input
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Protected Friend Shared Function DecryptAES(psBase64String As String, psPassword As String, psInitVector As String) As String
        If psBase64String Is Nothing Then Return Nothing

        Dim loCryptoStream As CryptoStream = Nothing
        Dim loMemoryStream As MemoryStream = Nothing
        Dim loCryptoProvider As AesCryptoServiceProvider = Nothing

        Try

            Dim loPasswordBytes = Encoding.UTF8.GetBytes(psPassword)
            Dim loInitVectorBytes = Encoding.UTF8.GetBytes(psInitVector)
            ' Invalid Base64, a wrong password and a wrong salt all end in the same generic "Error
            ' while decrypting" exception.
            Dim loBase64StringBytes = Convert.FromBase64String(psBase64String)

            loCryptoProvider = New AesCryptoServiceProvider()
            Dim loDeriveBytes As New Rfc2898DeriveBytes(psPassword, loInitVectorBytes)

            loCryptoProvider.Key = loDeriveBytes.GetBytes(loCryptoProvider.Key.Length)
            loCryptoProvider.IV = loDeriveBytes.GetBytes(loCryptoProvider.IV.Length)

            Dim result As Byte()

            loMemoryStream = New MemoryStream()
            loCryptoStream = New CryptoStream(loMemoryStream, loCryptoProvider.CreateDecryptor(), CryptoStreamMode.Write)
            loCryptoStream.Write(loBase64StringBytes, 0, loBase64StringBytes.Length)
            ' In decrypt mode, Close finishes the final block and removes padding before the
            ' memory stream is read, so it must come before ToArray.
            loCryptoStream.Close()

            result = loMemoryStream.ToArray()
            loMemoryStream.Close()

            Return Encoding.UTF8.GetString(result)
        Catch ex As Exception
            Throw New Exception("Error while decrypting")
        Finally
            If loCryptoProvider IsNot Nothing Then loCryptoProvider.Clear()
        End Try


    End Function
    ' https://stackoverflow.com/questions/22653652/converting-from-literal-shared-key-to-aes-key
    Private Shared Function getTripleDESCryptoServiceProvider() As TripleDESCryptoServiceProvider

        ' Both TripleDES methods call this, which gives them identical key and IV. Because both
        ' are fixed, equal plaintexts always produce equal ciphertexts.
        Dim crypto = New TripleDESCryptoServiceProvider()
        With crypto
            ' Properly truncates key now
            .Key = truncateHash("<TRIPLEDES_KEY>", crypto.KeySize \ 8)
            .IV = truncateHash("", crypto.BlockSize \ 8)
        End With

        Return crypto
    End Function

    ' 
    ' https://stackoverflow.com/questions/22653652/converting-from-literal-shared-key-to-aes-key
    ' 
    ' byte[] must be truncated to either be the right size, or at minimum,
    ' to become at least the size needed. In this case, some encryption
    ' algorithms take only 16 bytes (which is just the sizeInBthe, esp. AES)
    ' so I truncate out a 128-bit or 192-bit key and pass to the proper
    ' encryption algorithm.
    ' 

    Private Shared Function truncateHash(key As String, length As Integer) As Byte()

        ' The string is UTF-16 encoded (Encoding.Unicode) and hashed with SHA-1 into 20 bytes.
        Using sha1 = New SHA1CryptoServiceProvider()

            ' Hash the key 
            Dim keyBytes = Encoding.Unicode.GetBytes(key)
            ' ReDim Preserve then cuts or extends the hash to the requested length. For a 24-byte
            ' request, the 20 hash bytes are followed by 4 zero bytes; for an 8-byte request, only
            ' the first 8 hash bytes remain.
            Dim hash = sha1.ComputeHash(keyBytes)

            ' Truncate or pad the hash 
            ReDim Preserve hash(length - 1)
            Return hash
        End Using
    End Function

    ''' <summary>
    ''' Plaintext is UTF-16 encoded here, unlike the UTF-8 AES path, so only decryptTripleDES reads
    ''' these strings back correctly.
    ''' </summary>
    Protected Friend Shared Function encryptTripleDES(psPlaintext As String) As String
        Using crypto = getTripleDESCryptoServiceProvider()
            Dim plaintextBytes = Encoding.Unicode.GetBytes(psPlaintext)
            Using ciphertextStream = New MemoryStream(), transform = crypto.CreateEncryptor(), cs = New CryptoStream(ciphertextStream, transform, CryptoStreamMode.Write)

                cs.Write(plaintextBytes, 0, plaintextBytes.Length)
                cs.FlushFinalBlock()

                ' The array is read inside the Using block, after FlushFinalBlock has written the
                ' padded last block.
                Return Convert.ToBase64String(ciphertextStream.ToArray())
            End Using
        End Using
    End Function

    Protected Friend Shared Function decryptTripleDES(psEncryptedtext As String) As String
        Using crypto = getTripleDESCryptoServiceProvider()
            Dim ciphertextBytes = Convert.FromBase64String(psEncryptedtext)
            Using plaintextStream = New MemoryStream(), transform = crypto.CreateDecryptor(), cs = New CryptoStream(plaintextStream, transform, CryptoStreamMode.Write)

                cs.Write(ciphertextBytes, 0, ciphertextBytes.Length)
                ' Flushing here removes padding. A corrupted or foreign ciphertext throws at this
                ' point, and unlike the AES path the exception is not wrapped.
                cs.FlushFinalBlock()

                Return Encoding.Unicode.GetString(plaintextStream.ToArray())
            End Using
        End Using
    End Function
End Class
