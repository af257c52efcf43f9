' Stores an attribute name and value and emits them as an XAttribute; overrides can use the output
' path passed in at build time.
Imports System.Xml.Linq
Public MustInherit Class BaseHtmlAttribute

    Protected Name As String
    Protected Value As String

    Public Sub New(psName As String, psValue As String)
        Name = psName
        Value = psValue
    End Sub

    Friend Overridable Function BuildAttribute(psPath As String) As XAttribute
        Return New XAttribute(Name, Value)
    End Function

End Class
