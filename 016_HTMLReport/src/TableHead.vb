''' <summary>
''' thead element that only code in this assembly can construct.
''' </summary>
Public Class TableHead
    Inherits FilledElement


    Protected Overrides ReadOnly Property Name As String
        Get
            Return "thead"
        End Get
    End Property

    Friend Sub New()

    End Sub

End Class
