Imports ServiceInterchanger.Interchangers
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.ServiceInterchanger.Helper
    ''' <summary>
    ''' Encrypts and decrypts strings with TripleDES. Both directions build their provider through
    ''' the same function, so output of encryptTripleDES can be read back by decryptTripleDES.
    ''' </summary>
    Friend Class CryptoHandler

        Private Shared Function getTripleDESCryptoServiceProvider() As TripleDESCryptoServiceProvider
            Dim loTripleDES As New TripleDESCryptoServiceProvider()
            ' The default KeySize of 192 bits asks for 24 bytes, but SHA-1 yields 20, so four zero
            ' bytes are appended. The 64-bit BlockSize gives an 8-byte IV, taken as the first 8
            ' bytes of its hash.
            loTripleDES.Key = truncateHash("<encryption-key>", loTripleDES.KeySize \ 8)
            loTripleDES.IV = truncateHash("", loTripleDES.BlockSize \ 8)
            Return loTripleDES
        End Function

        Private Shared Function truncateHash(key As String, length As Integer) As Byte()
            Using sha1 As New SHA1CryptoServiceProvider

                ' The key characters are hashed as UTF-16 bytes.
                Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(key)
                Dim hash As Byte() = sha1.ComputeHash(keyBytes)

                ' ReDim Preserve cuts the 20-byte hash to length, or extends it with zero bytes.
                ReDim Preserve hash(length - 1)
                Return hash
            End Using
        End Function

        Friend Shared Function encryptTripleDES(psPlaintext As String) As String
            Using loTripleDES As TripleDESCryptoServiceProvider = getTripleDESCryptoServiceProvider(), loEncryptor As ICryptoTransform = loTripleDES.CreateEncryptor()

                ' Encoding.Unicode is UTF-16, two bytes per character, so "abc" gives 6 bytes.
                ' With the default PKCS7 padding this fills one 8-byte block, which becomes 12
                ' Base64 characters.
                Dim asciiPlaintext As Byte() = Encoding.Unicode.GetBytes(psPlaintext)

                Using loMemoryStream As New MemoryStream(), loCryptoStream As New CryptoStream(loMemoryStream, loEncryptor, CryptoStreamMode.Write)
                    loCryptoStream.Write(asciiPlaintext, 0, asciiPlaintext.Length)
                    ' Writes the padded final block; without it the last block would be missing
                    ' from the MemoryStream.
                    loCryptoStream.FlushFinalBlock()

                    Dim encryptedBytes As Byte() = loMemoryStream.ToArray()
                    Return Convert.ToBase64String(encryptedBytes)
                End Using
            End Using
        End Function

        Friend Shared Function decryptTripleDES(psEncryptedtext As String) As String
            Using loTripleDES As TripleDESCryptoServiceProvider = getTripleDESCryptoServiceProvider(), loEncryptor As ICryptoTransform = loTripleDES.CreateDecryptor()

                ' Text that is not valid Base64 raises FormatException here.
                Dim encryptedBytes As Byte() = Convert.FromBase64String(psEncryptedtext)

                Using loMemoryStream As New MemoryStream(), loCryptoStream As New CryptoStream(loMemoryStream, loEncryptor, CryptoStreamMode.Write)
                    loCryptoStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                    ' Padding is checked here, so a wrong key or altered ciphertext usually ends
                    ' in a CryptographicException.
                    loCryptoStream.FlushFinalBlock()

                    Dim asciiPlaintext As Byte() = loMemoryStream.ToArray()
                    ' Must use the same UTF-16 encoding as encryptTripleDES to rebuild the
                    ' original text.
                    Return Encoding.Unicode.GetString(asciiPlaintext)
                End Using
            End Using
        End Function

    End Class

End Namespace
