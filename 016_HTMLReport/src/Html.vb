' Root html element: field initializers add a Head, then a Body, as its first children.
' CreateHTMLFile builds the tree and saves it as name.html in the given folder, then returns that
' full path.
Imports System.IO
Imports System.Xml.Linq
Public Class Html
    Inherits FilledElement

    Public Head As Head = AddElement(
        New Head, False
        )
    Public Body As Body = AddElement(
        New Body, False
        )
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "html"
        End Get
    End Property

    Public Function CreateHTMLFile(psPath As String, psFileName As String) As String
        Dim oTree As New XDocument
        ' The folder is passed into the build so that resource attributes copy their files beside
        ' the page.
        oTree.Add(BuildHTML(psPath))
        oTree.Save(Path.Combine(psPath, psFileName & ".html"))
        Return Path.Combine(psPath, psFileName & ".html")
    End Function

End Class
