''' <summary>
''' Empty link element whose href is stored through a plain CustomAttribute holding the given
''' reference.
''' </summary>
Public Class Link
    Inherits EmptyElement

    'A konstruktor
    Sub New(psRef As String)
        AddAttribute(New CustomAttribute("href", psRef))
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "link"
        End Get
    End Property

End Class
