/*
 * Tests a script compiler by compiling small scripts into temporary assemblies and running them.
 * Compile turns one source text into a single named unit, with the given compiler options and two
 * assembly references. Run first asserts that compilation produced no errors, then reflects into
 * the resulting assembly and calls a static parameterless Run method. The VB and C# tests check
 * the returned value. The third test checks that a syntax error comes back as a single error with
 * no assembly.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Linq;
using System.Text;
using mimevel.NetCore.Compatibility.CodeDom;
using mimevel.NetCore.Compatibility.Microsoft.CSharp;
using mimevel.NetCore.Compatibility.Microsoft.VisualBasic;
using Xunit;

// The program's table namespace, which every C# script imports; the program supplies it through its own assembly.
namespace eAgentur.xtbl { public static class KU { public const string Table = "KU"; } }

namespace mimevel.NetCore.Compatibility.Tests
{
    public class ScriptCompilerTests
    {
        // Compiles the way the program's script compiler does: named units, its import options, its own assembly referenced.
        private static CompilerResults Compile(ICodeUnitCompilerCompiler compiler, string code, string options)
        {
            // A GUID in the output file name gives every call its own DLL in the temp folder, so
            // tests never write over or lock each other's output.
            var parameters = new CompilerParameters { OutputAssembly = Path.Combine(Path.GetTempPath(), "script" + Guid.NewGuid().ToString("N") + ".dll"), CompilerOptions = options };
            // The test assembly is referenced because it declares the eAgentur.xtbl namespace that
            // scripts import. Interaction's assembly supplies the names the VB imports option
            // brings in.
            parameters.ReferencedAssemblies.AddRange(new[] { typeof(ScriptCompilerTests).Assembly.Location, typeof(Interaction).Assembly.Location });
            return compiler.FromFileBatch(parameters, new[] { new CompileUnit { FileName = "Script1", FileContents = Encoding.UTF8.GetBytes(code), FileEncoding = Encoding.UTF8 } });
        }

        private static object Run(CompilerResults results, string typeName)
        {
            // Checking errors first makes a failed compile show up as its error list, not as a
            // null reference from CompiledAssembly.
            Assert.Empty(results.Errors);
            // Run must be static and take no arguments, because it is invoked with a null target
            // and null arguments.
            return results.CompiledAssembly.GetType(typeName).GetMethod("Run").Invoke(null, null);
        }

        [Fact]
        public void VisualBasicScriptCompilesAndRuns()
        {
            // VB date literals are month/day, so Max picks 2 Jan 2020 and x.Day is 2.
            // Left("Kunde", 2) gives "Ku", and & joins the two into "Ku2".
            var results = Compile(new VBCodeProvider(), "Public Module Calc\r\n Function Run() As Object\r\n  Dim x = Max(#1/2/2020#, #1/1/2020#)\r\n  Return Left(\"Kunde\", 2) & x.Day\r\n End Function\r\nEnd Module",
                " /imports:mimevel.NetCore.Compatibility.Microsoft.VisualBasic.Interaction /imports:eAgentur.xtbl /define:WINDOWS");
            // The module is looked up under this namespace-qualified name, not under its bare name
            // Calc.
            Assert.Equal("Ku2", Run(results, "garveLin.Script.Calc"));
        }

        [Fact]
        public void CSharpScriptCompilesAndRunsWithTheTableNamespace()
        {
            // KU is not imported in the script itself and resolves only through the /imports
            // option. "KU" + (1+2+3) gives "KU6".
            var results = Compile(new CSharpCodeProvider(), "using System.Linq; public static class Calc { public static object Run() => KU.Table + new[] { 1, 2, 3 }.Sum(); }", " /imports:eAgentur.xtbl");
            Assert.Equal("KU6", Run(results, "Calc"));
        }

        [Fact]
        public void SyntaxErrorIsReportedWithoutAnAssembly()
        {
            // The missing semicolon after "return 1" is the only error. Null options check that
            // compiling works with no options at all.
            var results = Compile(new CSharpCodeProvider(), "public static class Calc {\r\n public static object Run() { return 1 }\r\n}", null);
            var error = Assert.Single(results.Errors.Cast<CompilerError>());
            // CS1002 is the C# compiler's "; expected" error.
            Assert.Equal("CS1002", error.ErrorNumber);
            Assert.Null(results.CompiledAssembly);
        }
    }
}
