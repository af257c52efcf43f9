''' <summary>
''' li element built around one given element, which becomes its first child.
''' </summary>
Friend Class ListItem
    Inherits FilledElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "li"
        End Get
    End Property

    Friend Sub New(poItem As BaseHtmlElement)
        AddElement(poItem)
    End Sub

End Class
