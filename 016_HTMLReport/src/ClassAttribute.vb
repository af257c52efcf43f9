''' <summary>
''' Shortcut for an attribute named class with the given value.
''' </summary>
Public Class ClassAttribute
    Inherits BaseHtmlAttribute

    Public Sub New(psValue As String)
        MyBase.New("class", psValue)
    End Sub
End Class
