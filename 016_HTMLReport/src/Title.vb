''' <summary>
''' Heading with class headline; the size is raised to at least 1 and capped at 6 in the tag, so 0
''' gives h1 and 9 gives h6.
''' </summary>
Public Class Title
    Inherits BaseText

    Private Size As Integer
    Protected Overrides ReadOnly Property Name As String
        Get
            Return $"h{Math.Min(Size, 6)}"
        End Get
    End Property

    Public Sub New(psTitle As String, piSize As Integer)
        MyBase.New(psTitle)
        Size = Math.Max(1, piSize)
        AddAttribute(
            New ClassAttribute("headline")
            )
    End Sub

End Class
