''' <summary>
''' Same item handling as List; only the tag becomes ol.
''' </summary>
Public Class OrderedList
    Inherits List

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "ol"
        End Get
    End Property


End Class
