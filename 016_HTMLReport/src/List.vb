''' <summary>
''' Unordered list that wraps each item in its own ListItem; AddItem returns the list, so items can
''' be chained.
''' </summary>
Public Class List
    Inherits FilledElement

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return "ul"
        End Get
    End Property


    Public Function AddItem(poItem As BaseHtmlElement) As List
        AddElement(
            New ListItem(poItem)
            )
        Return Me
    End Function

    ''' <summary>
    ''' All class names are joined with spaces into one class attribute, e.g. "navbar-item" and
    ''' "active" become "navbar-item active".
    ''' </summary>
    Public Function AddItem(poItem As BaseHtmlElement, ParamArray psClass() As String) As List
        AddElement(
            New ListItem(poItem).AddAttribute(
                New ClassAttribute(String.Join(" ", psClass))
            ))
        Return Me
    End Function
End Class
