#nullable enable

using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// Represents an item of the signature help.
    /// </summary>
    public class SignatureHelpItem
    {
        /// <summary>
        /// Represents a Parameter for this SignatureHelpItem.
        /// </summary>
        public class SignatureHelpParameter
        {
            /// <summary>
            /// Gets the name of this parameter.
            /// </summary>
            public string? Name { get; internal set; }

            /// <summary>
            /// Gets a function that will compute additional lazily-computed documentation.
            /// </summary>
            public Func<CancellationToken, IEnumerable>? DocumentationFactory { get; internal set; }

            /// <summary>
            /// Gets the prefix display parts of this parameter.
            /// </summary>
            public IList? PrefixDisplayParts { get; internal set; }

            /// <summary>
            /// Gets the suffix display parts of this parameter.
            /// </summary>
            public IList? SuffixDisplayParts { get; internal set; }

            /// <summary>
            /// Gets display parts of parameter (without prefix and suffix).
            /// </summary>
            public IList? DisplayParts { get; internal set; }

            /// <summary>
            /// Gets a value indicating whether it is optional.
            /// </summary>
            public bool IsOptional { get; internal set; }

            /// <summary>
            /// Gets selected display parts.
            /// </summary>
            public IList? SelectedDisplayParts { get; internal set; }

            /// <summary>
            /// Returns a string that represents the current object.
            /// </summary>
            /// <param name="useFormatting">Whether to use formatting escape sequences in the string.</param>
            /// <param name="colors">Console colors to use.</param>
            /// <returns>
            /// A string that represents the current object.
            /// </returns>
            public string ToDisplayString(bool useFormatting, Color[] colors)
            {
                // Only SymbolDisplayPart and TaggedText parts are rendered; other part types are
                // skipped.
                string result = string.Empty;
                var displayParts = GetDisplayParts();
                if (displayParts != null)
                {
                    foreach (var part in displayParts)
                    {
                        string s = string.Empty;
                        if (part is Microsoft.CodeAnalysis.SymbolDisplayPart)
                        {
                            s = ((Microsoft.CodeAnalysis.SymbolDisplayPart)part).ToDisplayString(useFormatting, colors);
                        }
                        else if (part is Microsoft.CodeAnalysis.TaggedText)
                        {
                            s = ((Microsoft.CodeAnalysis.TaggedText)part).ToDisplayString(useFormatting, colors);
                        }
                        else
                        {
                            continue; // unknown type
                        }

                        // Parts are joined with no separator; an empty or null part text leaves
                        // the result unchanged.
                        result = string.IsNullOrEmpty(result) ? s : result + s;
                    }
                }

                return result;
            }

            /// <summary>
            /// Makes string from object.
            /// </summary>
            /// <returns>
            /// A string that represents the current object.
            /// </returns>
            public string GetDescription()
            {
                string result = string.Empty;
                var displayParts = GetDescriptionParts();
                if (displayParts != null)
                {
                    foreach (var part in displayParts)
                    {
                        // Description parts are joined by their ToString values with no separator.
                        result = string.IsNullOrEmpty(result) ? part.ToString() : result + part.ToString();
                    }
                }

                return result;
            }

            internal IEnumerable GetDisplayParts()
            {
                // The order is prefix parts, then the parameter's own parts, then suffix parts.
                return SignatureHelpItem.Concat(SignatureHelpItem.Concat(PrefixDisplayParts, DisplayParts), SuffixDisplayParts);
            }

            internal IEnumerable? GetDescriptionParts()
            {
                // Documentation is computed on every call, with no way to cancel it.
                return DocumentationFactory?.Invoke(CancellationToken.None);
            }
        }

        /// <summary>
        /// Gets a value indicating whether it is suppoerted is variadic parameters.
        /// </summary>
        public bool IsVariadic { get; internal set; }

        /// <summary>
        /// Gets the prefix display parts.
        /// </summary>
        public IList? PrefixDisplayParts { get; internal set; }

        /// <summary>
        /// Gets the suffix display parts.
        /// </summary>
        public IList? SuffixDisplayParts { get; internal set; }

        /// <summary>
        /// Gets the separator display parts.
        /// </summary>
        public IList? SeparatorDisplayParts { get; internal set; }

        /// <summary>
        /// Gets the parameters list.
        /// </summary>
        public IList<SignatureHelpParameter>? Parameters { get; internal set; }

        /// <summary>
        /// Gets the description parts.
        /// </summary>
        public IList? DescriptionParts { get; internal set; }

        /// <summary>
        /// Gets a function that will compute additional lazily-computed documentation.
        /// </summary>
        public Func<CancellationToken, IEnumerable>? DocumentationFactory { get; internal set; }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <param name="useFormatting">Whether to use formatting escape sequences in the string.</param>
        /// <param name="colors">Console colors to use.</param>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        public string ToDisplayString(bool useFormatting, Color[] colors)
        {
            // Only SymbolDisplayPart and TaggedText parts are rendered; other part types are
            // skipped.
            string result = string.Empty;
            IEnumerable? displayParts = GetDisplayParts();
            if (displayParts != null)
            {
                foreach (var part in displayParts)
                {
                    string s = string.Empty;
                    if (part is Microsoft.CodeAnalysis.SymbolDisplayPart)
                    {
                        s = ((Microsoft.CodeAnalysis.SymbolDisplayPart)part).ToDisplayString(useFormatting, colors);
                    }
                    else if (part is Microsoft.CodeAnalysis.TaggedText)
                    {
                        s = ((Microsoft.CodeAnalysis.TaggedText)part).ToDisplayString(useFormatting, colors);
                    }
                    else
                    {
                        continue; // unknown type
                    }

                    result = string.IsNullOrEmpty(result) ? s : result + s;
                }
            }

            return result;
        }

        /// <summary>
        /// Makes string from object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        public string GetDescription()
        {
            string result = string.Empty;
            var displayParts = GetDescriptionParts();
            if (displayParts != null)
            {
                foreach (var part in displayParts)
                {
                    // Description parts are joined by their ToString values with no separator.
                    result = string.IsNullOrEmpty(result) ? part.ToString() : result + part.ToString();
                }
            }

            return result;
        }

        /// <summary>
        /// Lazy: neither sequence is read until the result is enumerated, and both must be non-null
        /// by then.
        /// </summary>
        private static IEnumerable Concat(IEnumerable first, IEnumerable second)
        {
            foreach (var item in first)
            {
                yield return item;
            }

            foreach (var item in second)
            {
                yield return item;
            }
        }

        /// <summary>
        /// Yields at most count items. A count of zero or less yields nothing and never reads the
        /// source; as an iterator it never returns null.
        /// </summary>
        private static IEnumerable? Take(IEnumerable? source, int count)
        {
            if (count > 0)
            {
                foreach (var item in source!)
                {
                    yield return item!;

                    // Stops right after the last wanted item, so the source is not advanced any
                    // further.
                    if (--count == 0)
                    {
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// The item's text is just its prefix parts, with a trailing "(", "[" or "&lt;" dropped.
        /// For example, the parts "Foo", "(" give "Foo".
        /// </summary>
        private IEnumerable? GetDisplayParts()
        {
            // PrefixDisplayParts must be set before display.
            var preProc = PrefixDisplayParts!.Count > 0 ? PrefixDisplayParts[PrefixDisplayParts.Count - 1].ToString() : string.Empty;
            if (preProc == "(" || preProc == "[" || preProc == "<")
            {
                return Take(PrefixDisplayParts, PrefixDisplayParts.Count - 1);
            }

            return PrefixDisplayParts;
        }

        private IEnumerable? GetDescriptionParts()
        {
            IEnumerable? result;
            result = DescriptionParts;

            if (DocumentationFactory != null)
            {
                // Documentation parts come after the description parts; when a factory is set,
                // DescriptionParts must be non-null.
                result = Concat(result!, DocumentationFactory.Invoke(CancellationToken.None));
            }

            return result;
        }
    }
}
