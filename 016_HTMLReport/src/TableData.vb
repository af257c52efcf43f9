' Table cell holding one BaseText value; BuildHTML wraps that value's node in a td element and
' leaves out attributes and other children.
Imports System.Xml.Linq
Public Class TableData
    Inherits FilledElement

    Private Value As BaseText

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "td"
        End Get
    End Property

    Friend Sub New(poValue As BaseText)
        Value = poValue
    End Sub

    Friend Overrides Function BuildHTML(psPath As String) As XNode
        Return New XElement(Name, Value.BuildHTML(psPath))
    End Function
End Class
