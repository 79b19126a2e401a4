/*
 * Exposes Visual Basic compilation through the CodeDom provider model by handing work to
 * VBCodeGenerator. Generating code from CodeDom members or through a generator throws
 * NotSupportedException. CreateCompiler and FromFileBatch each construct a new generator with
 * empty provider options instead of using the one the constructors build.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using mimevel.NetCore.Compatibility.CodeDom;
using mimevel.NetCore.Compatibility.Microsoft.VisualBasic;

namespace mimevel.NetCore.Compatibility.Microsoft.VisualBasic
{
    public class VBCodeProvider : CodeDomProvider, 
        mimevel.NetCore.Compatibility.CodeDom.ICodeUnitCompilerCompiler
    {
        /// <summary>
        /// Built by either constructor from the given options.
        /// </summary>
        private VBCodeGenerator generator;

        public VBCodeProvider()
        {
            generator = new VBCodeGenerator(new Dictionary<string, string>());
        }

        public VBCodeProvider(IDictionary<string, string> providerOptions)
        {
            generator = new VBCodeGenerator(providerOptions);
        }

        public override void GenerateCodeFromMember(CodeTypeMember member, TextWriter writer,
            CodeGeneratorOptions options)
        {
            throw new NotSupportedException();
        }

        public override TypeConverter GetConverter(Type type)
        {
            return base.GetConverter(type);
        }

        [Obsolete]
        public override ICodeCompiler CreateCompiler()
        {
            return new VBCodeGenerator(new Dictionary<string, string>());
        }

        [Obsolete]
        public override ICodeGenerator CreateGenerator()
        {
            throw new NotSupportedException("VBCodeProvider.CreateGenerator");
        }

        /// <summary>
        /// Creates a fresh generator with empty options on every call and returns its results
        /// unchanged.
        /// </summary>
        public CompilerResults FromFileBatch(CompilerParameters options, IEnumerable<CompileUnit> sourceFiles)
        {
            var gen = new VBCodeGenerator(new Dictionary<string, string>());
            return gen.FromFileBatch(options, sourceFiles);
        }
            
        public override string FileExtension => "vb";

        /// <summary>
        /// Visual Basic identifiers are reported as case-insensitive.
        /// </summary>
        public override LanguageOptions LanguageOptions => LanguageOptions.CaseInsensitive;
    }
}
