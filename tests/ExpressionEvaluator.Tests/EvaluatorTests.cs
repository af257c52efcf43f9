/*
 * Checks the Evaluator's cycle of register, compile and call. Each test registers property and
 * method declarations under a dotted path, calls Compile, and only then sets variables and calls
 * methods. The checks cover chained results, calls from another thread, compiler errors mapped
 * back to a method's external ref, and run-time faults surfacing as typed exceptions. The last
 * test shows that registering after a compile drops the assembly until the next Compile.
 */
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Linq;
using ExpressionEvaluator.Deklarations.Methods;
using ExpressionEvaluator.Deklarations.Properties;
using ExpressionEvaluator.Exceptions;
using ExpressionEvaluator.Variables;
using Xunit;

namespace ExpressionEvaluator.Tests
{
    public class EvaluatorTests
    {
        /// <summary>
        /// Builds a one-element parameter list that binds the local name used in a method body to a
        /// global path, either a property or another method, typed as DecimalVariable.
        /// </summary>
        private static List<AbstractMethod.ParamDefinition> Params(string psLocal, string psGlobal) =>
            new List<AbstractMethod.ParamDefinition> { new AbstractMethod.ParamDefinition(psLocal, psGlobal, typeof(DecimalVariable)) };

        [Fact]
        public void Compiles_and_evaluates_methods_over_variables_and_other_methods()
        {
            var loEval = new Evaluator();
            loEval.RegisterPropertyDeklaration("Doc.Values", new DecimalProperty("A"));
            // The two methods form a chain: Twice reads property A and PlusOne reads Twice as its
            // parameter. Label takes no parameters and calls Doc.PlusOne() inside its own body.
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Twice", Params("a", "Doc.Values.A"), "result = a.Value * 2", "ref-1"));
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("PlusOne", Params("t", "Doc.Twice"), "result = t.Value + 1", "ref-2"));
            loEval.RegisterMethodDeklaration("Doc", new StringMethod("Label", null, "result = \"Sum: \" & CStr(Doc.PlusOne().Value)", "ref-3"));

            CompilerResults loResults = loEval.Compile();

            // The generated code compiles without errors, and without warnings too.
            Assert.Empty(loResults.Errors.Cast<CompilerError>().Select(e => e.ErrorText));
            // The value is set after Compile and read at call time: A = 21 gives Twice 42, PlusOne
            // 42 + 1 = 43 and Label "Sum: 43".
            loEval.GetVariable("Doc.Values", "A").Value = 21m;
            Assert.Equal(42m, loEval.CallMethod("Doc", "Twice").Value);
            Assert.Equal(43m, loEval.CallMethod("Doc", "PlusOne").Value);
            Assert.Equal("Sum: 43", loEval.CallMethod("Doc", "Label").Value);
        }

        [Fact]
        public void Method_over_a_variable_is_evaluated_on_another_thread()
        {
            var loEval = new Evaluator();
            loEval.RegisterPropertyDeklaration("Doc", new DecimalProperty("A"));
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Twice", Params("a", "Doc.A"), "result = a.Value * 2", "ref-1"));
            Assert.False(loEval.Compile().Errors.HasErrors);
            loEval.GetVariable("Doc", "A").Value = 21m;

            object loResult = null;
            // The method is called on a thread other than the one that compiled it, and the result
            // is read after Join.
            var loThread = new System.Threading.Thread(() => loResult = loEval.CallMethod("Doc", "Twice").Value);
            loThread.Start();
            loThread.Join();
            Assert.Equal(42m, loResult);
        }

        [Fact]
        public void Syntax_error_is_a_CompilerError_whose_line_leads_to_the_methods_external_ref()
        {
            var loEval = new Evaluator();
            loEval.RegisterPropertyDeklaration("Doc", new DecimalProperty("A"));
            // As in AuditData, the external ref is the key of the item that owns the method.
            System.Guid loBadKey = System.Guid.NewGuid();
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Good", Params("a", "Doc.A"), "result = a.Value", System.Guid.NewGuid().ToString()));
            // The body starts with a newline, so the faulty "a.Value 2" lands on a later source
            // line than the method's first line.
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Bad", Params("a", "Doc.A"), "\nresult = a.Value 2", loBadKey.ToString()));

            CompilerResults loResults = loEval.Compile();

            CompilerError loError = loResults.Errors.Cast<CompilerError>().First(e => !e.IsWarning);
            // The error's line in the generated source must map back to the ref of the method that
            // contains it.
            Assert.Equal(loBadKey, System.Guid.Parse(loEval.GetExternalRefForLineNumber(loError.Line)));
            // CompilerError.Line is 1-based, hence the -1 when indexing the split source.
            Assert.EndsWith("a.Value 2", loEval.CompiledSourceCode.Split('\n')[loError.Line - 1].TrimEnd());
            Assert.False(string.IsNullOrEmpty(loError.ErrorText));
            // A failed compile leaves no assembly, so even the valid method Good cannot be called.
            Assert.False(loEval.HasAssembly());
            Assert.Throws<AssemblyNotAvailableException>(() => loEval.CallMethod("Doc", "Good"));
        }

        [Fact]
        public void Faults_at_run_time_reach_the_caller_by_type_and_changes_drop_the_assembly()
        {
            var loEval = new Evaluator();
            // X and Y take each other as parameters; the cycle is reported only when a method is
            // called.
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("X", Params("y", "Doc.Y"), "result = y.Value", "x"));
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Y", Params("x", "Doc.X"), "result = x.Value", "y"));
            // Dividing by a zero variable compiles, but the call raises MethodBodyException with
            // the DivideByZeroException as its inner exception.
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Div", null, "Dim z As Decimal = 0\nresult = 1 / z", "div"));
            Assert.False(loEval.Compile().Errors.HasErrors);

            Assert.Throws<CircularMethodException>(() => loEval.CallMethod("Doc", "X"));
            var loBody = Assert.Throws<MethodBodyException>(() => loEval.CallMethod("Doc", "Div"));
            Assert.IsType<System.DivideByZeroException>(loBody.InnerException);
            Assert.Throws<MethodNotFoundException>(() => loEval.CallMethod("Doc", "Nope"));
            Assert.Throws<PropertyNotFoundException>(() => loEval.GetVariable("Doc", "Nope"));

            // Registering after a successful Compile discards the assembly, so earlier methods
            // cannot be called until the next Compile.
            loEval.RegisterMethodDeklaration("Doc", new DecimalMethod("Z", null, "result = 1", "z"));
            Assert.False(loEval.HasAssembly());
            Assert.Throws<AssemblyNotAvailableException>(() => loEval.CallMethod("Doc", "X"));
        }
    }
}
