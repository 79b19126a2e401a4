using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Emit;
using Microsoft.CodeAnalysis.Text;
using Microsoft.CodeAnalysis.VisualBasic;
using mimevel.NetCore.Compatibility.CodeDom;

namespace mimevel.NetCore.Compatibility.Microsoft.VisualBasic
{
    /// <summary>
    /// Compiles Visual Basic source with Roslyn behind the classic compiler interface. Only file
    /// and source input are handled; both DOM overloads throw NotSupportedException.
    /// </summary>
    public class VBCodeGenerator : ICodeCompiler, 
        mimevel.NetCore.Compatibility.CodeDom.ICodeUnitCompilerCompiler
    {
        /// <summary>
        /// Stored but never read by the compilation path.
        /// </summary>
        private IDictionary<string, string> providerOptions;
        
        public VBCodeGenerator(IDictionary<string, string> providerOptions)
        {
            this.providerOptions = providerOptions;
        }

        public VBCodeGenerator()
            : this(new Dictionary<string, string>())
        {
            
        }

        /// <summary>
        /// Never referenced here; global imports come from the response text and the compiler
        /// options instead.
        /// </summary>
        private static readonly IEnumerable<string> DefaultNamespaces =
            new[]
            {
                "System",
                "System.IO",
                "System.Net",
                "System.Linq",
                "System.Text",
                "System.Text.RegularExpressions",
                "System.Collections.Generic"
            };
        
        //See https://github.com/dotnet/aspnetcore/blob/10c36f66bc62dddf9520575ce5a60c525a5ad5b7/src/Mvc/Mvc.Razor.RuntimeCompilation/src/Compilation/VisualBasicCodeCompiler.cs
        private static readonly string vbcRSP = "\r\n# Licensed to the .NET Foundation under one or more agreements.\r\n# The .NET Foundation licenses this file to you under the MIT license.\r\n# See the LICENSE file in the project root for more information.\r\n\r\n# This file contains command-line options that the VB\r\n# command line compiler (VBC) will process as part\r\n# of every compilation, unless the \"/noconfig\" option\r\n# is specified. \r\n\r\n# Reference the common Framework libraries\r\n/r:System.Configuration.dll\r\n/r:System.Data.dll\r\n/r:System.Design.dll\r\n/r:System.dll\r\n/r:System.Drawing.Design.dll\r\n/r:System.Drawing.dll\r\n/r:System.Security.dll\r\n/r:System.Web.dll\r\n/r:System.Windows.Forms.dll\r\n/r:System.Xml.dll\r\n\r\n/r:System.Runtime.Serialization.dll\r\n\r\n/r:System.Core.dll\r\n/r:System.Xml.Linq.dll\r\n/r:System.Data.DataSetExtensions.dll\r\n\r\n# Import System and Microsoft.VisualBasic\r\n/imports:System\r\n/imports:Microsoft.VisualBasic\r\n/imports:System.Linq\r\n/imports:System.Xml.Linq\r\n\r\n/optioninfer+\r\n";
        
        /// <summary>
        /// Matched case-insensitively against the file name of each reference before ".dll" is
        /// appended, so an entry matches only a bare name without an extension, such as "/r:nunit".
        /// </summary>
        SortedSet<string> blacklistedAssemblies = new()
                          {
                              // this contaminates breaks any app.
                              "microsoft.mshtml", "garvelin.security.multisign", "garvelin.processdesigner", "jbig2decoder", "interop",
                              "txtextcontrol", "txtextcontrol.server", "txtextcontrol.windows.forms", "System.Diagnostics.EventLog",
                              "System.Threading.Tasks", "System.Net.WebSockets", "nunit", "mscorlib",
                              "System.Private.CoreLib", "GrapeCity.ActiveReports.Design.Win", "GrapeCity.ActiveReports.Export.Excel",
                              "GrapeCity.ActiveReports.Export.Html", "GrapeCity.ActiveReports.Export.Image",
                              "GrapeCity.ActiveReports.Export.Pdf", "GrapeCity.ActiveReports.Export.Word",
                              "GrapeCity.ActiveReports.Viewer.Win", "System.Data.OracleClient", "System.Deployment",
                              "System.Messaging", "System.Runtime.Remoting", "System.Runtime.Serialization.Formatters.Soap",
                              "System.Web.Services", "System.Workflow.Activities", "System.Workflow.ComponentModel",
                              "System.Workflow.Runtime", "System.Configuration.Install", "TallComponents.PDF.Rasterizer"
                          };

        public CompilerResults CompileAssemblyFromFile(CompilerParameters options, string fileName)
        {
            // A single file goes through the batch path, so the null check and the diagnostics
            // handling are shared.
            return CompileAssemblyFromFileBatch(options, new[] { fileName });
        }
        
        public CompilerResults CompileAssemblyFromFileBatch(CompilerParameters options, string[] fileNames)
        {
            if (fileNames == null)
            {
                throw new ArgumentNullException("fileNames");
            }
            // Each file is read fully into memory. Leaving the encoding null lets FromFileBatch
            // choose between UTF-8 and the default encoding.
            var compileUnits = fileNames.Select(fileName => { return new CompileUnit() { FileName = fileName, FileContents = File.ReadAllBytes(fileName), FileEncoding = null }; }).ToList();
            return this.FromFileBatch(options, compileUnits);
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
            // Gives in-memory sources distinct paths such as Source_1 and Source_2, so diagnostics
            // can tell them apart. The counter advances only while ToList enumerates.
            int idx = 1;
            var compileUnits = sources.Select(source => new CompileUnit()
            {
                FileName = "Source_" + idx++,
                FileContents = Encoding.UTF8.GetBytes(source), 
                FileEncoding = Encoding.UTF8
            }).ToList();
            return this.FromFileBatch(options, compileUnits);
        }

        private static Dictionary<string, MetadataReference> metadataReferenceCache = new Dictionary<string, MetadataReference>();

        
        /// <summary>
        /// Parses every unit, gathers references and imports, emits to options.OutputAssembly and
        /// loads the result. On failure only error-severity diagnostics are reported, and
        /// CompiledAssembly stays unset.
        /// </summary>
        public CompilerResults FromFileBatch(CompilerParameters options, IEnumerable<CompileUnit> sourceFiles)
        {
            if (options == null)
                throw new ArgumentNullException("options");

            if (sourceFiles == null)
                throw new ArgumentNullException("sourceFiles");

            // Shares the caller's TempFiles with the result; nothing here adds to that collection.
            CompilerResults result = new CompilerResults(options.TempFiles);

            var trees = new List<SyntaxTree>();
            var vbParseOptions = new VisualBasicParseOptions(LanguageVersion.VisualBasic14, DocumentationMode.None);

            // https://stackoverflow.com/q/14780466
            var prePreprocSymbolPairs = vbParseOptions.PreprocessorSymbols.ToDictionary(x => x.Key, x => x.Value);
            string compilerOptions = options.CompilerOptions ?? string.Empty;
            
            // Options are split on single spaces, so a value that contains a space is cut apart.
            // For example, "/define:DEBUG=1" yields the symbol DEBUG with the string value "1",
            // and "/define:TRACE" yields TRACE with the value true.
            foreach (var da in compilerOptions.Split(' '))
            {
                var esecla = da.Split(new[] { ':' }, 2);
                if (esecla[0] == "/define")
                {
                    var split = esecla[1].Split('=');
                    // Add throws on a duplicate name. That covers a symbol defined twice, or one
                    // already present in the base parse options.
                    prePreprocSymbolPairs.Add(split[0], split.Length > 1 ? split[1] : true);
                }
            }
            if (prePreprocSymbolPairs.Count > 0)
            {
                vbParseOptions = vbParseOptions.WithPreprocessorSymbols(prePreprocSymbolPairs);
            }

            foreach (var file in sourceFiles)
            {
                System.Text.Encoding encodingTmp = file.FileEncoding;
                // With no declared encoding, UTF-8 is tried first, and the default encoding is
                // used only if decoding throws.
                if (encodingTmp == null)
                {
                    encodingTmp = Encoding.UTF8;
                        
                    try
                    {
                        encodingTmp.GetString(file.FileContents);
                    }
                    catch
                    {
                        Encoding.Default.GetString(file.FileContents);
                        encodingTmp = Encoding.Default;
                    }
                }

                // throwIfBinaryDetected makes a binary file fail here with an exception instead of
                // producing a diagnostic.
                var tree =
                    VisualBasicSyntaxTree.ParseText(
                        SourceText.From(file.FileContents, file.FileContents.Length, encodingTmp, checksumAlgorithm: SourceHashAlgorithm.Sha256, throwIfBinaryDetected: true),
                        path: file.FileName,
                        options: vbParseOptions);
                trees.Add(tree);
            }
            SourceReferenceResolver sourceReferenceResolver = null;
            MetadataReferenceResolver metadataReferenceResolver = null;
            AssemblyIdentityComparer assemblyIdentityComparer = null;
            StrongNameProvider strongNameProvider = null;
            // The assembly name comes from the output file name, so "out/Foo.dll" gives "Foo".
            string assemblyName = Path.GetFileNameWithoutExtension(options.OutputAssembly);
            string defaultNamespace = "garveLin.Script";
            
            var metadataReferences = new List<MetadataReference>();
            // Always references the core library of the running runtime, so the base types resolve
            // whatever the scripts list.
            string highestSystemCoreLib = typeof(object).Assembly.Location;
            metadataReferences.Add(GetCachedMetadataReference(highestSystemCoreLib));
            var usedLibNames = new List<string>();
            var usedImports = new List<GlobalImport>();
            // These are added by name and resolved through the same lookup chain below as user
            // references.
            usedLibNames.Add("mscorlib.dll");
            usedLibNames.Add("System.Core.dll");
            usedLibNames.Add("Microsoft.VisualBasic.dll");
            usedLibNames.Add("Microsoft.VisualBasic.Core.dll");
            usedLibNames.Add("System.Private.Xml.Linq.dll");
            usedLibNames.Add("System.Private.Xml.dll");
            usedLibNames.Add("System.Private.Uri.dll");
            usedLibNames.Add("netstandard.dll");
            usedLibNames.Add("System.Linq.Expressions.dll");
                        
            #region Options
            // Takes /r and /imports entries from both the response text and the caller's options.
            // Union removes duplicate entries, and lines starting with '#' are comments. A
            // "/define" option is skipped here because it was already consumed above.
            foreach (var referenceP_raw in vbcRSP.Split(new[] { '\n', '\r' })
                         .Union(compilerOptions.Split(' ')))
            {
                if (!String.IsNullOrEmpty(referenceP_raw) && !referenceP_raw.StartsWith("#"))
                {
                    var splitReference = referenceP_raw.Split(new[] { ':' }, 2);
                    if (splitReference[0] == "/r")
                    {
                        usedLibNames.Add(splitReference[1]);
                        continue;
                    }
                    else if (splitReference[0] == "/imports")
                    {
                        usedImports.Add(GlobalImport.Parse(splitReference[1]));
                        continue;
                    }
                }
            }
            foreach (var referencedAssembly in options.ReferencedAssemblies)
            {
                usedLibNames.Add(referencedAssembly);
            }
            #endregion
            
            var reference_current = System.IO.Path.GetDirectoryName(typeof(object).Assembly.Location);
            var reference_self = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            
            // Each name is looked up in this order: the application directory, the runtime
            // directory, the loaded assemblies of the default context, Assembly.Load by simple
            // name, the current domain's non-dynamic assemblies, and finally the trusted platform
            // assembly list. If all of these fail, a warning is traced and compilation goes on
            // without that reference.
            foreach (var reference_raw in usedLibNames)
            {
                var name = Path.GetFileName(reference_raw);
                if (blacklistedAssemblies.Contains(name, StringComparer.InvariantCultureIgnoreCase))
                    continue;
                var reference = reference_raw;
                // The check is case-sensitive, so "Foo.DLL" becomes "Foo.DLL.dll" and is then
                // found only by the case-insensitive lookups further down. A program (.exe) is
                // referenced as it is.
                if (!reference.EndsWith(".dll") && !reference.EndsWith(".exe"))
                {
                    reference += ".dll";
                }
                var directPath = System.IO.Path.Combine(reference_self, reference);
                
                if (System.IO.File.Exists(directPath))
                {
                    metadataReferences.Add(GetCachedMetadataReference(directPath));
                }
                else 
                {
                    //Not found in app dir? Check .NET runtime dir next
                    directPath = System.IO.Path.Combine(reference_current, reference);
                    if (System.IO.File.Exists(directPath))
                    {
                        metadataReferences.Add(GetCachedMetadataReference(directPath));
                    }
                    else
                    {
                        //Then check current context
                        try
                        {
                            // Reached only when the name is not a file in either directory. If
                            // Assembly.Load throws, control moves to the catch block.
                            directPath = AppDomain.CurrentDomain.GetAssemblies()
                                .Where(x => System.IO.Path.GetFileName(x.Location).Equals(reference, StringComparison.OrdinalIgnoreCase))
                                .Select(x => x.Location)
                                .FirstOrDefault();
                            if (directPath != null)
                            {
                                metadataReferences.Add(GetCachedMetadataReference(directPath));
                            }
                            else
                            {
                                //we just assume it's a full name of a shared library
                                Assembly loadedAssemblyWithName = Assembly.Load(System.IO.Path.GetFileNameWithoutExtension(reference));
                                metadataReferences.Add(GetCachedMetadataReference(loadedAssemblyWithName.Location));
                            }
                        }
                        catch
                        {
                            //and finally current domain
                            var loaded = AppDomain.CurrentDomain.GetAssemblies()
                                .Where(x => !x.FullName.StartsWith("Anonymously Hosted DynamicMethods Assembly") && !x.IsDynamic)
                                .Where(x => System.IO.Path.GetFileName(x.Location)
                                .Equals(reference, StringComparison.OrdinalIgnoreCase))
                                .FirstOrDefault();
                            if (loaded != default)
                            {
                                metadataReferences.Add(GetCachedMetadataReference(loaded.Location));
                            }
                            else
                            {
                                //Last effort
                                directPath = (AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES") ?? "").ToString()
                                    .Split(';')
                                    .Where(x => System.IO.Path.GetFileName(x).Equals(reference, StringComparison.OrdinalIgnoreCase))
                                    .FirstOrDefault();
                                if (directPath != null)
                                {
                                    metadataReferences.Add(GetCachedMetadataReference(directPath));
                                }
                                else
                                {
                                    //last warn
                                    Trace.TraceWarning($"Referenced Path '{reference}' not found");
                                }
                            }
                        }
                    }
                }
            }
            
            // Every diagnostic is suppressed, including warnings. Errors are still reported.
            // checkOverflow makes integer arithmetic in scripts throw on overflow, and
            // deterministic output gives the same bytes for the same input.
            var compilation =
                VisualBasicCompilation.Create(assemblyName, syntaxTrees: trees)
                .WithReferences(metadataReferences)
                .WithOptions(
                    new VisualBasicCompilationOptions(
                        outputKind: OutputKind.DynamicallyLinkedLibrary,
                        moduleName: null,
                        mainTypeName: null,
                        scriptClassName: "Script",
                        globalImports: usedImports,
                        rootNamespace: defaultNamespace,
                        optionStrict: OptionStrict.Off,
                        optionInfer: true,
                        optionExplicit: true,
                        optionCompareText: false,
                        parseOptions: vbParseOptions,
                        embedVbCoreRuntime: false,
                        optimizationLevel: OptimizationLevel.Debug,
                        checkOverflow: true,
                        cryptoKeyContainer: null,
                        cryptoKeyFile: null,
                        cryptoPublicKey: default(ImmutableArray<byte>),
                        delaySign: false,
                        platform: Platform.AnyCpu,
                        generalDiagnosticOption: ReportDiagnostic.Suppress,
                        specificDiagnosticOptions: null,
                        concurrentBuild: false,
                        deterministic: true,
                        xmlReferenceResolver: null,
                        sourceReferenceResolver: sourceReferenceResolver,
                        metadataReferenceResolver: metadataReferenceResolver,
                        assemblyIdentityComparer: assemblyIdentityComparer,
                        strongNameProvider: strongNameProvider,
                        publicSign: false,
                        reportSuppressedDiagnostics: false
                    ));
            // Adds the same references a second time on top of WithReferences.
            compilation = compilation.AddReferences(metadataReferences);

            // A PDB is written next to the output only when debug information is requested.
            EmitResult emitResult = compilation.Emit(options.OutputAssembly, options.IncludeDebugInformation ? Path.ChangeExtension(options.OutputAssembly, "pdb") : null, null,null, null);

            if (emitResult.Success)
                result.CompiledAssembly = Assembly.LoadFrom(options.OutputAssembly);
            else
            {
                foreach (var diag in emitResult.Diagnostics.Where(x => x.Severity == DiagnosticSeverity.Error))
                    result.Errors.Add(new CompilerError(diag.ToString(), diag.Location.GetLineSpan().StartLinePosition.Line, diag.Location.GetLineSpan().StartLinePosition.Character, diag.Id, diag.GetMessage()));
            }

            return result;
        }

        
        /// <summary>
        /// The cache is shared by all instances and guarded by a lock. It is keyed by the exact
        /// path string and never evicted, so a file that changes on disk keeps its first snapshot.
        /// </summary>
        private MetadataReference GetCachedMetadataReference(string referencePath)
        {
            lock(metadataReferenceCache) {
                MetadataReference val;
                if(!metadataReferenceCache.TryGetValue(referencePath, out val))
                {
                    val = MetadataReference.CreateFromFile(referencePath);
                    metadataReferenceCache.Add(referencePath, val);
                }
                return val;
            }
        }

        public CompilerResults CompileAssemblyFromDom(CompilerParameters options, CodeCompileUnit compilationUnit)
        {
            throw new NotSupportedException();
        }

        public CompilerResults CompileAssemblyFromDomBatch(CompilerParameters options, CodeCompileUnit[] compilationUnits)
        {
            throw new NotSupportedException();
        }
    }
}
