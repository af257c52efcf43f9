''' <summary>
''' Emits a link element with rel "stylesheet"; unlike Link, its href is built by ResourceAttribute
''' rather than CustomAttribute.
''' </summary>
Public Class Stylesheet
    Inherits EmptyElement

    'A konstruktor
    Sub New(psRef As String)
        AddAttribute(New ResourceAttribute("href", psRef))
        AddAttribute(New CustomAttribute("rel", "stylesheet"))
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "link"
        End Get
    End Property

End Class
