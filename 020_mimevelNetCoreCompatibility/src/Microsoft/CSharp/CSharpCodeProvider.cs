/*
 * Exposes the Roslyn-backed CSharpCodeGenerator through the CodeDomProvider API. Compile requests
 * go to a new CSharpCodeGenerator created with empty provider options, while code-generation
 * members throw.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using mimevel.NetCore.Compatibility.CodeDom;

namespace mimevel.NetCore.Compatibility.Microsoft.CSharp
{
    public class CSharpCodeProvider : CodeDomProvider, ICodeUnitCompilerCompiler
    {
        private CSharpCodeGenerator generator;
        public CSharpCodeProvider()
        {
            generator = new CSharpCodeGenerator(new Dictionary<string, string>());
        }

        public CSharpCodeProvider(IDictionary<string, string> providerOptions)
        {
            generator = new CSharpCodeGenerator(providerOptions);
        }

        public override void GenerateCodeFromMember(System.CodeDom.CodeTypeMember member, System.IO.TextWriter writer, CodeGeneratorOptions options)
        {
            // The helper throws NotImplementedException itself, so this throw statement never
            // receives an exception object to throw.
            throw NotSupportedException();
        }

        private Exception NotSupportedException()
        {
            throw new NotImplementedException();
        }

        public override TypeConverter GetConverter(Type type)
        {
            return base.GetConverter(type);
        }

        [Obsolete]
        public override ICodeCompiler CreateCompiler()
        {
            // Each call returns a fresh generator with empty options, separate from the generator
            // field.
            return new CSharpCodeGenerator(new Dictionary<string, string>());
        }

        [Obsolete]
        public override ICodeGenerator CreateGenerator()
        {
            throw new NotImplementedException("CSharpCodeProvider.CreateGenerator");
        }

        /// <summary>
        /// Each call builds a new generator with empty options, so options passed to the provider's
        /// constructor do not reach this compile.
        /// </summary>
        public CompilerResults FromFileBatch(CompilerParameters options, System.Collections.Generic.IEnumerable<CompileUnit> sourceFiles)
        {
            var csharpCodeGenerator = new CSharpCodeGenerator(new Dictionary<string, string>());
            return csharpCodeGenerator.FromFileBatch(options, sourceFiles);
        }

        /// <remarks>Not used in mimevel.</remarks>
        public override string FileExtension => "cs";

        /// <summary>
        /// CodeDom callers that read LanguageOptions see the CaseInsensitive flag.
        /// </summary>
        public override LanguageOptions LanguageOptions => LanguageOptions.CaseInsensitive;
    }
}
