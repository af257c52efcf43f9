''' <summary>
''' tbody element; its constructor is Friend, so only this assembly creates it.
''' </summary>
Public Class TableBody
    Inherits FilledElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "tbody"
        End Get
    End Property

    Friend Sub New()

    End Sub

End Class
