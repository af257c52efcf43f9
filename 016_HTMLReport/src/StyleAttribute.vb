''' <summary>
''' Shortcut for an inline style attribute holding the given CSS text.
''' </summary>
Public Class StyleAttribute
    Inherits BaseHtmlAttribute

    Public Sub New(psValue As String)
        MyBase.New("style", psValue)
    End Sub
End Class
