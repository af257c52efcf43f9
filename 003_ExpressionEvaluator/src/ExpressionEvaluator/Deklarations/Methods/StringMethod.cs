/*
 * Builds Visual Basic source for a String method. The private expr_ function runs the
 * GetNull2ValueInit text and MethodBody inside a Try, turns exceptions into MethodBodyException
 * and returns result, which is Nothing if neither assigns it. The public function named after the
 * ID needs no arguments, records the call on the evaluator stack under a GUID fixed at render
 * time, and returns the value inside a StringVariable.
 */
using System;
namespace ExpressionEvaluator.Deklarations.Methods
{
  public class StringMethod : AbstractMethod
  {
    public override string GetDeclarationText()
    {
      System.Text.StringBuilder sbMethod = new System.Text.StringBuilder();
      sbMethod.AppendLine("'EREF:" + ExternalRef);
      sbMethod.AppendLine("Private Shared Function expr_" + ID + "(" + this.GetParamDeclarationText() + ") as String");
      sbMethod.AppendLine("   dim result as String");
      sbMethod.AppendLine("   Try");
      sbMethod.AppendLine(GetNull2ValueInit());
      sbMethod.AppendLine(MethodBody);
      sbMethod.AppendLine("   Catch ex As Exception");
      sbMethod.AppendLine("       Throw New MethodBodyException(ex.Message, ex)");
      sbMethod.AppendLine("   End Try");
      sbMethod.AppendLine("   return result");
      sbMethod.AppendLine("End Function");
      sbMethod.AppendLine();
      sbMethod.AppendLine("Public Shared Function " + ID + "() as StringVariable");
      sbMethod.AppendLine("      Dim lsStackID as String = \"" + Guid.NewGuid().ToString() + "\"");
      sbMethod.AppendLine("      ExpressionEvaluator.Dynamics.EvaluatorAssembly.AddToCallStack(\"" + ID + "\", lsStackID)");
      sbMethod.AppendLine("      Dim vResult As New StringVariable()");
      sbMethod.AppendLine("      vResult.Value = expr_" + ID + "(" + this.GetParamCallText() + ")");
      sbMethod.AppendLine("      ExpressionEvaluator.Dynamics.EvaluatorAssembly.RemoveFromCallStack(lsStackID)");
      sbMethod.AppendLine("      return vResult");
      sbMethod.AppendLine("End Function");
      return sbMethod.ToString();
    }

    public StringMethod(string psID, System.Collections.Generic.List<AbstractMethod.ParamDefinition> poParamDefs, string psExpression, string psExternalRef)
      : base(psID, poParamDefs, psExpression, psExternalRef)
    {
    }
  }
}
