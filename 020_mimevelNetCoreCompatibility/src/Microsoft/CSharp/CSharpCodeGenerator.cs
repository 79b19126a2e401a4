using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.CodeAnalysis.CSharp;
using System.CodeDom.Compiler;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Emit;
using Microsoft.CodeAnalysis.Text;
using System.Reflection;
using mimevel.NetCore.Compatibility.CodeDom;
using System.Diagnostics;
using System.CodeDom;
using System.IO;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
using System.Security.AccessControl;
using CompileUnit = mimevel.NetCore.Compatibility.CodeDom.CompileUnit;


namespace mimevel.NetCore.Compatibility.Microsoft.CSharp
{
    public class CSharpCodeGenerator : ICodeCompiler, ICodeUnitCompilerCompiler
    {
        private static readonly IEnumerable<string> DefaultNamespaces = new[] {"System", "System.IO", "System.Net", "System.Linq", "System.Text", "System.Text.RegularExpressions", "System.Collections.Generic", };
        
        private IDictionary<string, string> providerOptions;

        public CSharpCodeGenerator(IDictionary<string, string> providerOptions)
        {
            this.providerOptions = providerOptions;
        }

        public CSharpCodeGenerator() : this(new Dictionary<string, string>())
        {
        }

        public CompilerResults CompileAssemblyFromFile(CompilerParameters options, string fileName)
        {
            return CompileAssemblyFromFileBatch(options, new[] {fileName});
        }

        public CompilerResults CompileAssemblyFromFileBatch(CompilerParameters options, string[] fileNames)
        {
            if (fileNames == null)
            {
                throw new ArgumentNullException("fileNames");
            }
            // Each file is read fully into memory up front, so a missing file throws before
            // anything compiles. A null encoding tells FromFileBatch to choose one.
            var units = fileNames.Select(fileName => new CompileUnit(){ FileName = fileName, FileContents = File.ReadAllBytes(fileName), FileEncoding = null}).ToList();
            return FromFileBatch(options, units);
        }

        public CompilerResults CompileAssemblyFromSource(CompilerParameters options, string source)
        {
            return CompileAssemblyFromSourceBatch(options, new[] { source });
        }

        public CompilerResults CompileAssemblyFromSourceBatch(CompilerParameters options, string[] sources)
        {
            if (sources == null)
            {
                throw new ArgumentNullException("sources");
            }
            // The lambda captures idx, and ToList enumerates once, so names run in order. Two
            // sources become "Source_1" and "Source_2", and these names appear as paths in
            // diagnostics.
            var idx = 1;
            var units = sources.Select(source => new CompileUnit
                                             {
                                                 FileName = "Source_" + (idx++), FileContents = Encoding.UTF8.GetBytes(source),
                                                 FileEncoding = Encoding.UTF8
                                             }).ToList();
            return FromFileBatch(options, units);
        }

