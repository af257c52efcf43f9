''' <summary>
''' Line break element: it only supplies the tag name br to its EmptyElement base.
''' </summary>
Public Class BreakLine
    Inherits EmptyElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "br"
        End Get
    End Property

    Public Sub New()

    End Sub
End Class
