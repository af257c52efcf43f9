''' <summary>
''' Adds each signed amount to one of two running sums, with negatives kept apart from zero and
''' positives; getSaldo returns either sum or their total, and 0.0 for an unknown type.
''' </summary>
Public Class AccountValues
    Public positive As Double = 0.0
    Public negative As Double = 0.0
    Sub addValue(value As Double)

        If value < 0.0 Then
            negative += value
        Else
            positive += value
        End If

    End Sub
    Enum TYPES
        POS = 0
        NEG = 1
        TOTAL = 2
    End Enum

    Function getSaldo(typ As TYPES) As Double
        If typ = TYPES.TOTAL Then
            Return positive + negative
        ElseIf typ = TYPES.NEG Then
            Return negative
        ElseIf typ = TYPES.POS Then
            Return positive
        End If
        Return 0.0
    End Function
End Class
