''' <summary>
''' Resource attribute named src, so its file is copied beside the page.
''' </summary>
Public Class SourceAttribute
    Inherits ResourceAttribute

    Public Sub New(psFile As String)
        MyBase.New("src", psFile)
    End Sub

End Class
