' Attribute that points at a local file: the value becomes ./filename, and at build time the file
' is copied into the output folder so the relative link resolves beside the saved page.
Imports System.IO
Imports System.Xml.Linq
Public Class ResourceAttribute
    Inherits BaseHtmlAttribute

    Protected File As String

    Public Sub New(psName As String, psFile As String)
        MyBase.New(psName, $"./{Path.GetFileName(psFile)}")
        File = psFile
    End Sub

    Friend Overrides Function BuildAttribute(psPath As String) As XAttribute
        If Not Directory.Exists(psPath) Then Directory.CreateDirectory(psPath)
        ' A copy already in the folder is left alone, and a missing source file is skipped, but
        ' the attribute is still written.
        If System.IO.File.Exists(File) AndAlso Not System.IO.File.Exists(Path.Combine(psPath, Path.GetFileName(File))) Then System.IO.File.Copy(File, Path.Combine(psPath, Path.GetFileName(File)))
        Return MyBase.BuildAttribute(psPath)
    End Function
End Class
