/*
 * Provides the Visual Basic flavour of a Roslyn-backed solution: it builds VB project info,
 * compilation options and parse options, and shares one MEF host across all instances. Adding a
 * project runs CreateProjectInfo, adds the project, then RegisterDefaultNamespaces, which goes
 * through RegisterNamespaces to swap in new compilation options carrying global imports.
 * Conditional strings become typed preprocessor symbols through GetPreprocessorSymbols and
 * ParseValue. Regular and script source kinds differ in the options built, and scripts get
 * resolvers for sources and metadata. The nested walker decides whether a script file is
 * referenced by resolving the paths of ExternalSource directives in a syntax tree.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Reflection;
using Veldevik.Common;
using Veldevik.Common.DotNet.DefaultAssemblies;
using Veldevik.Common.DotNet.Projects;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Host;
using Microsoft.CodeAnalysis.Host.Mef;
using Microsoft.CodeAnalysis.VisualBasic;
using Microsoft.CodeAnalysis.VisualBasic.Syntax;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Represents the Visual Basic code solution.
    /// </summary>
    public class VbSolution : RoslynSolution
    {
        /// <summary>
        /// Static, so every VbSolution shares one host, built on the first GetRoslynCompositionHost
        /// call and reused afterwards.
        /// </summary>
        private static MefHostServices? compositionHost;
        /// <summary>
        /// Lazily created on first read of DefaultSolution and then reused; the script variant
        /// below works the same way for SourceCodeKind.Script.
        /// </summary>
        private static VbSolution? defaultSolution;
        private static VbSolution? defaultScriptSolution;

        /// <summary>
        /// Initializes a new instance of the <see cref="VbSolution"/> class.
        /// </summary>
        public VbSolution(SourceCodeKind sourceKind = SourceCodeKind.Regular)
            : base(sourceKind)
        {
        }

        /// <summary>
        /// Gets instance of the default <see cref="VbSolution"/>.
        /// </summary>
        public static VbSolution DefaultSolution
        {
            get
            {
                defaultSolution ??= new VbSolution(SourceCodeKind.Regular);
                return defaultSolution;
            }
        }

        /// <summary>
        /// Gets instance of the default script <see cref="VbSolution"/>.
        /// </summary>
        public static VbSolution DefaultScriptSolution
        {
            get
            {
                defaultScriptSolution ??= new VbSolution(SourceCodeKind.Script);
                return defaultScriptSolution;
            }
        }

        /// <inheritdoc/>
        public override bool RegisterNamespaces(string[] nameSpaces, ProjectId? projectId = default, string? rootNamespace = null)
        {
            // The base implementation runs first; the project lookup and the option swap below
            // happen only afterwards.
            base.RegisterNamespaces(nameSpaces, projectId, rootNamespace);
            var project = GetProjectOrDefault(projectId);
            // Returns false without changing anything when no project is found for the given id.
            if (project == null)
                return false;
            // Replaces the project's compilation options as a whole, so the global imports become
            // exactly this call's nameSpaces rather than being added to earlier ones.
            ApplySolutionChanges((s) =>
            {
                return s.WithProjectCompilationOptions(project.Id, new VisualBasicCompilationOptions(
                    OutputKind.DynamicallyLinkedLibrary,
                    scriptClassName: "Script",
                    globalImports: GetGlobalImports(nameSpaces),
                    checkOverflow: true,
                    concurrentBuild: true,
                    parseOptions: GetParserOptions(GetConditionals(projectId)) as VisualBasicParseOptions,
                    rootNamespace: rootNamespace));
            });
            // Update runs after the changed solution has been applied.
            Update();
            return true;
        }

        /// <inheritdoc/>
        public override ProjectInfo CreateProjectInfo(string projectName, string? projectPath)
        {
            // With no solution yet, callers get null despite the non-nullable return type.
            if (Solution == null)
                return null!;

            // A fresh id on each call means two projects with the same name stay distinct.
            var projectId = ProjectId.CreateNewId(null);
            var version = VersionStamp.Default;
            string name = projectName;
            string assemblyName = projectName;
            string language = LanguageNames.VisualBasic;
            string filePath = projectPath!;

            var opt = GetParserOptions(Conditionals);
            var compilationOptions = GetCompilationOptions();
            var parseOptions = opt!;
            // A non-null ScriptGlobalsType makes the project a submission and is passed as its
            // host object type.
            var gType = ScriptGlobalsType;
            var info = ProjectInfo.Create(
                projectId,
                version,
                name,
                assemblyName,
                language,
                filePath: filePath,
                compilationOptions: compilationOptions,
                parseOptions: parseOptions,
                isSubmission: ScriptGlobalsType != null,
                hostObjectType: gType);
            return info;
        }

        /// <inheritdoc/>
        public override ProjectId AddProject(string projectName, string? projectPath)
        {
            if (Solution == null)
                return null!;
            // The order matters: the project must exist before RegisterDefaultNamespaces, because
            // RegisterNamespaces looks the project up by id and returns false when it cannot be
            // found.
            var info = CreateProjectInfo(projectName, projectPath);
            var projectId = AddProject(info);
            RegisterDefaultNamespaces(projectId);
            return projectId;
        }

        /// <inheritdoc/>
        public override ProjectId CreateDefaultProject()
        {
            return AddProject("VbProject", null);
        }

        /// <summary>
        /// Registers default namespaces for the given <paramref name="projectId"/>.
        /// </summary>
        /// <param name="projectId">The ID of the project.</param>
        protected virtual void RegisterDefaultNamespaces(ProjectId projectId)
        {
            // Each entry is turned into a global import by GetGlobalImports.
            RegisterNamespaces(
                new string[] { "Microsoft.VisualBasic" , "Microsoft.VisualBasic.VBMath" }, projectId);
        }

        /// <inheritdoc/>
        protected override string GetLanguage()
        {
            return LanguageNames.VisualBasic;
        }

        /// <inheritdoc/>
        protected override string[] GetDefaultAssemblies(
            TechnologyEnvironment technology,
            TargetFramework targetFramework,
            IDefaultAssembliesProvider? defaultAssembliesProvider = null)
        {
            // If any base assembly contains "Microsoft.VisualBasic.dll" in any casing, the list
            // comes back unchanged. Otherwise the name "Microsoft.VisualBasic" is appended, so the
            // runtime library is never listed twice.
            var values = base.GetDefaultAssemblies(technology, targetFramework, defaultAssembliesProvider);
            foreach (var value in values)
            {
                if (value.IndexOf("Microsoft.VisualBasic.dll", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return values;
                }
            }

            return values.Concat(new[] { "Microsoft.VisualBasic" }).ToArray();
        }

        /// <inheritdoc/>
        protected override CompilationOptions GetCompilationOptions()
        {
            // Regular code gets plain options with no imports and no resolvers. Script code also
            // gets source and metadata resolvers and explicit Option Strict Off, Infer On,
            // Explicit On and Compare Binary settings.
            if (SourceKind == SourceCodeKind.Regular)
            {
                return new VisualBasicCompilationOptions(
                    OutputKind.DynamicallyLinkedLibrary,
                    scriptClassName: "Script",
                    globalImports: null,
                    checkOverflow: true,
                    concurrentBuild: true,
                    parseOptions: GetParserOptions(Conditionals) as VisualBasicParseOptions);
            }

            // Assumes ScriptSearchPaths is set for script solutions; the same resolver type backs
            // LoadDirectiveVisitor.
            var scriptSourceFileResolver = new ScriptSourceFileResolver(this, ScriptSearchPaths!);

            var scriptReferenceResolver = new ScriptReferenceResolver(
                AssemblySearchPaths!,
                FrameworkPath,
                BaseDirectory);

            return new VisualBasicCompilationOptions(
                outputKind: OutputKind.DynamicallyLinkedLibrary,
                scriptClassName: "Script",
                sourceReferenceResolver: scriptSourceFileResolver,
                metadataReferenceResolver: scriptReferenceResolver,
                checkOverflow: true,
                concurrentBuild: true,
                parseOptions: GetParserOptions(Conditionals) as VisualBasicParseOptions,
                optionStrict: OptionStrict.Off,
                optionInfer: true,
                optionExplicit: true,
                optionCompareText: false);
        }

        /// <inheritdoc/>
        protected override bool IsScriptFileReferenced(SyntaxNode root, string fileName)
        {
            var visitor = new LoadDirectiveVisitor(this);
            return visitor.IsFileReferenced(root, fileName);
        }

        /// <inheritdoc/>
        protected override ParseOptions GetParserOptions(string[]? conditionals)
        {
            // The kind follows SourceKind, so a script solution parses script syntax, and the
            // conditionals become preprocessor symbols.
            return VisualBasicParseOptions.Default
                .WithKind(SourceKind)
                .WithPreprocessorSymbols(GetPreprocessorSymbols(conditionals));
        }

        /// <summary>
        /// Gets preprocessor symbols generated from the given conditional parameters values
        /// specified when solution runs code.
        /// </summary>
        protected IList<KeyValuePair<string, object>> GetPreprocessorSymbols(string[]? conditionals)
        {
            // A null array yields an empty list, so there are no symbols rather than an error.
            IList<KeyValuePair<string, object>> symbols = new List<KeyValuePair<string, object>>();
            if (conditionals != null)
            {
                foreach (string conditional in conditionals)
                {
                    // Splits at the first '='. For example, "DEBUG=true" gives ("DEBUG", true),
                    // "VERSION=2" gives ("VERSION", 2), and "X=a=b" gives ("X", "a=b") as a
                    // string.
                    int eq = conditional.IndexOf('=');
                    if (eq >= 0)
                    {
                        symbols.Add(
                            new KeyValuePair<string, object>(
                            conditional.Substring(0, eq), ParseValue(conditional.Substring(eq + 1))));
                    }
                    else
                    {
                        // A bare name such as "TRACE" becomes ("TRACE", -1).
                        symbols.Add(new KeyValuePair<string, object>(conditional, -1));
                    }
                }
            }

            return symbols;
        }

        /// <summary>
        /// Parses value from string, preserving value type.
        /// </summary>
        /// <returns>
        /// bool values are converted to <see cref="bool"/>, integer numbers are converted
        /// to <see cref="int"/>, floating point numbers are converted to <see cref="double"/>
        /// and all other string identifiers are passed as they are.
        /// </returns>
        protected object ParseValue(string value)
        {
            // bool?
            if (bool.TryParse(value, out bool b))
            {
                // The checks run in order bool, int, double. So "1" becomes int 1, not double, and
                // "1.5" falls through to double. "3000000000" overflows int and ends up as the
                // double 3E9. Text that fails all three, such as "abc", is returned as the string
                // itself.
                return b;
            }

            // int?
            if (int.TryParse(value, out int i))
            {
                return i;
            }

            // float?
            if (double.TryParse(value, out double dbl))
            {
                return dbl;
            }

            return value;
        }

        /// <inheritdoc/>
        protected override void HandleException(Exception exception)
        {
            // Without a debugger attached, every exception passed here is swallowed and the caller
            // just continues.
            if (!System.Diagnostics.Debugger.IsAttached)
                return;
            if (exception is FileNotFoundException)
            {
                // A missing file whose name contains ".features" points to the Roslyn Features
                // assemblies, so the user is told which references to add instead of seeing the
                // exception.
                var msg = ((FileNotFoundException)exception).FileName;
                if (msg.ToLower().Contains(".features"))
                {
                    var message = exception.Message;
                    message += "\r\nPlease consider adding reference to Microsoft.CodeAnalysis.Features.dll and Microsoft.CodeAnalysis.VisualBasic.Features.dll to your project";
                    message += "\r\nor installing Veldevik.Studio.RoslynDependencies NuGet package.";
                    MessageBoxHandler.Show(message);
                    return;
                }
            }

            // Failures raised from the Workspaces assembly get a similar hint about the VB
            // workspaces reference.
            if (exception.Source == "Microsoft.CodeAnalysis.Workspaces")
            {
                var message = exception.Message;
                message += "\r\nPlease consider adding reference to Microsoft.CodeAnalysis.VisualBasic.Workspaces.dll to your project.";
                MessageBoxHandler.Show(message);
                return;
            }

            // Any other exception is rethrown, but only while a debugger is attached.
            throw exception;
        }

        /// <inheritdoc/>
        protected override MefHostServices? GetRoslynCompositionHost()
        {
            // A cached host short-circuits, so the assemblies are loaded at most once per process
            // after a successful build.
            if (compositionHost is not null)
                return compositionHost;
            IEnumerable<System.Reflection.Assembly>? csharpAssemblies = MefHostServices.DefaultAssemblies;
#pragma warning disable CA1031
            try
            {
                // The array is built eagerly, so any Assembly.Load failure is raised inside this
                // try block and not later when the Concat sequence is enumerated.
                csharpAssemblies = csharpAssemblies.Concat(new System.Reflection.Assembly[]
                {
                    System.Reflection.Assembly.Load("Microsoft.CodeAnalysis.Features"),
                    System.Reflection.Assembly.Load("Microsoft.CodeAnalysis.VisualBasic.Features"),
                });
            }
            catch (Exception e)
            {
                // If HandleException returns, csharpAssemblies keeps only the default assemblies
                // and the host is built without Features support. If it rethrows, compositionHost
                // stays null and the next call tries again.
                HandleException(e);
            }
            compositionHost = MefHostServices.Create(csharpAssemblies);
            return compositionHost;
#pragma warning restore CA1031
        }

        /// <summary>
        /// Returns null for a null or empty array, which leaves the options without global imports;
        /// otherwise each name is parsed with GlobalImport.Parse in order.
        /// </summary>
        private IList<GlobalImport>? GetGlobalImports(string[] namespaces)
        {
            if (namespaces == null || namespaces.Length == 0)
                return null;
            IList<GlobalImport> result = new List<GlobalImport>();
            foreach (var nameSpace in namespaces)
            {
                result.Add(GlobalImport.Parse(nameSpace));
            }

            return result;
        }

        /// <summary>
        /// Represents a visitor that allows seeking a set of loaded documents.
        /// </summary>
        private class LoadDirectiveVisitor : VisualBasicSyntaxWalker
        {
            /// <summary>
            /// Collects the resolved paths seen during one walk; it is cleared at the start of each
            /// IsFileReferenced call.
            /// </summary>
            private IList<string> files = new List<string>();
            private IRoslynSolution solution;
            private ScriptSourceFileResolver sourceResolver;

            /// <summary>
            /// Initializes a new instance of the <see cref="LoadDirectiveVisitor"/> class.
            /// </summary>
            public LoadDirectiveVisitor(IRoslynSolution solution)
                : base(SyntaxWalkerDepth.StructuredTrivia)
            {
                // The resolver uses the solution's script search paths, the same ones used in
                // GetCompilationOptions for scripts, so the paths found here match what the
                // compiler would resolve.
                this.solution = solution;
                this.sourceResolver = new ScriptSourceFileResolver(
                    solution,
                    solution.ScriptSearchPaths!);
            }

            /// <summary>
            /// Determines if a specified file is loaded.
            /// </summary>
            public bool IsFileReferenced(SyntaxNode node, string fileName)
            {
                // The list is reset before the walk so results from an earlier call never count.
                // The match is case-insensitive against resolved paths, so fileName must be in
                // resolved form.
                files.Clear();
                Visit(node);

                return files.Contains(fileName, CaseInsensitiveComparison.Comparer);
            }

            /// <inheritdoc/>
            public override void VisitExternalSourceDirectiveTrivia(ExternalSourceDirectiveTriviaSyntax node)
            {
                // the file path may contain directory alias - resolve it.
                var filePath = node.ExternalSource.ValueText;

                // Only directives whose path the resolver can turn into a non-empty result are
                // recorded; unresolvable paths are dropped silently.
                if (ResolveFile(ref filePath))
                {
                    files.Add(filePath);
                }

                // The base call keeps the walk going into this directive's children.
                base.VisitExternalSourceDirectiveTrivia(node);
            }

            /// <summary>
            /// Overwrites fileName only on success and leaves it untouched when resolution yields
            /// null or empty.
            /// </summary>
            private bool ResolveFile(ref string fileName)
            {
                var resolvedFileName = sourceResolver.ResolveReference(fileName, null);
                if (!string.IsNullOrEmpty(resolvedFileName))
                {
                    fileName = resolvedFileName;
                    return true;
                }

                return false;
            }
        }
    }
}
