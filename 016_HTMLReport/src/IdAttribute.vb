''' <summary>
''' Shortcut for an attribute named id with the given value.
''' </summary>
Public Class IdAttribute
    Inherits BaseHtmlAttribute

    Public Sub New(psValue As String)
        MyBase.New("id", psValue)
    End Sub
End Class
