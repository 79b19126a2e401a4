using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CodeRefactorings;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

namespace Veldevik.Syntax.Parsers.Roslyn;

/// <summary>
/// Implements <see cref="ICodeRefactoringServiceProvider"/> interface based on Roslyn engine.
/// </summary>
public class CodeRefactoringServiceProvider : ICodeRefactoringServiceProvider
{
    /// <summary>
    /// One provider set per language name, shared by all instances and built lazily under a lock on
    /// this dictionary.
    /// </summary>
    private static IDictionary<string, PerLanguageCodeRefactoringProvider> providers = new Dictionary<string, PerLanguageCodeRefactoringProvider>();

    /// <summary>
    /// Gets all refactorings sync.
    /// </summary>
    /// <param name="document">The document.</param>
    /// <param name="textSpan">The text span.</param>
    /// <param name="allDocuments">if set to <c>true</c> gets refactoring for all files.</param>
    /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
    /// <returns>
    /// The task representing the asynchronous operation, which result is enumeration of code refactoring collections.
    /// </returns>
    public async Task<IEnumerable<CodeRefactoring>> GetRefactoringsAsync(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, bool allDocuments, CancellationToken cancellationToken)
    {
        // An unknown language still gets a provider object with no refactoring providers, so the
        // result is empty rather than null.
        var language = document.Project.Language;
        var provider = LoadProvider(language);
        if (provider != null)
            return await provider.GetRefactoringsAsync(document, textSpan, allDocuments, cancellationToken);

        return null;
    }

    /// <summary>
    /// Gets if text span has any code refactoring.
    /// </summary>
    /// <param name="document">The document.</param>
    /// <param name="textSpan">The text span.</param>
    /// <param name="allDocuments">if set to <c>true</c> [all documents].</param>
    /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
    /// <returns>
    /// The task representing the asynchronous operation, which boolean result (<c>true</c> if has document refactoring; <c>false</c> otherwise).
    /// </returns>
    public async Task<bool> HasCodeRefactors(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, bool allDocuments, CancellationToken cancellationToken)
    {
        var language = document.Project.Language;
        var provider = LoadProvider(language);
        if (provider != null)
        {
            return await provider.HasCodeRefactors(document, textSpan, allDocuments, cancellationToken);
        }

        return false;
    }

    private static PerLanguageCodeRefactoringProvider LoadProvider(string language)
    {
        PerLanguageCodeRefactoringProvider provider;
        // Construction happens inside the lock so concurrent first calls for the same language
        // build the provider only once.
        lock (providers)
        {
            if (!providers.TryGetValue(language, out provider))
            {
                provider = new PerLanguageCodeRefactoringProvider(language);
                providers[language] = provider;
            }
        }

        return provider;
    }

    /// <summary>
    /// Prefers an assembly already in the domain; if loading by name throws, null is returned and
    /// that assembly's providers are skipped.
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
    /// Holds every refactoring provider for one language: shared ones first, then C# or Visual
    /// Basic ones.
    /// </summary>
    internal class PerLanguageCodeRefactoringProvider
    {
        private IList<CodeRefactoringProvider> providers = new List<CodeRefactoringProvider>();

        public PerLanguageCodeRefactoringProvider(string language)
        {
            LoadProviders(language);
        }

        /// <summary>
        /// Loads the code refactorings providers for specified language.
        /// </summary>
        /// <param name="language">The language.</param>
        public void LoadProviders(string language)
        {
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
        /// Gets the refactorings sync.
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="textSpan">The text span.</param>
        /// <param name="allDocuments">if set to <c>true</c> gets refactoring for all files.</param>
        /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
        /// <returns>
        /// Enumeration of code refactoring collections.
        /// </returns>
        public async Task<IEnumerable<CodeRefactoring>> GetRefactoringsAsync(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, bool allDocuments, CancellationToken cancellationToken)
        {
            var collection = new List<CodeRefactoring>();
            foreach (var provider in providers)
            {
                var actions = new List<Microsoft.CodeAnalysis.CodeActions.CodeAction>();
                // Registration may come from several threads, so the list is locked; actions
                // rejected by CanBeApplied are not offered.
                var context = new CodeRefactoringContext(document, textSpan, action =>
                {
                    lock (actions)
                    {
                        if (action.CanBeApplied(document, allDocuments))
                        {
                            actions.Add(action);
                        }
                    }
                    return;
                }, cancellationToken);

                // Exceptions from a provider are swallowed so the remaining providers still run;
                // cancellation is checked separately after each one.
                try
                {
                    // A null task from the provider is treated as completed.
                    await (provider.ComputeRefactoringsAsync(context) ?? Task.CompletedTask).ConfigureAwait(false);
                    if (actions.Any())
                        collection.Add(new CodeRefactoring(provider, textSpan, actions));
                }
                catch
                {
                }

                cancellationToken.ThrowIfCancellationRequested();
            }

            return collection;
        }

        /// <summary>
        /// Determines whether text span has any code refactoring.
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="textSpan">The text span.</param>
        /// <param name="allDocuments">if set to <c>true</c> gets refactoring for all files.</param>
        /// <param name="cancellationToken">The cancellation token that the task will observe.</param>
        /// <returns>
        /// The task representing the asynchronous operation, which boolean result (<c>true</c> if has document fix; <c>false</c> otherwise).
        /// </returns>
        public async Task<bool> HasCodeRefactors(Document document, Microsoft.CodeAnalysis.Text.TextSpan textSpan, bool allDocuments, CancellationToken cancellationToken)
        {
            // Set by the callback; returns on the first provider that registered an applicable
            // action.
            var hasCodeRefactors = false;
            foreach (var provider in providers)
            {
                var context = new CodeRefactoringContext(document, textSpan, action =>
                {
                    if (action.CanBeApplied(document, allDocuments))
                    {
                        hasCodeRefactors = true;
                    }
                    return;
                }, cancellationToken);

                try
                {
                    await (provider.ComputeRefactoringsAsync(context) ?? Task.CompletedTask).ConfigureAwait(false);
                    if (hasCodeRefactors) return true;
                }
                catch
                {
                }

                cancellationToken.ThrowIfCancellationRequested();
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
            // The attribute is matched by full name on its attribute data, so no attribute
            // instance is created.
            var attr = type.GetCustomAttributesData().Where(x => x.AttributeType.FullName == "Microsoft.CodeAnalysis.CodeRefactorings.ExportCodeRefactoringProviderAttribute").FirstOrDefault();
            if (attr != null && attr.IsSupportedLanguage(language))
            {
                LoadProvider(type);
            }
        }

        /// <summary>
        /// Types that cannot be built with a parameterless constructor are skipped silently.
        /// </summary>
        private void LoadProvider(Type type)
        {
            try
            {
                var provider = Activator.CreateInstance(type) as CodeRefactoringProvider;
                if (provider != null)
                {
                    providers.Add(provider);
                }
            }
            catch
            {
            }
        }
    }
}
