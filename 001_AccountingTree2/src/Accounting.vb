''' <summary>
''' Loads semicolon-separated plan files into AccountingTree2 structures and draws those structures
''' in DevComponents AdvTree controls. Lines of a calculation plan become Items under a root Item,
''' and each is linked to the aggregation node tree through AddCalculation. The root is calculated
''' once, after the file has been read. Lines of an aggregation plan become Nodes, and each
''' character of the first field becomes its own namespace segment. GetAggregationMappings walks the
''' node tree depth-first into a DataTable of prefixes, matching items and open child paths. The two
''' Fill methods clear a tree view, add columns for each sorted aggregation or calculation name,
''' then mirror the tree recursively with formatted values and styles.
''' </summary>
<System.Serializable>
Public Class Accounting

#Region "Interne Konten-Funktionen"

  ''' <summary>
  ''' Each character of the account number becomes its own segment after the given part. For
  ''' example, ("4711", "K") gives ".K.4.7.1.1", and an empty account number gives just ".K".
  ''' </summary>
  Public Shared Function BuildNSFromAccountNumber(ByVal psAccountNumber As String, psNamespacePart As String) As String

    Dim strNS As String = "." & psNamespacePart

    For Each Zeichen In psAccountNumber

      strNS &= "." & Zeichen

    Next

    Return strNS

  End Function

#End Region

