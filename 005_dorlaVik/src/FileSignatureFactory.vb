''' <summary>
''' Signs files beneath a base directory with the owner's VendorKey: each call reads the file's
''' bytes, has the key sign them, and returns a FileSignature that holds the path relative to the
''' base directory.
''' </summary>
Public Class FileSignatureFactory
    Private msBasePath As String
    Private moOwnerKey As VendorKey
    Private moFiles As System.Collections.Generic.List(Of FileSignature)

    ''' <summary>
    ''' Signaturfabrik für Dateien im Zielverzeichniss
    ''' </summary>
    ''' <param name="psBasePath">Basisverzeichnis</param>
    ''' <param name="poOwnerKey">Besitzer (Public-Key)</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal psBasePath As String, ByVal poOwnerKey As VendorKey)
        moFiles = New System.Collections.Generic.List(Of FileSignature)
        msBasePath = psBasePath
        moOwnerKey = poOwnerKey
    End Sub

    ''' <summary>
    ''' Erzeugt eine neue Dateisignatur
    ''' </summary>
    ''' <param name="psFilename">Absoluter Pfad zur Datei</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateFileSignature(ByVal psFilename As String) As FileSignature
        Dim sPath As String = GetRelPath(psFilename)
        CreateFileSignature = New FileSignature(sPath)

        Dim lry() As Byte = FileHandler.LoadFileByte(psFilename)
        CreateFileSignature.Signature = moOwnerKey.CreateSignature(lry)
    End Function

    Private Function GetRelPath(ByVal psFilename As String) As String
        ' Example: base C:\app\ and file C:\app\data\my file.txt give data/my%20file.txt, which is
        ' unescaped and becomes data\my file.txt. Without a trailing separator, C:\app counts as a
        ' file in C:\ and the result is app\data\my file.txt.
        Dim uriPath As New Uri(msBasePath)
        Dim uriRel As Uri = uriPath.MakeRelativeUri(New Uri(psFilename))
        Dim relativePath As String = Uri.UnescapeDataString(uriRel.ToString())

        Return relativePath.Replace("/", IO.Path.DirectorySeparatorChar)
    End Function
End Class
