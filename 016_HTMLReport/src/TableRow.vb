''' <summary>
''' tr element whose cells are added as ordinary children.
''' </summary>
Public Class TableRow
    Inherits FilledElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "tr"
        End Get
    End Property

    Friend Sub New()

    End Sub
End Class
