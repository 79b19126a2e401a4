/*
 * Computes a smart-indent column for a line by calling the C# or Visual Basic indentation service
 * from the Roslyn workspaces assemblies through reflection, matching every type and member by
 * name. IndentationProvider keeps one PerLanguageIndentationProvider per language name in a static
 * dictionary and creates it on first request. Each per-language provider, when constructed, finds
 * the service type, its GetIndentation method and whatever option and document types that method's
 * parameters call for. GetIndent then builds matching arguments, invokes the method and reads
 * Offset, or the column of BasePosition when Offset is zero, from the result. A return of -1 means
 * no service or no usable result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Formatting;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// A wrapper class for getting indent for the line in a document.
    /// <seealso cref="IIndentationProvider.GetIndent(Microsoft.CodeAnalysis.Document, int, CancellationToken)"/>.
    /// </summary>
    public class IndentationProvider : IIndentationProvider
    {
        /// <summary>
        /// Shared by all instances and keyed by Project.Language. Entries are never removed, so a
        /// provider whose load failed stays cached and keeps answering -1 instead of being rebuilt.
        /// </summary>
        private static IDictionary<string, PerLanguageIndentationProvider>
            providers = new Dictionary<string, PerLanguageIndentationProvider>();

        /// <summary>
        /// Retrieves the smart indent for the given line.
        /// </summary>
        /// <param name="document">The document for which to retrieve the indentation.</param>
        /// <param name="line">The line in the document for which to retrieve the indentation.</param>
        /// <param name="useSpaces">Indicates whether the spaces are used instead of tabs.</param>
        /// <param name="spacesInTab">Number of spaces in tab.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        /// <returns>
        /// The indentation for the line.
        /// </returns>
        public int GetIndent(Document document, int line, bool useSpaces, int spacesInTab, CancellationToken cancellationToken)
        {
            var language = document.Project.Language;
            // The provider for this language is built and cached on the first call. Languages
            // without a loadable service still get a provider, which then returns -1 itself.
            var provider = LoadProvider(language);
            if (provider != null)
            {
                return provider.GetIndent(document, line, useSpaces, spacesInTab, cancellationToken);
            }

            return -1;
        }

        /// <summary>
        /// Retrieves the smart indent for the given line.
        /// </summary>
        /// <param name="document">The document for which to retrieve the indentation.</param>
        /// <param name="line">The line in the document for which to retrieve the indentation.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        /// <returns>
        /// The indentation for the line.
        /// </returns>
        public int GetIndent(Document document, int line, CancellationToken cancellationToken)
        {
            // Four spaces per indent using spaces is the one combination that
            // GetOrCreateIndentationOptions serves from its cached default options object.
            const int DefaultSpacesInTabs = 4;
            const bool DefaultUseSpaces = true;

            return GetIndent(document, line, DefaultUseSpaces, DefaultSpacesInTabs, cancellationToken);
        }

        private static PerLanguageIndentationProvider LoadProvider(string language)
        {
            PerLanguageIndentationProvider result;
            // The lock makes concurrent first calls for one language construct only one provider.
            // The constructor, with its assembly loading, runs inside the lock.
            lock (providers)
            {
                if (!providers.TryGetValue(language, out result))
                {
                    result = new PerLanguageIndentationProvider(language);
                    providers[language] = result;
                }
            }

            return result;
        }

        /// <summary>
        /// Holds the reflected service, its GetIndentation method and the helper types that method
        /// needs for one language. Everything is resolved once, in the constructor.
        /// </summary>
        internal class PerLanguageIndentationProvider
        {
            /// <summary>
            /// The service instance and its GetIndentation method. If either stays null because
            /// loading stopped early, GetIndent returns -1.
            /// </summary>
            private object? indentationService;
            private MethodInfo? indentationMethod;
            private Type? indentationOptionsType;
            private Type? lineFormattingOptionsType;
            private Type? syntaxFormattingOptionsType;
            private Type? parsedDocumentType;
            /// <summary>
            /// Set by LoadHelperClasses from GetIndentation's parameter list. They record whether
            /// parameter 0 is a ParsedDocument and parameter 2 is an IndentationOptions, and so
            /// decide what GetIndent passes in those slots.
            /// </summary>
            private bool getIndentationTakesIndentationOptionsParameter;
            private bool getIndentationTakesSmartDocumentParameter;
            /// <summary>
            /// Options built once with library defaults and reused for the four-spaces case.
            /// </summary>
            private object? defaultIndentationOptions;

            public PerLanguageIndentationProvider(string language)
            {
                // Only C# and Visual Basic load a service, and their bool results are ignored. A
                // load that stops partway leaves indentationService or indentationMethod null,
                // which makes GetIndent return -1.
                switch (language)
                {
                    case LanguageNames.CSharp:
                        LoadCSService();
                        return;
                    case LanguageNames.VisualBasic:
                        LoadVBService();
                        return;
                    default:
                        return;
                }
            }

            public int GetIndent(Document document, int line, bool useSpaces, int spacesInTab, CancellationToken cancellationToken)
            {
                if (indentationService is null || indentationMethod is null)
                {
                    return -1;
                }

                // The first argument is a ParsedDocument built synchronously from the document
                // when the method expects one; otherwise it is the Document itself.
                var parsedDocument = getIndentationTakesSmartDocumentParameter
                    ? CreateParsedDocument(document, cancellationToken)
                    : (object)document;
                // The third argument is either an IndentationOptions object or, for a method
                // without that parameter, the IndentStyle.Smart value.
                var indentationOptions = getIndentationTakesIndentationOptionsParameter
                    ? GetOrCreateIndentationOptions(useSpaces, spacesInTab)
                    : FormattingOptions.IndentStyle.Smart;

                // Arguments are passed in the order document, line, options, token. Exceptions
                // thrown by the invoked method are not caught here and reach the caller wrapped in
                // TargetInvocationException.
                var result = indentationMethod.Invoke(
                    indentationService, new[] { parsedDocument, line, indentationOptions, cancellationToken });

                if (result is null)
                {
                    return -1;
                }

                // The result is read reflectively by property name. A missing Offset property
                // gives -1.
                var offsetProperty = result.GetType().GetProperty("Offset");
                if (offsetProperty is null)
                {
                    return -1;
                }

                var indent = (int)offsetProperty.GetValue(result);
                // When Offset is zero, the indent becomes the visual column of BasePosition on its
                // line. Example: for the line "\t  x" with spacesInTab 4 and BasePosition at x
                // (diff 3), the tab gives 4 and the two spaces give 5 and then 6, so the result is
                // 6.
                if (indent == 0)
                {
                    // Let's check out if Roslyn has information on base position
                    var basePositionProperty  = result.GetType().GetProperty("BasePosition");
                    // Without a BasePosition property, the zero offset is returned as-is.
                    if (basePositionProperty is null)
                    {
                        return indent;
                    }

                    var basePosition = (int)(basePositionProperty.GetValue(result) !);

                    // TryGetText succeeds only when the text is already available without loading;
                    // otherwise the indent stays 0.
                    if (document.TryGetText(out var text))
                    {
                        var line1 = text.Lines.GetLineFromPosition(basePosition);
                        var txt = line1.ToString();
                        var diff = basePosition - line1.Start;
                        indent = 0;
                        for (int i = 0; i < diff; i++)
                        {
                            if (i < txt.Length && txt[i] == '\t')
                            {
                                // A tab advances to the next multiple of spacesInTab. For example,
                                // at column 2 with 4 spaces per tab it adds 2 and lands on 4.
                                indent += spacesInTab - (indent % spacesInTab);
                            }
                            else
                            {
                                indent += 1;
                            }
                        }
                    }
                }

                return indent;
            }

            /// <summary>
            /// Finds the C# workspaces assembly, then CSharpIndentationService and its
            /// GetIndentation method, configures the helper types and finally creates the service.
            /// It returns false at the first missing piece, and fields assigned before that point
            /// stay set.
            /// </summary>
            protected bool LoadCSService()
            {
                var csharpIndentationAssembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.CSharp.Workspaces");

                if (csharpIndentationAssembly is null)
                {
                    return false;
                }

                var types = csharpIndentationAssembly.GetTypes();

                // Types are matched by simple name only, so the first type with that name in the
                // assembly wins.
                var csharpIndentationServiceType = types.FirstOrDefault(x => x.Name == "CSharpIndentationService");

                if (csharpIndentationServiceType is null)
                {
                    return false;
                }

                // This may stay null. LoadHelperClasses and CreateIndentationOptions then fall
                // back to a parameterless IndentationOptions.
                syntaxFormattingOptionsType = types.FirstOrDefault(x => x.Name == "CSharpSyntaxFormattingOptions");

                indentationMethod = csharpIndentationServiceType.GetMethod("GetIndentation");

                if (indentationMethod is null)
                {
                    return false;
                }

                if (!LoadHelperClasses(LanguageNames.CSharp))
                {
                    return false;
                }

                // CreateInstance turns a failing constructor into null, which leaves this provider
                // returning -1.
                indentationService = CreateInstance(csharpIndentationServiceType);

                return indentationService != null;
            }

            /// <summary>
            /// Same sequence as LoadCSService, using the Visual Basic assembly and type names.
            /// </summary>
            protected bool LoadVBService()
            {
                var vbIndentationAssembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.VisualBasic.Workspaces");

                if (vbIndentationAssembly is null)
                {
                    return false;
                }

                var types = vbIndentationAssembly.GetTypes();

                var vbIndentationServiceType = types.FirstOrDefault(x => x.Name == "VisualBasicIndentationService");

                if (vbIndentationServiceType is null)
                {
                    return false;
                }

                syntaxFormattingOptionsType = types.FirstOrDefault(x => x.Name == "VisualBasicSyntaxFormattingOptions");

                indentationMethod = vbIndentationServiceType.GetMethod("GetIndentation");

                if (indentationMethod is null)
                {
                    return false;
                }

                if (!LoadHelperClasses(LanguageNames.VisualBasic))
                {
                    return false;
                }

                indentationService = CreateInstance(vbIndentationServiceType);

                return indentationService != null;
            }

            private bool LoadHelperClasses(string language)
            {
                if (indentationMethod is null)
                {
                    return false;
                }

                var parameters = indentationMethod.GetParameters();

                // For example, if GetIndentation's first parameter type is named ParsedDocument,
                // GetIndent builds one per call; otherwise the Document is passed directly.
                getIndentationTakesSmartDocumentParameter = parameters.Length > 0 && parameters[0].ParameterType?.Name == "ParsedDocument";
                getIndentationTakesIndentationOptionsParameter = parameters.Length > 2 &&
                    parameters[2].ParameterType.Name == "IndentationOptions";
                // The base workspaces assembly is only needed when at least one of these parameter
                // shapes is present. Otherwise loading succeeds with no helper types.
                if (getIndentationTakesIndentationOptionsParameter || getIndentationTakesSmartDocumentParameter)
                {
                    var workspacesAssembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.Workspaces");

                    if (workspacesAssembly is null)
                    {
                        return false;
                    }

                    var types = workspacesAssembly.GetTypes();

                    // For Visual Basic, the syntax formatting options type is also searched for in
                    // the base workspaces assembly when the language assembly did not have it.
                    if (syntaxFormattingOptionsType is null && language == LanguageNames.VisualBasic)
                    {
                        syntaxFormattingOptionsType = types.FirstOrDefault(x => x.Name == "VisualBasicSyntaxFormattingOptions");
                    }

                    if (getIndentationTakesIndentationOptionsParameter)
                    {
                        indentationOptionsType = types.FirstOrDefault(x => x.Name == "IndentationOptions");

                        lineFormattingOptionsType = types.FirstOrDefault(x => x.Name == "LineFormattingOptions");

                        if (indentationOptionsType is null || lineFormattingOptionsType is null)
                        {
                            return false;
                        }

                        // The cached default options are built only after both option types have
                        // been found.
                        defaultIndentationOptions = CreateIndentationOptions();
                    }

                    if (getIndentationTakesSmartDocumentParameter)
                    {
                        parsedDocumentType = types.FirstOrDefault(x => x.Name == "ParsedDocument");

                        if (parsedDocumentType is null)
                        {
                            return false;
                        }
                    }
                }

                return true;
            }

            /// <summary>
            /// Builds a LineFormattingOptions with its parameterless constructor, then sets
            /// IndentationSize and UseTabs (the inverse of useSpaces) by property name. A property
            /// that is not found is silently skipped.
            /// </summary>
            private object? CreateLineFormattingOptions(bool useSpaces, int spacesInTab)
            {
                var options = Activator.CreateInstance(lineFormattingOptionsType!);

                lineFormattingOptionsType?.GetProperty("IndentationSize")
                    ?.SetValue(options, spacesInTab);
                lineFormattingOptionsType?.GetProperty("UseTabs")
                    ?.SetValue(options, !useSpaces);
                return options;
            }

            /// <summary>
            /// With a syntax formatting options type, the line options are attached through its
            /// LineFormatting property, and the result is passed to the IndentationOptions
            /// constructor. Without that type, a parameterless IndentationOptions is returned and
            /// useSpaces and spacesInTab have no effect.
            /// </summary>
            private object? CreateIndentationOptions(bool useSpaces, int spacesInTab)
            {
                if (syntaxFormattingOptionsType != null)
                {
                    var syntaxOptions = Activator.CreateInstance(syntaxFormattingOptionsType, nonPublic: true);

                    var lineOptions = CreateLineFormattingOptions(useSpaces, spacesInTab);

                    syntaxFormattingOptionsType.GetProperty("LineFormatting")
                        ?.SetValue(syntaxOptions, lineOptions);

                    var indentationOptions = Activator.CreateInstance(indentationOptionsType!, syntaxOptions);

                    return indentationOptions;
                }
                else
                {
                    return Activator.CreateInstance(indentationOptionsType!);
                }
            }

            /// <summary>
            /// Same construction as the overload above, except that no line options are set, so the
            /// library's own defaults apply.
            /// </summary>
            private object? CreateIndentationOptions()
            {
                if (syntaxFormattingOptionsType != null)
                {
                    var syntaxOptions = Activator.CreateInstance(syntaxFormattingOptionsType, nonPublic: true);

                    var indentationOptions = Activator.CreateInstance(indentationOptionsType!, syntaxOptions);

                    return indentationOptions;
                }
                else
                {
                    return Activator.CreateInstance(indentationOptionsType!);
                }
            }

            /// <summary>
            /// For example, useSpaces true with 4 returns the cached object, while tabs or a width
            /// of 8 build new options on every call. The cached object carries the library
            /// defaults, not explicitly set values.
            /// </summary>
            private object? GetOrCreateIndentationOptions(bool useSpaces, int spacesInTab)
            {
                const int DefaultSpacesInTabs = 4;

                return useSpaces && spacesInTab == DefaultSpacesInTabs ? defaultIndentationOptions :
                    CreateIndentationOptions(useSpaces, spacesInTab);
            }

            /// <summary>
            /// Calls the static ParsedDocument.CreateSynchronously(document, token). It yields null
            /// when that type was never resolved.
            /// </summary>
            private object? CreateParsedDocument(Document document, CancellationToken token)
            {
                return parsedDocumentType?.InvokeMember(
                    "CreateSynchronously",
                    BindingFlags.Static | BindingFlags.Public | BindingFlags.InvokeMethod,
                    binder: null,
                    target: null,
                    args: new object[] { document, token });
            }

            /// <summary>
            /// Any exception from the constructor is swallowed and reported as null.
            /// </summary>
            private object? CreateInstance(Type type)
            {
                try
                {
                    var instance = Activator.CreateInstance(type);
                    return instance;
                }
                catch
                {
                    return null;
                }
            }

            /// <summary>
            /// Searches the assemblies already loaded in the current AppDomain by simple name
            /// first, and calls Assembly.Load only when none matches. Load failures are swallowed,
            /// so the result is then null.
            /// </summary>
            private Assembly? FindOrLoadAssembly(string name)
            {
                var result = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(x => x.GetName().Name == name);

                try
                {
                    if (result is null)
                    {
                        result = Assembly.Load(name);
                    }
                }
#pragma warning disable RCS1075 // Avoid empty catch clause that catches System.Exception.
                catch
                {
                }
#pragma warning restore RCS1075 // Avoid empty catch clause that catches System.Exception.

                return result;
            }
        }
    }
}