#Region "Import Export KontenKalkPlan"

  ''' <summary>
  ''' Uses the root item as both target and calculation source, and passes no host, so no cancel
  ''' check or progress events happen.
  ''' </summary>
  Public Shared Sub LoadCalculationPlan(ByVal poRootItem As AccountingTree2.Item, ByVal poAggregationPlanRootNode As AccountingTree2.Node, ByVal psFilename As String, ByVal psBilanzkten() As String)
    LoadCalculationPlanWithEvents(poRootItem, poRootItem, poAggregationPlanRootNode, psFilename, psBilanzkten, Nothing)
  End Sub

  ''' <summary>
  ''' Same as LoadCalculationPlan, but the root item is also the source, and the host is polled for
  ''' cancellation and receives progress events.
  ''' </summary>
  Public Shared Sub LoadCalculationPlanWithEvents(ByVal poRootItem As AccountingTree2.Item, ByVal poAggregationPlanRootNode As AccountingTree2.Node, ByVal psFilename As String, ByVal psBilanzkten() As String, Host As Object)
    LoadCalculationPlanWithEvents(poRootItem, poRootItem, poAggregationPlanRootNode, psFilename, psBilanzkten, Host)
  End Sub

  ''' <summary>
  ''' Reads the file as UTF-8, with byte-order-mark detection on. Each line that is not blank and
  ''' does not start with an apostrophe is split on semicolons into: group namespace, ID, name,
  ''' expression, text style, text size, fore color, back color, calculation format and open
  ''' calculation. Missing or blank optional fields fall back to the defaults set before each test.
  ''' </summary>
  Public Shared Sub LoadCalculationPlanWithEvents(ByVal poRootItem As AccountingTree2.Item, ByVal poRootItemSource As AccountingTree2.Item, ByVal poAggregationPlanRootNode As AccountingTree2.Node, ByVal psFilename As String, ByVal psBilanzkten() As String, Host As Object)

    Dim srReader As New IO.StreamReader(psFilename, System.Text.Encoding.UTF8, True)
    Dim lsLine As String
    Dim lsGroupNS As String = ""
    Dim lsID As String = ""
    Dim lsName As String = ""
    Dim llCount As Long = 0
    Dim loItem As AccountingTree2.Item
    Dim lsExpression As String = ""
    Dim lsCalculationFormat As String = ""
    Dim lsOpenCalculation As String = ""
    Dim lsTextStyle As String = ""
    Dim lsTextSize As String = ""
    Dim loForeColor As Color = Color.Black
    Dim loBackColor As Color = Color.White
    ' Never reassigned in the loop, so every line's AddCalculation receives the same source item.
    Dim loCurrentItem As AccountingTree2.Item = poRootItemSource

    Dim lnLine As Integer = 0
    Dim userCanceled As Boolean = False

    Try
    ' Cancellation is checked at the top of each pass, and the line read in that same pass is
    ' still processed. Reading stops only before the next line.
    While Not srReader.EndOfStream And Not userCanceled

      ' Host is typed as Object, so AbortScript and the two Raise methods are resolved late-bound
      ' at run time.
      If Host IsNot Nothing Then userCanceled = Host.AbortScript

      ' The counter includes blank and comment lines, so progress reports reflect the physical
      ' line position in the file.
      lsLine = srReader.ReadLine.Trim
      lnLine += 1

      If lsLine <> "" And Not lsLine.StartsWith("'") Then

        lsGroupNS = ""
        Dim laLine() As String = lsLine.Split(";")
        lsGroupNS = ""
        ' The first field is appended with a leading dot as one string, without splitting into
        ' characters as the aggregation loader does. A field "A.B" therefore adds ".A.B" after the
        ' root's NamespacePart.
        If laLine.Length > 0 Then lsGroupNS &= "." & laLine(0).Trim
        lsID = ""
        If laLine.Length > 1 Then lsID = laLine(1).Trim
        lsName = ""
        If laLine.Length > 2 Then lsName = laLine(2).Trim
        lsExpression = ""
        If laLine.Length > 3 Then lsExpression = laLine(3).Trim
        lsTextStyle = ""
        If laLine.Length > 4 AndAlso laLine(4).Trim.Length > 0 Then lsTextStyle = laLine(4).Trim
        ' Text size defaults to 9 points. A non-numeric value makes the CInt conversion below
        ' throw.
        lsTextSize = "9"
        If laLine.Length > 5 AndAlso laLine(5).Trim.Length > 0 Then lsTextSize = laLine(5).Trim
        loForeColor = Color.Black
        ' ColorTranslator.FromHtml accepts "#RRGGBB" or known color names. Unreadable values throw
        ' and end the load.
        If laLine.Length > 6 AndAlso laLine(6).Trim.Length > 0 Then loForeColor = ColorTranslator.FromHtml(laLine(6).Trim)
        ' The back color resets to Transparent on each line, not to the White used at declaration.
        loBackColor = Color.Transparent
        If laLine.Length > 7 AndAlso laLine(7).Trim.Length > 0 Then loBackColor = ColorTranslator.FromHtml(laLine(7).Trim)
        lsCalculationFormat = "C"
        If laLine.Length > 8 AndAlso laLine(8).Trim.Length > 0 Then lsCalculationFormat = laLine(8).Trim
        lsOpenCalculation = ""
        If laLine.Length > 9 AndAlso laLine(9).Trim.Length > 0 Then lsOpenCalculation = laLine(9).Trim
        ' The returned item receives the format, style and colors parsed from the line before it
        ' is linked into the calculation.
        loItem = poRootItem.AddItemFN(poRootItem.NamespacePart & lsGroupNS, lsID, lsName, lsExpression, Nothing, lsOpenCalculation)
        loItem.CalculationFormat = lsCalculationFormat
        If lsTextStyle <> "" Then loItem.NodeTextStyle = lsTextStyle
        If lsTextSize <> "" Then loItem.NodeTextSize = CInt(lsTextSize)
        loItem.NodeForeColor = loForeColor
        loItem.NodeBackColor = loBackColor
        ' Links the item to the aggregation plan. The root, the fixed source item, the plan root
        ' and the balance-account list are passed through unchanged.
        loItem.AddCalculation(poRootItem, loCurrentItem, poAggregationPlanRootNode, psBilanzkten)

      End If

      If Host IsNot Nothing Then

        If lnLine Mod 10 = 0 Then
          Host.RaiseBreakpointEvent()
          Host.RaiseRecordCounterEvent(lnLine)
        End If

      End If

    End While

    Finally
      ' The reader is closed even when parsing throws. In that case the exception propagates and
      ' Calculate below is not reached.
      srReader.Close()
    End Try
    ' Also runs after a cancel, so the lines loaded up to that point are calculated.
    poRootItem.Calculate(poAggregationPlanRootNode, poRootItemSource)

  End Sub

  ''' <summary>
  ''' Returns False when the node's own namespace matches at least one item, or when it has children
  ''' and none of them is open; otherwise the result is True.
  ''' </summary>
  Private Shared Function recHasOpenPaths(ByVal poCurrentNode As Node, ByVal poCalculationRoot As Item) As Boolean

    ' A leaf node with no matching items keeps this True and counts as open.
    Dim lbReturn As Boolean = True

    ' Konten Filtern
    Dim laFilteredAccounts As New List(Of Item)

    poCalculationRoot.FindNodeItems(poCurrentNode.GetNamespace, laFilteredAccounts)

    If laFilteredAccounts.Count > 0 Then

      lbReturn = False

    Else

      ' Entering the loop first sets False. A node with children is open only when at least one
      ' child is open, and the search stops at the first one.
      For Each loChild As Node In poCurrentNode.Nodes

        lbReturn = False
        If recHasOpenPaths(loChild, poCalculationRoot) Then

          lbReturn = True
          Exit For

        End If

      Next

    End If

    Return lbReturn

  End Function

  ''' <summary>
  ''' Returns 0 unless the node itself is open, and otherwise the number of direct children that are
  ''' open. For example, an open node with three children, two of them open, gives 2. A node with
  ''' matching items gives 0.
  ''' </summary>
  Private Shared Function CountOpenPaths(poCurrentNode As Node, poCalculationRoot As Item) As Long

    Dim llReturn As Long = 0

    If recHasOpenPaths(poCurrentNode, poCalculationRoot) Then

      For Each loChild As Node In poCurrentNode.Nodes

        If recHasOpenPaths(loChild, poCalculationRoot) Then

          llReturn += 1
        End If


      Next
    End If

    Return llReturn

  End Function

  ''' <summary>
  ''' Adds one row per node in pre-order, so each parent row comes before its descendants. Column
  ''' indices 0 to 8 must match the order of columns created in GetAggregationMappings.
  ''' </summary>
  Private Shared Sub recAggregationMapping(ByVal poDT As DataTable, ByVal poCurrentNode As Node, ByVal poCalculationRoot As Item, ByVal poKontenplanRoot As Node)

    Dim llCount As Long = 0
    Dim loDR As DataRow = poDT.NewRow

    ' Drops the plan root's part plus one character from the namespace, then removes all dots. For
    ' example, segments 4, 7 and 1 below the root give "471".
    loDR(0) = poCurrentNode.GetNamespace.Substring(poKontenplanRoot.NamespacePart.Length + 1).Replace(".", "")
    ' Gruppe1 to Gruppe4 hold the 1- to 4-character prefixes of Konto, and DBNull where Konto is
    ' shorter. For example, "47" gives "4", "47", null, null.
    loDR(1) = If(CStr(loDR(0)).Length < 1, DBNull.Value, CStr(loDR(0)).Substring(0, 1))
    loDR(2) = If(CStr(loDR(0)).Length < 2, DBNull.Value, CStr(loDR(0)).Substring(0, 2))
    loDR(3) = If(CStr(loDR(0)).Length < 3, DBNull.Value, CStr(loDR(0)).Substring(0, 3))
    loDR(4) = If(CStr(loDR(0)).Length < 4, DBNull.Value, CStr(loDR(0)).Substring(0, 4))
    loDR(5) = poCurrentNode.Name
    loDR(6) = DBNull.Value
    ' Laenge is the digit count of Konto, stored as text because the column is declared String.
    loDR(7) = CStr(loDR(0)).Length

    ' Konten Filtern
    Dim laFilteredAccounts As New List(Of Item)

    poCalculationRoot.FindNodeItems(poCurrentNode.GetNamespace, laFilteredAccounts)

    If laFilteredAccounts.Count > 0 Then

      Dim lsPositionen As String = ""

      For Each loAccount As Item In laFilteredAccounts

        ' Each matching item's namespace, cut after the calculation root's part plus two
        ' characters, is wrapped in braces with a leading space. Substring(1) below removes the
        ' first space, so " {A} {B}" becomes "{A} {B}".
        lsPositionen &= " {" & loAccount.GetNamespace.Substring(poCalculationRoot.NamespacePart.Length + 2) & "}"

      Next

      loDR(6) = lsPositionen.Substring(1)

    End If

    ' Offene_Pfade is the number of open direct children, computed by the recursive open-path
    ' test.
    loDR(8) = CountOpenPaths(poCurrentNode, poCalculationRoot)

    poDT.Rows.Add(loDR)

    For Each loChild As Node In poCurrentNode.Nodes

      recAggregationMapping(poDT, loChild, poCalculationRoot, poKontenplanRoot)

    Next

  End Sub

  ''' <summary>
  ''' Builds a nine-column string table and fills it by recursion from the aggregation root. The
  ''' root is passed both as the current node and as the plan root, so Konto values are relative to
  ''' it.
  ''' </summary>
  Public Shared Function GetAggregationMappings(ByVal poAggregationRoot As Node, ByVal poCalculationRoot As Item) As DataTable

    Dim loReturn As New DataTable
    loReturn.Columns.Add("Konto", GetType(String))
    loReturn.Columns.Add("Gruppe1", GetType(String))
    loReturn.Columns.Add("Gruppe2", GetType(String))
    loReturn.Columns.Add("Gruppe3", GetType(String))
    loReturn.Columns.Add("Gruppe4", GetType(String))
    loReturn.Columns.Add("Bezeichnung", GetType(String))
    loReturn.Columns.Add("Positionen", GetType(String))
    loReturn.Columns.Add("Laenge", GetType(String))
    loReturn.Columns.Add("Offene_Pfade", GetType(String))

    recAggregationMapping(loReturn, poAggregationRoot, poCalculationRoot, poAggregationRoot)
    Return loReturn

  End Function

  ''' <summary>
  ''' Loads without a host, so there is no cancel check and no progress events.
  ''' </summary>
  Public Shared Sub LoadAggregationPlan(ByVal poCalculationPlanRootNode As AccountingTree2.Node, ByVal psFilename As String)
    LoadAggregationPlanWithEvents(poCalculationPlanRootNode, psFilename, Nothing)
  End Sub

  ''' <summary>
  ''' Fields per line are: namespace characters, ID, name, text style, text size, fore color, back
  ''' color, calculation format and hover text. Unlike the calculation loader, nothing is calculated
  ''' after reading.
  ''' </summary>
  Public Shared Sub LoadAggregationPlanWithEvents(ByVal poCalculationPlanRootNode As AccountingTree2.Node, ByVal psFilename As String, Host As Object)

    Dim srReader As New IO.StreamReader(psFilename, System.Text.Encoding.UTF8, True)
    Dim lsLine As String
    Dim lsGroupNS As String = ""
    Dim lsID As String = ""
    Dim lsName As String = ""
    Dim lsCalculationFormat As String = ""
    Dim lsTextStyle As String = ""
    Dim lsTextSize As String = ""
    Dim loForeColor As Color = Color.Black
    Dim loBackColor As Color = Color.White
    Dim lsMouseHoverText As String = ""
    Dim llCount As Long = 0
    Dim loNode As Node

    Dim lnLine As Integer = 0
    Dim userCanceled As Boolean = False

    Try
    While Not srReader.EndOfStream And Not userCanceled

      If Host IsNot Nothing Then userCanceled = Host.AbortScript


      lsLine = srReader.ReadLine.Trim
      lnLine += 1
      If lsLine <> "" And Not lsLine.StartsWith("'") Then

        ' Each line's namespace starts from the plan root's part, and each character of the first
        ' field is then added as its own segment. With root part "KP" and field "471", the result
        ' is ".KP.4.7.1".
        lsGroupNS = "." & poCalculationPlanRootNode.NamespacePart
        Dim laLine() As String = lsLine.Split(";")

        If laLine.Length > 0 Then
          Dim lsNamespacePart As String = laLine(0).Trim
          For Each lsNsPart As Char In lsNamespacePart
            lsGroupNS &= "." & lsNsPart
          Next
        End If

        ' ID and name are reset per line. A line with fewer than two or three fields leaves the ID
        ' or name empty.
        lsID = ""
        If laLine.Length > 1 Then lsID = laLine(1).Trim
        lsName = ""
        If laLine.Length > 2 Then lsName = laLine(2).Trim
        lsTextStyle = ""
        If laLine.Length > 3 AndAlso laLine(3).Trim.Length > 0 Then lsTextStyle = laLine(3).Trim
        lsTextSize = "9"
        If laLine.Length > 4 AndAlso laLine(4).Trim.Length > 0 Then lsTextSize = laLine(4).Trim
        loForeColor = Color.Black
        If laLine.Length > 5 AndAlso laLine(5).Trim.Length > 0 Then loForeColor = ColorTranslator.FromHtml(laLine(5).Trim)
        loBackColor = Color.Transparent
        If laLine.Length > 6 AndAlso laLine(6).Trim.Length > 0 Then loBackColor = ColorTranslator.FromHtml(laLine(6).Trim)
        lsCalculationFormat = "C"
        If laLine.Length > 7 AndAlso laLine(7).Trim.Length > 0 Then lsCalculationFormat = laLine(7).Trim
        lsMouseHoverText = ""
        If laLine.Length > 8 AndAlso laLine(8).Trim.Length > 0 Then lsMouseHoverText = laLine(8).Trim
        ' The hover text is passed to AddNodeFN and is also set on the node's property below.
        loNode = poCalculationPlanRootNode.AddNodeFN(lsGroupNS, lsID, lsName, Nothing, lsMouseHoverText)
        loNode.CalculationFormat = lsCalculationFormat
        If lsTextStyle <> "" Then loNode.NodeTextStyle = lsTextStyle
        If lsTextSize <> "" Then loNode.NodeTextSize = CInt(lsTextSize)
        loNode.NodeForeColor = loForeColor
        loNode.NodeBackColor = loBackColor
        loNode.NodeMouseHoverText = lsMouseHoverText

      End If

      If Host IsNot Nothing Then

        If lnLine Mod 10 = 0 Then
          Host.RaiseBreakpointEvent()
          Host.RaiseRecordCounterEvent(lnLine)
        End If

      End If

    End While

    Finally
      srReader.Close()
    End Try

  End Sub

