Imports System.IO
Imports Xunit

Public Class AccountingTests

    ''' <summary>
    ''' Encoding.UTF8 writes a byte-order mark at the file's start.
    ''' </summary>
    Private Shared Function WriteFile(ParamArray psLines() As String) As String
        Dim lsFile As String = Path.GetTempFileName()
        File.WriteAllLines(lsFile, psLines, Text.Encoding.UTF8)
        Return lsFile
    End Function

    ''' <summary>Chart of accounts and bookings as the manager's import dialog loads them.</summary>
    Private Shared Function BuildTree() As Node
        Dim loRoot As New Node("*", "Kontenplan", "", Nothing)
        Dim lsChart As String = WriteFile("' Kontenplan", "1;1;Aktiva", "1200;1200;Bank", "4;4;Erträge", "4000;4000;Umsatz")
        Accounting.LoadAggregationPlan(loRoot, lsChart)
        File.Delete(lsChart)
        ' Each tuple is account, year, amount and flags. 1200 in 2023 holds 1000 and -50 unflagged
        ' plus 200 flagged VORTRAG; 4000 holds -700 unflagged plus 30 flagged ABSCHLUSS.
        For Each loBooking In {("1200", "2023", 1000D, New String() {}), ("1200", "2023", -50D, New String() {}),
                               ("1200", "2023", 200D, {"VORTRAG"}), ("1200", "2022", 400D, New String() {}),
                               ("4000", "2023", -700D, New String() {}), ("4000", "2023", 30D, {"ABSCHLUSS"})}
            ' The amount is passed twice, as the third and the fifth argument.
            loRoot.ImportValue(Accounting.BuildNSFromAccountNumber(loBooking.Item1, loRoot.NamespacePart), loBooking.Item2, loBooking.Item3, loBooking.Item4, loBooking.Item3)
        Next
        Return loRoot
    End Function

    Private Shared Function LoadPlan(poRoot As Node, ParamArray psLines() As String) As Item
        Dim loPlan As New Item("*", "Kalkulation", "", "", Nothing)
        Dim lsPlan As String = WriteFile(psLines)
        Try
            Accounting.LoadCalculationPlan(loPlan, poRoot, lsPlan, {"1"})
        Finally
            File.Delete(lsPlan)
        End Try
        Return loPlan
    End Function

    <Fact>
    Public Sub Imports_aggregate_up_the_tree_and_positions_calculate_per_year()
        Dim loRoot As Node = BuildTree()

        ' Every node on the path carries the booking; unflagged ones go into the sum, flagged ones into their flag.
        Dim loBank As Aggregation = loRoot.FindNodes(".*.1.2.0.0").Single().GetAggregation("2023")
        ' 1000 - 50 = 950 from two unflagged bookings; the VORTRAG 200 is held apart under its
        ' flag.
        Assert.Equal(950.0, loBank.Sum)
        Assert.Equal(2, loBank.Count)
        Assert.Equal(200.0, loBank.FlagValues("VORTRAG").getSaldo(AccountValues.TYPES.TOTAL))
        ' At the root, 950 + (-700) = 250; neither flagged booking is in the sum.
        Assert.Equal(250.0, loRoot.GetAggregation("2023").Sum)
        Assert.Equal(400.0, loRoot.FindNodes(".*.1").Single().GetAggregation("2022").Sum)

        Dim loPlan As Item = LoadPlan(loRoot, "A;A;Bank;[1200]", "B;B;Umsatz;[4000.-]", "C;C;Ergebnis;{A}-{B}", "D;D;Quote;{A}/{B}", "E;E;Abschluss;[4000.A]")

        ' A balance account without flags adds its opening balance; "-" takes the negative side only.
        Assert.Equal(1150D, loPlan.FindItem(".*.A").GetCalculation("2023").Value)
        ' In 2022 there is no VORTRAG, so A is just the 400 booking.
        Assert.Equal(400D, loPlan.FindItem(".*.A").GetCalculation("2022").Value)
        Assert.Equal(-700D, loPlan.FindItem(".*.B").GetCalculation("2023").Value)
        ' 1150 - (-700) = 1850; in 2022, B has no value, so C = 400 - 0.
        Assert.Equal(1850D, loPlan.FindItem(".*.C").GetCalculation("2023").Value)
        Assert.Equal(400D, loPlan.FindItem(".*.C").GetCalculation("2022").Value)
        ' Both sides are rounded to six places, since the quotient 1150 / -700 does not end.
        Assert.Equal(Math.Round(1150D / -700D, 6), Math.Round(loPlan.FindItem(".*.D").GetCalculation("2023").Value, 6))
        ' The divisor of 2022 is a position without that year, so 0: the guard gives 0 instead of a fault.
        Assert.Equal(0D, loPlan.FindItem(".*.D").GetCalculation("2022").Value)
        Assert.Equal(30D, loPlan.FindItem(".*.E").GetCalculation("2023").Value)

        ' Column "Positionen" lists every position that uses 1200: A directly, C and D through A.
        Dim loMapping As DataRow = Accounting.GetAggregationMappings(loRoot, loPlan).Select("Konto = '1200'").Single()
        Assert.Equal("{A} {C} {D}", loMapping("Positionen"))
    End Sub

    <Fact>
    Public Sub Plan_refuses_unknown_accounts_faulty_expressions_and_circular_positions()
        Dim loRoot As Node = BuildTree()

        ' The error names the unknown account reference.
        Assert.Contains("[9999]", Assert.ThrowsAny(Of Exception)(Sub() LoadPlan(loRoot, "A;A;;[9999]")).Message)
        ' A leading "!" lets a missing account count as nothing.
        Assert.Equal(1150D, LoadPlan(loRoot, "A;A;;[1200]+[!9999]").FindItem(".*.A").GetCalculation("2023").Value)
        ' Two operands with no operator fail to compile, and the message contains "statement".
        Assert.Contains("statement", Assert.ThrowsAny(Of Exception)(Sub() LoadPlan(loRoot, "A;A;;[1200] 2")).Message)

        ' Positions calling each other in a circle are stopped by the evaluator's call stack.
        Dim loCEE As New ComplexExpressionEvaluator(loRoot, "2023")
        loCEE.AddExpression("{A}", "{@} = {B} + 1")
        loCEE.AddExpression("{B}", "{@} = {A} * 2")
        ' CompileClass must run before Invoke.
        loCEE.CompileClass()
        ' GetBaseException reaches the evaluator's own message through any wrapping exceptions.
        Assert.Contains("Rekursive", Assert.ThrowsAny(Of Exception)(Function() loCEE.Invoke("{A}")).GetBaseException().Message)
    End Sub

    <Fact>
    Public Sub Plan_with_a_divisor_left_open_is_refused_and_does_not_hang()
        Dim loRoot As Node = BuildTree()

        ' The parenthesis is left open. Running the load on a task lets a hang show as a timeout
        ' instead of blocking the test.
        Dim loLoad As Task = Task.Run(Sub() LoadPlan(loRoot, "A;A;;[1200]/([4000]+1"))
        ' WaitAny returns 0 when the task ends within 60 s and -1 on timeout.
        Assert.Equal(0, Task.WaitAny({loLoad}, 60000))
        Assert.True(loLoad.IsFaulted)
    End Sub

    <Fact>
    Public Sub Tree_views_show_each_years_values_under_its_own_column()
        Dim loRoot As Node = BuildTree()
        Dim loPlan As Item = LoadPlan(loRoot, "A;A;Bank;[1200]", "B;B;Umsatz;[4000.-]")
        Using loTree As New DevComponents.AdvTree.AdvTree()
            Accounting.FillItemTreeview(loTree, loPlan, True, True)
            ' Rows are found by their Tag, which holds the Item itself. Each row must have one
            ' cell per column.
            Dim loRowA = loTree.Nodes(0).Nodes.Single(Function(n) n.Tag Is loPlan.FindItem(".*.A"))
            Assert.Equal(loTree.Columns.Count, loRowA.Cells.Count)
            ' The column is found by its header text, and CStr formats the value in the current
            ' culture.
            Assert.Equal(CStr(1150D), loRowA.Cells(loTree.Columns.Cast(Of DevComponents.AdvTree.ColumnHeader)().Select(Function(c) c.Text).ToList().IndexOf("2023")).Text)

            Accounting.FillNodeTreeview(loTree, loRoot, False)
            Dim loRow1 = loTree.Nodes(0).Nodes.Single(Function(n) n.Tag Is loRoot.FindNodes(".*.1").Single())
            Assert.Equal(loTree.Columns.Count, loRow1.Cells.Count)
            ' The flag column shows the currency-formatted value followed by " / " and the booking
            ' count.
            Assert.StartsWith(Format(200.0, "C") & " / 1", loRow1.Cells(loTree.Columns.Cast(Of DevComponents.AdvTree.ColumnHeader)().Select(Function(c) c.Text).ToList().IndexOf("2023 Vorträge")).Text)
        End Using
    End Sub

    <Fact>
    Public Sub Node_tree_root_row_shows_each_years_sum_and_flag_counts()
        Dim loRoot As Node = BuildTree()
        Using loTree As New DevComponents.AdvTree.AdvTree()
            Accounting.FillNodeTreeview(loTree, loRoot, False)
            Dim loColumns = loTree.Columns.Cast(Of DevComponents.AdvTree.ColumnHeader)().Select(Function(c) c.Text).ToList()
            Dim loRootRow = loTree.Nodes(0)
            Assert.Equal(loTree.Columns.Count, loRootRow.Cells.Count)
            ' The root row shows the sum 250 with (3) unflagged 2023 bookings: 1000 and -50 on
            ' 1200, and -700 on 4000.
            Assert.Equal(Format(250.0, "#,##0.00") & " (3)", loRootRow.Cells(loColumns.IndexOf("2023")).Text)
            ' The VORTRAG column holds the single flagged 200.
            Assert.Equal(Format(200.0, "#,##0.00") & " (1)", loRootRow.Cells(loColumns.IndexOf("2023 Vorträge")).Text)
        End Using
    End Sub

End Class
