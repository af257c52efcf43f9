''' <summary>
''' The body element holds a single Div with class "box", made in the constructor; both AddElement
''' overloads, AddTitle and the inherited AddParagraph all put content into that box rather than
''' directly under the body.
''' </summary>
Public Class Body
    Inherits BaseStructureElement

    Protected Box As New Div

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "body"
        End Get
    End Property


    Public Sub New()
        Box.AddAttribute(
            New ClassAttribute("box")
            )
        ' Added straight to Children because AddElement is overridden and would put the box inside
        ' itself.
        Children.Add(Box)
    End Sub

    Public Overrides Function AddElement(poElement As BaseHtmlElement) As FilledElement
        Return Box.AddElement(poElement)
    End Function


    Public Overrides Function AddElement(poElement As BaseHtmlElement, pbReturnSelf As Boolean) As FilledElement
        Return Box.AddElement(poElement, pbReturnSelf)
    End Function

    Public Function AddTitle(psTitel As String, piSize As Integer) As Body
        Box.AddElement(
            New Title(psTitel, piSize)
            )
        Return Me
    End Function

    Public Function AddTitle(psTitel As String, piSize As Integer, ParamArray poElements As BaseHtmlElement()) As Body
        ' Insert registers the elements for markers such as "<0>" in the title text; they are
        ' resolved when the title is built.
        Box.AddElement(
            New Title(psTitel, piSize).Insert(poElements)
            )
        Return Me
    End Function

End Class
