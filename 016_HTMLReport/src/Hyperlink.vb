' Builds an anchor element whose href is set at construction, with either display text or an image
' child as its content.
Imports System.Xml.Linq

Public Class Hyperlink
    Inherits FilledElement
    Protected DisplayText As String
    Protected Ref As String

    'A konstruktor
    Sub New(psLink As String, poImage As Image)
        Ref = psLink
        ' The image becomes a child rendered by BuildHTML; DisplayText stays Nothing, so no text
        ' node is added.
        AddElement(poImage)
        AddAttribute(New CustomAttribute("href", Ref))
    End Sub

    'A konstruktor
    Sub New(psLink As String, psDisplayText As String)
        DisplayText = psDisplayText
        Ref = psLink
        AddAttribute(New CustomAttribute("href", Ref))
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "a"
        End Get
    End Property

    'HTML string előállítása
    Friend Overrides Function BuildHTML(psPath As String) As XNode
        ' Text is given as initial content, so it comes before the child elements added below.
        Dim oElement = New XElement(Name, DisplayText)

        For Each oAttribute In Attributes
            oElement.Add(oAttribute.BuildAttribute(psPath))
        Next

        'Ha vannak gyerekek
        For Each oElem In Children
            oElement.Add(oElem.BuildHTML(psPath))
        Next

        Return oElement

    End Function

End Class
