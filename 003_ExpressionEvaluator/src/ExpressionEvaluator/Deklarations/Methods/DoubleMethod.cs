/*
 * Emits Visual Basic source for a Double method. The private expr_ function runs the
 * GetNull2ValueInit text and MethodBody inside a Try, turns failures into MethodBodyException and
 * returns result, which is 0.0 if nothing assigns it. The public function named after the ID takes
 * no parameters, passes the parameter call text to expr_, pushes and later removes a call stack
 * entry, and returns the value inside a DoubleVariable.
 */
using System;

namespace ExpressionEvaluator.Deklarations.Methods
{
    public class DoubleMethod : AbstractMethod
    {
        public override string GetDeclarationText()
        {
            System.Text.StringBuilder sbMethod = new System.Text.StringBuilder();
            sbMethod.AppendLine("'EREF:" + ExternalRef);
            sbMethod.AppendLine("Private Shared Function expr_" + ID + "(" + this.GetParamDeclarationText() + ") as Double");
            sbMethod.AppendLine("   dim result as Double");
            sbMethod.AppendLine("   Try");
            sbMethod.AppendLine(GetNull2ValueInit());
            sbMethod.AppendLine(MethodBody);
            sbMethod.AppendLine("   Catch ex As Exception");
            sbMethod.AppendLine("       Throw New MethodBodyException(ex.Message, ex)");
            sbMethod.AppendLine("   End Try");
            sbMethod.AppendLine("   return result");
            sbMethod.AppendLine("End Function");
            sbMethod.AppendLine();
            sbMethod.AppendLine("Public Shared Function " + ID  + "() as DoubleVariable");
            // The stack ID is baked in as a literal at render time, so all calls of this generated
            // function use one ID.
            sbMethod.AppendLine("   Dim lsStackID as String = \"" + Guid.NewGuid().ToString() + "\"");
            sbMethod.AppendLine("   ExpressionEvaluator.Dynamics.EvaluatorAssembly.AddToCallStack(\"" + ID + "\", lsStackID)");
            sbMethod.AppendLine("   Dim vResult As New DoubleVariable()");
            sbMethod.AppendLine("   vResult.Value = expr_" + ID + "(" + this.GetParamCallText() + ")");
            sbMethod.AppendLine("   ExpressionEvaluator.Dynamics.EvaluatorAssembly.RemoveFromCallStack(lsStackID)");
            sbMethod.AppendLine("   return vResult");
            sbMethod.AppendLine("End Function");
            return sbMethod.ToString();
        }
    
        public DoubleMethod(string psID, System.Collections.Generic.List<AbstractMethod.ParamDefinition> poParamDefs, string psExpression, string psExternalRef) : base(psID, poParamDefs, psExpression, psExternalRef)
        {
        }
    }}
