''' <summary>
''' Container whose AddParagraph methods append through AddElement, so a subclass that overrides
''' AddElement, such as Body, decides where the paragraph goes; each method returns the new
''' paragraph for further edits.
''' </summary>
Public MustInherit Class BaseStructureElement
    Inherits FilledElement

    Protected Sub New()
    End Sub

    Public Function AddParagraph() As Paragraph
        Dim oReturn As New Paragraph
        AddElement(oReturn)
        Return oReturn
    End Function

    Public Function AddParagraph(psText As String) As Paragraph
        Dim oReturn As New Paragraph(psText)
        AddElement(oReturn)
        Return oReturn
    End Function

End Class
