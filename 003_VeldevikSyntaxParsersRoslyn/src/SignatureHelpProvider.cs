/*
 * Supplies signature help by finding Roslyn's internal signature help providers through
 * reflection, calling each one, and copying the chosen result into this library's own item types.
 * A static dictionary keeps one AggregateSignatureHelpProvider per language name and is guarded by
 * a lock. Each aggregate first resolves five helper types from Microsoft.CodeAnalysis.Features. It
 * then scans the language's features assembly for types that carry the export attribute. For each
 * request it builds a reflected trigger and calls every provider's GetItemsAsync, blocking on the
 * task result. It keeps the result whose applicable span contains the position and starts latest,
 * then maps that result property by property.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// This class implements <see cref="ISignatureHelpProvider"/> using Roslyn signature help providers loaded through reflection.
    /// </summary>
    public class SignatureHelpProvider : ISignatureHelpProvider
    {
        /// <summary>
        /// Plain result holder filled only by CreateHelpItems(object); the setters are internal, so
        /// code outside this assembly can only read it.
        /// </summary>
        internal class SignatureHelpItems : ISignatureHelpItems
        {
            public IList<SignatureHelpItem> Items { get; internal set; }

            public TextSpan ApplicableSpan { get; internal set; }

            public int ArgumentIndex { get; internal set; }

            public int ArgumentCount { get; internal set; }

            public string ArgumentName { get; internal set; }

            public int? SelectedItemIndex { get; internal set; }
        }

        /// <summary>
        /// Per-language wrapper whose helper types and provider list are filled once, in the
        /// constructor, and only read afterwards.
        /// </summary>
        internal class AggregateSignatureHelpProvider
        {
            /// <summary>
            /// Resolved by simple name from the Features assembly; every reflective read and
            /// constructor call below depends on these being non-null.
            /// </summary>
            private Type triggerInfoType;
            private Type signatureItemsType;
            private Type signatureItemType;
            private Type signatureParameterType;
            private Type signatureHelpOptionsType;

            /// <summary>
            /// Stays empty when the helper types or the language assembly cannot be found, which
            /// makes GetItems return null for every request.
            /// </summary>
            private IList<SignatureProvider> providers = new List<SignatureProvider>();

            public AggregateSignatureHelpProvider(string language)
            {
                this.LoadProviders(language);
            }

            public ISignatureHelpItems GetItems(Document document, int position,
                SignatureHelpTriggerInfo triggerInfo,
                CancellationToken cancellationToken = default)
            {
                if (providers.Count == 0)
                    return null;
                object bestItems = null;
                foreach (SignatureProvider provider in this.providers)
                {
                    // This check sits outside the try block, so a cancellation propagates to the
                    // caller instead of being swallowed with provider errors.
                    cancellationToken.ThrowIfCancellationRequested();
                    // An exception from one provider is swallowed and only skips that provider;
                    // this covers reflection failures, a missing constructor, bad casts and a
                    // faulted task. The remaining providers are still tried.
                    try
                    {
                        var items = provider.GetItems(document, position, CreateTrigger(triggerInfo), signatureItemsType, cancellationToken);
                        if (items == null)
                            continue;
                        var currentTextSpan = GetApplicableSpan(items);
                        // TextSpan.IntersectsWith(int) includes both ends; a span with Start 10
                        // and Length 5 accepts positions 10 through 15, so a caret just after the
                        // last character still matches.
                        if (!currentTextSpan.IntersectsWith(position))
                            continue;
                        // Prefers the span that starts latest, which is the innermost call. In
                        // Foo(Bar(|)) the span for Bar starts after the span for Foo, so Bar's
                        // items win.
                        if (IsBetter(bestItems, currentTextSpan))
                            bestItems = items;
                    }
                    catch
                    {
                    }
                }

                if (bestItems == null)
                    return null;

                return CreateHelpItems(bestItems);
            }

            /// <summary>
            /// The first candidate is always accepted; after that only a strictly later start
            /// replaces it, so on a tie the provider found earlier is kept.
            /// </summary>
            private bool IsBetter(object bestItems, TextSpan? currentTextSpan)
            {
                if (bestItems != null)
                {
                    return currentTextSpan?.Start > GetApplicableSpan(bestItems).Start;
                }
                return true;
            }

            /// <summary>
            /// Reuses an assembly already loaded in the domain when its simple name matches;
            /// otherwise it tries Assembly.Load and returns null if that throws.
            /// </summary>
            private Assembly FindOrLoadAssembly(string name)
            {
                var assembly = AppDomain.CurrentDomain.GetAssemblies()
                    .FirstOrDefault(x => x.GetName().Name == name);

                try
                {
                    assembly ??= Assembly.Load(name);
                }
                catch
                {
                }

                return assembly;
            }

            /// <summary>
            /// Returns true only when all five types are found; each lookup takes the first type
            /// with that simple name, ignoring its namespace.
            /// </summary>
            private bool LoadHelperClasses()
            {
                var featureAssembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.Features");
                if (featureAssembly == null)
                    return false;

                var types = featureAssembly.GetTypes();
                this.triggerInfoType = types.FirstOrDefault(
                    x => x.Name == "SignatureHelpTriggerInfo");
                this.signatureItemsType = types.FirstOrDefault(
                    x => x.Name == "SignatureHelpItems");
                this.signatureItemType = types.FirstOrDefault(
                    x => x.Name == "SignatureHelpItem");
                this.signatureParameterType = types.FirstOrDefault(
                    x => x.Name == "SignatureHelpParameter");
                this.signatureHelpOptionsType = types.FirstOrDefault(
                    x => x.Name == "SignatureHelpOptions");

                return this.triggerInfoType != null && this.signatureItemsType != null &&
                    this.signatureItemType != null && this.signatureParameterType != null &&
                    this.signatureHelpOptionsType != null;
            }

            /// <summary>
            /// The switch strings are the Roslyn language names taken from Project.Language; any
            /// other language leaves the provider list empty.
            /// </summary>
            private void LoadProviders(string language)
            {
                if (!this.LoadHelperClasses())
                    return;

                switch (language)
                {
                    case "C#":
                        this.LoadCSProviders(language);
                        break;
                    case "Visual Basic":
                        this.LoadVBProviders(language);
                        break;
                    default:
                        break;
                }
            }

            /// <summary>
            /// Types without a public GetItemsAsync are ignored. Each provider gets its own options
            /// object from a parameterless constructor, but the provider instance itself is created
            /// only on first use.
            /// </summary>
            private void LoadProvider(Type type, string language)
            {
                var methodInfo = type.GetMethod("GetItemsAsync");
                if (methodInfo == null)
                    return;

                var options = Activator.CreateInstance(this.signatureHelpOptionsType);
                this.providers.Add(new SignatureProvider()
                {
                    Name = type.Name,
                    Language = language,
                    ProviderType = type,
                    GetItemsMethod = methodInfo,
                    SignatureHelpOptions = options,
                });
            }

            private void LoadCSProviders(string language)
            {
                var featureAssembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.CSharp.Features");
                if (featureAssembly == null)
                    return;

                var types = featureAssembly.GetTypes();
                foreach (var type in types)
                {
                    this.TryLoadProviderFromType(type, language);
                }
            }

            private void LoadVBProviders(string language)
            {
                var featureAssembly = FindOrLoadAssembly("Microsoft.CodeAnalysis.VisualBasic.Features");
                if (featureAssembly == null)
                    return;

                var types = featureAssembly.GetTypes();
                foreach (var type in types)
                {
                    this.TryLoadProviderFromType(type, language);
                }
            }

            /// <summary>
            /// The attribute is matched by its full name string, so no compile-time reference to it
            /// is needed; a type with no such attribute gives a null attribute, and the != true
            /// test then returns.
            /// </summary>
            private void TryLoadProviderFromType(Type type, string language)
            {
                var attributes = type.GetCustomAttributesData()
                    .Where(x => x.AttributeType.FullName ==
                "Microsoft.CodeAnalysis.SignatureHelp.ExportSignatureHelpProviderAttribute");

                var attribute = attributes?.FirstOrDefault();
                if (attribute?.IsSupportedLanguage(language) != true)
                    return;

                this.LoadProvider(type, language);
            }

            /// <summary>
            /// The helper type must have exactly one non-public instance constructor; Single throws
            /// otherwise, which the caller's catch turns into skipping that provider. Arguments are
            /// passed as reason, then character.
            /// </summary>
            private object CreateTrigger(SignatureHelpTriggerInfo triggerInfo)
            {
                var bindingFlags = BindingFlags.Instance | BindingFlags.NonPublic;
                var ctorInfo = this.triggerInfoType.GetConstructors(bindingFlags).Single();
                return ctorInfo.Invoke(new object[]
                {
                    triggerInfo.TriggerReason,
                    triggerInfo.TriggerCharacter
                });
            }

            private IList<SignatureHelpItem.SignatureHelpParameter> CreateHelpParameters(IEnumerable parameters)
            {
                var result = new List<SignatureHelpItem.SignatureHelpParameter>();
                foreach (var parameter in parameters)
                {
                    result.Add(this.CreateHelpParameter(parameter));
                }

                return result;
            }

            /// <summary>
            /// Copies each property by name; a renamed property or a changed property type makes
            /// GetProperty return null or the cast throw.
            /// </summary>
            private SignatureHelpItem.SignatureHelpParameter CreateHelpParameter(object item)
            {
                var result = new SignatureHelpItem.SignatureHelpParameter();
                var propInfo = this.signatureParameterType.GetProperty("Name");
                result.Name = (string)propInfo.GetValue(item);
                propInfo = this.signatureParameterType.GetProperty("IsOptional");
                result.IsOptional = (bool)propInfo.GetValue(item);
                propInfo = this.signatureParameterType.GetProperty("PrefixDisplayParts");
                result.PrefixDisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureParameterType.GetProperty("SuffixDisplayParts");
                result.SuffixDisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureParameterType.GetProperty("DisplayParts");
                result.DisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureParameterType.GetProperty("SelectedDisplayParts");
                result.SelectedDisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureParameterType.GetProperty("DocumentationFactory");
                result.DocumentationFactory = (Func<CancellationToken, IEnumerable>)propInfo.GetValue(item);
                return result;
            }

            /// <summary>
            /// Same by-name copying as for parameters; the Parameters collection is converted
            /// through CreateHelpParameters.
            /// </summary>
            private SignatureHelpItem CreateHelpItem(object item)
            {
                var result = new SignatureHelpItem();
                var propInfo = this.signatureItemType.GetProperty("IsVariadic");
                result.IsVariadic = (bool)propInfo.GetValue(item);
                propInfo = this.signatureItemType.GetProperty("PrefixDisplayParts");
                result.PrefixDisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureItemType.GetProperty("SuffixDisplayParts");
                result.SuffixDisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureItemType.GetProperty("SeparatorDisplayParts");
                result.SeparatorDisplayParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureItemType.GetProperty("DescriptionParts");
                result.DescriptionParts = (IList)propInfo.GetValue(item);
                propInfo = this.signatureItemType.GetProperty("DocumentationFactory");
                result.DocumentationFactory = (Func<CancellationToken, IEnumerable>)propInfo.GetValue(item);
                propInfo = this.signatureItemType.GetProperty("Parameters");
                result.Parameters = this.CreateHelpParameters((IEnumerable)propInfo.GetValue(item));
                return result;
            }

            private IList<SignatureHelpItem> CreateHelpItems(IEnumerable items)
            {
                var result = new List<SignatureHelpItem>();
                foreach (var item in items)
                {
                    result.Add(this.CreateHelpItem(item));
                }

                return result;
            }

            private TextSpan GetApplicableSpan(object items)
            {
                var propInfo = this.signatureItemsType.GetProperty("ApplicableSpan");
                return (TextSpan)propInfo.GetValue(items);
            }

            /// <summary>
            /// Call sites choose between the two CreateHelpItems overloads by static type. GetItems
            /// passes an object and reaches this one; the Items value is cast to IEnumerable and
            /// reaches the list overload.
            /// </summary>
            private SignatureHelpProvider.SignatureHelpItems CreateHelpItems(object items)
            {
                var result = new SignatureHelpProvider.SignatureHelpItems();
                var propInfo = this.signatureItemsType.GetProperty("ApplicableSpan");
                result.ApplicableSpan = (TextSpan)propInfo.GetValue(items);
                propInfo = this.signatureItemsType.GetProperty("ArgumentIndex");
                result.ArgumentIndex = (int)propInfo.GetValue(items);
                propInfo = this.signatureItemsType.GetProperty("ArgumentCount");
                result.ArgumentCount = (int)propInfo.GetValue(items);
                propInfo = this.signatureItemsType.GetProperty("ArgumentName");
                result.ArgumentName = (string)propInfo.GetValue(items);
                propInfo = this.signatureItemsType.GetProperty("SelectedItemIndex");
                result.SelectedItemIndex = (int?)propInfo.GetValue(items);
                propInfo = this.signatureItemsType.GetProperty("ArgumentIndex");
                result.ArgumentIndex = (int)propInfo.GetValue(items);
                propInfo = this.signatureItemsType.GetProperty("Items");
                result.Items = this.CreateHelpItems((IEnumerable)propInfo.GetValue(items));
                return result;
            }

            /// <summary>
            /// Holds one discovered provider type together with its reflected method and options.
            /// </summary>
            internal class SignatureProvider
            {
                private object provider;

                public string Name { get; set; }

                public string Language { get; set; }

                public Type ProviderType { get; set; }

                public MethodInfo GetItemsMethod { get; set; }

                public object SignatureHelpOptions { get; set; }

                public object Provider
                {
                    get
                    {
                        // The instance is created on first access with a parameterless constructor
                        // and then reused for every later request; this is not locked.
                        provider ??= Activator.CreateInstance(this.ProviderType);
                        return provider;
                    }
                }

                /// <summary>
                /// The array order must match GetItemsAsync's parameters: document, position,
                /// trigger, options, token.
                /// </summary>
                public object GetItems(Document document, int position, object trigger,
                    Type signatureItemsType, CancellationToken cancellationToken)
                {
                    object[] parameters = new object[]
                    {
                        document, position, trigger, this.SignatureHelpOptions, cancellationToken
                    };

                    var task = this.GetItemsMethod.Invoke(this.Provider, parameters) as Task;
                    // Result is looked up on the closed Task<SignatureHelpItems> type and read
                    // synchronously, blocking until the provider finishes; a faulted task makes
                    // this read throw.
                    var resultInfo = typeof(Task<>).MakeGenericType(signatureItemsType).GetProperty("Result");
                    return resultInfo.GetValue(task);
                }
            }
        }

        /// <summary>
        /// Shared by all instances and keyed by language name; it is only accessed inside the lock
        /// in LoadProvider.
        /// </summary>
        private static IDictionary<string, AggregateSignatureHelpProvider> providers =
            new Dictionary<string, AggregateSignatureHelpProvider>();

        /// <inheritdoc/>
        public ISignatureHelpItems GetItems(Document document, int position,
            SignatureHelpTriggerInfo triggerInfo,
            CancellationToken cancellationToken = default)
        {
            string language = document.Project.Language;
            var provider = LoadProvider(language);
            if (provider == null)
                return null;
            return provider.GetItems(document, position, triggerInfo, cancellationToken);
        }

        /// <summary>
        /// Construction, including the assembly scans, runs inside the lock, so the first request
        /// for a language blocks other callers. An aggregate that found no providers is still
        /// cached, so its language keeps returning null without rescanning.
        /// </summary>
        private static AggregateSignatureHelpProvider LoadProvider(string language)
        {
            AggregateSignatureHelpProvider provider;
            lock (providers)
            {
                if (!providers.TryGetValue(language, out provider))
                {
                    provider = new AggregateSignatureHelpProvider(language);
                    providers[language] = provider;
                }
            }

            return provider;
        }
    }
}
