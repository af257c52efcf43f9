''' <summary>
''' A div that can hold text with insert markers and can also nest further divs; AddDiv appends the
''' new child and returns the child, so chained calls go one level deeper.
''' </summary>
Public Class Div
    Inherits BaseText

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    Public Sub New()
        ' With empty text the build adds no text node, only the children added explicitly.
        MyBase.New("")
    End Sub
    Public Sub New(psVal As String)
        MyBase.New(psVal)
    End Sub

    Public Function AddDiv() As Div
        Dim oReturn As New Div
        AddElement(oReturn)
        Return oReturn
    End Function

    Public Function AddDiv(psText As String) As Div
        Dim oReturn As New Div(psText)
        AddElement(oReturn)
        Return oReturn
    End Function

End Class
