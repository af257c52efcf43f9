' Base for elements that own an ordered list of children; BuildHTML makes an XElement with the tag
' name, adds each attribute, then each child's node in insertion order, and passes the output path
' down the whole tree.
Imports System.Xml.Linq
Public MustInherit Class FilledElement
    Inherits BaseHtmlElement

    Protected Children As New List(Of BaseHtmlElement)

    Protected Sub New()

    End Sub

    Public Overridable Function AddElement(poElement As BaseHtmlElement) As FilledElement
        Children.Add(poElement)
        Return Me
    End Function

    Public Overridable Function AddElement(poElement As BaseHtmlElement, pbReturnSelf As Boolean) As FilledElement
        Children.Add(poElement)
        ' With pbReturnSelf False the added element is returned, cast to FilledElement, so the
        ' caller can chain into it; in that case the element must itself be a FilledElement.
        Return If(pbReturnSelf, Me, CType(poElement, FilledElement))
    End Function

    Friend Overrides Function BuildHTML(psPath As String) As XNode
        Dim oReturn As New XElement(Name)
        For Each oAttrib As BaseHtmlAttribute In Attributes
            oReturn.Add(oAttrib.BuildAttribute(psPath))
        Next
        For Each oChild As BaseHtmlElement In Children
            oReturn.Add(oChild.BuildHTML(psPath))
        Next
        Return oReturn
    End Function
End Class
