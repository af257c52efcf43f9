''' <summary>
''' Empty col element that only code in this assembly can use.
''' </summary>
Friend Class Col
    Inherits EmptyElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "col"
        End Get
    End Property

    Public Sub New()

    End Sub
End Class
