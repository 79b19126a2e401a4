/*
 * Holds a source name, its raw bytes and an optional encoding, and defines the batch compile call
 * that takes a list of them; a null encoding leaves the choice of encoding to the implementer.
 */
using System.Text;

namespace mimevel.NetCore.Compatibility.CodeDom
{
    public class CompileUnit
    {
        public string FileName;
        public byte[] FileContents;
        public Encoding FileEncoding;
    }

    public interface ICodeUnitCompilerCompiler
    {
        System.CodeDom.Compiler.CompilerResults FromFileBatch(System.CodeDom.Compiler.CompilerParameters options, System.Collections.Generic.IEnumerable<CompileUnit> sourceFiles);
    }


}
