/*
 * Emits Visual Basic source for a Long method; in Visual Basic a Long is a 64-bit integer. The
 * private expr_ function runs the GetNull2ValueInit text and MethodBody in a Try, rethrows any
 * failure as MethodBodyException and returns result, which is 0 when unassigned. The public
 * function named after the ID has no parameters, calls expr_ with the parameter call text between
 * AddToCallStack and RemoveFromCallStack, and returns the value in a LongVariable.
 */
using System;

namespace ExpressionEvaluator.Deklarations.Methods
{
    public class LongMethod : AbstractMethod
    {
        public override string GetDeclarationText()
        {
            System.Text.StringBuilder sbMethod = new System.Text.StringBuilder();
            sbMethod.AppendLine("'EREF:" + ExternalRef);
            sbMethod.AppendLine("Private Shared Function expr_" + ID + "(" + this.GetParamDeclarationText() + ") as Long");
            sbMethod.AppendLine("   dim result as Long");
            sbMethod.AppendLine("   Try");
            sbMethod.AppendLine(GetNull2ValueInit());
            sbMethod.AppendLine(MethodBody);
            sbMethod.AppendLine("   Catch ex As Exception");
            sbMethod.AppendLine("       Throw New MethodBodyException(ex.Message, ex)");
            sbMethod.AppendLine("   End Try");
            sbMethod.AppendLine("   return result");
            sbMethod.AppendLine("End Function");
            sbMethod.AppendLine();
            sbMethod.AppendLine("Public Shared Function " + ID  + "() as LongVariable");
            // The GUID is chosen when the text is rendered, not when the generated code runs, so
            // each generated function always reports the same stack ID.
            sbMethod.AppendLine("   Dim lsStackID as String = \"" + Guid.NewGuid().ToString() + "\"");
            sbMethod.AppendLine("   ExpressionEvaluator.Dynamics.EvaluatorAssembly.AddToCallStack(\"" + ID + "\", lsStackID)");
            sbMethod.AppendLine("   Dim vResult As New LongVariable()");
            sbMethod.AppendLine("   vResult.Value = expr_" + ID + "(" + this.GetParamCallText() + ")");
            sbMethod.AppendLine("   ExpressionEvaluator.Dynamics.EvaluatorAssembly.RemoveFromCallStack(lsStackID)");
            sbMethod.AppendLine("   return vResult");
            sbMethod.AppendLine("End Function");
            return sbMethod.ToString();
        }
    
        public LongMethod(string psID, System.Collections.Generic.List<AbstractMethod.ParamDefinition> poParamDefs, string psExpression, string psExternalRef) : base(psID, poParamDefs, psExpression, psExternalRef)
        {
        }
    }}
