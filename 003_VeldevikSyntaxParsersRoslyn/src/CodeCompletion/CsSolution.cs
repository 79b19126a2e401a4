/*
 * Specializes the Roslyn solution wrapper for C#, supplying C# compilation and parse options, the
 * language name and a shared MEF host. Behaviour depends on SourceKind: regular code gets plain
 * library options and receives registered namespaces as a generated global-using document, while
 * script code gets source and metadata resolvers and receives namespaces as compilation-level
 * usings. Project creation runs AddProject, then CreateProjectInfo, then the base AddProject
 * overload, and reads the current Conditionals and ScriptGlobalsType at that moment. A nested
 * syntax walker answers whether a script's #load directives resolve to a given file.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Syntax;
using Microsoft.CodeAnalysis.Diagnostics;
using Microsoft.CodeAnalysis.Host.Mef;
using Microsoft.CodeAnalysis.Options;
using Microsoft.CodeAnalysis.Text;
using Microsoft.CodeAnalysis.CSharp.Formatting;
using Microsoft.CodeAnalysis.Formatting;
using Veldevik.Common;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    public class CsSolution : RoslynSolution
    {
        /// <summary>
        /// Static, so one host is shared by every CsSolution instance. It is built on the first
        /// GetRoslynCompositionHost call and returned from then on.
        /// </summary>
        static MefHostServices? compositionHost;
        /// <summary>
        /// Backing fields for the two lazily built default instances: one regular, one script.
        /// </summary>
        static CsSolution? defaultSolution;
        static CsSolution? defaultScriptSolution;

        public CsSolution(
            SourceCodeKind sourceKind = SourceCodeKind.Regular,
            Type? globalType = null)
            : base(sourceKind, globalType)
        {
            var indent = CSharpFormattingOptions.IndentBlock;
        }

        /// <summary>
        /// Gets singleton instance for default options.
        /// </summary>
        public static CsSolution DefaultSolution
        {
            get
            {
                // The instance is created on the first read of the property, and that same object
                // is returned afterwards.
                if (defaultSolution == null)
                {
                    defaultSolution = new();
                }

                return defaultSolution;
            }
        }

        /// <summary>
        /// Gets singleton instance for default options for script code.
        /// </summary>
        public static CsSolution DefaultScriptSolution
        {
            get
            {
                if (defaultScriptSolution == null)
                {
                    defaultScriptSolution = new(SourceCodeKind.Script);
                }

                return defaultScriptSolution;
            }
        }

        /// <inheritdoc/>
        public override ProjectId? CreateDefaultProject()
        {
            // Returns null when the underlying Solution is not available yet, because AddProject
            // checks for that.
            var projectId = AddProject("CsProject", null);
            return projectId;
        }

        /// <inheritdoc/>
        public override ProjectInfo CreateProjectInfo(string projectName, string? projectPath)
        {
            var id = ProjectId.CreateNewId();
            // The project is marked as a submission only when a script globals type is set, and
            // that type also becomes the host object type. Parse options are built from the
            // current Conditionals.
            var projectInfo = ProjectInfo.Create(
                id,
#pragma warning disable SA1118 // Parameter should not span multiple lines
                VersionStamp.Default,
                name: projectName,
                assemblyName: projectName,
                language: "C#",
                filePath: projectPath,
                compilationOptions: GetCompilationOptions(),
                parseOptions: GetParserOptions(Conditionals),
                isSubmission: ScriptGlobalsType != null,
                hostObjectType: ScriptGlobalsType);
#pragma warning restore SA1118 // Parameter should not span multiple lines
            return projectInfo;
        }

        /// <inheritdoc/>
        public override ProjectId? AddProject(string projectName, string? projectPath)
        {
            // No project can be added before a workspace solution exists, so callers must handle a
            // null id.
            if (Solution is null)
                return null;
            var projectInfo = CreateProjectInfo(projectName, projectPath);
            return AddProject(projectInfo);
        }

        /// <inheritdoc/>
        public override bool RegisterNamespaces(
            string[] nameSpaces,
            ProjectId? projectId = default,
            string? rootNamespace = null)
        {
            // The base result is ignored. Success here depends only on whether the target project
            // can be found.
            base.RegisterNamespaces(nameSpaces, projectId, rootNamespace);
            var project = GetProjectOrDefault(projectId);
            if (project is null)
            {
                return false;
            }

            // For regular code, the namespaces go into a generated source file as global usings.
            // Script code cannot use that route, so its namespaces are set in the compilation
            // options instead.
            if (SourceKind == SourceCodeKind.Regular)
            {
                // If the generated document already exists, its whole text is replaced. Each call
                // therefore sets the full namespace list rather than adding to the previous one.
                var doc = FindDocument("__globalusing.g.cs", projectId);

                if (doc is null)
                {
                    var documentId = DocumentId.CreateNewId(project.Id);
                    ApplySolutionChanges(solution => solution.AddDocument(
                        documentId,
                        "__globalusing.g.cs",
                        SourceText.From(
                            GenerateStaticUsing(nameSpaces),
                            Encoding.UTF8)));
                }
                else
                {
                    ApplySolutionChanges(solution => solution.WithDocumentText(
                        doc.Id,
                        SourceText.From(
                            GenerateStaticUsing(nameSpaces),
                            Encoding.UTF8),
                        PreservationMode.PreserveValue));
                }
            }
            else
            {
                // The options come from a fresh GetCompilationOptions call, so the script
                // resolvers are rebuilt. WithUsings replaces the usings list with exactly the
                // given array.
                var options = GetCompilationOptions() as CSharpCompilationOptions;
                ApplySolutionChanges(solution => solution.WithProjectCompilationOptions(
                    projectId: project.Id,
                    (CompilationOptions)options!.WithUsings(nameSpaces)));
            }

            // Refreshes state after the solution change has been applied.
            Update();

            return true;
        }

        /// <inheritdoc/>
        protected override string GetLanguage()
        {
            return LanguageNames.CSharp;
        }

        /// <summary>
        /// Generates global static using for specified namespaces array.
        /// </summary>
        /// <param name="namespaces">Specified namespaces.</param>
        /// <returns>Generated C# source code.</returns>
        protected virtual string GenerateStaticUsing(string[] namespaces)
        {
            var sb = new StringBuilder();

            foreach (var item in namespaces)
            {
                // For the input {"System", "System.Linq"}, this produces "global using
                // global::System;\nglobal using global::System.Linq;\n". The global:: alias makes
                // each name resolve from the root namespace.
                sb.Append(string.Format("global using global::{0};\n", item));
            }

            return sb.ToString();
        }

        /// <inheritdoc/>
        protected override bool IsScriptFileReferenced(SyntaxNode root, string fileName)
        {
            // A new walker is created for each query, so no resolution state is carried over
            // between files.
            var visitor = new LoadDirectiveVisitor(this);
            return visitor.IsFileReferenced(root, fileName);
        }

        /// <inheritdoc/>
        protected override CompilationOptions GetCompilationOptions()
        {
            // Regular code needs no resolvers. Script code needs them so that #load and #r
            // directives can be resolved against the configured search paths and base directory.
            if (SourceKind == SourceCodeKind.Regular)
            {
                return new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary);
            }

            var srr = new ScriptSourceFileResolver(this, ScriptSearchPaths);
            var mrr = new ScriptReferenceResolver(
                AssemblySearchPaths,
                FrameworkPath,
                BaseDirectory);

            return new CSharpCompilationOptions(
                OutputKind.DynamicallyLinkedLibrary,
                sourceReferenceResolver: srr,
                metadataReferenceResolver: mrr);
        }

        /// <inheritdoc/>
        protected override ParseOptions GetParserOptions(string[] conditionals)
        {
            // Sets the parse kind from SourceKind so script syntax such as #load is recognised.
            // The preprocessor symbols come from the overridable hook below.
            return CSharpParseOptions.Default
                .WithKind(SourceKind)
                .WithPreprocessorSymbols(GetPreprocessorSymbols(conditionals));
        }

        /// <summary>
        /// Gets list of C# conditional compilation symbols for code parser.
        /// </summary>
        /// <param name="conditionals">List of conditionals that were passed as argument.</param>
        /// <returns>List of symbols.</returns>
        protected virtual IList<string> GetPreprocessorSymbols(string[]? conditionals)
        {
            // Passes the caller's array through unchanged. Subclasses can override this to add or
            // filter symbols.
            return conditionals!;
        }

        /// <inheritdoc/>
        protected override void HandleException(Exception exception)
        {
            // When no debugger is attached, every exception is dropped here and the method
            // returns.
            if (!Debugger.IsAttached)
                return;
            if (exception is FileNotFoundException fne)
            {
                string fileName = fne.FileName;
                // Assumes that a missing-file error for a features assembly means the optional
                // Features DLLs are absent. It shows a hint instead of throwing.
                if (fileName.ToLower().Contains(".features"))
                {
                    string m = exception.Message;
                    m += "\r\nPlease consider adding reference to Microsoft.CodeAnalysis.Features.dll and Microsoft.CodeAnalysis.CSharp.Features.dll to your project";
                    m += "\r\nor installing Veldevik.Studio.RoslynDependencies NuGet package.";
                    MessageBoxHandler.Show(m);
                    return;
                }
            }

            // Errors whose source is the Workspaces assembly get a similar hint message instead of
            // being rethrown.
            if (exception.Source == "Microsoft.CodeAnalysis.Workspaces")
            {
                string m = exception.Message;
                m += "\r\nPlease consider adding reference to Microsoft.CodeAnalysis.CSparp.Workspaces.dll to your project.";
                MessageBoxHandler.Show(m);
                return;
            }

            // Any other exception is rethrown, but only while debugging.
            throw exception;
        }

        /// <inheritdoc/>
        protected override MefHostServices GetRoslynCompositionHost()
        {
            if (compositionHost != null)
            {
                return compositionHost;
            }

            // Starts from Roslyn's default MEF assemblies. The two Features assemblies are added
            // if they can be loaded.
            IEnumerable<Assembly> ass = MefHostServices.DefaultAssemblies;
            try
            {
                ass = ass.Concat(new[]
                {
                    Assembly.Load("Microsoft.CodeAnalysis.Features"),
                    Assembly.Load("Microsoft.CodeAnalysis.CSharp.Features"),
                });
            }
            catch (Exception e)
            {
                // If loading fails and the exception is not rethrown, the host is built from the
                // default assemblies alone, and that reduced host is cached.
                HandleException(e);
            }

            compositionHost = MefHostServices.Create(ass);

            return compositionHost;
        }

        /// <summary>
        /// Walks syntax including structured trivia, which is required to reach #load directives.
        /// Those directives are trivia, not nodes.
        /// </summary>
        private class LoadDirectiveVisitor : CSharpSyntaxWalker
        {
            private IRoslynSolution solution;
            private ScriptSourceFileResolver sourceResolver;
            private IList<string> files = new List<string>();

            public LoadDirectiveVisitor(IRoslynSolution solution)
            : base(SyntaxWalkerDepth.StructuredTrivia)
            {
                this.solution = solution;
                this.sourceResolver = new ScriptSourceFileResolver(
                    this.solution, this.solution.ScriptSearchPaths);
            }

            public bool IsFileReferenced(SyntaxNode node, string fileName)
            {
                // Clears the results of any earlier walk before visiting, so only directives in
                // this root are counted.
                this.files.Clear();
                this.Visit(node);
                // Matches case-insensitively against resolved paths. The fileName argument must
                // therefore be in the same resolved form to match.
                return this.files.Contains(
                    fileName,
                    CaseInsensitiveComparison.Comparer);
            }

            public override void VisitLoadDirectiveTrivia(LoadDirectiveTriviaSyntax node)
            {
                // ValueText is the literal's content without quotes or escapes.
                var filename = node.File.ValueText;
                // Directives that cannot be resolved are skipped and never counted as references.
                if (this.ResolveFile(ref filename))
                {
                    this.files.Add(filename);
                }

                // Lets the base walker continue after recording the file.
                base.VisitLoadDirectiveTrivia(node);
            }

            private bool ResolveFile(ref string fileName)
            {
                // Resolves the path with no base file path, using only the resolver's search
                // paths. A null or empty result means the file was not found.
                var reference = this.sourceResolver.ResolveReference(fileName, null);
                if (!string.IsNullOrEmpty(reference))
                {
                    fileName = reference;
                    return true;
                }

                return false;
            }
        }
    }
}
