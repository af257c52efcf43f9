''' <summary>
''' Collects statistics for one named bucket of amounts. Unflagged amounts feed Sum, Count, Min, Max
''' and the signed split in values. Each flag gets its own AccountValues and counter, keyed by the
''' upper-cased flag. AddValue keeps these two streams apart, while AddValueBilanz also lets
''' "VORTRAG" amounts into the totals and still books them under their flags.
''' </summary>
<Serializable>
Public Class Aggregation
    Public Name As String = ""
    Public Sum As Double = 0.0
    Public values As AccountValues = New AccountValues
    ''' <summary>
    ''' Min and Max start at opposite extremes so the first unflagged amount sets both; while Count
    ''' is 0 they still hold Decimal.MaxValue and Decimal.MinValue.
    ''' </summary>
    Public Min As Decimal = Decimal.MaxValue
    Public Max As Decimal = Decimal.MinValue
    Public Count As Long = 0
    Public FlagValues As New Dictionary(Of String, AccountValues)
    Public FlagCounts As New Dictionary(Of String, Long)


    Public Sub New()
    End Sub

    Public Sub New(psName As String)
        Name = psName
    End Sub

    Public Sub AddValue(pdValue As Decimal, psFlags As String())
        If psFlags Is Nothing OrElse psFlags.Count = 0 Then
            Sum += pdValue

            If pdValue < 0 Then
                values.negative += pdValue
            Else
                values.positive += pdValue
            End If

            Count += 1
            If pdValue < Min Then Min = pdValue
            If pdValue > Max Then Max = pdValue
        Else
            ' Flagged amounts touch only the per-flag buckets, and a flag repeated in the array is
            ' counted twice. Example: AddValue(-5, Nothing) then AddValue(3, {"a"}) gives Sum -5,
            ' Count 1 and FlagValues("A").positive 3.
            For Each lsFlag As String In psFlags
                Dim tmpFlagValues As AccountValues = Nothing
                If FlagValues.TryGetValue(lsFlag.ToUpper, tmpFlagValues) Then
                    FlagValues(lsFlag.ToUpper).addValue(pdValue)
                    FlagCounts(lsFlag.ToUpper) += 1
                Else
                    tmpFlagValues = New AccountValues
                    tmpFlagValues.addValue(pdValue)
                    FlagValues.Add(lsFlag.ToUpper, tmpFlagValues)
                    FlagCounts.Add(lsFlag.ToUpper, 1)
                End If
            Next
        End If

    End Sub

    Public Sub AddValueBilanz(pdValue As Decimal, psFlags As String())
        ' Contains compares exactly, so only upper-case "VORTRAG" lets a flagged amount into the
        ' totals.
        If psFlags Is Nothing OrElse psFlags.Count = 0 OrElse psFlags.Contains("VORTRAG") Then
            'just adding non flaged value or vortrag
            Sum += pdValue

            values.addValue(pdValue)
            Count += 1
            If pdValue < Min Then Min = pdValue
            If pdValue > Max Then Max = pdValue

        End If
        If psFlags IsNot Nothing AndAlso psFlags.Count > 0 Then
            For Each lsFlag As String In psFlags
                Dim tmpFlagValues As AccountValues = New AccountValues
                If FlagValues.TryGetValue(lsFlag.ToUpper, tmpFlagValues) Then
                    FlagValues(lsFlag.ToUpper).addValue(pdValue)
                    FlagCounts(lsFlag.ToUpper) += 1
                Else
                    tmpFlagValues = New AccountValues
                    tmpFlagValues.addValue(pdValue)
                    FlagValues.Add(lsFlag.ToUpper, tmpFlagValues)
                    FlagCounts.Add(lsFlag.ToUpper, 1)
                End If
            Next
        End If


    End Sub

End Class
