''' <summary>
''' Navigation column of hyperlinks: items go into an inner List styled as a fixed, full-height,
''' scrollable column, and BuildHTML returns only that list's markup, so the navbar tag and any
''' attributes set on this element itself never appear in the output.
''' </summary>
Public Class NavigationBar
    Inherits EmptyElement

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "navbar"
        End Get
    End Property

    Protected NavigationList As New List

    Public Sub New(piRelWidth As Integer, psColor As String)
        ' piRelWidth becomes a percentage, e.g. 20 gives "width: 20%"; psColor is inserted as is
        ' into background-color.
        NavigationList.AddAttribute(
            New StyleAttribute($"list-style-type: none; margin: 0; padding: 0; width: { piRelWidth.ToString }%; background-color: { psColor }; height: 100%; position: fixed; overflow: auto;")
            ).AddAttribute(
                New ClassAttribute("navbar")
                )
    End Sub

    Public Function AddItem(psDisplayText As String, psLink As String, Optional pbActive As Boolean = False) As NavigationBar
        If pbActive Then
            ' Active items get both classes, giving class "navbar-item active".
            NavigationList.AddItem(New Hyperlink(psLink, psDisplayText), "navbar-item", "active")
        Else
            NavigationList.AddItem(New Hyperlink(psLink, psDisplayText), "navbar-item")
        End If
        Return Me
    End Function

    Public Function AddItem(poItem As Hyperlink, Optional pbActive As Boolean = False) As NavigationBar
        If pbActive Then
            NavigationList.AddItem(poItem, "navbar-item", "active")
        Else
            ' Like the text overload, this gives the given link class navbar-item, plus active
            ' when pbActive is set.
            NavigationList.AddItem(poItem, "navbar-item")
        End If
        Return Me
    End Function

    Friend Overrides Function BuildHTML(psPath As String) As System.Xml.Linq.XNode
        Return NavigationList.BuildHTML(psPath)
    End Function
End Class
