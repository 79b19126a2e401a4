/*
 * Provides resolvers for script compilation. ScriptReferenceResolver hands reference lookup to
 * Common.AssemblyReferenceResolver and compares instances by base directory and search paths.
 * ScriptSourceFileResolver reads source files through the base resolver, except for paths the
 * solution already holds as documents.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Collections.Immutable;

#nullable enable

using Microsoft.CodeAnalysis;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    internal class ScriptReferenceResolver : MetadataReferenceResolver
    {
        private string baseDirectory;
        private IList<string> searchPaths;
        private Common.AssemblyReferenceResolver resolver;

        public ScriptReferenceResolver(
            IList<string> searchPaths, string? frameworkPath, string? baseDirectory)
        {
            this.baseDirectory = baseDirectory!;
            this.searchPaths = searchPaths;

            resolver = new Common.AssemblyReferenceResolver(
                searchPaths, frameworkPath, baseDirectory);
        }

        public string BaseDirectory
        {
            get
            {
                return baseDirectory;
            }
        }

        public IList<string> SearchPaths
        {
            get
            {
                return searchPaths;
            }
        }

        /// <summary>
        /// The hash is built from the same two fields that Equals compares.
        /// </summary>
        public override int GetHashCode()
        {
            return ListExtension.CombineHash(
                baseDirectory.GetHashCode(), searchPaths.GetHashValues());
        }

        public override bool Equals(object? other)
        {
            if (other is not ScriptReferenceResolver resolver)
            {
                return false;
            }

            // The base directory is compared ignoring case; the search paths are compared in order
            // and case-sensitively.
            return string.Compare(resolver.BaseDirectory, BaseDirectory, ignoreCase: true) == 0 &&
                resolver.SearchPaths.EqualsTo(SearchPaths, ignoreCase: false);
        }

        public override ImmutableArray<PortableExecutableReference>
            ResolveReference(string reference, string? baseFilePath, MetadataReferenceProperties properties)
        {
            // Lookup includes the GAC. A null or empty name means unresolved, and an empty array
            // is returned.
            var name = resolver.ResolveReference(reference, baseFilePath, resolveFromGAC: true);

            if (!string.IsNullOrEmpty(name))
            {
                // The caller's requested properties are not passed on; each reference is created
                // as an assembly from the resolved file.
                return ImmutableArray.Create<PortableExecutableReference>(
                MetadataReference.CreateFromFile(name!, MetadataReferenceProperties.Assembly));
            }

            return ImmutableArray.Create<PortableExecutableReference>();
        }
    }

    internal class ScriptSourceFileResolver : SourceFileResolver
    {
        /// <summary>
        /// Consulted on each read to check whether a path is currently a document in the solution.
        /// </summary>
        private IRoslynSolution solution;

        public ScriptSourceFileResolver(
            IRoslynSolution solution,
            IEnumerable<string> searchPaths, string? baseDirectory = null) : base(searchPaths, baseDirectory)
        {
            this.solution = solution;
        }

        public override Stream? OpenRead(string resolvedPath)
        {
            // If the document is opened in the solution we return an empty memory stream to enforce that the code is compiled from the in-memory source. This prevents that the compiled code is still the old text.
            if (ParserConsts.ProcessEmbeddedScriptDocuments && solution.FindDocument(resolvedPath) != null)
            {
                return new MemoryStream();
            }

            // Paths not found as solution documents, or all paths when embedded script processing
            // is off, are read normally by the base resolver.
            return base.OpenRead(resolvedPath);
        }
    }
}
