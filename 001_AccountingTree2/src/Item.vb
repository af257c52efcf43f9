' Builds a serializable tree of report positions in which each item holds an expression that
' refers to accounts in square brackets and to other positions in curly braces. AddCalculation
' resolves those references against a Node aggregation plan and against other items. It collects
' the matching nodes and one Calculation per aggregation name, then writes a VB expression text
' for each calculation with every account value substituted as a number. Calculate then registers
' the expressions of the whole subtree with a ComplexExpressionEvaluator for each calculation
' name, compiles them once and invokes them to fill the values. Namespaces come from the Parent
' chain, so items must be linked through AddItem before any lookup. A position reference copies
' the referenced item's nodes and calculations as they are at that moment, so referenced items
' need their own AddCalculation first.
Imports System.Drawing

<Serializable> _
Public Class Item

    ''' <summary>
    ''' Set only by AddItem and Nothing on the root; GetNamespace walks this chain upward, and
    ''' recAddExpressions and recCallFunctions skip the item whose Parent is Nothing.
    ''' </summary>
    Public Parent As Item
    ''' <summary>
    ''' A single path segment, kept free of '.' by the constructor; with root "R" and child "A" the
    ''' child's namespace is ".R.A".
    ''' </summary>
    Public NamespacePart As String = ""
    Public Name As String = ""
    Public Description As String = ""
    Public LongDescription As String = ""
    Public Tag As Object = Nothing

    Public CalculationFormat As String = "#.##0,00"

    Public NodeTextStyle As String = ""
    Public NodeTextSize As Integer = 9
    Public NodeForeColor As Color = Color.Black
    Public NodeSelectedForeColor As Color = Color.White
    Public NodeBackColor As Color = Color.Transparent

    Public Expression As String = ""
    ''' <summary>
    ''' Filled by AddCalculation from account and position references and read by FindNodeItems;
    ''' nothing prevents the same node from appearing more than once.
    ''' </summary>
    Public CalculatedNodes As New List(Of Node)

    ''' <summary>
    ''' Holds one entry per identifier, because every add in AddCalculation first checks
    ''' GetCalculation.
    ''' </summary>
    Public Calculations As New List(Of Calculation)
    Public VBExpressions As New List(Of String)

    Public Items As New List(Of Item)

    Public CreatedOnImport As Boolean = False

    '** Klasse zum Parsen der Konto-Ausdrücke :[xxxx.V]
    '* V=Vortrag
    '* A=Abschluss
    '==================================================================================================================================================
    Private Class KontoExpressionParser
        Public Expression As String
        Public IgnoreMissingAccount As Boolean = False
        Public Konto As String
        Public Flags As List(Of Char)
        Public FullNamespace As String
        ''' <summary>
        ''' Strips the brackets and splits on '.'; "[4711.Vortrag]" gives Konto "4711" with flag V,
        ''' "[4711.+N]" gives flags '+' and 'N', and "[!4711]" gives no flags with
        ''' IgnoreMissingAccount set. Three or more parts, such as "[a.b.c]", throw an exception.
        ''' </summary>
        Public Sub New(ByVal poPositionItem As Item, ByVal psExpression As String, ByVal psNamespacePart As String)
            Expression = psExpression
            ' RemoveEmptyEntries makes "[4711.]" a one-part reference, which is treated like
            ' "[4711]".
            Dim lasParts As String() = psExpression.TrimStart("[").TrimEnd("]").Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)
            Dim lsKto As String = ""
            If lasParts.Count = 2 Then
                lsKto = lasParts(0)
                ' Only the full words are matched without regard to case; any other suffix is
                ' taken letter by letter, so "VA" yields both V and A.
                If lasParts(1).ToUpper() = "VORTRAG" Then
                    Flags = "V".ToList()
                ElseIf lasParts(1).ToUpper = "ABSCHLUSS" Then
                    Flags = "A".ToList()
                Else
                    Flags = lasParts(1).ToList()
                End If
            ElseIf lasParts.Count = 1 Then
                lsKto = lasParts(0)
                Flags = "".ToList()
            Else
                Throw New Exception("Ungültige Kontoangabe '" & psExpression & "' in Position '" & poPositionItem.Name & "'.")
            End If

            ' The '!' is checked after splitting, so it belongs to the account part; it is
            ' stripped so that the namespace lookup and the prefix test use the bare number.
            If lsKto.StartsWith("!") Then
                IgnoreMissingAccount = True
                lsKto = lsKto.Substring(1)
            End If

            ' This value is the key that AddCalculation passes to FindNodes on the aggregation
            ' plan root.
            FullNamespace = Accounting.BuildNSFromAccountNumber(lsKto, psNamespacePart)
            Konto = lsKto
        End Sub
    End Class

    '** Klasse zum Parsen der Positions-{Ausdrücke}
    '==================================================================================================================================================
    Private Class PositionExpressionParser
        Public FullNamespace As String
        ''' <summary>
        ''' Turns "{A.B}" with root part "R" into ".R.A.B", the same form GetNamespace produces, so
        ''' FindItem on the root can match it exactly.
        ''' </summary>
        Public Sub New(ByVal poPositionItem As Item, ByVal psExpression As String, ByVal psNamespacePart As String)
            FullNamespace = "." & psNamespacePart & "." &
                            psExpression.TrimStart("{").TrimEnd("}")

        End Sub
    End Class

    ''' <summary>
    ''' Leaves every field at its declared default and does not check the namespace part.
    ''' </summary>
    Protected Sub New()

    End Sub

    Public Sub New(ByVal psNamespacePart As String, ByVal psName As String, ByVal psDescription As String, ByVal psExpression As String, ByVal poTag As Object)
        Me.New(psNamespacePart, psName, psDescription, psExpression, poTag, Nothing)
    End Sub

    ''' <summary>
    ''' The '.' check protects namespace building, since GetNamespace joins parts with '.' and
    ''' AddItemFN and PositionExpressionParser split paths on it; LongDescription stays Nothing when
    ''' called from the shorter overload.
    ''' </summary>
    Public Sub New(ByVal psNamespacePart As String, ByVal psName As String, ByVal psDescription As String, ByVal psExpression As String, ByVal poTag As Object, ByVal poLongDescription As String)
        If psNamespacePart.Contains(".") Then
            Throw New Exception("Character '.' is the namespace delimiter and is not allowed in a part of a namespace.")
        End If
        NamespacePart = psNamespacePart
        Name = psName
        Description = psDescription
        LongDescription = poLongDescription
        Expression = psExpression
        Tag = poTag
    End Sub

    ''' <summary>
    ''' Walks depth first and records each identifier at its first appearance, so the list holds no
    ''' duplicates and keeps tree order.
    ''' </summary>
    Private Sub recFillCalculationsnNames(ByVal poList As List(Of String))
        For Each loCalc As Calculation In Calculations
            If Not poList.Contains(loCalc.Identifier) Then
                poList.Add(loCalc.Identifier)
            End If
        Next
        For Each loPlanItem As Item In Items
            loPlanItem.recFillCalculationsnNames(poList)
        Next
    End Sub

    Public Function GetCalculationNames() As List(Of String)
        Dim lsCalculationnNames As New List(Of String)
        recFillCalculationsnNames(lsCalculationnNames)
        Return lsCalculationnNames
    End Function

    ''' <summary>
    ''' Appends this item at most once, because the loop stops at the first node whose namespace
    ''' matches; children are searched whether or not this item matched.
    ''' </summary>
    Public Sub FindNodeItems(ByVal psItemNamespace As String, ByVal roMappings As List(Of Item))
        Dim llFound As Boolean = False
        For Each loNode As Node In CalculatedNodes
            If loNode.GetNamespace.Equals(psItemNamespace) Then
                llFound = True
                Exit For
            End If
        Next
        If llFound Then
            roMappings.Add(Me)
        End If
        For Each loItem As Item In Items
            loItem.FindNodeItems(psItemNamespace, roMappings)
        Next
    End Sub

    ''' <summary>
    ''' Descends only while the target starts with this item's namespace. A loose prefix such as
    ''' ".R.A" against ".R.AB" may enter a wrong branch, but only an exact match is returned, and
    ''' the first match in depth-first order wins; otherwise the result is Nothing.
    ''' </summary>
    Public Function FindItem(ByVal psNamespace As String) As Item
        Dim loItem As Item = Nothing
        Dim lsNamespace = GetNamespace()
        If lsNamespace.Equals(psNamespace) Then
            loItem = Me
        ElseIf psNamespace.StartsWith(lsNamespace) Then
            For Each loItem1 As Item In Items
                loItem = loItem1.FindItem(psNamespace)
                If loItem IsNot Nothing Then
                    Exit For
                End If
            Next
        End If

        Return loItem
    End Function

    Public Function AddItemFN(ByVal psFullNamespace As String, ByVal psName As String, ByVal psDescription As String, ByVal psExpression As String, ByVal poTag As Object) As Item
        Return AddItemFN(psFullNamespace, psName, psDescription, psExpression, poTag, Nothing)
    End Function
    ''' <summary>
    ''' For ".R.A.B" the parent path is ".R.A" and the new item gets part "B". The parent is looked
    ''' up from this item downward, so the path must lie within its subtree. A one-part path gives
    ''' an empty parent path that FindItem cannot match, so an exception is thrown.
    ''' </summary>
    Public Function AddItemFN(ByVal psFullNamespace As String, ByVal psName As String, ByVal psDescription As String, ByVal psExpression As String, ByVal poTag As Object, ByVal poLongdescription As String) As Item
        Dim loRV As Item = Nothing
        Dim laNSParts As String() = psFullNamespace.Trim(".").Split(".")
        Dim lsNamespace As String = ""
        For liLoop = 0 To laNSParts.Length - 2
            lsNamespace &= "." & laNSParts(liLoop)
        Next
        Dim loItem = FindItem(lsNamespace)
        If loItem IsNot Nothing Then
            loRV = loItem.AddItem(New Item(laNSParts(laNSParts.Length - 1), psName, psDescription, psExpression, poTag, poLongdescription))
        Else
            Throw New Exception("Item '" & lsNamespace & "' nicht gefunden!")
        End If
        Return loRV
    End Function

    ''' <summary>
    ''' Indents with plLevel + 1 spaces, because the loop runs from 0 to plLevel inclusive; level 0
    ''' prints one space.
    ''' </summary>
    Public Sub DumpTree(ByVal plLevel As Long)
        Dim lsSpaces As String = ""
        For liLoop = 0 To plLevel
            lsSpaces &= " "
        Next
        Dim lsNSValue As String = ""
#Disable Warning BC42016 ' Implizite Konvertierung von "Object" in "String".
        ' lsNSValue is still empty here, so each line shows only the namespace and the name.
        Debug.Print(lsSpaces & "|_ (" & GetNamespace() & "): " & lsNSValue & " : " & Name)
#Enable Warning BC42016 ' Implizite Konvertierung von "Object" in "String".

        For Each loItem In Items
            loItem.DumpTree(plLevel + 1)
        Next
    End Sub

    ''' <summary>
    ''' Parent has to be set before GetNamespace so that the duplicate check compares full paths; in
    ''' effect a second child with the same NamespacePart is rejected.
    ''' </summary>
    Public Function AddItem(ByVal poItem As Item) As Item
        poItem.Parent = Me
        Dim lsNamespace = poItem.GetNamespace()
        For Each loPlanItem As Item In Items
            If loPlanItem.GetNamespace.Equals(lsNamespace) Then
                Throw New Exception("Item '" & lsNamespace & "' already exists")
            End If
        Next
        Items.Add(poItem)
        Return poItem
    End Function
    ''' <summary>
    ''' Recurses up to the root, for example root "R" gives ".R" and its child "A" gives ".R.A";
    ''' every call recomputes the whole path.
    ''' </summary>
    Public Function GetNamespace() As String
        Dim lsNamespace = "." & NamespacePart
        If Parent IsNot Nothing Then
            lsNamespace = Parent.GetNamespace() & lsNamespace
        End If
        Return lsNamespace
    End Function

    ''' <summary>
    ''' Uses a linear, case-sensitive search that returns the first match or Nothing.
    ''' </summary>
    Public Function GetCalculation(ByVal psIdentifier As String) As Calculation

        For Each loCalculation As Calculation In Calculations
            If loCalculation.Identifier.Equals(psIdentifier) Then
                Return loCalculation
            End If
        Next
        Return Nothing
    End Function
    Public Sub AddCalculation(ByVal poRootItem As Item, ByVal poRootSourceItem As Item, ByVal poAggregationPlanRootNode As Node, ByVal psBilanzkten() As String)
        ' An empty or blank expression adds no calculations, and recAddExpressions later emits
        ' "{@} = 0.0" for such an item.
        If Not Expression.Trim = "" Then
            ' The account pattern also allows '+', '-', '?' and '!' so that flags and the ignore
            ' marker fit; the position pattern below does not.
            Dim loAccRegEx As New System.Text.RegularExpressions.Regex("\[[0-9a-zA-Z._&#%$\+\- \?\!]+\]")
            Dim loAccExpressions = loAccRegEx.Matches(Expression)
            Dim loFundRegEx As New System.Text.RegularExpressions.Regex("\{[0-9a-zA-Z._&#%$ ]+\}")
            Dim loFundExpressions = loFundRegEx.Matches(Expression)

            '* Erst mal sammeln wir einmal alle benutzen Konten 
            '**
            For Each loAccExpression As System.Text.RegularExpressions.Match In loAccExpressions
                Dim loParser As New KontoExpressionParser(Me, loAccExpression.Value, poAggregationPlanRootNode.NamespacePart)

                'find node in current plan
                Dim lsNamespace As String
                lsNamespace = loParser.FullNamespace
                Dim loNodes As List(Of Node) = poAggregationPlanRootNode.FindNodes(lsNamespace)

                'Add Node to list and add all Aggregation keys to the calculation list.
                '*
                If loNodes.Count > 0 Then
                    ' Every aggregation name found on a referenced node becomes a calculation with
                    ' empty text, so the item's calculations are the union over all of its
                    ' accounts.
                    CalculatedNodes.AddRange(loNodes)
                    For Each loNode As Node In loNodes
                        For Each loAggregation As Aggregation In loNode.Aggregations
                            Dim loCalculation = GetCalculation(loAggregation.Name)
                            If loCalculation Is Nothing Then
                                loCalculation = New Calculation(loAggregation.Name, "")
                                Calculations.Add(loCalculation)
                            End If
                        Next
                    Next
                Else
                    ' An account with no node is an error unless it was written with '!', in which
                    ' case it later counts as 0.00.
                    If loParser.IgnoreMissingAccount = False Then
                        Throw New Exception("Konto '" & loAccExpression.Value & "' bei Position '" & Name & "' konnte nicht gefunden werden.")
                    End If
                End If

            Next

            '* Das Gleiche nun fuer die Positionen 
            '**
            For Each loAccExpression As System.Text.RegularExpressions.Match In loFundExpressions
                Dim loParser As New PositionExpressionParser(Me, loAccExpression.Value, poRootItem.NamespacePart)

                'find node in current plan
                Dim lsNamespace As String = loParser.FullNamespace
                ' The current tree is searched first and the source tree only as a fallback.
                Dim loItem As Item = poRootItem.FindItem(lsNamespace)
                If loItem Is Nothing Then loItem = poRootSourceItem.FindItem(lsNamespace)
                If loItem Is Nothing Then
                    Throw New Exception("Position '" & loAccExpression.Value & "' konnte nicht gefunden werden.")
                End If
                ' The referenced item's nodes and calculation identifiers are copied now, so an
                ' item processed later adds nothing here.
                For Each loNode As Node In loItem.CalculatedNodes
                    CalculatedNodes.Add(loNode)
                Next

                '** jetzt auch aggregationen hinzufügen
                For Each loFundCalculation In loItem.Calculations
                    Dim loCalculation = GetCalculation(loFundCalculation.Identifier)
                    If loCalculation Is Nothing Then
                        loCalculation = New Calculation(loFundCalculation.Identifier, "")
                        Calculations.Add(loCalculation)
                    End If
                Next
            Next

            '** Die VB-Expressions erstellen                
            '**
            For Each loCalculation As Calculation In Calculations
                ' The template keeps the curly-brace references for the evaluator; only bracket
                ' references are replaced, so "[4711] + {A}" with a value of 12.5 becomes "{@} =
                ' 12.50 + {A}".
                loCalculation.VBExpression = "{@} = " & Expression
                For Each loAccExpression As System.Text.RegularExpressions.Match In loAccExpressions
                    Dim loAccParser As New KontoExpressionParser(Me, loAccExpression.Value, poAggregationPlanRootNode.NamespacePart)
                    Dim lsNamespace = loAccParser.FullNamespace
                    Dim loNodes As List(Of Node) = poAggregationPlanRootNode.FindNodes(lsNamespace)
                    Dim lnValue As Decimal = 0
                    Dim loVortrag As AccountValues = Nothing
                    ' Values are summed over all nodes matching the reference, and nodes that lack
                    ' this calculation's aggregation contribute nothing.
                    For Each loNode As Node In loNodes
                        Dim loAggregation As Aggregation = loNode.GetAggregation(loCalculation.Identifier)
                        If loAggregation IsNot Nothing Then
                            ' Without flags the aggregation Sum is used, and for balance-sheet
                            ' accounts (prefix found in psBilanzkten) that have VORTRAG data the
                            ' total carry-forward saldo is added.
                            If loAccParser.Flags.Count = 0 Then
                                '** No Flags given, we use the Konto-Sums when the Konto belongs to "Bilanzkonten"
                                '**
                                If BeginningOfIsContainedIn(loAccParser.Konto, psBilanzkten) And
                                    loAggregation.FlagValues.TryGetValue("VORTRAG", loVortrag) Then
                                    lnValue += loAggregation.Sum + loVortrag.getSaldo(AccountValues.TYPES.TOTAL)
                                Else
                                    lnValue += loAggregation.Sum
                                End If
                            Else
                                ' '+' with '-' selects TOTAL, '+' alone POS, '-' alone NEG, and
                                ' neither TOTAL; "[4711.-V]" therefore adds the negative
                                ' carry-forward saldo.
                                Dim lnType As AccountValues.TYPES
                                If loAccParser.Flags.Contains("+") Then
                                    If loAccParser.Flags.Contains("-") Then
                                        lnType = AccountValues.TYPES.TOTAL
                                    Else
                                        lnType = AccountValues.TYPES.POS
                                    End If
                                ElseIf loAccParser.Flags.Contains("-") Then
                                    lnType = AccountValues.TYPES.NEG
                                Else
                                    lnType = AccountValues.TYPES.TOTAL
                                End If

                                ' N, V and A each add their own value, so "VA" sums carry-forward
                                ' and closing. V or A still count as handled when their data is
                                ' missing, which then adds nothing.
                                Dim llDone As Boolean = False
                                For Each lcFlag As Char In loAccParser.Flags
                                    'Check for explicit flags 
                                    '**
                                    If lcFlag = "N" Then
                                        lnValue += loAggregation.values.getSaldo(lnType)
                                        llDone = True
                                    End If
                                    If lcFlag = "V" Then
                                        If loAggregation.FlagValues.TryGetValue("VORTRAG", loVortrag) Then
                                            lnValue += loVortrag.getSaldo(lnType)
                                        End If
                                        llDone = True
                                    End If
                                    If lcFlag = "A" Then
                                        If loAggregation.FlagValues.TryGetValue("ABSCHLUSS", loVortrag) Then
                                            lnValue += loVortrag.getSaldo(lnType)
                                        End If
                                        llDone = True
                                    End If
                                Next

                                ' Reached when the flags hold only signs or unknown letters: the
                                ' saldo of the chosen type is used, plus the carry-forward of the
                                ' same type for balance-sheet accounts.
                                If llDone = False Then
                                    ' And evaluates both sides, so TryGetValue runs for every
                                    ' account; the carry-forward is added only when both sides are
                                    ' true.
                                    If BeginningOfIsContainedIn(loAccParser.Konto, psBilanzkten) And
                                    loAggregation.FlagValues.TryGetValue("VORTRAG", loVortrag) Then
                                        lnValue += loAggregation.values.getSaldo(lnType) + loVortrag.getSaldo(lnType)
                                    Else
                                        lnValue += loAggregation.values.getSaldo(lnType)
                                    End If
                                End If
                            End If
                        End If

                    Next
                    ' Replace swaps every occurrence of this reference text at once, so a repeated
                    ' reference is already gone on its later loop pass. Invariant culture with
                    ' "0.00" always writes '.' as the decimal point, for example 1234.567 becomes
                    ' "1234.57".
                    loCalculation.VBExpression = loCalculation.VBExpression.Replace(loAccExpression.Value, lnValue.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns True when lsTest starts with any entry, for example "0815" against {"0", "1"}, and
    ''' False for an empty list.
    ''' </summary>
    Public Function BeginningOfIsContainedIn(ByVal lsTest As String, ByVal lsListe() As String) As Boolean
        Dim llRV As Boolean = False
        For Each lsOK As String In lsListe
            If lsTest.StartsWith(lsOK) Then
                llRV = True
            End If
        Next
        Return llRV
    End Function
    ''' <summary>
    ''' Cuts ".R." off the namespace, so ".R.A.B" under root part "R" becomes "{A.B}", the same text
    ''' used in position references. This relies on Calculate running on the root. Items without the
    ''' calculation get "{@} = 0.0", so references to them still resolve.
    ''' </summary>
    Private Sub recAddExpressions(ByVal poCEE As ComplexExpressionEvaluator, ByVal Identifier As String, ByVal psNSPart As String)
        If Parent IsNot Nothing Then
            Dim loCalc = GetCalculation(Identifier)
            If loCalc IsNot Nothing Then
                Dim lsPath = "{" & GetNamespace.Substring(psNSPart.Length + 2) & "}"
                poCEE.AddExpression(lsPath, loCalc.VBExpression)
            Else
                Dim lsPath = "{" & GetNamespace.Substring(psNSPart.Length + 2) & "}"
                poCEE.AddExpression(lsPath, "{@} = 0.0")
            End If
        End If
        For Each loItem In Items
            loItem.recAddExpressions(poCEE, Identifier, psNSPart)
        Next
    End Sub
    ''' <summary>
    ''' Must run after CompileClass; only items that own the calculation get a Value, even though
    ''' every non-root item was registered.
    ''' </summary>
    Private Sub recCallFunctions(ByVal poCEE As ComplexExpressionEvaluator, ByVal Identifier As String, ByVal psNSPart As String)

        If Parent IsNot Nothing Then
            '** Find the calculation with the given identifier and call the function to calculate the value.
            '*
            Dim loCalc = GetCalculation(Identifier)
            If loCalc IsNot Nothing Then
                Dim lsPath = "{" & GetNamespace.Substring(psNSPart.Length + 2) & "}"
                loCalc.Value = poCEE.Invoke(lsPath)

            End If
        End If
        For Each loItem In Items
            loItem.recCallFunctions(poCEE, Identifier, psNSPart)
        Next
    End Sub

    ''' <summary>
    ''' Reuses the evaluator that the source root cached for the same name, so this tree's
    ''' expressions join the source tree's ones. The new evaluator is cached here; Dictionary.Add
    ''' throws if this overload runs twice on the same item.
    ''' </summary>
    Public Sub Calculate(poRootNode As Node, ByVal poSourceRootItem As Item)
        For Each lsCalcName As String In GetCalculationNames()
            Dim loCEE As ComplexExpressionEvaluator = Nothing
            If poSourceRootItem IsNot Nothing Then
                loCEE = poSourceRootItem.getComplexExpressionEvaluator(lsCalcName)
            End If
            If loCEE Is Nothing Then
                loCEE = New ComplexExpressionEvaluator(poRootNode, lsCalcName)
            End If
            loComplexExpressionEvaluator.Add(lsCalcName, loCEE)
            recAddExpressions(loCEE, lsCalcName, NamespacePart)
            loCEE.CompileClass()
            recCallFunctions(loCEE, lsCalcName, NamespacePart)
        Next
    End Sub
    ''' <summary>
    ''' Always builds a fresh evaluator and does not cache it, so getComplexExpressionEvaluator on
    ''' this item will not find evaluators made here.
    ''' </summary>
    Public Sub Calculate(ByVal poRootNode As Node)
        For Each lsCalcName As String In GetCalculationNames()
            Dim loCEE As ComplexExpressionEvaluator = Nothing
            loCEE = New ComplexExpressionEvaluator(poRootNode, lsCalcName)
            recAddExpressions(loCEE, lsCalcName, NamespacePart)
            loCEE.CompileClass()
            recCallFunctions(loCEE, lsCalcName, NamespacePart)
        Next
    End Sub
    ''' <summary>
    ''' One evaluator per calculation name, filled only by the overload of Calculate that takes a
    ''' source root.
    ''' </summary>
    Private loComplexExpressionEvaluator As New Dictionary(Of String, ComplexExpressionEvaluator)

    ''' <summary>
    ''' Returns Nothing when no evaluator is cached under that name, and the caller then builds a
    ''' new one.
    ''' </summary>
    Public Function getComplexExpressionEvaluator(ByVal lsTemp) As ComplexExpressionEvaluator
        Dim RV As ComplexExpressionEvaluator = Nothing
        loComplexExpressionEvaluator.TryGetValue(lsTemp, RV)
        Return RV
    End Function


End Class
