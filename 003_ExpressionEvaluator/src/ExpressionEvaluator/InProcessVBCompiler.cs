using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.VisualBasic;

namespace ExpressionEvaluator
{
    /// <summary>
    /// Compiles Visual Basic source in-process with Roslyn and answers like CodeDom's
    /// VBCodeProvider.CompileAssemblyFromSource, whose external vbc/vbnc is not available everywhere.
    /// </summary>
    internal static class InProcessVBCompiler
    {
        public static CompilerResults CompileAssemblyFromSource(CompilerParameters poParameters, string psSource)
        {
            // Like vbc, mscorlib is always referenced; names without a path are taken from the
            // runtime's directory.
            var loReferences = new[] { typeof(object).Assembly.Location }
                .Concat(poParameters.ReferencedAssemblies.Cast<string>()
                    .Select(s => File.Exists(s) ? s : Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), s)))
                .Distinct().Select(s => MetadataReference.CreateFromFile(s));
            var loCompilation = VisualBasicCompilation.Create("Dyn" + Guid.NewGuid().ToString("N"),
                new[] { VisualBasicSyntaxTree.ParseText(psSource) }, loReferences,
                new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict: OptionStrict.Off));

            var loResults = new CompilerResults(new TempFileCollection());
            using (var loStream = new MemoryStream())
            {
                var loEmit = loCompilation.Emit(loStream);
                foreach (var loDiag in loEmit.Diagnostics.Where(d => d.Severity >= DiagnosticSeverity.Warning))
                {
                    // Roslyn counts lines and columns from 0, CompilerError from 1.
                    var loPos = loDiag.Location.GetLineSpan().StartLinePosition;
                    loResults.Errors.Add(new CompilerError("", loPos.Line + 1, loPos.Character + 1, loDiag.Id, loDiag.GetMessage())
                    { IsWarning = loDiag.Severity == DiagnosticSeverity.Warning });
                }
                loResults.NativeCompilerReturnValue = loEmit.Success ? 0 : 1;
                if (loEmit.Success) loResults.CompiledAssembly = Assembly.Load(loStream.ToArray());
            }
            return loResults;
        }
    }
}
