Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Überprüft eine Signatur
''' </summary>
''' <remarks></remarks>
Public Class VerifyHandler
    ''' <summary>
    ''' FromXmlString replaces the key, so the imported public key sets the real key length, not
    ''' this size.
    ''' </summary>
    Private MI_keySize As Integer = 4096

    ''' <summary>
    ''' Überprpüft eine Signatur
    ''' </summary>
    ''' <param name="psContentUTF8">Zu prüfender Text als UTF8</param>
    ''' <param name="psSignatureB64">Signatur als B64</param>
    ''' <param name="psPublicKeyUTF8">Public Key als XML UTF8</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerifySignature(ByVal psContentUTF8 As String, ByVal psSignatureB64 As String, ByVal psPublicKeyUTF8 As String) As Boolean
        ' The signer must have signed exactly these UTF-8 bytes. A changed line ending or a space
        ' makes verification fail.
        Dim loContent() As Byte = Encoding.UTF8.GetBytes(psContentUTF8)
        Return VerifySignature(loContent, psSignatureB64, psPublicKeyUTF8)
    End Function

    ''' <summary>
    ''' Überprpüft eine Signatur
    ''' </summary>
    ''' <param name="poContent">Zu prüfender Text</param>
    ''' <param name="psSignatureB64">Signatur als B64</param>
    ''' <param name="psPublicKey">Public Key als XML String UTF8</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerifySignature(ByVal poContent() As Byte, ByVal psSignatureB64 As String, ByVal psPublicKey As String) As Boolean

        Dim oRSA = New RSACryptoServiceProvider(MI_keySize)
        Dim oHash As New HashHandler

        oRSA.FromXmlString(psPublicKey)

        ' Invalid Base64 throws FormatException here instead of returning False.
        Dim signature() As Byte = System.Convert.FromBase64String(psSignatureB64)

        ' The check uses SHA-256 with PKCS#1 v1.5 padding, so signatures must be made with the
        ' same hash and padding.
        Return oRSA.VerifyData(poContent, New SHA256Managed, signature)
    End Function

End Class
