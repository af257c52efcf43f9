''' <summary>
''' Pairs an identifier with its VB expression; Calculate runs the compiled function registered
''' under Identifier and stores its result, converted with CDec, in Value.
''' </summary>
<Serializable>
Public Class Calculation
    Public Identifier As String
    Public VBExpression As String
    Public Value As Decimal
    Public Sub Calculate(poCEE As ComplexExpressionEvaluator)
        Value = CDec(poCEE.Invoke(Identifier))
    End Sub
    Public Sub New(psIdentifier As String, psVBExpression As String)
        Identifier = psIdentifier
        VBExpression = psVBExpression
    End Sub
    Public Sub New()
    End Sub
End Class
