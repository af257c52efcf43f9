' Renders an element with no content: an XElement named by the subclass's Name, carrying each
' attribute built against the given path.
Imports System.Xml.Linq

Public MustInherit Class EmptyElement
    Inherits BaseHtmlElement

    'A konstruktor
    Protected Sub New()

    End Sub

    'HTML string előállítása
    Friend Overrides Function BuildHTML(psPath As String) As XNode
        Dim oElement = New XElement(Name)


        For Each oAttribute In Attributes
            oElement.Add(oAttribute.BuildAttribute(psPath))
        Next

        Return oElement

    End Function

End Class
