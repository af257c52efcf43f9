' Base of every element: it keeps an attribute list, takes its tag name from the subclass, and has
' a build method that turns the element into an XNode.
Imports System.Xml.Linq
Public MustInherit Class BaseHtmlElement

    Protected Attributes As New List(Of BaseHtmlAttribute)
    Protected MustOverride ReadOnly Property Name As String

    Friend MustOverride Function BuildHTML(psPath As String) As XNode

    Public Function AddAttribute(poAttrib As BaseHtmlAttribute) As BaseHtmlElement
        Attributes.Add(poAttrib)
        Return Me
    End Function

End Class
