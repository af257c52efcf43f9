Imports System.CodeDom.Compiler

Public Class ComplexExpressionEvaluator
    ''' <summary>
    ''' Holds one registered formula: the user's braced identifier, the VB statement it was
    ''' rewritten to, and its generated Shared function FuncN, whose MethodInfo CompileClass fills
    ''' in.
    ''' </summary>
    Private Class ExpressionFunction
        Public CounterID As Long
        Public ExpressionCode As String
        Public FunctionName As String
        Public UserIdentifier As String
        Public MethodPoint As Reflection.MethodInfo
        Public CallStack As New List(Of String)
        Public Function Invoke() As Object
            If MethodPoint Is Nothing Then Throw New Exception("Methode nicht gesetzt für " & UserIdentifier & ".")
            ' Each top-level call clears the stack first, because an exception inside generated
            ' code skips the final RemoveAt, and leftover identifiers would otherwise be reported
            ' as recursion next time.
            CallStack.Clear()
            Return MethodPoint.Invoke(Nothing, {CallStack})
        End Function

        ''' <summary>
        ''' The emitted function shares the caller's list and throws, listing the chain, if its
        ''' identifier is already on it (for example {A} using {B} using {A}). Otherwise it pushes
        ''' the identifier, runs the expression and pops it. The result comes from assigning to the
        ''' function name, which is why AddExpression rejects return and exit statements: they would
        ''' leave before the pop.
        ''' </summary>
        Public Function GetFunctionCode() As String
            Return GTAB(2) & "Public Shared Function " & FunctionName & "(poCallStack as list(of string)) as object" & Environment.NewLine &
                    GTAB(3) & "If poCallStack.Contains(""" & UserIdentifier & """) Then" & Environment.NewLine &
                    GTAB(4) & "Dim lsMessage As String = Nothing" & Environment.NewLine &
                    GTAB(4) & "For Each lsIdentifier As String In poCallStack" & Environment.NewLine &
                    GTAB(5) & "lsMessage &= lsIdentifier & Environment.NewLine" & Environment.NewLine &
                    GTAB(4) & "Next" & Environment.NewLine &
                    GTAB(4) & "lsMessage &= """ & UserIdentifier & """" & Environment.NewLine &
                    GTAB(4) & "Throw New Exception(""Rekursive call stack:"" & Environment.NewLine & lsMessage)" & Environment.NewLine &
                    GTAB(3) & "Else" & Environment.NewLine &
                    GTAB(4) & "poCallStack.add(""" & UserIdentifier & """)" & Environment.NewLine &
                    GTAB(3) & "End If" & Environment.NewLine &
                    GTAB(3) & "'Start expression" & Environment.NewLine &
                    GTAB(3) & ExpressionCode & Environment.NewLine &
                    GTAB(3) & "'End expression" & Environment.NewLine &
                    GTAB(3) & "poCallStack.RemoveAt(poCallStack.Count-1)" & Environment.NewLine &
                    GTAB(2) & "End Function" & Environment.NewLine & Environment.NewLine
        End Function

        Public Sub New(psUserIdentifier As String, psExpression As String, plID As Long)
            CounterID = plID
            ' The name is unique as long as plID is the list position AddExpression passes; id 3
            ' gives Func3.
            FunctionName = "Func" & plID
            ExpressionCode = psExpression
            UserIdentifier = psUserIdentifier
        End Sub

    End Class

#Region "private members"
    Private Shared MyProvider As New InProcessVBCodeProvider
    Private Shared Function GTAB(ByVal plCount As Integer) As String
        Dim lsReturn As String = ""
        For i As Integer = 0 To plCount - 1
            lsReturn &= vbTab
        Next
        Return lsReturn
    End Function
    Private moRootNode As Node
    Private msAggregationName As String
    Private AssemblyType As Type
    ''' <summary>
    ''' Each entry's CounterID equals its index here, since AddExpression numbers new entries by the
    ''' current count.
    ''' </summary>
    Private FunctionList As New List(Of ExpressionFunction)
    ''' <summary>
    ''' Holds raw expressions that contain lower-case "if(", recorded before any division guard is
    ''' added; the check is case-sensitive.
    ''' </summary>
    Public ifFunctions As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Wraps all generated functions in ExpressionEvaluation.Evaluator; CompileClass fetches that
    ''' type by exactly this name, so the two strings must stay in step.
    ''' </summary>
    Private Function GetClassCode() As String
        Dim lsFunctionCode As String = ""
        For Each loFunction In FunctionList
            lsFunctionCode &= loFunction.GetFunctionCode
        Next
        Return "Imports System" & Environment.NewLine &
                "Imports System.Collections.Generic " & Environment.NewLine &
                "Namespace ExpressionEvaluation " & Environment.NewLine &
                GTAB(1) & "Public Class Evaluator" & Environment.NewLine &
                lsFunctionCode &
                GTAB(1) & "End Class" & Environment.NewLine &
                "End Namespace"
    End Function

    Public Sub DumpClassCode(psFilename As String)
        Dim loText As New IO.StreamWriter(psFilename)
        loText.Write(GetClassCode)
        loText.Close()
    End Sub

    ''' <summary>
    ''' Must run after the last AddExpression and before Invoke: functions added later get no
    ''' MethodPoint until it runs again, and invoking them throws.
    ''' </summary>
    Public Sub CompileClass()
        AssemblyType = Nothing
        Dim lcpParams As New System.CodeDom.Compiler.CompilerParameters
        lcpParams.GenerateExecutable = False
        lcpParams.GenerateInMemory = True
        Dim lsClassCode As String = GetClassCode()
        Dim lsbResults As String
        Dim loResult As System.CodeDom.Compiler.CompilerResults = MyProvider.CompileAssemblyFromSource(lcpParams, New String() {lsClassCode})
        ' Warnings are dropped; all error texts are joined, one per line, into a single exception.
        If loResult.Errors.HasErrors Then
            lsbResults = ""
            For Each loError As CompilerError In loResult.Errors
                If Not loError.IsWarning Then lsbResults &= loError.ErrorText & Environment.NewLine
            Next
            Throw New Exception(lsbResults)
        End If
        AssemblyType = loResult.CompiledAssembly.GetType("ExpressionEvaluation.Evaluator")
        For Each loFunction In FunctionList
            loFunction.MethodPoint = AssemblyType.GetMethod(loFunction.FunctionName)
        Next
    End Sub
    Public Sub AddExpression(psUserIdentifier As String, psExpression As String)
        If psExpression.Contains("if(") Then
            ifFunctions.Add(psExpression)
        End If
        ' Braces delimit identifiers so the plain-text Replace calls below cannot match one
        ' identifier inside another; {AB} does not contain {A}. {@} is reserved for the function's
        ' own result.
        If psUserIdentifier.Trim.Contains("{@}") Then Throw New Exception("Identifizierer darf nicht {@} sein.")
        ' Only the start check trims, so an identifier with trailing spaces is rejected.
        If Not psUserIdentifier.Trim.StartsWith("{") Or Not psUserIdentifier.EndsWith("}") Then Throw New Exception("Identifizierer muss in {} stehen.")
        If psExpression.ToLower.Contains(" return ") Then Throw New Exception("Das Schlüsselwort 'return' darf im Ausdruck nicht verwendet werden.")
        If psExpression.ToLower.Trim.StartsWith("return ") Then Throw New Exception("Das Schlüsselwort 'return' darf im Ausdruck nicht verwendet werden.")
        If psExpression.ToLower.Contains("end sub") Then Throw New Exception("Das Schlüsselwort 'end sub' darf im Ausdruck nicht verwendet werden.")
        If psExpression.ToLower.Contains("end function") Then Throw New Exception("Das Schlüsselwort 'end function' darf im Ausdruck nicht verwendet werden.")
        If psExpression.ToLower.Contains("exit sub") Then Throw New Exception("Das Schlüsselwort 'exit sub' darf im Ausdruck nicht verwendet werden.")
        If psExpression.ToLower.Contains("exit function") Then Throw New Exception("Das Schlüsselwort 'exit function' darf im Ausdruck nicht verwendet werden.")
        Dim lsCompleteExpression As String

        If psExpression IsNot Nothing AndAlso psExpression IsNot DBNull.Value Then
            ' Splits at the first "=" only: the left side, normally {@}, is kept verbatim and only
            ' the right side gets division guards. An expression without "=" has no second element
            ' and fails on the index access below.
            Dim lsAssignSplit() As String = psExpression.Split(New Char() {"="c}, 2)
            Dim lsAssignment As String = lsAssignSplit(0)
            Dim lsExpression As String
            ' A divisor that does not start with "[", "{" or "(" right after the slash, such as
            ' "/2" or "/ x", makes ensureDivisionByNotNull throw; the right side is then used
            ' unguarded.
            Try
                lsExpression = ensureDivisionByNotNull(lsAssignSplit(1))
            Catch ex As Exception
                lsExpression = lsAssignSplit(1)
            End Try
            lsCompleteExpression = lsAssignment & "=" & lsExpression
        Else
            lsCompleteExpression = psExpression
        End If


        ' Identifiers registered earlier become calls, so {A} becomes Func0(poCallStack).
        For Each loFunction In FunctionList
            lsCompleteExpression = lsCompleteExpression.Replace(loFunction.UserIdentifier, loFunction.FunctionName & "(poCallStack)")
        Next
        ' Example: with {A} already Func0, adding "{B}" as "{@} = {A}/{C}" gives "{@}
        ' =If({C}=0,0.0, {A}/{C})" and then "Func1 =If({C}=0,0.0, Func0(poCallStack)/{C})"; {C}
        ' stays as text until it is added.
        Dim loExpressionFunction As New ExpressionFunction(psUserIdentifier, lsCompleteExpression, FunctionList.Count)
        loExpressionFunction.ExpressionCode = loExpressionFunction.ExpressionCode.Replace("{@}", loExpressionFunction.FunctionName)
        ' A formula naming its own identifier becomes a self-call, which the generated stack check
        ' turns into a recursion exception at run time.
        loExpressionFunction.ExpressionCode = loExpressionFunction.ExpressionCode.Replace(psUserIdentifier, loExpressionFunction.FunctionName & "(poCallStack)")

        ' Rewrites forward references: when {C} is added later as Func2, Func1's code then calls
        ' Func2(poCallStack), so formulas may be registered in any order.
        For Each loFunction In FunctionList
            loFunction.ExpressionCode = loFunction.ExpressionCode.Replace(psUserIdentifier, loExpressionFunction.FunctionName & "(poCallStack)")
        Next
        FunctionList.Add(loExpressionFunction)
    End Sub
    ''' <summary>
    ''' Finds the divisions outside braces and brackets and cuts out the operand after each slash.
    ''' It then wraps the whole expression in one nested If per divisor, so a zero divisor yields
    ''' 0.0 instead of dividing.
    ''' </summary>
    Private Function ensureDivisionByNotNull(psExpression As String) As String
        Dim liDivision = lookupRelevantslash(psExpression)
        If liDivision.Count > 0 Then
            Dim lListOfDivisors As New List(Of String)
            Dim liStartofDivisor As Integer
            Dim LiEndofdivisor As Integer = 0
            Dim ToEndSubExpression As String
            Dim laChars As Char() = psExpression.ToCharArray
            For i As Integer = 0 To liDivision.Count - 1

                ' The divisor must begin immediately after the slash; if the slash is the last
                ' character this index is out of range and the exception reaches AddExpression's
                ' catch.
                liStartofDivisor = liDivision(i) + 1

                Dim StartofDivisor = laChars(liStartofDivisor)


                LiEndofdivisor = getCorrespondingEnd(StartofDivisor, liStartofDivisor, psExpression)
                Dim Divisor = psExpression.Substring(liStartofDivisor, LiEndofdivisor - liStartofDivisor + 1)

                lListOfDivisors.Add(Divisor)


            Next

            ToEndSubExpression = ""
            Return buildIfExpressionRecursive(psExpression, lListOfDivisors)
        End If
        Return psExpression
    End Function
    ''' <summary>
    ''' Returns the positions of slashes that act as divisions. A slash is skipped when the next "}"
    ''' comes before the next "{", because it then lies inside an identifier; the same test is done
    ''' with "]" and "[".
    ''' </summary>
    Private Function lookupRelevantslash(psExpression As String) As List(Of Integer)
        Dim liOutputList As New List(Of Integer)
        If psExpression.Contains("/") Then
            Dim liLastSlash As Integer = 0
            Dim liClosingBraceIndex As Integer = 0
            Dim liOpeningBraceIdx As Integer = 0
            Do
                liLastSlash = psExpression.IndexOf("/", liLastSlash + 1)
                If liLastSlash < 0 Then
                    Exit Do
                End If
                liClosingBraceIndex = getNextPosition(psExpression, "}", liLastSlash)
                liOpeningBraceIdx = getNextPosition(psExpression, "{", liLastSlash)
                ' getNextPosition reports a missing character as the string length, so when
                ' neither brace follows, both values are equal and the slash counts as a division.
                If liClosingBraceIndex < liOpeningBraceIdx Then

                Else
                    liClosingBraceIndex = getNextPosition(psExpression, "]", liLastSlash)
                    liOpeningBraceIdx = getNextPosition(psExpression, "[", liLastSlash)
                    If liClosingBraceIndex < liOpeningBraceIdx Then
                    Else
                        liOutputList.Add(liLastSlash)
                    End If


                End If
            Loop

            Return liOutputList
        Else
            Return liOutputList
        End If

    End Function

    ''' <summary>
    ''' Takes divisors from the front, so the first one is tested outermost: {x} and {y} give
    ''' If({x}=0,0.0,If({y}=0,0.0,expr)). The list passed in ends up empty.
    ''' </summary>
    Private Function buildIfExpressionRecursive(psExpression As String, lsListOfDivisors As List(Of String)) As String
        If lsListOfDivisors.Count > 0 Then
            Dim currentDivisor = lsListOfDivisors.Item(0)
            lsListOfDivisors.RemoveAt(0)
            Return "If(" & currentDivisor & "=0,0.0," & buildIfExpressionRecursive(psExpression, lsListOfDivisors) & ")"
        End If
        Return psExpression
    End Function

    ''' <summary>
    ''' "[" and "{" end at the next closer without nesting, while "(" is balanced. Any other first
    ''' character, such as a digit or a space, throws.
    ''' </summary>
    Private Function getCorrespondingEnd(startChar As Char, startpos As Integer, poString As String) As Integer
        If startChar = "[" Then
            Return poString.IndexOf("]", startpos)
        ElseIf startChar = "{" Then
            Return poString.IndexOf("}", startpos)
        ElseIf startChar = "(" Then
            Return getCorrespondingEndComplex(poString, startpos)
        End If
        Throw New Exception("Ende einer Division kann nicht gefunden werden: " & poString)

    End Function
    ''' <summary>
    ''' Balances parentheses from the "(" at curStart by counting opens that come before the next
    ''' close, then closes that come before the next open. For "(a+(b))*c" from 0: the open at 3
    ''' gives 2, no open follows (9), the close at 5 gives 1, and the close at 6 gives 0 and is
    ''' returned.
    ''' </summary>
    Private Function getCorrespondingEndComplex(poString As String, curStart As Integer) As Integer
        Dim numCounter As Integer = 1
        Dim startpos As Integer = getNextPosition(poString, "(", curStart)
        Dim endpos As Integer = getNextPosition(poString, ")", curStart)
        Dim endPattern = ")"
        Dim startpattern = "("
        If endpos = poString.Length Then Throw New Exception("endpattern " & endPattern & " is missing")

        Do
            Do While startpos < endpos
                numCounter += 1
                startpos = getNextPosition(poString, startpattern, startpos)
            Loop
            Do While endpos < startpos
                numCounter -= 1
                If numCounter = 0 Then
                    Return endpos
                End If
                Dim idx As Integer = getNextPosition(poString, endPattern, endpos)
                If idx = poString.Length Then
                    Throw New Exception("endpattern " & endPattern & " is missing")
                End If
                endpos = idx

            Loop
        Loop Until numCounter <= 0

        Return endpos
    End Function

    ''' <summary>
    ''' For one-character patterns the search starts strictly after curPosition. When nothing is
    ''' found it returns the string length, which is larger than any real index the callers compare
    ''' against.
    ''' </summary>
    Private Function getNextPosition(postring As String, pattern As String, curPosition As Integer) As Integer
        Dim nextFound As Integer = postring.IndexOf(pattern, curPosition + pattern.Length)

        If nextFound < 0 Then
            Return postring.Length
        End If
        Return nextFound

    End Function
#End Region

    ''' <summary>
    ''' Looks up the formula by its exact, case-sensitive identifier including braces, such as
    ''' "{B}", and returns what the compiled function assigned, as Object.
    ''' </summary>
    Public Function Invoke(psUserIdentifier As String) As Object
        Dim loFunction As ExpressionFunction = GetFunction(psUserIdentifier)
        If loFunction Is Nothing Then Throw New Exception("Funktion '" & psUserIdentifier & "' nicht gefunden.")
        Return loFunction.Invoke

    End Function
    ''' <summary>
    ''' The scan is linear; if one identifier was registered twice, the earlier entry wins.
    ''' </summary>
    Private Function GetFunction(psUserIdentifier As String) As ExpressionFunction
        Dim loFunction As ExpressionFunction = Nothing
        For Each loTmpFunction As ExpressionFunction In FunctionList
            If loTmpFunction.UserIdentifier.Equals(psUserIdentifier) Then
                loFunction = loTmpFunction
                Exit For
            End If
        Next
        Return loFunction
    End Function

    Public Sub New(poRootNode As Node, psAggregationName As String)
        moRootNode = poRootNode
        msAggregationName = psAggregationName
    End Sub

End Class
