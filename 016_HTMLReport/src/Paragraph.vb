Public Class Paragraph
    Inherits BaseText

    'A konstruktor
    Sub New()
        ' The paragraph starts with an empty string as its text.
        MyBase.New("")
    End Sub

    'A konstruktor
    Sub New(psText As String)
        MyBase.New(psText)
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "p"
        End Get
    End Property

End Class
