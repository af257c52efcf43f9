''' <summary>
''' A div with class header; paragraphs added to it become its direct children.
''' </summary>
Public Class Header
    Inherits BaseStructureElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    Public Sub New()
        AddAttribute(
            New ClassAttribute("header")
            )
    End Sub

End Class
