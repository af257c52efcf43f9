''' <summary>
''' Head element; Html creates one and exposes it through its Head field.
''' </summary>
Public Class Head
    Inherits FilledElement

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "head"
        End Get
    End Property

End Class
