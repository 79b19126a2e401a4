/*
 * Renders Roslyn symbols as display strings and supplies XML documentation for one assembly's
 * members. The extension methods pick a display format by symbol kind and either return Roslyn's
 * plain string or join per-part output with optional formatting and colors. The documentation
 * provider builds one DescriptionInfo per culture on first request and caches it under a lock.
 * Each DescriptionInfo finds the assembly's XML doc file, follows a redirect attribute if present,
 * and maps each member's name attribute to its inner XML. GetDocumentationForSymbol queries these
 * caches from the preferred culture, to the current culture, to the invariant culture.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using Veldevik.Common;
using Microsoft.CodeAnalysis;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Display and documentation helpers for Roslyn symbols, used by the provider-independent
    /// completion code.
    /// </summary>
    internal static class ISymbolExtensions
    {
        /// <summary>
        /// Backing field for SymbolFormat; null until the property is first read.
        /// </summary>
        private static SymbolDisplayFormat symbolFormat;

        /// <summary>
        /// Built on first read and reused afterwards; shows names qualified with containing types
        /// and namespaces, type parameters, member parameters with type, name, default value and
        /// ref/out/params, member and type keywords, and keywords such as int in place of
        /// System.Int32.
        /// </summary>
        public static SymbolDisplayFormat SymbolFormat
        {
            get
            {
                if (symbolFormat is null)
                {
                    symbolFormat = new SymbolDisplayFormat(
                        SymbolDisplayGlobalNamespaceStyle.Omitted,
                        SymbolDisplayTypeQualificationStyle.NameAndContainingTypesAndNamespaces,
                        SymbolDisplayGenericsOptions.IncludeTypeParameters,
                        SymbolDisplayMemberOptions.IncludeParameters |
                            SymbolDisplayMemberOptions.IncludeType |
                            SymbolDisplayMemberOptions.IncludeContainingType,
                        SymbolDisplayDelegateStyle.NameOnly,
                        SymbolDisplayExtensionMethodStyle.Default,
                        SymbolDisplayParameterOptions.IncludeDefaultValue |
                            SymbolDisplayParameterOptions.IncludeOptionalBrackets |
                            SymbolDisplayParameterOptions.IncludeName |
                            SymbolDisplayParameterOptions.IncludeParamsRefOut |
                            SymbolDisplayParameterOptions.IncludeType,
                        SymbolDisplayPropertyStyle.NameOnly,
                        SymbolDisplayLocalOptions.IncludeType,
                        SymbolDisplayKindOptions.IncludeMemberKeyword |
                            SymbolDisplayKindOptions.IncludeTypeKeyword,
                        SymbolDisplayMiscellaneousOptions.UseSpecialTypes);
                }

                return symbolFormat;
            }
        }

        /// <summary>
        /// Without formatting this is Roslyn's own string; with formatting each display part goes
        /// through a part-level ToDisplayString that takes the same flag and colors, and the
        /// results are joined in order.
        /// </summary>
        public static string ToDisplayString(
            this ISymbol symbol,
            SymbolDisplayFormat symbolFormat,
            bool useFormatting,
            Color[] colors)
        {
            if (!useFormatting)
                return symbol.ToDisplayString(symbolFormat);

            var sb = new StringBuilder();
            var symbolParts = symbol.ToDisplayParts(symbolFormat);
            foreach (var item in symbolParts)
            {
                sb.Append(item.ToDisplayString(useFormatting, colors));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Three cases: types drop UseSpecialTypes, so an int type shows as System.Int32;
        /// properties and methods use SymbolFormat unchanged; any other kind is prefixed with its
        /// SymbolKind name, e.g. a field shows as "(Field) Namespace.Type.count" with its type.
        /// </summary>
        public static string ToExtendedDisplayString(
            this ISymbol symbol)
        {
            if (symbol is ITypeSymbol)
            {
                return symbol.ToDisplayString(SymbolFormat
                    .WithMiscellaneousOptions(SymbolDisplayMiscellaneousOptions.None));
            }

            if (symbol is IPropertySymbol || symbol is IMethodSymbol)
                return symbol.ToDisplayString(SymbolFormat);

            return $"({symbol.Kind.ToString()}) {symbol.ToDisplayString(SymbolFormat)}";
        }

        /// <summary>
        /// Same case split as the unformatted overload, except that no kind prefix is added, so the
        /// last two branches produce the same output.
        /// </summary>
        public static string ToExtendedDisplayString(
            this ISymbol symbol,
            bool useFormatting,
            Color[] colors)
        {
            if (symbol is ITypeSymbol)
            {
                return symbol.ToDisplayString(SymbolFormat
                    .WithMiscellaneousOptions(
                        SymbolDisplayMiscellaneousOptions.None),
                        useFormatting,
                        colors);
            }

            if (symbol is IPropertySymbol || symbol is IMethodSymbol)
                return symbol.ToDisplayString(SymbolFormat, useFormatting, colors);

            return $"{symbol.ToDisplayString(SymbolFormat, useFormatting, colors)}";
        }

        /// <summary>
        /// An absent or empty XML comment yields DocumentationComment.Empty rather than null, so
        /// callers can use the result without a null check.
        /// </summary>
        public static DocumentationComment GetDocumentationComment(this ISymbol symbol, System.Globalization.CultureInfo preferredCulture = null, bool expandIncludes = false, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken))
        {
            var xml = symbol.GetDocumentationCommentXml(preferredCulture, expandIncludes, cancellationToken);
            if (!string.IsNullOrEmpty(xml))
                return DocumentationComment.FromXmlFragment(xml);

            return DocumentationComment.Empty;
        }
    }

    /// <summary>
    /// Documentation provider for a single assembly, identified by name, that reads the
    /// compiler-generated XML doc file for that assembly.
    /// </summary>
    public class RoslynDocumentationProvider :
        Microsoft.CodeAnalysis.DocumentationProvider
    {
        #region Fields

        /// <summary>
        /// Holds the documentation of one assembly for one culture; the whole XML file is located
        /// and parsed once, in the constructor.
        /// </summary>
        protected internal class DescriptionInfo
        {
            private System.Globalization.CultureInfo cultureInfo;

            private string assemblyName;

            private string assemblyPath;

            private string systemPath;

            private string customXMLDocPath;

            /// <summary>
            /// Ordered list of folders searched for the doc file; filled on first read of
            /// SystemPaths.
            /// </summary>
            private IList<string> systemPaths;

            /// <summary>
            /// Keyed by the member's documentation ID from its name attribute; the value is the
            /// member element's inner XML.
            /// </summary>
            private IDictionary<string, string> descriptions =
                new Dictionary<string, string>();

            /// <summary>
            /// All fields must be set before LoadDescriptions runs, because loading reads
            /// assemblyName, assemblyPath and customXMLDocPath, and SystemPaths reads systemPath
            /// and cultureInfo.
            /// </summary>
            public DescriptionInfo(
                System.Globalization.CultureInfo cultureInfo,
                string systemPath,
                string fullPath,
                string assemblyName,
                string customXMLDocPath)
            {
                this.cultureInfo = cultureInfo;
                this.assemblyName = assemblyName;
                this.systemPath = systemPath;
                this.customXMLDocPath = customXMLDocPath;
                assemblyPath = ResolveAssemblyPath(fullPath, assemblyName);

                LoadDescriptions();
            }

            public IDictionary<string, string> Descriptions => descriptions;

            /// <summary>
            /// Search order: the given system path (or the runtime folder holding the core
            /// library), its framework\ twin if it contains framework64\, the .NET Framework 4.8
            /// reference folder, then versioned reference-assembly folders under both Program Files
            /// roots.
            /// </summary>
            protected IList<string> SystemPaths
            {
                get
                {
                    if (systemPaths is null)
                    {
                        systemPaths = new List<string>();

                        // The trailing backslash matters because AddSystemPath builds localized
                        // folders by plain concatenation, path + locale.
                        var path = !string.IsNullOrEmpty(systemPath)
                            ? systemPath
                            : $@"{Path.GetDirectoryName(typeof(object)
                            .Assembly.Location)}\";

                        // Only the two-letter language is used, so de-DE and de-AT search the same
                        // de subfolders.
                        var locale = cultureInfo.TwoLetterISOLanguageName;
                        if (!string.IsNullOrEmpty(path))
                        {
                            AddSystemPath(path, locale);

                            // The match is case-insensitive, and when it matches, the copy with
                            // framework64\ replaced by framework\ is searched after the original.
                            if (path.IndexOf(
                                @"framework64\",
                                StringComparison.OrdinalIgnoreCase) >= 0)
                            {
                                AddSystemPath(
                                    path.Replace(
                                    @"framework64\",
                                    @"framework\"),
                                    locale);
                            }
                        }

                        AddFrameworkPath(locale);
                    }

                    return systemPaths;
                }
            }

            /// <summary>
            /// Tries the XML name in a subfolder named for the thread's UI language, then beside
            /// the file, then in an en subfolder; e.g. C:\lib\Foo.dll with UI language de tries
            /// C:\lib\de\Foo.xml, C:\lib\Foo.xml, C:\lib\en\Foo.xml, and returns null if none
            /// exist.
            /// </summary>
            public string LookupLocalizedXmlDoc(string fileName)
            {
                var xmlFile = Path.ChangeExtension(fileName, ".xml");
                var locale =
                    System.Threading.Thread.CurrentThread.CurrentUICulture
                    .TwoLetterISOLanguageName;
                var locFile = GetLocalizedName(xmlFile, locale);
                if (File.Exists(locFile))
                    return locFile;

                if (File.Exists(xmlFile))
                    return xmlFile;

                if (locale != "en")
                {
                    locFile = GetLocalizedName(xmlFile, "en");
                    if (File.Exists(locFile))
                        return locFile;
                }

                return null;
            }

            /// <summary>
            /// Expands %PROGRAMFILESDIR% to Program Files (x86) and %CORSYSDIR% to the runtime
            /// directory, each ending in a separator, resolves a relative result against the
            /// redirecting file's folder, and then applies the localized lookup.
            /// </summary>
            private string GetRedirectionTarget(string xmlFileName, string target)
            {
                var progFilesDir = Environment
                    .GetFolderPath(Environment.SpecialFolder.ProgramFilesX86);
                progFilesDir = AppendDirectorySeparator(progFilesDir);
                var corSysDir = RuntimeEnvironment.GetRuntimeDirectory();

                corSysDir = AppendDirectorySeparator(corSysDir);
                var expanded = target
                    .Replace("%PROGRAMFILESDIR%", progFilesDir)
                    .Replace("%CORSYSDIR%", corSysDir);

                if (!Path.IsPathRooted(expanded))
                {
                    expanded = Path.Combine(
                        Path.GetDirectoryName(xmlFileName),
                        expanded);
                }

                return LookupLocalizedXmlDoc(expanded);
            }

            /// <summary>
            /// Leaves a path that already ends in either slash unchanged, so expanded placeholders
            /// never gain a doubled separator.
            /// </summary>
            private string AppendDirectorySeparator(string dir)
            {
                if (dir.EndsWith("\\", StringComparison.Ordinal)
                    || dir.EndsWith("/", StringComparison.Ordinal))
                {
                    return dir;
                }

                return dir + Path.DirectorySeparatorChar;
            }

            /// <summary>
            /// Inserts the language as the last folder, e.g. C:\lib\Foo.xml with de gives
            /// C:\lib\de\Foo.xml.
            /// </summary>
            private string GetLocalizedName(string fileName, string language)
            {
                var path = Path.GetDirectoryName(fileName);
                path = Path.Combine(path, language);
                path = Path.Combine(path, Path.GetFileName(fileName));
                return path;
            }

            private void AddFrameworkPath(string locale)
            {
                // Only added when the resolver returns a path that exists on disk.
                var dotNetRefPath = AssemblyReferenceResolver
                    .GetPathToDotNetFrameworkReferenceAssemblies(
                        TargetNETFrameworkVersion.Framework48);

                if (!string.IsNullOrEmpty(dotNetRefPath)
                    && Directory.Exists(dotNetRefPath))
                {
                    AddSystemPath(dotNetRefPath, locale);
                }

                var progFiles =
                    Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                var refAssems =
                    Path.Combine(
                        progFiles,
                        "Reference Assemblies\\Microsoft\\Framework\\.NETFramework\\");

                AddSystemPaths(refAssems, locale);

                progFiles = Environment
                    .GetFolderPath(Environment.SpecialFolder.ProgramFilesX86);
                refAssems =
                    Path.Combine(
                        progFiles,
                        "Reference Assemblies\\Microsoft\\Framework\\.NETFramework\\");

                AddSystemPaths(refAssems, locale);
            }

            /// <summary>
            /// Version folders probed under each reference-assemblies root, in this order.
            /// </summary>
            private static readonly string[] netFrameworkVersions =
                ["v4.5", "v4.5.1", "v4.5.2", "v4.6", "v4.6.1", "v4.6.2",
                "v4.7.1", "v4.7.2"];

            /// <summary>
            /// Each candidate gets a trailing backslash so AddSystemPath can append the locale
            /// directly.
            /// </summary>
            private void AddSystemPaths(string path, string locale)
            {
                foreach (var ver in netFrameworkVersions)
                    AddSystemPath(Path.Combine(path, ver + "\\"), locale);
            }

            /// <summary>
            /// Adds nothing for a missing folder; for an existing one, e.g. C:\ref\v4.6\ with
            /// locale de, it adds C:\ref\v4.6\de and C:\ref\v4.6\en if they exist, then
            /// C:\ref\v4.6\, so localized copies win the first-match search in LoadDescriptions.
            /// </summary>
            private void AddSystemPath(string path, string locale)
            {
                // The duplicate check compares exact strings and only against the root, so the
                // same folder spelled differently can be added twice.
                if (systemPaths.Contains(path))
                    return;

                var dirInfo = new DirectoryInfo(path);
                var dirExists = dirInfo.Exists;

                if (dirExists)
                {
                    if (!string.IsNullOrEmpty(locale))
                    {
                        dirInfo = new DirectoryInfo(path + locale);
                        if (dirInfo.Exists)
                            systemPaths.Add(path + locale);

                        // Skips the en fallback when the locale already is en, case-insensitively,
                        // to avoid adding that folder twice.
                        if (string.Compare(locale, "en", true) != 0)
                        {
                            dirInfo = new DirectoryInfo(path + "en");
                            if (dirInfo.Exists)
                                systemPaths.Add(path + "en");
                        }
                    }

                    systemPaths.Add(path);
                }
            }

            /// <summary>
            /// Depth-first, pre-order search that can return the starting node itself; gives the
            /// first match or null.
            /// </summary>
            private XmlNode GetNodeByName(XmlNode node, string nodeName)
            {
                if (node != null)
                {
                    var result = node.Name == nodeName ? node : null;

                    if (!(result is null))
                        return result;

                    if (node.HasChildNodes)
                    {
                        foreach (XmlNode childNode in node.ChildNodes)
                        {
                            result = GetNodeByName(childNode, nodeName);
                            if (!(result is null))
                                return result;
                        }
                    }
                }

                return null;
            }

            /// <summary>
            /// Returns the value of the name attribute, or an empty string when there is none.
            /// </summary>
            private string GetNodeName(XmlNode node)
            {
                if (node.Attributes is not null)
                {
                    foreach (XmlAttribute attr in node.Attributes)
                    {
                        if (attr.Name == "name")
                            return attr.InnerText;
                    }
                }

                return string.Empty;
            }

            /// <summary>
            /// Prefers the folder of an existing fullPath (no trailing separator); otherwise uses
            /// the folder of a loaded assembly whose simple name matches case-insensitively;
            /// otherwise an empty string, which makes relative doc names resolve as plain relative
            /// paths.
            /// </summary>
            private string ResolveAssemblyPath(string fullPath, string assemblyName)
            {
                if (!string.IsNullOrEmpty(fullPath) && new FileInfo(fullPath).Exists)
                    return Path.GetDirectoryName(fullPath);

                foreach (var assembly
                    in System.AppDomain.CurrentDomain.GetAssemblies())
                {
                    var name = assembly.GetName();
                    if (name != null && string.Compare(name.Name, assemblyName, true) == 0)
                        return $@"{Path.GetDirectoryName(assembly.Location)}\";
                }

                return string.Empty;
            }

            /// <summary>
            /// The redirect check must run before parsing members because it may replace the
            /// document's content with the target file.
            /// </summary>
            private void LoadXmlFile(string fileName)
            {
                var doc = new XmlDocument();
                doc.Load(fileName);

                CheckRedirect(fileName, doc);

                LoadXmlDoc(doc);
            }

            /// <summary>
            /// Looks only at the first doc element and matches the redirect attribute
            /// case-insensitively; if the target cannot be found, the original document is kept as
            /// loaded.
            /// </summary>
            private void CheckRedirect(string fileName, XmlDocument doc)
            {
                var docNode = GetNodeByName(doc, "doc");

                if (docNode != null && docNode.Attributes != null)
                {
                    foreach (XmlAttribute attr in docNode.Attributes)
                    {
                        if (string.Compare(attr.Name, "redirect", true) == 0)
                        {
                            var externalXml = GetRedirectionTarget(fileName, attr.Value);
                            if (string.IsNullOrEmpty(externalXml))
                                break;

                            doc.Load(externalXml);
                            return;
                        }
                    }
                }
            }

            /// <summary>
            /// Reads each direct child of the first members node; a repeated name overwrites the
            /// earlier entry, and nodes without a name attribute all share the empty-string key.
            /// </summary>
            private void LoadXmlDoc(XmlDocument doc)
            {
                var membersNode = GetNodeByName(doc, "members");

                if (membersNode != null)
                {
                    var member = membersNode.FirstChild;

                    while (member != null)
                    {
                        var nodeName = GetNodeName(member);

                        descriptions[nodeName] = member.InnerXml;

                        member = member.NextSibling;
                    }
                }
            }

            /// <summary>
            /// Derives the doc file name: Foo.dll or Foo.exe gives Foo.xml, while Foo or Foo.Core
            /// gives Foo.xml or Foo.Core.xml by appending. It then looks beside the assembly, then
            /// in the custom folder, then in each SystemPaths entry, and loads the first match.
            /// </summary>
            private void LoadDescriptions()
            {
                try
                {
                    var doc = string.Empty;

                    var ext = Path.GetExtension(assemblyName);
                    if (string.Compare(ext, ".dll", true) == 0
                        || string.Compare(ext, ".exe", true) == 0)
                    {
                        doc = Path.ChangeExtension(assemblyName, "xml");
                    }
                    else
                    {
                        doc = assemblyName + ".xml";
                    }

                    // A rooted doc name is used as-is; otherwise it is combined with the resolved
                    // assembly folder.
                    var fileInfo = new FileInfo(
                        Path.IsPathRooted(doc) ? doc : Path.Combine(assemblyPath, doc));

                    if (!fileInfo.Exists)
                    {
                        var fileName = Path.GetFileName(doc);

                        if (!string.IsNullOrEmpty(customXMLDocPath))
                        {
                            fileInfo = new FileInfo(
                                Path.Combine(customXMLDocPath, fileName));

                            if (fileInfo.Exists)
                            {
                                LoadXmlFile(fileInfo.FullName);
                                return;
                            }
                        }

                        // Reading SystemPaths here is what builds the folder list, so it is only
                        // computed when the file is not found earlier.
                        foreach (var rootDocPath in SystemPaths)
                        {
                            fileInfo = new FileInfo(Path.Combine(rootDocPath, fileName));
                            if (fileInfo.Exists)
                            {
                                LoadXmlFile(fileInfo.FullName);
                                break;
                            }
                        }
                    }
                    else
                    {
                        LoadXmlFile(fileInfo.FullName);
                    }
                }
                catch
                {
                }
            }
        }
        private string assemblyName;
        private string fullPath;
        private string systemPath;
        private string customXMLDocPath;
        /// <summary>
        /// One DescriptionInfo per culture, keyed with CultureInfo equality; also the lock object
        /// for LoadDescriptions.
        /// </summary>
        private IDictionary<System.Globalization.CultureInfo, DescriptionInfo> descriptions =
            new Dictionary<System.Globalization.CultureInfo, DescriptionInfo>();

        #endregion

        #region Constructors

        /// <summary>
        /// Only stores the settings; no file is read until the first documentation lookup.
        /// </summary>
        public RoslynDocumentationProvider(string systemPath, string fullPath, string assemblyName, string customXMLDocPath)
        {
            this.fullPath      = fullPath;
            this.systemPath    = systemPath;
            this.assemblyName  = assemblyName;
            this.customXMLDocPath = customXMLDocPath;
        }

        #endregion

        #region Properties

        public string AssemblyName => assemblyName;

        public string FullPath => fullPath;

        public string SystemPath => systemPath;

        public string CustomXMLDocPath => customXMLDocPath;

        #endregion

        /// <summary>
        /// Hashing and equality use only the assembly name, ordinal and case-sensitive, so
        /// providers with the same name but different paths are treated as equal.
        /// </summary>
        public override int GetHashCode()
        {
            return assemblyName.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            return obj is RoslynDocumentationProvider provider && assemblyName.Equals(provider.AssemblyName);
        }

        /// <summary>
        /// Builds or reuses the culture's DescriptionInfo and returns the stored inner XML, or null
        /// when the ID is absent.
        /// </summary>
        protected string FindDescription(string documentationMemberID, System.Globalization.CultureInfo cultureInfo)
        {
            var di = LoadDescriptions(cultureInfo);

            if (!di.Descriptions.TryGetValue(documentationMemberID, out var result))
                return null;

            return result;
        }

        /// <summary>
        /// Tries the preferred culture, then the current culture, then the invariant culture. For
        /// example, with preferred de-DE and current en-US, all three are tried in that order. A
        /// null preferred culture starts at the current culture. The != checks compare references,
        /// but the cache's key equality still reuses an already loaded culture.
        /// </summary>
        protected override string GetDocumentationForSymbol(string documentationMemberID, System.Globalization.CultureInfo preferredCulture, System.Threading.CancellationToken cancellationToken)
        {
            var result = string.Empty;

            if (preferredCulture != null)
            {
                result = FindDescription(documentationMemberID, preferredCulture);
                if (!string.IsNullOrEmpty(result))
                    return result;
            }

            if (preferredCulture != System.Globalization.CultureInfo.CurrentCulture)
            {
                result = FindDescription(
                    documentationMemberID,
                    System.Globalization.CultureInfo.CurrentCulture);

                if (!string.IsNullOrEmpty(result))
                    return result;
            }

            if (System.Globalization.CultureInfo.CurrentCulture != System.Globalization.CultureInfo.InvariantCulture)
            {
                result = FindDescription(
                    documentationMemberID,
                    System.Globalization.CultureInfo.InvariantCulture);

                if (!string.IsNullOrEmpty(result))
                    return result;
            }

            // Null, not an empty string, tells the caller that no culture had documentation for
            // this ID.
            return null;
        }

        /// <summary>
        /// Construction, including all file I/O, happens inside the lock, so concurrent callers
        /// wait and each culture is built at most once. A load that found nothing or failed is
        /// cached as empty and is not retried.
        /// </summary>
        private DescriptionInfo LoadDescriptions(System.Globalization.CultureInfo cultureInfo)
        {
            lock (descriptions)
            {
                if (descriptions.ContainsKey(cultureInfo))
                {
                    return descriptions[cultureInfo];
                }

                var result = new DescriptionInfo(
                    cultureInfo,
                    systemPath,
                    fullPath,
                    assemblyName,
                    customXMLDocPath);

                descriptions.Add(cultureInfo, result);
                return result;
            }
        }
    }
}
