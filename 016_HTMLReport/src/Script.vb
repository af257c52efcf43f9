''' <summary>
''' Only the tag name is defined here; content comes from elements added later.
''' </summary>
Public Class Script
    Inherits FilledElement

    'A konstruktor
    Sub New()
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "script"
        End Get
    End Property

End Class
