''' <summary>
''' colgroup element, Friend to this assembly, with children added through AddElement.
''' </summary>
Friend Class ColGroup
    Inherits FilledElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "colgroup"
        End Get
    End Property

    Public Sub New()

    End Sub

End Class
