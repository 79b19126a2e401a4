using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CodeFixes;
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

namespace Veldevik.Syntax.Parsers.Roslyn;

/// <summary>
/// Implements CodeFixService based on Roslyn engine.
/// </summary>
public class CodeFixServiceProvider : ICodeFixServiceProvider
{
    /// <summary>
    /// One provider set per language name, shared by all instances and created on first use; access
    /// is guarded by locking this dictionary.
    /// </summary>
    private static IDictionary<string, PerLanguageCodeFixProvider> providers = new Dictionary<string, PerLanguageCodeFixProvider>();

    /// <summary>
    /// Gets all quick fixes for specific text span.
    /// </summary>
    /// <param name="document">The document.</param>
    /// <param name="textSpan">The text span.</param>
    /// <param name="diagnostic">The diagnostic.</param>
    /// <param name="allDocuments">if set to <c>true</c> gets fix for all files.</param>
    /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
    /// <returns>
    /// The task representing the asynchronous operation.
    /// </returns>
    public async Task<IEnumerable<CodeFixCollection>> GetCodeFixes(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, Microsoft.CodeAnalysis.Diagnostic diagnostic, bool allDocuments, CancellationToken cancellationToken)
    {
        // A language with no registered provider still gets a provider object; it simply holds no
        // code fix providers, so the result is an empty collection, not null.
        var language = document.Project.Language;
        var provider = LoadProvider(language);
        if (provider != null)
        {
            return await provider.GetFixesAsync(document, textSpan, diagnostic, allDocuments, cancellationToken);
        }

        return null;
    }

    /// <summary>
    /// Gets if text span has any code fixes.
    /// </summary>
    /// <param name="document">The document.</param>
    /// <param name="textSpan">The text span.</param>
    /// <param name="diagnostic">The diagnostic.</param>
    /// <param name="allDocuments">if set to <c>true</c> gets fix for all files.</param>
    /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
    /// <returns>
    /// The task representing the asynchronous operation, which boolean result (<c>true</c> if has document fix; <c>false</c> otherwise).
    /// </returns>
    public async Task<bool> HasCodeFixes(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, Microsoft.CodeAnalysis.Diagnostic diagnostic, bool allDocuments, CancellationToken cancellationToken)
    {
        var language = document.Project.Language;
        var provider = LoadProvider(language);
        if (provider != null)
        {
            return await provider.HasFixesAsync(document, textSpan, diagnostic, allDocuments, cancellationToken);
        }

        return false;
    }

    /// <summary>
    /// Provider loading scans whole assemblies by reflection, so it runs once per language and the
    /// result is cached for the process lifetime.
    /// </summary>
    private static PerLanguageCodeFixProvider LoadProvider(string language)
    {
        PerLanguageCodeFixProvider provider;
        // The lock is held while the provider is constructed, so concurrent first calls for the
        // same language build only one instance.
        lock (providers)
        {
            if (!providers.TryGetValue(language, out provider))
            {
                provider = new PerLanguageCodeFixProvider(language);
                providers[language] = provider;
            }
        }

        return provider;
    }

    /// <summary>
    /// Reuses an assembly already loaded into the domain before trying to load by name; a failed
    /// load yields null and the caller then skips that assembly.
    /// </summary>
    private static Assembly FindOrLoadAssembly(string name)
    {
        var result = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(x => x.GetName().Name == name);

        try
        {
            if (result == null)
                result = Assembly.Load(name);
        }
        catch
        {
        }

        return result;
    }

    /// <summary>
    /// Holds every code fix provider for one language, collected from the shared features assembly
    /// and then the language-specific one.
    /// </summary>
    internal class PerLanguageCodeFixProvider
    {
        private IList<CodeFixProvider> providers = new List<CodeFixProvider>();

        public PerLanguageCodeFixProvider(string language)
        {
            LoadProviders(language);
        }

        /// <summary>
        /// Loads the code fix providers for specified language.
        /// </summary>
        /// <param name="language">The language.</param>
        public void LoadProviders(string language)
        {
            // Shared providers are loaded first, so they come before language-specific ones in the
            // list and their fixes are listed first.
            LoadSharedProviders(language);

            switch (language)
            {
                case LanguageNames.CSharp:
                    LoadCSProviders(language);
                    break;
                case LanguageNames.VisualBasic:
                    LoadVBProviders(language);
                    break;
            }
        }

