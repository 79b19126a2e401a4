/*
 * Wraps a Roslyn completion item, or a signature help item, as one entry of a code completion
 * list. Built from a completion item, it takes its preselection, category and image index from the
 * item's tags and its insert text from the item's properties. The description is fetched from the
 * Roslyn completion service on the first read and cached. Every read then adds the current
 * parameter's description on top of that cached text. Parameter text joins the base parameters,
 * using the brackets and separator of the signature help item or falling back to "(", ")" and ",
 * ".
 */
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Threading;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Microsoft;
using Microsoft.CodeAnalysis.Completion;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Represents list member for Roslyn.
    /// </summary>
    public class RoslynListMember : ListMember
    {
        /// <summary>
        /// Set on the first read of Description, even when RetrieveDescription returns early, so
        /// the completion service is asked at most once per member.
        /// </summary>
        private bool descriptionInitialized;
        /// <summary>
        /// Set only by the completion-item constructor; when it is null, Description stays at the
        /// base value and IsSimpleContent returns true.
        /// </summary>
        private CompletionItem? item;
        /// <summary>
        /// Set only by the signature-help constructor; GetPrefix, GetSuffix and GetSeparator read
        /// its display parts, and without it they use "(", ")" and ", ".
        /// </summary>
        private SignatureHelpItem? parameterItem;
        /// <summary>
        /// Together with item, needed by RetrieveDescription to ask the completion service for a
        /// description.
        /// </summary>
        private Microsoft.CodeAnalysis.Document? document;

        /// <summary>
        /// Cache from image index to category, owned by the caller; GetMemberCategoryInfo adds to
        /// it, so members built with the same dictionary share one category object per image index.
        /// </summary>
        private Dictionary<MemberImageIndex, CodeCompletionCategory>? categories;

        /// <summary>
        /// One category object shared by all instances, given to members whose tags match no known
        /// category.
        /// </summary>
        private static CodeCompletionCategory uncategorized = new CodeCompletionCategory("Uncategorized", "Uncategorized");

        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynListMember"/> class.
        /// </summary>
        /// <param name="owner">Member list owner.</param>
        public RoslynListMember(IListMembers owner)
        {
            // Only the owner is set, so there is no item, no tag-based category and no signature
            // help display parts.
            Owner = owner;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynListMember"/> class.
        /// </summary>
        /// <param name="owner">Member list owner.</param>
        /// <param name="document">Document.</param>
        /// <param name="item">Completion item.</param>
        /// <param name="categories">Categories to be mapped to image indexes.
        /// If null, category is set as <see cref="CodeCompletionCategory"/>(<see cref="MemberImageIndex"/>).</param>
        public RoslynListMember(
            IListMembers owner,
            Microsoft.CodeAnalysis.Document? document,
            CompletionItem item,
            Dictionary<MemberImageIndex, CodeCompletionCategory>? categories = null)
        {
            Owner = owner;
            this.document = document;
            this.item = item;
            // A member is selected only when Roslyn marks the item for preselection; any other
            // match priority leaves it unselected.
            Selected = item.Rules.MatchPriority == MatchPriority.Preselect;
            // Must be assigned before RetrieveImageAndCategory, because the category lookup reads
            // and fills this dictionary.
            this.categories = categories;
            RetrieveImageAndCategory(item.Tags);
            // Runs last, so the item's "InsertionText" property replaces whatever insert text the
            // base class had.
            RetrieveInsertText(item.Properties);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynListMember"/> class.
        /// </summary>
        /// <param name="owner">Member list owner.</param>
        /// <param name="parameterItem">SignatureHelpItem.</param>
        public RoslynListMember(
            IListMembers owner,
            SignatureHelpItem parameterItem)
        {
            Owner = owner;
            // The signature help item supplies the brackets and separator that GetParamText wraps
            // around the parameters.
            this.parameterItem = parameterItem;
        }

        /// <inheritdoc/>
        public bool Selected { get; set; }

        /// <summary>
        /// Gets Completion item.
        /// </summary>
        public CompletionItem? Item
        {
            get
            {
                // Null for members built without a completion item.
                return item;
            }
        }

        /// <summary>
        /// Gets document.
        /// </summary>
        public Microsoft.CodeAnalysis.Document? Document
        {
            get
            {
                return document;
            }
        }

        /// <inheritdoc/>
        public override string Description
        {
            get
            {
                // RetrieveDescription writes to base.Description, so LexerColors and the owner's
                // HTML setting must be final before the first read.
                if (!descriptionInitialized)
                {
                    RetrieveDescription();
                    descriptionInitialized = true;
                }

                // The parameter note below is added to this local copy only, so repeated reads do
                // not pile up text in base.Description.
                string description = base.Description;

                if (Parameters != null)
                {
                    // An index outside the parameter list, such as -1 when no parameter is
                    // current, adds nothing.
                    if (CurrentParamIndex >= 0 && CurrentParamIndex < Parameters.Count)
                    {
                        var paramDescription = Parameters[CurrentParamIndex].Description;
                        if (!string.IsNullOrEmpty(paramDescription))
                        {
                            if (Owner != null && Owner.UseHtmlFormatting)
                            {
                                // The HTML form puts a break tag before the note only when there
                                // is text to follow, and writes the note in italics with the name
                                // in bold, with a space after the colon.
                                description += $"{(string.IsNullOrEmpty(description) ?
                                    string.Empty : SyntaxConsts.DefaultBrTag)}" +
                                    $"{SyntaxConsts.DefaultItalicTag}{SyntaxConsts.DefaultBoldTag}" +
                                    $"{Parameters[CurrentParamIndex].Name}:{SyntaxConsts.DefaultBoldEndTag} " +
                                    $"{Parameters[CurrentParamIndex].Description}{SyntaxConsts.DefaultItalicEndTag}";
                            }
                            else
                            {
                                // The plain form puts CRLF before the note and no space after the
                                // colon; for description "void F(int a)" and parameter a with
                                // description "count", it gives "void F(int a)\r\na:count".
                                description += $"{(string.IsNullOrEmpty(description) ?
                                    string.Empty : "\r\n")}" +
                                    $"{Parameters[CurrentParamIndex].Name}:" +
                                    $"{Parameters[CurrentParamIndex].Description}";
                            }
                        }
                    }
                }

                return description;
            }
        }

        /// <summary>
        /// Gets <b>true</b> if item uses format that contains only content typed by user;
        /// otherwise, gets <b>false</b>.
        /// </summary>
        /// <remarks>Gets <b>true</b> if the completion item provider is Roslyn Symbol;
        /// otherwise, gets <b>false</b>.</remarks>
        public bool IsSimpleContent
        {
            get
            {
                // Members built without a completion item count as simple content.
                if (item == null)
                    return true;

                string? provider;
                // The "Provider" entry in the item properties is tried first; when it is present,
                // the reflection path below is skipped.
                if (item.Properties.TryGetValue("Provider", out provider))
                    return IsSimpleContentProvider(provider);

                // ProviderName is internal member so we retrieve it using reflection.
                // Note, there is a chance that it will be renaamed and then
                // the following code won't work again.
                PropertyInfo? providerNameProperty = typeof(Microsoft.CodeAnalysis.Completion.CompletionItem).GetProperty("ProviderName",
                    BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
                // If the property cannot be found by reflection, the method falls through to true,
                // just as it does when there is no item.
                if (providerNameProperty != null)
                {
                    provider = providerNameProperty.GetValue(item) as string;
                    return IsSimpleContentProvider(provider);
                }

                return true;
            }
        }

        /// <summary>
        /// Gets or sets colors used to highlight fragments of the text using <see cref="LexerHighlightFlag"/>.
        /// </summary>
        public System.Drawing.Color[]? LexerColors { get; set; }

        /// <inheritdoc/>
        public override string GetParamText(bool useFormatting)
        {
            // Builds, for example, "(int a, string b)" from the parameters "int a" and "string b"
            // with the default prefix, separator and suffix.
            string paramText = string.Empty;

            if (Parameters != null)
            {
                string separator = GetSeparator(useFormatting);
                // Parameters and CurrentParamIndex come from the base class; the order of the list
                // is the display order.
                for (int i = 0; i < Parameters.Count; i++)
                {
                    IParameterMember member = Parameters[i];
                    string text = member.Text;

                    // Only the current parameter is bolded, and only when formatting is on.
                    if (useFormatting && (i == CurrentParamIndex))
                    {
                        text = SyntaxConsts.DefaultBoldTag + text +
                            SyntaxConsts.DefaultBoldEndTag;
                    }

                    // The separator is placed only between entries, never before the first one.
                    paramText = paramText != string.Empty ?
                        paramText + separator + text : text;
                }

                // Brackets are added only around a non-empty result, so an empty parameter list
                // gives an empty string, not "()".
                if (paramText != string.Empty)
                    return GetPrefix(useFormatting) + paramText + GetSuffix(useFormatting);

                return paramText;
            }

            // Without a parameter list, the base class builds the text.
            return base.GetParamText(useFormatting);
        }

        /// <summary>
        /// Gets prefix used to format/show parameters.
        /// </summary>
        /// <param name="useFormatting"><b>true</b> if uses formatting; otherwise, <b>false</b>.</param>
        /// <returns></returns>
        protected string GetPrefix(bool useFormatting)
        {
            var list = parameterItem?.PrefixDisplayParts;
            // Only the last prefix part counts; for prefix parts "List" and "<" the prefix is "<".
            string lastText = list != null && list.Count > 0 ? list[list.Count - 1].ToString() ?? string.Empty : string.Empty;

            string text;

            // Any last part other than "[", "<" or "(", including no prefix parts at all, falls
            // back to "(".
            if (lastText == "[" || lastText == "<" || lastText == "(")
                text = lastText;
            else
                text = "(";

            if (!useFormatting)
                return text;

            // Formatted output passes the bracket through ToHtml, as GetSuffix and GetSeparator
            // also do.
            return text.ToHtml();
        }

        /// <summary>
        /// Gets suffix used to format/show parameters.
        /// </summary>
        /// <param name="useFormatting"><b>true</b> if uses formatting; otherwise, <b>false</b>.</param>
        /// <returns></returns>
        protected string GetSuffix(bool useFormatting)
        {
            var list = parameterItem?.SuffixDisplayParts;
            string text = string.Empty;
            if (list != null)
            {
                // All suffix parts are joined in order; unlike GetPrefix, none of them is dropped
                // or checked.
                foreach (var value in list)
                {
                    text = string.IsNullOrEmpty(text) ? value.ToString() ?? string.Empty : text + value.ToString();
                }
            }

            // With no signature help item, or suffix parts that join to nothing, the suffix is
            // ")".
            if (string.IsNullOrEmpty(text))
                text = ")";

            if (!useFormatting)
                return text;

            return text.ToHtml();
        }

        /// <summary>
        /// Gets separator used to format/show parameters.
        /// </summary>
        /// <param name="useFormatting"><b>true</b> if uses formatting; otherwise, <b>false</b>.</param>
        /// <returns></returns>
        protected string GetSeparator(bool useFormatting)
        {
            // Built like the suffix: all separator parts are joined, and ", " is used when the
            // join gives nothing.
            var list = parameterItem?.SeparatorDisplayParts;
            string text = string.Empty;
            if (list != null)
            {
                foreach (var value in list)
                {
                    text = string.IsNullOrEmpty(text) ? value.ToString() ?? string.Empty : text + value.ToString();
                }
            }

            if (string.IsNullOrEmpty(text))
                text = ", ";

            if (!useFormatting)
                return text;

            return text.ToHtml();
        }

        /// <summary>
        /// Gets image index.
        /// </summary>
        /// <returns></returns>
        protected int GetImageIndex(int index, Microsoft.CodeAnalysis.Accessibility accessibility)
        {
            // The image list is taken to hold variants in a fixed order after each base index:
            // public at index, internal kinds at +1, private at +2 and protected at +3; for base
            // index n and a private member, the result is n + 2.
            switch (accessibility)
            {
                case Microsoft.CodeAnalysis.Accessibility.Public:
                    return index;
                // GetAccessibility never returns either combined protected/internal value, but
                // callers of this protected method may pass them, and both map to the internal
                // image.
                case Microsoft.CodeAnalysis.Accessibility.ProtectedAndInternal:
                case Microsoft.CodeAnalysis.Accessibility.Internal:
                case Microsoft.CodeAnalysis.Accessibility.ProtectedOrInternal:
                    return index + 1;
                case Microsoft.CodeAnalysis.Accessibility.Private:
                    return index + 2;
                case Microsoft.CodeAnalysis.Accessibility.Protected:
                    return index + 3;
                default:
                    // NotApplicable, which GetAccessibility returns when no accessibility tag is
                    // present, gives image 0, not the base index.
                    return 0;
            }
        }

        /// <summary>
        /// Substring match on the provider name: a name containing "Symbol", "ObjectCreation" or
        /// "Keyword" counts as simple, and a null name does not.
        /// </summary>
        private static bool IsSimpleContentProvider(string? provider)
        {
            return provider != null &&
                (provider.Contains("Symbol") ||
                provider.Contains("ObjectCreation") ||
                provider.Contains("Keyword"));
        }

        /// <summary>
        /// Checks run in a fixed order, so the first match wins: an item tagged both Protected and
        /// Private is treated as Protected, and an enum member is always Public.
        /// </summary>
        private static Microsoft.CodeAnalysis.Accessibility GetAccessibility(IList<string> tags)
        {
            if (tags.Contains(WellKnownTags.Public) || tags.Contains(WellKnownTags.EnumMember))
                return Microsoft.CodeAnalysis.Accessibility.Public;

            if (tags.Contains(WellKnownTags.Protected))
                return Microsoft.CodeAnalysis.Accessibility.Protected;

            if (tags.Contains(WellKnownTags.Internal))
                return Microsoft.CodeAnalysis.Accessibility.Internal;

            if (tags.Contains(WellKnownTags.Private))
                return Microsoft.CodeAnalysis.Accessibility.Private;

            return Microsoft.CodeAnalysis.Accessibility.NotApplicable;
        }

        private void RetrieveInsertText(
            IDictionary<string, string> properties)
        {
            string? insertText;
            // When the key is missing, InsertText is left as it was.
            if (properties.TryGetValue("InsertionText", out insertText))
                InsertText = insertText;
        }

        /// <summary>
        /// Result of mapping one tag: the base image index, the category, and whether the image
        /// must be offset by accessibility.
        /// </summary>
        private class MemberCategoryInfo
        {
            public MemberCategoryInfo(MemberImageIndex imageIndex, CodeCompletionCategory category,
                bool accessModifierRequired)
            {
                ImageIndex = imageIndex;
                Category = category;
                AccessModifierRequired = accessModifierRequired;
            }

            public MemberImageIndex ImageIndex { get; }

            public CodeCompletionCategory Category { get; }

            /// <summary>
            /// True for declared members such as methods, fields and types, whose image index
            /// GetImageIndex adjusts; false for items like keywords, locals and snippets, which use
            /// the base index as is.
            /// </summary>
            public bool AccessModifierRequired { get; }
        }

        /// <summary>
        /// Maps one Roslyn tag to category info; tags not in the switch, such as the accessibility
        /// tags, return null.
        /// </summary>
        private MemberCategoryInfo? GetMemberCategoryInfo(string tag)
        {
            CodeCompletionCategory? GetCategory(MemberImageIndex memberImageIndex, string categoryName,
                string categoryDisplayName)
            {
                // A category already held for this image index in the caller's dictionary is
                // reused, so the name arguments of later calls are ignored.
                if (categories != null && categories.TryGetValue(memberImageIndex, out CodeCompletionCategory? result))
                    return result;

                // The category id is the enum name of the image index, and its last argument is
                // the numeric image index.
                result = new CodeCompletionCategory(memberImageIndex.ToString(), categoryName,
                    categoryDisplayName, (int)memberImageIndex);

                // A new category is stored only when a dictionary was given; without one, every
                // call creates a fresh category object.
                if (categories != null)
                    categories[memberImageIndex] = result;

                return result;
            }

            // Builds info for tags whose image index depends on accessibility.
            MemberCategoryInfo GetInfo1(MemberImageIndex memberImageIndex, string categoryName,
                string categoryDisplayName)
            {
                return new MemberCategoryInfo(memberImageIndex, GetCategory(memberImageIndex, categoryName,
                    categoryDisplayName)!, true);
            }

            // Builds info for tags whose image index is used as is.
            MemberCategoryInfo GetInfo2(MemberImageIndex memberImageIndex, string categoryName,
                string categoryDisplayName)
            {
                return new MemberCategoryInfo(memberImageIndex, GetCategory(memberImageIndex, categoryName,
                    categoryDisplayName)!, false);
            }

            switch (tag)
            {
                case WellKnownTags.Assembly:
                    return GetInfo2(MemberImageIndex.Assembly, "Assemblies", StringConsts.CategoryAssemblies);
                case WellKnownTags.Class:
                    return GetInfo1(MemberImageIndex.Class, "Classes", StringConsts.CategoryClasses);
                case WellKnownTags.Constant:
                    return GetInfo1(MemberImageIndex.Constant, "Constants", StringConsts.CategoryConstants);
                case WellKnownTags.Delegate:
                    return GetInfo1(MemberImageIndex.Delegate, "Delegates", StringConsts.CategoryDelegates);
                case WellKnownTags.Enum:
                    return GetInfo1(MemberImageIndex.Enum, "Enums", StringConsts.CategoryEnums);
                // Enum members share the field image and category, and GetAccessibility treats
                // them as public.
                case WellKnownTags.EnumMember:
                    return GetInfo1(MemberImageIndex.Field, "Fields", StringConsts.CategoryFields);
                case WellKnownTags.Event:
                    return GetInfo1(MemberImageIndex.Event, "Events", StringConsts.CategoryEvents);
                case WellKnownTags.ExtensionMethod:
                    return GetInfo1(MemberImageIndex.MethodExtension, "Extension Methods", StringConsts.CategoryExtensionMethods);
                case WellKnownTags.Field:
                    return GetInfo1(MemberImageIndex.Field, "Fields", StringConsts.CategoryFields);
                case WellKnownTags.Interface:
                    return GetInfo1(MemberImageIndex.Interface, "Interfaces", StringConsts.CategoryInterfaces);
                case WellKnownTags.Keyword:
                    return GetInfo2(MemberImageIndex.Keyword, "Keywords", StringConsts.CategoryKeywords);
                case WellKnownTags.Namespace:
                    return GetInfo2(MemberImageIndex.Namespace, "Namespaces", StringConsts.CategoryNamespaces);
                case WellKnownTags.Method:
                    return GetInfo1(MemberImageIndex.Method, "Methods", StringConsts.CategoryMethods);
                case WellKnownTags.Module:
                    return GetInfo1(MemberImageIndex.Module, "Modules", StringConsts.CategoryModules);
                case WellKnownTags.Operator:
                    return GetInfo2(MemberImageIndex.Opeartor, "Operators", StringConsts.CategoryOperators);
                case WellKnownTags.Parameter:
                    return GetInfo2(MemberImageIndex.Parameter, "Parameters", StringConsts.CategoryParameters);
                case WellKnownTags.Local:
                    return GetInfo2(MemberImageIndex.Local, "Locals", StringConsts.CategoryLocals);
                // Labels, range variables and type parameters share the field image and category,
                // but with no accessibility offset.
                case WellKnownTags.Label:
                case WellKnownTags.RangeVariable:
                case WellKnownTags.TypeParameter:
                    return GetInfo2(MemberImageIndex.Field, "Fields", StringConsts.CategoryFields);
                case WellKnownTags.Property:
                    return GetInfo1(MemberImageIndex.Property, "Properties", StringConsts.CategoryProperties);
                case WellKnownTags.Structure:
                    return GetInfo1(MemberImageIndex.Struct, "Structs", StringConsts.CategoryStructs);
                case WellKnownTags.Snippet:
                    return GetInfo2(MemberImageIndex.Snippet, "Snippets", StringConsts.CategorySnippets);
                case WellKnownTags.Reference:
                    return GetInfo2(MemberImageIndex.Reference, "References", StringConsts.CategoryReferences);
                // Any tag not listed here, including Public, Intrinsic, Error and Warning, gives
                // no info.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Goes through the tags in order; each recognised tag overwrites Category and ImageIndex,
        /// so the last recognised tag decides both.
        /// </summary>
        private void RetrieveImageAndCategory(IList<string> tags)
        {  // we make categorization using the following criteria: https://github.com/dotnet/roslyn/blob/master/src/EditorFeatures/Core/Shared/Tags/Glyph.cs

            foreach (var tag in tags)
            {
                var info = GetMemberCategoryInfo(tag);
                if (info != null)
                {
                    // For tags ["Public", "Method"], the first tag sets the uncategorized
                    // category, and then the Method tag replaces it with the methods category and
                    // the public method image.
                    Category = info.Category;
                    // The accessibility is read from the whole tag list, not from the current tag.
                    if (info.AccessModifierRequired)
                        ImageIndex = GetImageIndex((int)info.ImageIndex, GetAccessibility(tags));
                    else
                        ImageIndex = (int)info.ImageIndex; // local/snippet/special
                }
                else
                {
                    // An unrecognised tag only sets the shared uncategorized category when nothing
                    // is set yet, so it never replaces a category found earlier.
                    if (this.Category == null) Category = uncategorized;
                }
            }
        }

        /// <summary>
        /// Called once from the Description getter; writes the cached text to base.Description.
        /// </summary>
        private void RetrieveDescription()
        {
            // With no document or no item there is nothing to ask, and the base description stays
            // as it is.
            if (document == null || item == null)
                return;

            Microsoft.CodeAnalysis.Completion.CompletionService? service =
                Microsoft.CodeAnalysis.Completion.CompletionService.GetService(document);
            // The completion service for the document's language builds the description; .Result
            // waits for the task, so the first Description read blocks until it finishes.
            CompletionDescription description = Microsoft.CodeAnalysis.Completion.CompletionService.GetService(document)
                .GetDescriptionAsync(document, item, CancellationToken.None).Result;

            // The tagged parts are rendered as HTML when the owner uses HTML formatting, and
            // LexerColors is passed along for highlighting.
            base.Description = TaggedTextExtensions.ToDisplayString(description.TaggedParts,
                Owner != null && Owner.UseHtmlFormatting, LexerColors);
        }

        /// <summary>
        /// Tags contain a collection of tags that categorize the completion items.
        /// This class exposes well known tags. Visit the <see href="https://github.com/dotnet/roslyn/blob/main/src/EditorFeatures/Core/Shared/Tags/WellKnownTags.cs">WellKnownTags.cs</see>
        /// for most up-to-date well known tags.
        /// </summary>
        public static class WellKnownTags
        {
            #region Well-known tag values

            /// <summary>
            /// Indicates the public field of a type.
            /// </summary>
            public const string Public = nameof(Public);

            /// <summary>
            /// Indicates the protected field of a type.
            /// </summary>
            public const string Protected = nameof(Protected);

            /// <summary>
            /// Indicates the private field of a type.
            /// </summary>
            public const string Private = nameof(Private);

            /// <summary>
            /// Indicates the internal field of a type.
            /// </summary>
            public const string Internal = nameof(Internal);

            /// <summary>
            /// Indicates a file.
            /// </summary>
            public const string File = nameof(File);

            /// <summary>
            /// Indicates a project.
            /// </summary>
            public const string Project = nameof(Project);

            /// <summary>
            /// Indicates a folder.
            /// </summary>
            public const string Folder = nameof(Folder);

            /// <summary>
            /// Indicates an assembly.
            /// </summary>
            public const string Assembly = nameof(Assembly);

            /// <summary>
            /// Indicates a class.
            /// </summary>
            public const string Class = nameof(Class);

            /// <summary>
            /// Indicates a constant.
            /// </summary>
            public const string Constant = nameof(Constant);

            /// <summary>
            /// Indicates a delegate.
            /// </summary>
            public const string Delegate = nameof(Delegate);

            /// <summary>
            /// Indicates a enum.
            /// </summary>
            public const string Enum = nameof(Enum);

            /// <summary>
            /// Indicates a enumeration member.
            /// </summary>
            public const string EnumMember = nameof(EnumMember);

            /// <summary>
            /// Indicates an event.
            /// </summary>
            public const string Event = nameof(Event);

            /// <summary>
            /// Indicates an extension method.
            /// </summary>
            public const string ExtensionMethod = nameof(ExtensionMethod);

            /// <summary>
            /// Indicates a field.
            /// </summary>
            public const string Field = nameof(Field);

            /// <summary>
            /// Indicates an interface.
            /// </summary>
            public const string Interface = nameof(Interface);

            /// <summary>
            /// Indicates an intrinsic (a predefined type).
            /// </summary>
            public const string Intrinsic = nameof(Intrinsic);

            /// <summary>
            /// Indicates a keyword.
            /// </summary>
            public const string Keyword = nameof(Keyword);

            /// <summary>
            /// Indicates a label.
            /// </summary>
            public const string Label = nameof(Label);

            /// <summary>
            /// Indicates a local field.
            /// </summary>
            public const string Local = nameof(Local);

            /// <summary>
            /// Indicates a namespace.
            /// </summary>
            public const string Namespace = nameof(Namespace);

            /// <summary>
            /// Indicates a method.
            /// </summary>
            public const string Method = nameof(Method);

            /// <summary>
            /// Indicates a module.
            /// </summary>
            public const string Module = nameof(Module);

            /// <summary>
            /// Indicates an operator.
            /// </summary>
            public const string Operator = nameof(Operator);

            /// <summary>
            /// Indicates a parameter.
            /// </summary>
            public const string Parameter = nameof(Parameter);

            /// <summary>
            /// Indicates a property.
            /// </summary>
            public const string Property = nameof(Property);

            /// <summary>
            /// Indicates a Range variable.
            /// </summary>
            public const string RangeVariable = nameof(RangeVariable);

            /// <summary>
            /// Indicates a Reference.
            /// </summary>
            public const string Reference = nameof(Reference);

            /// <summary>
            /// Indicates a structure.
            /// </summary>
            public const string Structure = nameof(Structure);

            /// <summary>
            /// Indicates a type parameter.
            /// </summary>
            public const string TypeParameter = nameof(TypeParameter);

            /// <summary>
            /// Indicates a snippet.
            /// </summary>
            public const string Snippet = nameof(Snippet);

            /// <summary>
            /// Indicates an error.
            /// </summary>
            public const string Error = nameof(Error);

            /// <summary>
            /// Indicates a warning.
            /// </summary>
            public const string Warning = nameof(Warning);

            #endregion
        }
    }
}
