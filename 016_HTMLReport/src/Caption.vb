''' <summary>
''' Text element rendered as a caption tag; marker and insert handling come from BaseText.
''' </summary>
Public Class Caption
    Inherits BaseText

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "caption"
        End Get
    End Property

    Public Sub New(psValue As String)
        MyBase.New(psValue)
    End Sub
End Class
