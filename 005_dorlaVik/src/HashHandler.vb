Friend Class HashHandler
    ''' <summary>
    ''' Erstllt einen Bytearray mit der SHA256-Prüfsumme eines Textes
    ''' </summary>
    ''' <param name="psString">Zu Pürfender String</param>
    ''' <returns>Bytearray mit Prüfsumme</returns>
    ''' <remarks></remarks>
    Protected Friend Function Sha256FromStringAsByte(ByVal psString As String) As Byte()
        ' ASCIIEncoding.UTF8 is the shared Encoding.UTF8, so non-ASCII characters are hashed as
        ' UTF-8 bytes, without a byte order mark.
        Dim buffer() As Byte = System.Text.ASCIIEncoding.UTF8.GetBytes(psString)
        Dim oHash As New System.Security.Cryptography.SHA256Managed

        Return oHash.ComputeHash(buffer)
    End Function

    ''' <summary>
    ''' Berechnet eine base64-SHA256-Prüfsumme
    ''' </summary>
    ''' <param name="psString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Function Sha256FromStringAsString(ByVal psString As String) As String
        ' 32 hash bytes always give a 44-character Base64 string ending in "=".
        Return Convert.ToBase64String(Sha256FromStringAsByte(psString))
    End Function

    ''' <summary>
    ''' Erstllt einen Bytearray mit der Sha256-Prüfsumme einer Datei
    ''' </summary>
    ''' <param name="psFilename">Datei, deren Prüfsumme berechnet werden soll</param>
    ''' <returns>Bytearray mit Prüfsumme</returns>
    ''' <remarks></remarks>
    Protected Friend Function Sha256File(ByVal psFilename As String) As Byte()

        Dim oHash As New System.Security.Cryptography.SHA256Managed
        Dim oFile As New System.IO.FileStream(psFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        ' Hashes from the stream, so the whole file is never held in memory.
        Dim hash() As Byte = oHash.ComputeHash(oFile)
        oFile.Close()

        Return hash
    End Function

End Class
