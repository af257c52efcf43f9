' Keeps a tree of accounting nodes addressed by dot-separated namespaces, where GetNamespace
' builds each node's full namespace from its parent chain. ImportValue pushes a value down a
' namespace path and adds it to a named Aggregation on every node it passes, creating missing
' children as it goes, so each node holds totals for its subtree. FindNode, FindNodes and
' SumRegExRec walk the tree to locate nodes or add up aggregation amounts by pattern. AddNodeFN
' and CreateMissingPath call each other to build any missing intermediate nodes before attaching a
' new leaf. AddNode sets Parent and rejects a second child with the same namespace.
Imports System.Windows.Forms
Imports System.Drawing
<Serializable()> Public Class Node
    Public Parent As Node
    Public NamespacePart As String = ""
    Public Name As String = ""
    Public Description As String = ""
    Public CalculationFormat As String = "#.##0,00"
    Public NodeTextStyle As String = ""
    Public NodeTextSize As Integer = 9
    Public NodeForeColor As Color = Drawing.Color.Black
    Public NodeBackColor As Color = Drawing.Color.Transparent
    Public NodeMouseHoverText As String = ""
    ''' <summary>
    ''' Besides caller data, Tag holds moNewNodeMarker on the placeholder children made by
    ''' createFittingChild, and checkNamespaceAllowsImport tests for it.
    ''' </summary>
    Public Tag As Object = Nothing
    ''' <summary>
    ''' Set only on children that ImportValue had to create; those get "?" as name and description.
    ''' </summary>
    Public CreatedOnImport As Boolean = False
    Public Nodes As New List(Of Node)
    Public Aggregations As New List(Of Aggregation)
    Public ReferenceObjects As New List(Of Object)
    Private Class NewNodeMarker
    End Class
    ''' <summary>
    ''' NewNodeMarker overrides no Equals, so Tag.Equals(moNewNodeMarker) is a reference test
    ''' against this single shared instance.
    ''' </summary>
    Private Shared moNewNodeMarker As New NewNodeMarker

    ''' <summary>
    ''' Pre-order walk that keeps the first-seen order and skips names already in the list.
    ''' </summary>
    Private Sub recFillAggregationNames(ByVal poList As List(Of String))
        For Each mo As Aggregation In Aggregations
            If poList.Contains(mo.Name) = False Then poList.Add(mo.Name)
        Next

        For Each moNode As Node In Nodes
            moNode.recFillAggregationNames(poList)
        Next
    End Sub
    Public Function GetAggrgationNames() As List(Of String)
        Dim loRet As New List(Of String)
        recFillAggregationNames(loRet)
        Return loRet
    End Function

    ''' <summary>
    ''' Exact, case-sensitive name match; returns the first hit, or Nothing when this node has no
    ''' such aggregation.
    ''' </summary>
    Public Function GetAggregation(ByVal psName As String) As Aggregation
        For Each mo As Aggregation In Aggregations
            If mo.Name.Equals(psName) Then Return mo
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Descends only into children whose namespace is a string prefix of the target and returns the
    ''' first depth-first hit, or Nothing.
    ''' </summary>
    Private Function FindNode(ByVal psNamespace As String) As Node

        Dim mo As Node = Nothing
        Dim msNodeNamespace As String = GetNamespace()

        If msNodeNamespace.Equals(psNamespace) Then
            mo = Me
        Else
            If psNamespace.StartsWith(msNodeNamespace) Then

                For Each moNode As Node In Nodes

                    mo = moNode.FindNode(psNamespace)

                    If mo IsNot Nothing Then Exit For

                Next

            End If
        End If

        Return mo

    End Function
    ''' <summary>
    ''' Like's "*" can stand for several characters, so equal length is required first: ".*.4.1" and
    ''' ".*.4.#" both have six characters and match, while ".*.4.12" fails on length before Like
    ''' runs.
    ''' </summary>
    Private Function WEquals(ByVal psKonto As String, ByVal psPattern As String) As Boolean

        If psKonto.Length <> psPattern.Length Then Return False

        Return psKonto Like psPattern

    End Function


    ''' <summary>
    ''' Collects matches from this node and its whole subtree in pre-order.
    ''' </summary>
    Public Function FindNodes(ByVal psNamespacePattern As String) As List(Of Node)
        Dim mo As List(Of Node) = Nothing

        If mo Is Nothing Then mo = New List(Of Node)

        Dim msNodeNamespace As String = GetNamespace()

        If WEquals(msNodeNamespace, psNamespacePattern) Then mo.Add(Me)

        For Each moNode As Node In Nodes

            mo.AddRange(moNode.FindNodes(psNamespacePattern))

        Next

        Return mo
    End Function
    ''' <summary>
    ''' Works on poCurrentNode rather than Me, and always recurses into children whether or not the
    ''' current node matched. Because ImportValue stores a value on every node along its path, the
    ''' value is counted once for each matching node on that path.
    ''' </summary>
    Public Function SumRegExRec(ByVal poCurrentNode As Node, ByVal psPattern As String, ByVal psFlag As String, ByVal psAggregation As String) As Double
        Dim mdRet As Double

        Dim moRegEx As New System.Text.RegularExpressions.Regex(psPattern)
        ' Removes ".*" and then all dots, so ".*.4.1" becomes "41". The regex is unanchored: "^4"
        ' matches every node under 4, while a plain "1" matches any node whose digits contain a 1.
        Dim msNamespace As String = poCurrentNode.GetNamespace().Replace(".*", "").Replace(".", "")

        If moRegEx.Match(msNamespace).Success Then
            ' A blank aggregation name sums every aggregation on the node.
            If psAggregation.Trim = "" Then
                For Each moAggregation As Aggregation In poCurrentNode.Aggregations
                    If psFlag.Trim = "" Then
                        mdRet += moAggregation.Sum
                    Else
                        ' A flag that the aggregation does not carry adds nothing.
                        If moAggregation.FlagValues.ContainsKey(psFlag) Then
                            mdRet += moAggregation.FlagValues(psFlag).getSaldo(AccountValues.TYPES.TOTAL)
                        End If
                    End If
                Next
            Else
                Dim moAggregation As Aggregation = poCurrentNode.GetAggregation(psAggregation)
                If moAggregation Is Nothing Then
                    ' A node without an aggregation of this name adds nothing.
                ElseIf psFlag.Trim = "" Then
                    mdRet += moAggregation.Sum
                Else
                    If moAggregation.FlagValues.ContainsKey(psFlag) Then
                        mdRet += moAggregation.FlagValues(psFlag).getSaldo(AccountValues.TYPES.TOTAL)
                    End If
                End If

            End If
        End If


        For Each moNode As Node In poCurrentNode.Nodes
            mdRet += SumRegExRec(moNode, psPattern, psFlag, psAggregation)
        Next

        Return mdRet

    End Function

    ''' <summary>
    ''' Called at the top of a path, it runs once on each node from here down to the target
    ''' namespace.
    ''' </summary>
    Public Sub ImportValue(ByVal psNamespace As String,
                           ByVal psAggregationName As String, ByVal pdValue As Decimal, ByVal psFlags() As String, _
       ByVal poRefObject As Object)

        Dim msThisNodeNamespace As String = GetNamespace()
        Dim moAggregation As Aggregation = GetAggregation(psAggregationName)

        If moAggregation Is Nothing Then

            moAggregation = New Aggregation(psAggregationName)
            Aggregations.Add(moAggregation)

        End If

        ' Adding before descending is what makes every ancestor hold the subtree total.
        moAggregation.AddValue(pdValue, psFlags)

        'damit Sohn passt?
        If msThisNodeNamespace.Equals(psNamespace) Then

            ' Reference objects are kept only on the target node, not on its ancestors.
            If poRefObject IsNot Nothing Then
                ReferenceObjects.Add(poRefObject)
            End If

        Else

            Dim moChildNode As Node = Nothing
            For Each moNode As Node In Nodes
                'gibt es den Zweig schon?
                If psNamespace.StartsWith(moNode.GetNamespace) Then
                    moChildNode = moNode
                    Exit For
                End If
            Next
            'Nein --> Structur für den Sohn aufbauen
            If moChildNode Is Nothing Then
                ' Example: this node ".a" splits into ["", "a"] with length 2, and the target
                ' ".a.4.1" splits into ["", "a", "4", "1"], so the new child's part is "4".
                Dim msPartsSon As String() = psNamespace.Split(CChar("."))
                Dim msPartsMy As String() = msThisNodeNamespace.Split(CChar("."))

                moChildNode = New Node(msPartsSon(msPartsMy.Length), "?", "?", Nothing)
                moChildNode.CreatedOnImport = True
                AddNode(moChildNode)

            End If

            moChildNode.ImportValue(psNamespace, psAggregationName, pdValue, psFlags, poRefObject)

        End If

    End Sub
    ''' <summary>
    ''' Not a pure check: createFittingChild may add ten placeholder children to a leaf along the
    ''' way.
    ''' </summary>
    Public Function checkNamespaceAllowsImport(ByVal psNamespace As String) As Boolean

        'Anlageaufbau?
        If Tag IsNot Nothing AndAlso Tag.Equals(moNewNodeMarker) Then Return True

        'kann man das Kind machen?
        If createFittingChild(psNamespace) Then Return True

        'Gibt es das Kind?
        Dim moChild As Node = getFittingChild(psNamespace)


        If moChild Is Nothing Then Return False


        Return moChild.checkNamespaceAllowsImport(psNamespace)

    End Function

    Private Function getFittingChild(ByVal psNamespace As String) As Node
        For Each moNode As Node In Nodes
            If psNamespace.StartsWith(moNode.GetNamespace) Then Return moNode
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when it has just populated an empty level; otherwise both paths return
    ''' False.
    ''' </summary>
    Private Function createFittingChild(ByVal psNamespace As String) As Boolean
        'ist ein Import, d.h. in dieser Hierarchie-Stufe fehlen die Nodes
        If Nodes Is Nothing OrElse Nodes.Count = 0 Then
            ' Ten children "0" to "9", each tagged with the shared marker, so the next level of
            ' the check succeeds through the Tag test.
            For Each miDigit As Integer In {0, 1, 2, 3, 4, 5, 6, 7, 8, 9}
                Me.AddNode(New Node(CStr(miDigit), "", "", moNewNodeMarker))
            Next
            Return True
        End If


        'gibt ein passendes Kind
        For Each moNode As Node In Nodes
            If psNamespace.StartsWith(moNode.GetNamespace) Then Return False
        Next
        Return False
    End Function
    ''' <summary>
    ''' Indents plLevel + 1 spaces, so level 0 already gets one space. Debug.Print writes only in
    ''' builds with DEBUG defined.
    ''' </summary>
    Public Sub DumpTree(ByVal plLevel As Long)
        Dim msSpace As String = ""

        For i As Long = 0 To plLevel
            msSpace &= " "
        Next

        Dim Wert As String = ""
        For Each moAggregation As Aggregation In Aggregations
            Wert &= "(" & moAggregation.Name & "=" & moAggregation.Sum & ")"
        Next

        Debug.Print(msSpace & "|_ (" & GetNamespace() & "): " & Wert & " : " & Name)

        For Each moNode As Node In Nodes

            moNode.DumpTree(plLevel + 1)

        Next

    End Sub

#Region "Nodes"
    ' Add Node via FullNamespace
    ' Supports tooltip text for text nodes
    Public Function AddNodeFN(ByVal psFullNamespace As String, ByVal psName As String, ByVal psDescription As String, ByVal poTag As Object) As Node
        Return AddNodeFN(psFullNamespace, psName, psDescription, poTag, Nothing)
    End Function

    Public Function AddNodeFN(ByVal psFullNamespace As String, ByVal psName As String, ByVal psDescription As String, ByVal poTag As Object, ByVal poNodeMouseOverText As String) As Node

        ' 1. Make sure, that path exists
        Dim moRet As Node = Nothing

        ' Konto aus aktuellem Namesdpace rauslösen
        Dim maParts() As String = psFullNamespace.Trim("."c).Split("."c)
        ' For "a.1.2" the parts are [a, 1, 2], so the loop builds the parent namespace ".a.1" and
        ' "2" becomes the new leaf's part.
        Dim msParentNs As String = ""

        ' Zielnode für Konto bestimmen
        For i As Integer = 0 To maParts.Length - 2
            msParentNs += "." & maParts(i)
        Next

        ' Searches from Me, so the parent namespace must begin with this node's namespace to be
        ' found.
        Dim x = FindNode(msParentNs)
        ' Wenn Zielnode existiert, Konto anlegen
        If x IsNot Nothing Then
            moRet = x.AddNode(New Node(maParts(maParts.Length - 1), psName, psDescription, poTag, poNodeMouseOverText))
        Else
            ' Wenn Zielnode nicht existiert, Namespace anlegen, Knoten wiederholt suchen
            CreateMissingPath(msParentNs)
            ' The path now exists, so the second search finds the parent node that
            ' CreateMissingPath built.
            Dim y = FindNode(msParentNs)
            moRet = y.AddNode(New Node(maParts(maParts.Length - 1), psName, psDescription, poTag, poNodeMouseOverText))
        End If
        Return moRet

    End Function

    ''' <summary>
    ''' Parent is set before the duplicate check, so a rejected node still points at this node.
    ''' </summary>
    Public Function AddNode(ByVal poNode As Node) As Node

        'parent setzen
        poNode.Parent = Me

        'sonst ab
        Dim msPartNamespace As String = poNode.GetNamespace()
        For Each moNode As Node In Nodes
            ' All children share this parent, so comparing full namespaces amounts to comparing
            ' NamespacePart.
            If moNode.GetNamespace.Equals(msPartNamespace) Then
                Throw New Exception("Node '" & msPartNamespace & "' already exists")
            End If
        Next

        'dann einfach anlegen
        Nodes.Add(poNode)
        Return poNode

    End Function
    ''' <summary>
    ''' Recurses up to the root, prefixing "." to every part: parts "*", "4", "1" give ".*.4.1".
    ''' </summary>
    Public Function GetNamespace() As String

        Dim psNamespace As String = "." & NamespacePart

        If Parent IsNot Nothing Then
            psNamespace = Parent.GetNamespace & psNamespace
        End If

        GetNamespace = psNamespace

    End Function
    ''' <summary>
    ''' Recurses on the parent namespace until it exists, then hands the leaf to AddNodeFN on that
    ''' parent, so each missing level is created with an empty name and description.
    ''' </summary>
    Public Sub CreateMissingPath(ByVal psFullNamespace As String)

        Dim maParts() As String = psFullNamespace.Trim("."c).Split("."c)
        Dim msParentNs As String = ""

        For i As Integer = 0 To maParts.Length - 2
            msParentNs += "." & maParts(i)
        Next

        Dim moParentNode As Node = FindNode(msParentNs)

        While moParentNode Is Nothing

            CreateMissingPath(msParentNs)
            moParentNode = FindNode(msParentNs)

        End While

        moParentNode.AddNodeFN(psFullNamespace, "", "", Nothing)

    End Sub
    ''' <summary>
    ''' Turns each class string into a literal prefix, so "12" gives ".*.1.2", and the test is a
    ''' plain StartsWith, not a wildcard match. Returns True if any entry matches, and False for an
    ''' empty array.
    ''' </summary>
    Public Function isBilanzkonto(ByVal psNamespace As String, ByVal psBilanzkten() As String) As Boolean

        Dim mbOK As Boolean = False

        For Each miKtoKlasse As String In psBilanzkten

            Dim msPattern As String = ".*"

            For Each miChar As Char In miKtoKlasse
                msPattern &= "." & miChar
            Next

            If psNamespace.StartsWith(msPattern) Then mbOK = True

        Next

        Return mbOK
    End Function
#End Region

    Protected Sub New()

    End Sub
    Public Sub New(ByVal psNamespacePart As String, ByVal psName As String, ByVal psDescription As String, ByVal poTag As Object)
        ' Passes Nothing as the hover text, so NodeMouseHoverText ends up Nothing rather than its
        ' "" default.
        Me.New(psNamespacePart, psName, psDescription, poTag, Nothing)
    End Sub
    Public Sub New(ByVal psNamespacePart As String, ByVal psName As String, ByVal psDescription As String, ByVal poTag As Object, ByVal poNodeMouseOverText As String)

        ' A Nothing part is accepted; GetNamespace then contributes just "." for this node.
        If psNamespacePart IsNot Nothing AndAlso psNamespacePart.Contains(".") Then Throw New Exception("Character '.' is the namespace delimiter and is not allowed in a part of a namespace.")

        NamespacePart = psNamespacePart
        Name = psName
        Description = psDescription
        Tag = poTag
        NodeMouseHoverText = poNodeMouseOverText

    End Sub
End Class
