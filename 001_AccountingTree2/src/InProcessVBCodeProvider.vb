Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

''' <summary>
''' Compiles Visual Basic source in-process with Roslyn and answers like CodeDom's VBCodeProvider, whose external
''' vbc/vbnc is not available everywhere. Like vbc, mscorlib, System and Microsoft.VisualBasic are always referenced.
''' </summary>
Friend Class InProcessVBCodeProvider
    ''' <summary>
    ''' Builds one reference list, parses each source into its own syntax tree, emits the library
    ''' into memory and copies Roslyn's diagnostics into a CodeDom CompilerResults.
    ''' </summary>
    Public Function CompileAssemblyFromSource(poParameters As CompilerParameters, ParamArray psSources() As String) As CompilerResults
        Dim loPaths As New List(Of String) From {GetType(Object).Assembly.Location, GetType(Uri).Assembly.Location, GetType(Microsoft.VisualBasic.Strings).Assembly.Location}
        For Each lsName As String In poParameters.ReferencedAssemblies
            ' A name that is not an existing file, such as "System.Xml.dll", is taken from the
            ' running CLR's directory.
            loPaths.Add(If(File.Exists(lsName), lsName, Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), lsName)))
        Next
        ' The GUID in the name keeps repeated compiles in one process from sharing an assembly
        ' identity. Distinct drops exact duplicate paths, such as a caller's full path to an
        ' assembly already added above.
        Dim loCompilation = VisualBasicCompilation.Create("Dyn" & Guid.NewGuid().ToString("N"),
            psSources.Select(Function(s) VisualBasicSyntaxTree.ParseText(s)),
            loPaths.Distinct().Select(Function(s) MetadataReference.CreateFromFile(s)),
            New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off))

        ' No file is written: the CompilerResults only gets an empty temp file collection.
        Dim loResults As New CompilerResults(New TempFileCollection())
        Using loStream As New MemoryStream()
            Dim loEmit = loCompilation.Emit(loStream)
            ' Hidden and Info diagnostics are dropped, while warnings and errors both land in
            ' Errors and are told apart by IsWarning.
            For Each loDiag In loEmit.Diagnostics.Where(Function(d) d.Severity >= DiagnosticSeverity.Warning)
                ' Roslyn counts lines and columns from 0, CompilerError from 1.
                Dim loPos = loDiag.Location.GetLineSpan().StartLinePosition
                ' The file name stays empty because the sources come from strings.
                loResults.Errors.Add(New CompilerError("", loPos.Line + 1, loPos.Character + 1, loDiag.Id, loDiag.GetMessage()) With
                                     {.IsWarning = loDiag.Severity = DiagnosticSeverity.Warning})
            Next
            loResults.NativeCompilerReturnValue = If(loEmit.Success, 0, 1)
            ' The assembly is loaded from the byte array, and only when the emit succeeded.
            If loEmit.Success Then loResults.CompiledAssembly = Reflection.Assembly.Load(loStream.ToArray())
        End Using
        Return loResults
    End Function
End Class