#End Region

#Region "NodeTreeView"

  ''' <summary>
  ''' Builds one AdvTree row per plan node. Cell 0 is the dot-free namespace minus the root part's
  ''' length, followed by the name and three cells for each year: sum and count, carried-forward
  ''' balance and count, and closing balance and count.
  ''' </summary>
  Private Shared Sub recAddNode(ByVal poParentNode As DevComponents.AdvTree.Node, ByVal poRootNode As Node, ByVal poBaseNode As Node, ByVal poYearOrder As List(Of String))

    Dim loNewNode As New DevComponents.AdvTree.Node(poBaseNode.GetNamespace.Replace(".", "").Substring(poRootNode.NamespacePart.Length))

    loNewNode.Tag = poBaseNode
    loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(poBaseNode.Name))

    For Each lsYear In poYearOrder

      ' The root's aggregation gives the name used to look up this node's aggregation. A node
      ' without one shows "- / -" in all three cells.
      Dim loRootAggregation As Aggregation = poRootNode.GetAggregation(lsYear)
      Dim loAggregation As Aggregation = poBaseNode.GetAggregation(loRootAggregation.Name)
      Dim loVortragAmount As New DevComponents.AdvTree.Cell
      Dim loVortragCount As New DevComponents.AdvTree.Cell
      Dim loAbschlussAmount As New DevComponents.AdvTree.Cell
      Dim loVortrag As AccountValues = Nothing
      Dim loAbschluss As AccountValues = Nothing
      loVortragAmount.StyleNormal = New DevComponents.DotNetBar.ElementStyle
      loVortragCount.StyleNormal = New DevComponents.DotNetBar.ElementStyle
      loAbschlussAmount.StyleNormal = New DevComponents.DotNetBar.ElementStyle

      If loAggregation IsNot Nothing Then

        If loAggregation.Count > 0 Then
          ' The sum uses the current culture's currency format and the count uses "#,###". Count
          ' is above zero here, so the count text is never empty.
          loVortragAmount.Text = Format(loAggregation.Sum, "C") & " / " & Format(loAggregation.Count, "#,###")
        Else
          loVortragAmount.Text = "- / -"
        End If

        loVortragAmount.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far

        ' The flag's TOTAL balance and its count are shown. A missing count stays 0, which "#,###"
        ' renders as empty text after the slash.
        If loAggregation.FlagValues.TryGetValue("VORTRAG", loVortrag) Then

          Dim llVortragCount As Long
          loAggregation.FlagCounts.TryGetValue("VORTRAG", llVortragCount)
          loVortragCount.Text = Format(loVortrag.getSaldo(AccountValues.TYPES.TOTAL), "C") & " / " & Format(llVortragCount, "#,###")

        Else

          loVortragCount.Text = "- / -"

        End If

        If loAggregation.FlagValues.TryGetValue("ABSCHLUSS", loAbschluss) Then

          Dim llAbschlussCount As Long
          loAggregation.FlagCounts.TryGetValue("ABSCHLUSS", llAbschlussCount)
          loAbschlussAmount.Text = Format(loAbschluss.getSaldo(AccountValues.TYPES.TOTAL), "C") & " / " & Format(llAbschlussCount, "#,###")

        Else

          loAbschlussAmount.Text = "- / -"

        End If

      Else

        loVortragAmount.Text = "- / -"
        loVortragCount.Text = "- / -"
        loAbschlussAmount.Text = "- / -"

      End If

      ' Sets right alignment for all three cells, which also covers the branch without an
      ' aggregation.
      loVortragAmount.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far
      loVortragCount.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far
      loAbschlussAmount.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far

      loNewNode.Cells.Add(loVortragAmount)
      loNewNode.Cells.Add(loVortragCount)
      loNewNode.Cells.Add(loAbschlussAmount)

    Next

    loNewNode.Style = New DevComponents.DotNetBar.ElementStyle

    If poBaseNode.CreatedOnImport Then

      loNewNode.Style.TextColor = Color.Red

    Else

      loNewNode.Style.TextColor = Color.Black

    End If

    Dim loFontStyle As FontStyle = FontStyle.Regular

    ' The style letters B, I, S and U are matched case-insensitively and combined. For example,
    ' "bu" gives Bold with Underline.
    If poBaseNode.NodeTextStyle.ToUpper.Contains("B") Then loFontStyle = loFontStyle Or FontStyle.Bold
    If poBaseNode.NodeTextStyle.ToUpper.Contains("I") Then loFontStyle = loFontStyle Or FontStyle.Italic
    If poBaseNode.NodeTextStyle.ToUpper.Contains("S") Then loFontStyle = loFontStyle Or FontStyle.Strikeout
    If poBaseNode.NodeTextStyle.ToUpper.Contains("U") Then loFontStyle = loFontStyle Or FontStyle.Underline

    loNewNode.Style.Font = New Font("Arial", poBaseNode.NodeTextSize, loFontStyle)
    loNewNode.Style.TextColor = poBaseNode.NodeForeColor
    loNewNode.Style.BackColor = poBaseNode.NodeBackColor

    poParentNode.Nodes.Add(loNewNode)

    If TypeOf poBaseNode Is Node Then

      Dim loNode As Node = CType(poBaseNode, Node)

      For Each loChild As Node In loNode.Nodes

        recAddNode(loNewNode, poRootNode, loChild, poYearOrder)

      Next

    End If

  End Sub

  ''' <summary>
  ''' Clears the tree and adds columns for the root name and Name, then three for each aggregation
  ''' name. The names are ordinal-sorted and reversed when descending order is asked for.
  ''' </summary>
  Public Shared Sub FillNodeTreeview(ByVal poTreeView As DevComponents.AdvTree.AdvTree, ByVal poRootNode As Node, ByVal lbYearsAscending As Boolean)

    Dim loYearOrder As List(Of String) = poRootNode.GetAggrgationNames
    loYearOrder.Sort()
    If Not lbYearsAscending Then loYearOrder.Reverse()

    With poTreeView

      .Nodes.Clear()
      .Columns.Clear()
      .ColumnsVisible = True
      .Columns.Add(New DevComponents.AdvTree.ColumnHeader(poRootNode.Name))
      .Columns.Add(New DevComponents.AdvTree.ColumnHeader("Name"))
      .Columns(0).Width.AutoSize = True
      .Columns(1).Width.AutoSize = True

      For Each lsYear In loYearOrder

        ' The column count is 2 plus 3 per year. With two years there are 8 columns, matching node
        ' text, name and three cells per year in each row.
        .Columns.Add(New DevComponents.AdvTree.ColumnHeader(lsYear)) : .Columns(.Columns.Count - 1).Width.AutoSize = True
        .Columns.Add(New DevComponents.AdvTree.ColumnHeader(lsYear & " Vorträge")) : .Columns(.Columns.Count - 1).Width.AutoSize = True
        .Columns.Add(New DevComponents.AdvTree.ColumnHeader(lsYear & " Abschlussbuchungen")) : .Columns(.Columns.Count - 1).Width.AutoSize = True

      Next

      .DragDropEnabled = False
      .GridRowLines = True
      .GridColumnLines = True
      .GridRowLines = True
      .GridLinesColor = Color.Gray

      Dim loNewNode As New DevComponents.AdvTree.Node(poRootNode.NamespacePart)
      loNewNode.Tag = poRootNode
      loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(poRootNode.Name))

      For Each lsYear In loYearOrder

        Dim loAggregate As Aggregation = poRootNode.GetAggregation(lsYear)
        ' The root row uses "#,##0.00" with the count in parentheses. A missing flag shows zero
        ' amounts instead of the dashes used in child rows.
        Dim loCell As New DevComponents.AdvTree.Cell(Format(loAggregate.Sum, "#,##0.00") & " (" & Format(loAggregate.Count, "#,###") & ")")
        Dim loVortrag As AccountValues = Nothing
        Dim loAbschluss As AccountValues = Nothing
        Dim lnAbschluss As Long
        Dim lnVortrag As Long
        loNewNode.Cells.Add(loCell)

        If loAggregate.FlagValues.TryGetValue("VORTRAG", loVortrag) Then

          loAggregate.FlagCounts.TryGetValue("VORTRAG", lnVortrag)
          Dim loVortragCell As New DevComponents.AdvTree.Cell(Format(loVortrag.getSaldo(AccountValues.TYPES.TOTAL), "#,##0.00") & " (" & Format(lnVortrag, "#,###") & ")")
          loNewNode.Cells.Add(loVortragCell)

        Else

          ' Format(0, "#,###") yields empty text, so these cells read "0.00 ()" in the current
          ' culture's notation.
          Dim loVortragCell As New DevComponents.AdvTree.Cell(Format(0, "#,##0.00") & " (" & Format(0, "#,###") & ")")
          loNewNode.Cells.Add(loVortragCell)

        End If

        If loAggregate.FlagValues.TryGetValue("ABSCHLUSS", loAbschluss) Then

          loAggregate.FlagCounts.TryGetValue("ABSCHLUSS", lnAbschluss)
          Dim loAbschlussCell As New DevComponents.AdvTree.Cell(Format(loAbschluss.getSaldo(AccountValues.TYPES.TOTAL), "#,##0.00") & " (" & Format(lnAbschluss, "#,###") & ")")
          loNewNode.Cells.Add(loAbschlussCell)

        Else

          Dim loAbschlussCell As New DevComponents.AdvTree.Cell(Format(0, "#,##0.00") & " (" & Format(0, "#,###") & ")")
          loNewNode.Cells.Add(loAbschlussCell)

        End If

      Next

      .Nodes.Add(loNewNode)

      ' Children are added below the root row, and the root is expanded so the first level is
      ' visible.
      For Each loChild As Node In poRootNode.Nodes

        recAddNode(loNewNode, poRootNode, loChild, loYearOrder)

      Next

      loNewNode.Expand()

    End With

  End Sub

#End Region

#Region "ItemTreeView"

  ''' <summary>
  ''' Builds one AdvTree row per item. It holds the namespace after the root part plus two
  ''' characters, the name, the description when requested and the expression. Value cells for each
  ''' calculation name follow only when the item has calculated nodes.
  ''' </summary>
  Private Shared Sub recAddItem(ByVal poParentNode As DevComponents.AdvTree.Node, ByVal poRootItem As Item, ByVal poBaseItem As Item, ByVal poAggregationNames As List(Of String), ByVal includeDescription As Boolean)

    Dim loNewNode As New DevComponents.AdvTree.Node(poBaseItem.GetNamespace.Substring(poRootItem.NamespacePart.Length + 2))

    loNewNode.Tag = poBaseItem
    loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(poBaseItem.Name))
    If (includeDescription) Then
      loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(poBaseItem.Description))
    End If
    Dim ExpressionText As String = poBaseItem.Expression
    loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(ExpressionText))

    If poBaseItem.CalculatedNodes.Count > 0 Then

      For Each lsYear In poAggregationNames

        Dim loCalculation As Calculation = poBaseItem.GetCalculation(lsYear)
        Dim loCell As New DevComponents.AdvTree.Cell
        loCell.StyleNormal = New DevComponents.DotNetBar.ElementStyle

        If loCalculation IsNot Nothing Then

          ' CalculationFormat, which defaults to "C" in the loader, becomes the display format of
          ' the raw Value.
          loCell.TextDisplayFormat = poBaseItem.CalculationFormat
          loCell.Text = loCalculation.Value
          loCell.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far
          loNewNode.Cells.Add(loCell)

        Else

          loCell.Text = "-"
          loCell.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far
          loNewNode.Cells.Add(loCell)

        End If

      Next

    Else

      ' Items with no calculated nodes get one cell in total instead of one per year: blank when
      ' there is no expression, "-" otherwise.
      If poBaseItem.Expression = "" Then
        loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(" "))
      Else
        Dim loCalculationCell As New DevComponents.AdvTree.Cell
        loCalculationCell.StyleNormal = New DevComponents.DotNetBar.ElementStyle
        loCalculationCell.Text = "-"
        loCalculationCell.StyleNormal.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far
        loNewNode.Cells.Add(loCalculationCell)
      End If

    End If

    loNewNode.Style = New DevComponents.DotNetBar.ElementStyle
    loNewNode.StyleSelected = New DevComponents.DotNetBar.ElementStyle

    If poBaseItem.CreatedOnImport Then

      loNewNode.Style.TextColor = Color.Red

    Else

      loNewNode.Style.TextColor = Color.Black

    End If

    Dim loFontStyle As FontStyle = FontStyle.Regular

    ' Same letter-to-style mapping as for plan nodes. For example, "BI" gives Bold with Italic.
    If poBaseItem.NodeTextStyle.ToUpper.Contains("B") Then loFontStyle = loFontStyle Or FontStyle.Bold
    If poBaseItem.NodeTextStyle.ToUpper.Contains("I") Then loFontStyle = loFontStyle Or FontStyle.Italic
    If poBaseItem.NodeTextStyle.ToUpper.Contains("S") Then loFontStyle = loFontStyle Or FontStyle.Strikeout
    If poBaseItem.NodeTextStyle.ToUpper.Contains("U") Then loFontStyle = loFontStyle Or FontStyle.Underline

    loNewNode.Style.Font = New Font("Arial", poBaseItem.NodeTextSize, loFontStyle)
    loNewNode.Style.TextColor = poBaseItem.NodeForeColor
    loNewNode.StyleSelected.TextColor = poBaseItem.NodeSelectedForeColor
    loNewNode.Style.BackColor = poBaseItem.NodeBackColor

    poParentNode.Nodes.Add(loNewNode)

    If TypeOf poBaseItem Is Item Then

      Dim loItem As Item = CType(poBaseItem, Item)

      For Each loChild As Item In loItem.Items

        recAddItem(loNewNode, poRootItem, loChild, poAggregationNames, includeDescription)

      Next

    End If

  End Sub

  ''' <summary>
  ''' Draws the item tree without the description column.
  ''' </summary>
  Public Shared Sub FillItemTreeview(ByVal poTreeView As DevComponents.AdvTree.AdvTree, ByVal poRootItem As Item, ByVal pbYearsAscending As Boolean)
    FillItemTreeview(poTreeView, poRootItem, False, pbYearsAscending)
  End Sub

  ''' <summary>
  ''' The columns are: root name, Name, Beschreibung when requested, Kalkulation at a fixed width of
  ''' 20, then one per sorted calculation name. lnColCount tracks the index of the column just
  ''' added, so each width setting applies to the right column.
  ''' </summary>
  Public Shared Sub FillItemTreeview(ByVal poTreeView As DevComponents.AdvTree.AdvTree, ByVal poRootItem As Item, ByVal includeDescription As Boolean, ByVal pbYearsAscending As Boolean)

    Dim loYearOrder As List(Of String) = poRootItem.GetCalculationNames

    loYearOrder.Sort()
    If Not pbYearsAscending Then loYearOrder.Reverse()

    Dim lnColCount As Integer

    With poTreeView

      lnColCount = 0

      .Nodes.Clear()
      .Columns.Clear()
      .ColumnsVisible = True
      .Columns.Add(New DevComponents.AdvTree.ColumnHeader(poRootItem.Name))
      .Columns.Add(New DevComponents.AdvTree.ColumnHeader("Name"))
      .Columns(lnColCount).Width.AutoSize = True
      lnColCount += 1
      .Columns(lnColCount).Width.AutoSize = True
      lnColCount += 1
      If (includeDescription) Then
        .Columns.Add(New DevComponents.AdvTree.ColumnHeader("Beschreibung"))
        .Columns(lnColCount).Width.AutoSize = True
        .Columns(lnColCount).Name = "Beschreibung"
        lnColCount += 1
      End If
      .Columns.Add(New DevComponents.AdvTree.ColumnHeader("Kalkulation"))
      .Columns(lnColCount).Width.Absolute = 20
      lnColCount += 1

      For Each lsYear In loYearOrder

        .Columns.Add(New DevComponents.AdvTree.ColumnHeader(lsYear)) : .Columns(lnColCount).Width.AutoSize = True : lnColCount += 1

      Next

      .DragDropEnabled = False
      .GridRowLines = True
      .GridColumnLines = True
      .GridRowLines = True
      .GridLinesColor = Color.Gray

      Dim loNewNode As New DevComponents.AdvTree.Node(poRootItem.NamespacePart)

      loNewNode.Tag = poRootItem
      loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(poRootItem.Name))
      If (includeDescription) Then
        loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(poRootItem.Description))
      End If
      loNewNode.Style = New DevComponents.DotNetBar.ElementStyle
      loNewNode.Style.TextColor = Color.Black

      Dim ExpressionText As String = poRootItem.Expression
      loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(ExpressionText))
      Dim loCalculationNames As List(Of String) = poRootItem.GetCalculationNames

      For Each lsYear In loYearOrder

        ' Both branches add an empty cell, so the root row shows no values for any year.
        If poRootItem.CalculatedNodes.Count > 0 Then

          loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(""))

        Else

          loNewNode.Cells.Add(New DevComponents.AdvTree.Cell(""))

        End If

      Next

      .Nodes.Add(loNewNode)

      ' Each direct child item starts a recursive branch, using the same year order and
      ' description setting as the header.
      For Each loChild As Item In poRootItem.Items

        recAddItem(loNewNode, poRootItem, loChild, loYearOrder, includeDescription)

      Next

      loNewNode.Expand()

    End With

  End Sub

#End Region

End Class
