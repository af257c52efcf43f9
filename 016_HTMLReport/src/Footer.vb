''' <summary>
''' A div with class footer that takes paragraphs and other content like any structure element.
''' </summary>
Public Class Footer
    Inherits BaseStructureElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    Public Sub New()
        AddAttribute(
            New ClassAttribute("footer")
            )
    End Sub
End Class
