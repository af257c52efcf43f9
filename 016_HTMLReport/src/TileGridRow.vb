''' <summary>
''' Grid row split into columns whose widths must add up to at most 12. The constructor keys the
''' columns 0, 1 and so on, and fills any leftover width with one extra column. BuildHTML emits the
''' attributes, then the columns, then any plain children.
''' </summary>
Public Class TileGridRow
    Inherits FilledElement

    Public Const MaxWidth = 12

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    Protected Columns As New Dictionary(Of Integer, TileGridColumn)

    Friend Sub New(ParamArray poWidths() As Integer)
        ' Rejects more than 12 widths before any sum is checked.
        If poWidths.Length > MaxWidth Then Throw New ArgumentException($"TileGrid only supports 12 Columns at maximum: You wanted {poWidths.Length} columns")

        Dim iTotalWidth As Integer = 0
        Columns = New Dictionary(Of Integer, TileGridColumn)

        Dim iNumber As Integer = 0
        For Each iWidth As Integer In poWidths
            iTotalWidth += iWidth
            ' Checked on the running sum, so the error comes at the first width that passes 12,
            ' e.g. 6, 4, 3 fails at the 3.
            If iTotalWidth > MaxWidth Then
                Throw New ArgumentException("A Column can only have a maximum Width of 12")

            End If
            Columns.Add(iNumber, New TileGridColumn(iWidth))
            iNumber += 1
        Next

        ' Leftover width becomes an extra column, e.g. widths 4 and 5 give columns 0:4, 1:5 and
        ' 2:3, so tiles can also go into column 2.
        If iTotalWidth < MaxWidth Then
            Columns.Add(iNumber, New TileGridColumn(MaxWidth - iTotalWidth))
        End If
        AddAttribute(
            New ClassAttribute("c-flex-row")
            )
    End Sub


    Public Function AddTile(poTile As Tile, piColumn As Integer) As TileGridRow
        Try
            Columns(piColumn).AddTile(poTile)
        Catch ex As KeyNotFoundException
            Throw New KeyNotFoundException($"Column {piColumn} does not exist", ex)
        End Try
        Return Me
    End Function


    Friend Overrides Function BuildHTML(psPath As String) As System.Xml.Linq.XNode
        Dim oReturn As New Xml.Linq.XElement(Name)
        For Each oAttrib As BaseHtmlAttribute In Attributes
            oReturn.Add(oAttrib.BuildAttribute(psPath))
        Next
        For Each oColumn As TileGridColumn In Columns.Values
            oReturn.Add(oColumn.BuildHTML(psPath))
        Next
        For Each oChild As BaseHtmlElement In Children
            oReturn.Add(oChild.BuildHTML(psPath))
        Next
        Return oReturn
    End Function
End Class
