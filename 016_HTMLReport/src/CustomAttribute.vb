''' <summary>
''' Attribute with any caller-chosen name and value, passed straight to the base.
''' </summary>
Public Class CustomAttribute
    Inherits BaseHtmlAttribute

    Public Sub New(psName As String, psValue As String)
        MyBase.New(psName, psValue)
    End Sub
End Class
