''' <summary>
''' Shared UTF-8 helpers that write a string to a file and read a file back whole, as text or as raw
''' bytes; both readers throw FileNotFoundException when the file does not exist.
''' </summary>
Friend Class FileHandler
    Protected Friend Shared Sub SaveToFile(ByVal psFilename As String, ByVal psContent As String)
        ' False replaces any existing file, and Encoding.UTF8 writes a byte-order mark first.
        Dim oWriter As New IO.StreamWriter(psFilename, False, System.Text.Encoding.UTF8)
        oWriter.Write(psContent)

        oWriter.Flush()
        oWriter.Close()
    End Sub

    Protected Friend Shared Function LoadFileString(ByVal psFilename As String) As String
        If IO.File.Exists(psFilename) = False Then Throw New IO.FileNotFoundException("Error: Could not find file!")

        Dim oReader As IO.TextReader = New IO.StreamReader(psFilename, System.Text.Encoding.UTF8)
        LoadFileString = oReader.ReadToEnd()
        oReader.Close()
    End Function

    Protected Friend Shared Function LoadFileByte(ByVal psFilename As String) As Byte()
        If IO.File.Exists(psFilename) = False Then Throw New IO.FileNotFoundException("Error: Could not find file!")

        Dim oFile As New IO.FileStream(psFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim oReader As New IO.MemoryStream(oFile.Length)

        ' The buffer is sized to the whole file, so one Read usually suffices; an empty file gives
        ' a zero-length buffer, the loop is skipped and an empty array is returned.
        Dim aBuffer(CInt(oFile.Length) - 1) As Byte
        Dim iCount As Integer = oFile.Read(aBuffer, 0, aBuffer.Length)
        Do While iCount > 0
            oReader.Write(aBuffer, 0, iCount)
            iCount = oFile.Read(aBuffer, 0, aBuffer.Length)
        Loop

        oFile.Close()
        oReader.Close()

        ' ToArray still returns the data after the MemoryStream is closed.
        Return oReader.ToArray()
    End Function
End Class
