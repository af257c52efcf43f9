''' <summary>
''' Twelve-column flex grid: CreateRow adds numbered rows, AddTile places a tile by row and column
''' index, and BuildHTML emits the attributes, then the rows, then any plain children.
''' </summary>
Public Class TileGrid
    Inherits FilledElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    ''' <summary>
    ''' Key for the next row, so rows are keyed 0, 1, 2 in creation order; no code removes them.
    ''' </summary>
    Private RowNumber As Integer = 0

    Protected Rows As New Dictionary(Of Integer, TileGridRow)

    Public Sub New()
        AddAttribute(New ClassAttribute("c-flex-grid"))
    End Sub
    Public Sub New(psID As String)
        AddAttribute(
            New IdAttribute(psID)
            ).AddAttribute(
                New ClassAttribute("c-flex-grid")
                )
    End Sub

    Public Function AddTile(poTile As Tile, piRow As Integer, piColumn As Integer) As TileGrid
        Try
            Rows(piRow).AddTile(poTile, piColumn)
        Catch ex As KeyNotFoundException
            ' A lookup that fails is reported as a KeyNotFoundException naming the row, with the
            ' original exception as the inner exception.
            Throw New KeyNotFoundException($"Row {piRow} does not exist", ex)
        End Try
        Return Me
    End Function

    Public Function CreateRow(ParamArray poColWidths As Integer()) As TileGrid
        Rows.Add(RowNumber, New TileGridRow(poColWidths))
        RowNumber += 1
        Return Me
    End Function

    Public Function CreateRow() As TileGrid
        ' One column spanning the full width of 12.
        Return CreateRow(12)
    End Function

    Friend Overrides Function BuildHTML(psPath As String) As System.Xml.Linq.XNode
        Dim oReturn As New Xml.Linq.XElement(Name)
        For Each oAttrib As BaseHtmlAttribute In Attributes
            oReturn.Add(oAttrib.BuildAttribute(psPath))
        Next
        For Each oRow As TileGridRow In Rows.Values
            oReturn.Add(oRow.BuildHTML(psPath))
        Next
        For Each oChild As BaseHtmlElement In Children
            oReturn.Add(oChild.BuildHTML(psPath))
        Next
        Return oReturn
    End Function
End Class