        public CompilerResults FromFileBatch(CompilerParameters options, System.Collections.Generic.IEnumerable<mimevel.NetCore.Compatibility.CodeDom.CompileUnit> sourceFiles)
        {
            if (options is null)
            {
                throw new ArgumentNullException(nameof(options));
            }

            if (sourceFiles == null)
            {
                throw new ArgumentNullException(nameof(sourceFiles));
            }

            // The results share options.TempFiles, so temporary files stay owned by the caller's
            // parameters.
            CompilerResults results = new CompilerResults(options.TempFiles);

            var trees = new List<SyntaxTree>();

            // One set of parse options is shared by all trees: default language version, no
            // doc-comment parsing, no preprocessor symbols.
            var opts = new CSharpParseOptions(languageVersion: LanguageVersion.Default, documentationMode: DocumentationMode.None, preprocessorSymbols: null);
            // This tree comes first and holds a global using, which applies to every source file.
            // A referenced assembly must supply that namespace, or every compile reports an error.
            trees.Add(CSharpSyntaxTree.ParseText(SourceText.From("global using eAgentur.xtbl;",
                    Encoding.ASCII, SourceHashAlgorithm.Sha1), opts,
                path: "GlobalUsings.cs", cancellationToken: default));
            foreach (var sourceFile in sourceFiles)
            {
                var enc = sourceFile.FileEncoding;
                // Only file input reaches here with a null encoding; source text always arrives
                // marked as UTF-8.
                if (enc == null)
                {
                    enc = Encoding.UTF8;
                    try
                    {
                        var res = enc.GetString(sourceFile.FileContents);
                    }
                    catch
                    {
                        var res = Encoding.Default.GetString(sourceFile.FileContents);
                        enc = Encoding.Default;
                    }
                }
                // The tree path is the unit's FileName, so errors point back to it. canBeEmbedded
                // lets the text go into a PDB.
                var tree = CSharpSyntaxTree.ParseText(SourceText.From(sourceFile.FileContents, sourceFile.FileContents.Length, enc, SourceHashAlgorithm.Sha256, canBeEmbedded: true), opts, path: sourceFile.FileName, cancellationToken: default);
                trees.Add(tree);
            }

            var resolver = (SourceReferenceResolver)null;
            var metadataReferenceResolver = (MetadataReferenceResolver)null;
            var comparer = (AssemblyIdentityComparer)null;
            var strongNameProvider = (StrongNameProvider)null;
            // The assembly name is the output file name without extension, so "out/Plugin.dll"
            // gives "Plugin".
            var assemblyName = Path.GetFileNameWithoutExtension(options.OutputAssembly);
            var mainClass = (string)null;
            var xmlDocFile = (string)null;

            var references = new List<MetadataReference>();
            var systemObjectLocation = typeof(object).Assembly.Location;
            
            // The core library is referenced by its exact loaded location rather than by name
            // lookup.
            references.Add(MetadataReference.CreateFromFile(systemObjectLocation));

            var refAsmNames = new List<string>()
                              {
                                  "mscorlib.dll",
                                  "System.Core.dll",
                                  "System.Private.Xml.Linq.dll",
                                  "System.Private.Xml.dll",
                                  "System.Private.Uri.dll",
                                  "netstandard.dll",
                                  "System.Linq.Expressions.dll",
                              };

            // Only "/r:" lines of the embedded response text are used. "/r:System.Data.dll" yields
            // "System.Data.dll". Blank pieces left by CRLF splitting and "#" lines are skipped,
            // and other options are ignored.
            foreach (var line in cscRSP.Split(new[] {'\n', '\r'}))
            {
                if (string.IsNullOrEmpty(line) || line.StartsWith("#"))
                    continue;
                var tmp = line.Split(new[] {':'}, 2);
                switch (tmp[0])
                {
                    case "/r":
                        refAsmNames.Add(tmp[1]);
                        break;
                }
            }

            // Caller references are added after the defaults, and no duplicates are removed.
            foreach (var referencedAssembly in options.ReferencedAssemblies)
            {
                refAsmNames.Add(referencedAssembly);
            }

            // customDir is the runtime's framework directory; mainBin is the directory holding
            // this assembly.
            var customDir = Path.GetDirectoryName(typeof(object).Assembly.Location);
            var mainBin = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            
            foreach (var asmPath in refAsmNames)
            {
                var reference = asmPath;
                // A bare name gets ".dll" added, so "System.Xml" becomes "System.Xml.dll".
                // Path.Combine returns a rooted name unchanged, so absolute paths are checked as
                // given.
                if (!reference.EndsWith(".dll") && !reference.EndsWith(".exe"))
                    reference += ".dll";

                var referencePath = Path.Combine(mainBin, reference);
                var customPath = Path.Combine(customDir, reference);
                // Lookup order: this assembly's directory, the runtime directory, Assembly.Load by
                // simple name, already-loaded assemblies by file name, then the trusted platform
                // list. The first hit wins.
                if (File.Exists(referencePath))
                {
                    references.Add(MetadataReference.CreateFromFile(referencePath));
                }
                else if(File.Exists(customPath))
                {
                    references.Add(MetadataReference.CreateFromFile(customPath));
                }
                else
                {
                    try
                    {
                        // Assembly.Load also loads the assembly into this process; it throws when
                        // the name cannot be resolved, which falls through to the next step.
                        var assemblyLocation = Assembly.Load(Path.GetFileNameWithoutExtension(reference));
                        references.Add(MetadataReference.CreateFromFile(assemblyLocation.Location));
                    }
                    catch 
                    {
                        // Dynamic assemblies are excluded because they have no file location to
                        // reference.
                        var assemblyLocation = AppDomain.CurrentDomain.GetAssemblies()?.Where(x => !x.FullName.StartsWith("Anonymously Hosted DynamicMethods Assembly") && !x.IsDynamic && Path.GetFileName(x.Location).Equals(reference, StringComparison.OrdinalIgnoreCase))
                            .FirstOrDefault();
                        if (assemblyLocation != null)
                        {
                            references.Add(MetadataReference.CreateFromFile(assemblyLocation.Location));
                        }
                        else
                        {
                            var existingRefAsmName = ((string)AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES") ?? "").Split(';').Where(x => Path.GetFileName(x).Equals(reference, StringComparison.OrdinalIgnoreCase)).FirstOrDefault();
                            if (existingRefAsmName != null)
                            {
                                references.Add(MetadataReference.CreateFromFile(existingRefAsmName));
                            }
                            else
                            {
                                // An unresolved name is only traced and skipped, so framework-only
                                // entries from the response text do not stop a build; missing
                                // types show up later as compile errors.
                                Trace.TraceWarning($"Referenced Path '{referencePath}' not found");
                            }
                        }
                        
                    }
                }
            }

            var analyzerReferences =new List<string>();

            // The output is a library with Debug optimization, unsafe code disallowed and nullable
            // analysis off. The Suppress general option silences warnings, but errors still fail
            // the build.
            var compRes = CSharpCompilation
                .Create(assemblyName, trees, null)
                .WithReferences(references)
                .WithOptions(new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary, moduleName: mainClass, mainTypeName: xmlDocFile, optimizationLevel:OptimizationLevel.Debug, scriptClassName: "Script", allowUnsafe: false, usings: analyzerReferences, delaySign: false, generalDiagnosticOption: ReportDiagnostic.Suppress, warningLevel: 2, concurrentBuild: true, deterministic: false, xmlReferenceResolver: null, sourceReferenceResolver: resolver, metadataReferenceResolver: metadataReferenceResolver, assemblyIdentityComparer: comparer, strongNameProvider: strongNameProvider, reportSuppressedDiagnostics: false, nullableContextOptions: NullableContextOptions.Disable))
                .AddReferences(references)
                .Emit(options.OutputAssembly, 
                    options.IncludeDebugInformation ? Path.ChangeExtension(options.OutputAssembly, "pdb") : null ,null, null, null, default);

            if (compRes.Success)
            {
                // LoadFrom loads the output into the default context, which cannot be unloaded.
                results.CompiledAssembly = Assembly.LoadFrom(options.OutputAssembly);
            }
            else
            {
                // Only error diagnostics are copied; warnings and infos are dropped.
                foreach (var err in compRes.Diagnostics)
                {
                    if (err.Severity == DiagnosticSeverity.Error)
                    {
                        // Line and column come from Roslyn's zero-based line positions.
                        results.Errors.Add(new CompilerError(err.ToString(), err.Location.GetLineSpan().StartLinePosition.Line, err.Location.GetLineSpan().StartLinePosition.Character, err.Id, err.GetMessage()));
                    }
                }
            }

            return results;
        }


