''' <summary>
''' pre element whose text gets the same insert-marker handling as other BaseText elements.
''' </summary>
Public Class PreformattedText
    Inherits BaseText

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "pre"
        End Get
    End Property

    Public Sub New(psVal As String)
        MyBase.New(psVal)
    End Sub

End Class
