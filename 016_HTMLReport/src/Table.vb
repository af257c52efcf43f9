' Builds an HTML table from chained calls. The constructor creates a head and a body once,
' AddHeader appends rows to the head, AddRow appends rows to the body, and the AdjustColWidth
' methods add column groups. Each method returns the table itself. Rendering falls back to a
' placeholder div until AddRow has been called.
Imports System.Globalization
Imports System.Xml.Linq

Public Class Table
    Inherits FilledElement
    Protected HasData As Boolean = False
    Protected Head As TableHead
    Protected Body As TableBody

    'A konstruktor
    Sub New(psName As String)
        AddAttribute(New IdAttribute(psName))
        ' Head and body are kept as fields so later header and row calls add to the same sections.
        Head = AddElement(New TableHead, False)
        Body = AddElement(New TableBody, False)
    End Sub

    'Az elem neve
    Protected Overrides ReadOnly Property Name As String
        Get
            Return "table"
        End Get
    End Property

    ''' <summary>
    ''' Non-element values are written as their ToString text inside a div with class break.
    ''' </summary>
    Function AddHeader(ParamArray poHeader() As Object) As Table
        Dim oRow As New TableRow
        For Each oHeaderElement In poHeader
            If TypeOf (oHeaderElement) Is BaseHtmlElement Then
                ' An element header goes into a TableHeader cell inside a div, and the break class
                ' is added to the element itself, not to the div.
                oRow.AddElement(New TableHeader(New Div().AddElement(CType(oHeaderElement, BaseHtmlElement).AddAttribute(New ClassAttribute("break")))))
            Else
                oRow.AddElement(New TableHeader(New Div(oHeaderElement.ToString).AddAttribute(New ClassAttribute("break"))))
            End If
        Next

        Head.AddElement(oRow)

        Return Me
    End Function

    ''' <summary>
    ''' When every argument is a BaseText, overload resolution picks this version, which puts each
    ''' item straight into a header cell with no div or break class.
    ''' </summary>
    Function AddHeader(ParamArray poHeader() As BaseText) As Table
        Dim oRow As New TableRow
        For Each oHeaderElement In poHeader
            oRow.AddElement(New TableHeader(oHeaderElement))
        Next

        Head.AddElement(oRow)

        Return Me
    End Function

    Function AddRow(ParamArray poRow() As Object) As Table
        Dim oRow As New TableRow
        For Each oHeaderElement In poRow
            ' Checks run in order, so an element wins first, and Nothing, failing every TypeOf
            ' test, falls through to the dash case; unlisted types such as Single get plain break
            ' text. AddRow("x", 42, Nothing) gives "x" (break), "42" (break numbers) and "-"
            ' (break).
            If TypeOf (oHeaderElement) Is BaseHtmlElement Then
                oRow.AddElement(New TableData(New Div().AddElement(CType(oHeaderElement, BaseHtmlElement).AddAttribute(New ClassAttribute("break")))))
            ElseIf TypeOf (oHeaderElement) Is Date Then
                ' Dates use the short date pattern "d" of the current culture.
                oRow.AddElement(New TableData(New Div(CType(oHeaderElement, Date).ToString("d")).AddAttribute(New ClassAttribute("break numbers"))))
            ElseIf TypeOf (oHeaderElement) Is Long Or TypeOf (oHeaderElement) Is Integer Or TypeOf (oHeaderElement) Is Decimal Or TypeOf (oHeaderElement) Is Double Then
                oRow.AddElement(New TableData(New Div(oHeaderElement.ToString).AddAttribute(New ClassAttribute("break numbers"))))
            ElseIf oHeaderElement Is Nothing Then
                oRow.AddElement(New TableData(New Div("-").AddAttribute(New ClassAttribute("break"))))
            Else
                oRow.AddElement(New TableData(New Div(oHeaderElement.ToString).AddAttribute(New ClassAttribute("break"))))
            End If
        Next

        HasData = True

        Body.AddElement(oRow)

        Return Me
    End Function

    Function AddRow(ParamArray poRow() As BaseText) As Table
        Dim oRow As New TableRow
        For Each oHeaderElement In poRow
            oRow.AddElement(New TableData(oHeaderElement))
        Next

        HasData = True

        Body.AddElement(oRow)

        Return Me
    End Function

    ''' <summary>
    ''' Each call adds a new column group with one col per width; AdjustColWidthFixed(100, 50) gives
    ''' "width: 100px" and "width: 50px".
    ''' </summary>
    Function AdjustColWidthFixed(ParamArray widths() As Integer) As Table
        Dim oColGroup As New ColGroup
        For Each iWidth In widths
            oColGroup.AddElement(New Col().AddAttribute(New StyleAttribute($"width: {iWidth}px")))
        Next
        AddElement(oColGroup)

        Return Me
    End Function

    Function AdjustColWidthRelative(ParamArray widths() As Decimal) As Table
        Dim oColGroup As New ColGroup
        For Each iWidth In widths
            ' The width is formatted with the invariant culture, so 12.5 always becomes "12.5%".
            oColGroup.AddElement(New Col().AddAttribute(New StyleAttribute($"width: {iWidth.ToString(CultureInfo.InvariantCulture)}%")))
        Next
        AddElement(oColGroup)

        Return Me
    End Function

    ''' <summary>
    ''' Widths are used as given, so each needs its own unit, for example "3em".
    ''' </summary>
    Function AdjustColWidth(ParamArray widths() As String) As Table
        Dim oColGroup As New ColGroup
        For Each iWidth In widths
            oColGroup.AddElement(New Col().AddAttribute(New StyleAttribute($"width: {iWidth}")))
        Next
        AddElement(oColGroup)

        Return Me
    End Function

    'HTML string előállítása
    Friend Overrides Function BuildHTML(psPath As String) As XNode

        ' A table with headers but no rows also renders as this placeholder div, not as a table.
        If Not HasData Then
            Return New Div("Keine Werte verfügbar").AddAttribute(New StyleAttribute("background-color: white")).AddAttribute(New ClassAttribute("border f12")).BuildHTML(psPath)
        End If
        Return MyBase.BuildHTML(psPath)

    End Function

End Class