        /// <summary>
        /// This is the reference list of the classic C# compiler response file. Many entries exist
        /// only on .NET Framework and are skipped when no file is found.
        /// </summary>
        private static readonly string cscRSP = @"
# Licensed to the .NET Foundation under one or more agreements.
# The .NET Foundation licenses this file to you under the MIT license.
# See the LICENSE file in the project root for more information.

# This file contains command-line options that the C#
# command line compiler (CSC) will process as part
# of every compilation, unless the /noconfig option
# is specified. 

# Reference the common Framework libraries
/r:Accessibility.dll
/r:Microsoft.CSharp.dll
/r:System.Configuration.dll
/r:System.Configuration.Install.dll
/r:System.Core.dll
/r:System.Data.dll
/r:System.Data.DataSetExtensions.dll
/r:System.Data.Linq.dll
/r:System.Data.OracleClient.dll
/r:System.Deployment.dll
/r:System.Design.dll
/r:System.DirectoryServices.dll
/r:System.dll
/r:System.Drawing.Design.dll
/r:System.Drawing.dll
/r:System.EnterpriseServices.dll
/r:System.Management.dll
/r:System.Messaging.dll
/r:System.Runtime.Remoting.dll
/r:System.Runtime.Serialization.dll
/r:System.Runtime.Serialization.Formatters.Soap.dll
/r:System.Security.dll
/r:System.ServiceModel.dll
/r:System.ServiceModel.Web.dll
/r:System.ServiceProcess.dll
/r:System.Transactions.dll
/r:System.Web.dll
/r:System.Web.Extensions.Design.dll
/r:System.Web.Extensions.dll
/r:System.Web.Mobile.dll
/r:System.Web.RegularExpressions.dll
/r:System.Web.Services.dll
/r:System.Windows.Forms.dll
/r:System.Workflow.Activities.dll
/r:System.Workflow.ComponentModel.dll
/r:System.Workflow.Runtime.dll
/r:System.Xml.dll
/r:System.Xml.Linq.dll
";

        #region NotImplemented
        /// <remarks>Not used in mimevel.</remarks>
        /// <inheritdoc />
        public CompilerResults CompileAssemblyFromDom(CompilerParameters options, CodeCompileUnit compilationUnit)
        {
            throw new NotImplementedException();
        }

        /// <remarks>Not used in mimevel.</remarks>
        /// <inheritdoc />
        public CompilerResults CompileAssemblyFromDomBatch(CompilerParameters options, CodeCompileUnit[] compilationUnits)
        {
            throw new NotImplementedException();
        }
        #endregion
    }
}
