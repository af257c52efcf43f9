''' <summary>
''' Describes an img element. Every constructor sets src through a SourceAttribute built from the
''' path and alt from the name, then width and height. Without sizes, both default to "100%" and a
''' v-align of "top" is added. Integer sizes are passed to CustomAttribute as numbers, and string
''' sizes are passed as given, e.g. "50%" or "120px". Rendering is inherited from EmptyElement.
''' </summary>
Public Class Image
    Inherits EmptyElement

    'A konstruktor
    Sub New(psName As String, psPath As String)
        AddAttribute(New SourceAttribute(psPath))
        AddAttribute(New CustomAttribute("alt", psName))
        AddAttribute(New CustomAttribute("width", "100%"))
        AddAttribute(New CustomAttribute("height", "100%"))
        AddAttribute(New CustomAttribute("v-align", "top"))
    End Sub

    'A konstruktor
    Sub New(psName As String, psPath As String, piWidth As Integer, piHeight As Integer)
        AddAttribute(New SourceAttribute(psPath))
        AddAttribute(New CustomAttribute("alt", psName))
        AddAttribute(New CustomAttribute("width", piWidth))
        AddAttribute(New CustomAttribute("height", piHeight))
    End Sub

    'A konstruktor
    Sub New(psName As String, psPath As String, psWidth As String, psHeight As String)
        AddAttribute(New SourceAttribute(psPath))
        AddAttribute(New CustomAttribute("alt", psName))
        AddAttribute(New CustomAttribute("width", psWidth))
        AddAttribute(New CustomAttribute("height", psHeight))
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "img"
        End Get
    End Property

End Class
