''' <summary>
''' One grid column: the width is kept between 1 and 12 only in the CSS class, e.g. 15 gives
''' "c-flex-col c-col-12" and 0 gives "c-col-1", while the public Width field keeps the raw value.
''' </summary>
Public Class TileGridColumn
    Inherits FilledElement

    Public Width As Integer
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    Friend Sub New(piWidth As Integer)
        Width = piWidth
        AddAttribute(
            New ClassAttribute($"c-flex-col c-col-{Math.Max(Math.Min(12, Width), 1)}")
            )
    End Sub

    Friend Function AddTile(poTile As Tile) As TileGridColumn
        AddElement(poTile)
        Return Me
    End Function

End Class
