' Emits its string as a bare XText node and skips markers, attributes and children; BaseText uses
' it for each text piece it splits out.
Imports System.Xml.Linq
Public Class PlainText
    Inherits BaseText

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "text"
        End Get
    End Property

    Public Sub New(psText As String)
        MyBase.New(psText)
    End Sub

    Friend Overrides Function BuildHTML(psPath As String) As XNode
        Return New XText(Value)
    End Function

End Class