        /// <summary>
        /// Gets the fixes async.
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="textSpan">The text span.</param>
        /// <param name="diagnostic">The diagnostic.</param>
        /// <param name="allDocuments">if set to <c>true</c> gets fix for all files.</param>
        /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
        /// <returns>
        /// The task representing the asynchronous operation, which result is enumeration of code fix collections.
        /// </returns>
        public async Task<IEnumerable<CodeFixCollection>> GetFixesAsync(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, Microsoft.CodeAnalysis.Diagnostic diagnostic, bool allDocuments, CancellationToken cancellationToken)
        {
            // Each provider receives only the single diagnostic passed in, not every diagnostic in
            // the span.
            var diagnostics = ImmutableArray.Create(diagnostic);

            var collection = new List<CodeFixCollection>();
            foreach (var provider in providers)
            {
                if (CanProvideCodeFix(provider, diagnostic))
                {
                    var fixes = new List<CodeFix>();
                    // Providers may register actions from several threads, so additions to the
                    // list are locked; actions with no applicable diagnostics or that fail
                    // CanBeApplied are dropped.
                    var context = new CodeFixContext(document, textSpan, diagnostics, (action, applicableDiagnostics) =>
                    {
                        lock (fixes)
                        {
                            if (!applicableDiagnostics.IsEmpty && action.CanBeApplied(document, allDocuments))
                            {
                                fixes.Add(new CodeFix(document.Project, action, applicableDiagnostics));
                            }
                        }
                        return;
                    }, cancellationToken);

                    // A failing provider is ignored so one broken provider does not hide fixes
                    // from the others; this also swallows cancellation thrown inside the provider,
                    // which is why the token is checked afterwards.
                    try
                    {
                        // A provider may return a null task; it is treated as already completed.
                        await (provider.RegisterCodeFixesAsync(context) ?? Task.CompletedTask).ConfigureAwait(false);
                        if (fixes.Any())
                            collection.Add(new CodeFixCollection(provider, textSpan, fixes));
                    }
                    catch
                    {
                    }

                    // Checked after each provider, so cancellation stops the scan between
                    // providers.
                    cancellationToken.ThrowIfCancellationRequested();
                }
            }

            return collection;
        }

        /// <summary>
        /// Determines whether text span has any code fixes.
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="textSpan">The text span.</param>
        /// <param name="diagnostic">The diagnostic.</param>
        /// <param name="allDocuments">if set to <c>true</c> gets fix for all files.</param>
        /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
        /// <returns>
        /// The task representing the asynchronous operation, which boolean result (<c>true</c> if has document fix; <c>false</c> otherwise).
        /// </returns>
        public async Task<bool> HasFixesAsync(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, Microsoft.CodeAnalysis.Diagnostic diagnostic, bool allDocuments, CancellationToken cancellationToken)
        {
            var diagnostics = ImmutableArray.Create(diagnostic);

            // Set from the registration callback; the scan stops at the first provider that
            // registered an applicable fix.
            var hasCodeFix = false;
            foreach (var provider in providers)
            {
                if (CanProvideCodeFix(provider, diagnostic))
                {
                    var context = new CodeFixContext(document, textSpan, diagnostics, (action, applicableDiagnostics) =>
                    {
                        if (!applicableDiagnostics.IsEmpty && action.CanBeApplied(document, allDocuments))
                        {
                            hasCodeFix = true;
                        }
                        return;
                    }, cancellationToken);

                    try
                    {
                        await (provider.RegisterCodeFixesAsync(context) ?? Task.CompletedTask).ConfigureAwait(false);
                        if (hasCodeFix) return true;
                    }
                    catch
                    {
                    }

                    cancellationToken.ThrowIfCancellationRequested();
                }
            }

            return false;
        }

        private void LoadSharedProviders(string language)
        {
            Assembly assembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.Features");
            if (assembly == null) return;

            var types = assembly.GetTypes();
            foreach (var type in types)
            {
                TryLoadProviderFromType(type, language);
            }
        }

        private void LoadCSProviders(string language)
        {
            Assembly assembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.CSharp.Features");
            if (assembly == null) return;

            var types = assembly.GetTypes();
            foreach (var type in types)
            {
                TryLoadProviderFromType(type, language);
            }
        }

        private void LoadVBProviders(string language)
        {
            Assembly assembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.VisualBasic.Features");
            if (assembly == null) return;

            var types = assembly.GetTypes();
            foreach (var type in types)
            {
                TryLoadProviderFromType(type, language);
            }
        }

        private void TryLoadProviderFromType(Type type, string language)
        {
            // The attribute is matched by full name through attribute data, so types are inspected
            // without instantiating the attribute.
            var attr = type.GetCustomAttributesData().Where(x => x.AttributeType.FullName == "Microsoft.CodeAnalysis.CodeFixes.ExportCodeFixProviderAttribute").FirstOrDefault();
            if (attr != null && attr.IsSupportedLanguage(language))
            {
                LoadProvider(type);
            }
        }

        /// <summary>
        /// Types without a public parameterless constructor, or that fail to construct, are skipped
        /// silently.
        /// </summary>
        private void LoadProvider(Type type)
        {
            try
            {
                var provider = Activator.CreateInstance(type) as CodeFixProvider;
                if (provider != null)
                {
                    providers.Add(provider);
                }
            }
            catch
            {
            }
        }

        private bool CanProvideCodeFix(CodeFixProvider provider, Microsoft.CodeAnalysis.Diagnostic diagnostic)
        {
            // A provider is asked only when it declares the diagnostic's id as fixable.
            return provider.FixableDiagnosticIds.Any(x => x == diagnostic.Id);
        }
    }
}
