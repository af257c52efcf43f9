Imports System.Xml.Linq
''' <summary>
''' Text element whose value may contain markers "&lt;n&gt;". Each marker is replaced by the element
''' at index n given to Insert.
''' </summary>
Public MustInherit Class BaseText
    Inherits FilledElement

    Protected Value As String
    Protected Inserts As New List(Of BaseHtmlElement)

    Public Sub New(psValue As String)
        Value = psValue
    End Sub

    ''' <summary>
    ''' Inserts are only stored here. They are placed when the page is built.
    ''' </summary>
    Public Function Insert(ByVal ParamArray poElement As BaseHtmlElement()) As BaseText
        For Each oElement As BaseHtmlElement In poElement
            Inserts.Add(oElement)
        Next
        Return Me
    End Function

    Friend Overrides Function BuildHTML(psPath As String) As XNode
        ' Runs at build time, so inserts added after construction still count. The parts it adds
        ' are taken out again after the build, so a second build gives the same content.
        Dim iChildCount As Integer = Children.Count
        BuildString()
        Dim oReturn As New XElement(Name)
        For Each oAttrib As BaseHtmlAttribute In Attributes
            oReturn.Add(oAttrib.BuildAttribute(psPath))
        Next
        For Each oChild As BaseHtmlElement In Children
            oReturn.Add(oChild.BuildHTML(psPath))
        Next
        Children.RemoveRange(iChildCount, Children.Count - iChildCount)
        Return oReturn
    End Function

    Private Sub BuildString()
        ' Each marker starts a new part after the split.
        Dim ValueParts() As String = Value.Split("<"c)
        For Each Part As String In ValueParts
            If Part <> "" Then
                Dim bMatchFound As Boolean = False
                Dim oChar As Char = Part.ElementAt(0)
                ' The index is one digit, so only inserts 0 to 9 can be reached.
                If Char.IsDigit(oChar) AndAlso Part.Length > 1 AndAlso Part.ElementAt(1) = ">"c Then
                    Dim Index As Integer = Integer.Parse(CStr(oChar))
                    ' A marker whose index has no matching insert throws at build time.
                    If Index >= Inserts.Count Then Throw New ArgumentOutOfRangeException("Too few Arguments were given in 'Insert' method")
                    ' For example, "<0>B" puts insert 0 first and then the text "B".
                    Part = Part.Substring(2)
                    AddElement(Inserts(Index))
                    bMatchFound = True
                End If
                ' A part after the first that is not a marker gets back the "<" the split took
                ' from it; the text before the first "<" had none.
                If Not bMatchFound AndAlso Part IsNot ValueParts(0) Then Part = "<" & Part
                AddElement(New PlainText(Part))
            End If
        Next
    End Sub

End Class
