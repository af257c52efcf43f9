''' <summary>
''' A card-like div: each constructor sets class tile, some also set an inline style, and each adds
''' a first child Div with class tile-title holding the title. AddElement then wraps every added
''' element in its own Div with class tile-item, placed after the title.
''' </summary>
Public Class Tile
    Inherits FilledElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "div"
        End Get
    End Property

    Public Sub New(psTitle As String)
        AddAttribute(
            New ClassAttribute("tile")
            )
        ' False makes AddElement return the new Div, so the AddAttribute that follows marks the
        ' title div, not the tile.
        AddElement(
            New Div(psTitle), False
            ).AddAttribute(
                New ClassAttribute("tile-title")
                )
    End Sub

    Public Sub New(psTitle As String, psColor As String, Optional piPadding As Integer = 0)
        ' Numbers are inserted without a unit, e.g. piPadding 10 gives "padding: 10".
        AddAttribute(
            New StyleAttribute($"background-color: { psColor }; padding: { piPadding.ToString() }")
            )
        AddAttribute(
            New ClassAttribute("tile")
            )
        AddElement(
            New Div(psTitle), False
            ).AddAttribute(
                New ClassAttribute("tile-title")
                )
    End Sub

    Public Sub New(psTitle As String, piWidth As Integer, piHeight As Integer, psColor As String, Optional piPadding As Integer = 0)
        AddAttribute(
            New StyleAttribute($"width: { piWidth.ToString }; height: { piHeight.ToString }; background-color: { psColor }; padding: { piPadding.ToString() }")
            )
        AddAttribute(
            New ClassAttribute("tile")
            )
        AddElement(
            New Div(psTitle), False
            ).AddAttribute(
                New ClassAttribute("tile-title")
                )
    End Sub

    ''' <summary>
    ''' Width and height are strings inserted as is, e.g. "50%" gives "width: 50%".
    ''' </summary>
    Public Sub New(psTitle As String, piWidth As String, piHeight As String)
        AddAttribute(
            New StyleAttribute($"width: { piWidth }; height: { piHeight }")
            )
        AddAttribute(
            New ClassAttribute("tile")
            )
        AddElement(
            New Div(psTitle), False
            ).AddAttribute(
                New ClassAttribute("tile-title")
                )
    End Sub

    Public Sub New(psTitle As String, piHeight As String)
        AddAttribute(
            New StyleAttribute($"height: { piHeight }")
            )
        AddAttribute(
            New ClassAttribute("tile")
            )
        AddElement(
            New Div(psTitle), False
            ).AddAttribute(
                New ClassAttribute("tile-title")
                )
    End Sub

    ''' <summary>
    ''' Overloads hides the base method only for calls typed as Tile; a call through a FilledElement
    ''' reference reaches the base and skips the wrapper. The inner call returns the new wrapper
    ''' Div, so the element goes inside it and tile-item lands on the wrapper.
    ''' </summary>
    Public Overloads Function AddElement(poElement As BaseHtmlElement) As Tile
        AddElement(
            New Div, False
            ).AddElement(
                poElement
                ).AddAttribute(
                    New ClassAttribute("tile-item")
                    )
        Return Me
    End Function

End Class
