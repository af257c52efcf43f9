using System;
using System.CodeDom.Compiler;
using System.IO;
using Microsoft.CSharp;

/// <summary>
/// Compiles C# source to a temporary file and returns the assembly bytes, so the caller can load
/// them without keeping a file on disk.
/// </summary>
public class InMemoryAssemblyHelper
{
    public static byte[] CompileToByteArray(string sourceCode)
    {
        var tempFileName = Path.GetTempFileName();

        // GenerateInMemory must stay false here, because the bytes are read back from
        // OutputAssembly after compiling.
        var parameters = new CompilerParameters
        {
            GenerateExecutable = false,
            OutputAssembly = tempFileName,
            GenerateInMemory = false // Muss auf false gesetzt sein, um die Datei auf die Festplatte zu schreiben
        };

        using (var provider = new CSharpCodeProvider())
        {
            var result = provider.CompileAssemblyFromSource(parameters, sourceCode);
            // Any error, including one in a partly built file, makes the method print every error
            // to the console and return null instead of bytes.
            if (result.Errors.HasErrors)
            {
                foreach (var error in result.Errors)
                {
                    Console.WriteLine(error.ToString());
                }
                return null;
            }

            byte[] assemblyBytes;
            // The file is read only after the provider has finished writing it, and the stream is
            // closed before the file is deleted below.
            using (var stream = new FileStream(tempFileName, FileMode.Open, FileAccess.Read))
            {
                using (var memoryStream = new MemoryStream())
                {
                    stream.CopyTo(memoryStream);
                    assemblyBytes = memoryStream.ToArray();
                }
            }

            // Lösche die temporäre Datei
            File.Delete(tempFileName);

            return assemblyBytes;
        }
    }
}
