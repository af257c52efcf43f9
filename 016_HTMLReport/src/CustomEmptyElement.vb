''' <summary>
''' Empty element whose tag name is set by the caller at construction and then stays fixed.
''' </summary>
Public Class CustomEmptyElement
    Inherits EmptyElement

    Private Tag As String
    Protected Overrides ReadOnly Property Name As String
        Get
            Return Tag
        End Get
    End Property

    Public Sub New(psTag As String)
        Tag = psTag
    End Sub

End Class
