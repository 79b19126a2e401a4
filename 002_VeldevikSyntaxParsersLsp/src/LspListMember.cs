/*
 * Maps an LSP completion item's kind to a code-completion category for one list entry. The
 * constructor that takes a kind calls RetrieveCategory, which sets the inherited Category from
 * GetCategory; the other two constructors leave Category untouched. GetCategory picks names
 * through a switch and builds each category once per kind, caching it in this instance's
 * dictionary, while kinds the switch does not name get one static fallback.
 */
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using OmniSharp.Extensions.LanguageServer.Protocol.Models;
using System.Collections.Generic;
using CompletionItemKind = OmniSharp.Extensions.LanguageServer.Protocol.Models.CompletionItemKind;

namespace Veldevik.Syntax.Parsers.Lsp
{
    public class LspListMember : ListMember
    {
        /// <summary>
        /// Single static fallback, so every unlisted kind, in any instance, yields this same
        /// object.
        /// </summary>
        private static CodeCompletionCategory uncategorized = new(
                "Uncategorized", "Uncategorized");

        /// <summary>
        /// Per-instance cache from kind to the category built for it; because it is not static,
        /// separate instances never share entries.
        /// </summary>
        private Dictionary<CompletionItemKind, CodeCompletionCategory> categories = new();

        public LspListMember()
        {
        }

        public LspListMember(IListMembers owner)
            : base(owner)
        {
        }

        public LspListMember(IListMembers owner, CompletionItemKind kind)
            : base(owner)
        {
            RetrieveCategory(kind);
        }

        public bool Selected
        {
            get;
            set;
        }

        private void RetrieveCategory(CompletionItemKind kind)
        {
            Category = GetCategory(kind);
        }

        private CodeCompletionCategory GetCategory(CompletionItemKind kind)
        {
            // Returns the cached category for the kind if there is one; otherwise it builds a
            // category named after the enum member, stores it under the kind and returns it.
            CodeCompletionCategory GetCategory(
                CompletionItemKind kind,
                string categoryName,
                string categoryDisplayName)
            {
                if (categories is not null && categories.TryGetValue(kind, out var category))
                    return category;

                // LSP kinds are numbered from 1, so the ordinal is shifted to start at 0; for
                // example Text (1) gets 0 and Method (2) gets 1.
                category = new(
                    kind.ToString(),
                    categoryName: categoryName,
                    categoryDisplayName: categoryDisplayName,
                    ordinalInParent: (int)kind - 1);

                if(categories is not null)
                    categories.Add(kind, category);

                return category;
            }

            // Forwards to the local GetCategory above; the switch cases call this form.
            CodeCompletionCategory GetCat(
                CompletionItemKind @as,
                string categoryName,
                string categoyDisplayName)
            {
                return GetCategory(@as, categoryName, categoyDisplayName);
            }

            // Each listed kind keys its own category object with its own ordinal, even where names
            // repeat: Field and EnumMember both use Fields, and Constructor reuses Methods.
            switch (kind)
            {
                case CompletionItemKind.Class:
                    return GetCat(kind, "Classes", StringConsts.CategoryClasses);
                case CompletionItemKind.Struct:
                    return GetCat(kind, "Structs", StringConsts.CategoryStructs);
                case CompletionItemKind.Constant:
                    return GetCat(kind, "Constants", StringConsts.CategoryConstants);
                case CompletionItemKind.Snippet:
                    return GetCat(kind, "Snippets", StringConsts.CategorySnippets);
                case CompletionItemKind.Enum:
                    return GetCat(kind, "Enums", StringConsts.CategoryEnums);
                case CompletionItemKind.Field:
                case CompletionItemKind.EnumMember:
                    return GetCat(kind, "Fields", StringConsts.CategoryFields);
                case CompletionItemKind.Function:
                    return GetCat(kind, "Functions", StringConsts.CategoryFunctions);
                case CompletionItemKind.Method:
                    return GetCat(kind, "Methods", StringConsts.CategoryMethods);
                case CompletionItemKind.Event:
                    return GetCat(kind, "Events", StringConsts.CategoryEvents);
                case CompletionItemKind.Interface:
                    return GetCat(kind, "Interfaces", StringConsts.CategoryInterfaces);
                case CompletionItemKind.Keyword:
                    return GetCat(kind, "Keywords", StringConsts.CategoryKeywords);
                case CompletionItemKind.Constructor:
                    return GetCat(kind, "Methods", StringConsts.CategoryMethods);
                case CompletionItemKind.Module:
                    return GetCat(kind, "Modules", StringConsts.CategoryModules);
                case CompletionItemKind.Operator:
                    return GetCat(kind, "Operators", StringConsts.CategoryOperators);
                case CompletionItemKind.Property:
                    return GetCat(kind, "Properties", StringConsts.CategoryProperties);
                case CompletionItemKind.Reference:
                    return GetCat(kind, "References", StringConsts.CategoryReferences);
                case CompletionItemKind.Text:
                    return GetCat(kind, "Texts", StringConsts.CategoryTexts);
                case CompletionItemKind.TypeParameter:
                    return GetCat(kind, "TypeParameters", StringConsts.CategoryTypeParameters);
                case CompletionItemKind.Unit:
                    return GetCat(kind, "Units", StringConsts.CategoryUnits);
                case CompletionItemKind.Value:
                    return GetCat(kind, "Values", StringConsts.CategoryValues);
                case CompletionItemKind.Variable:
                    return GetCat(kind, "Variables", StringConsts.CategoryVariables);
                default:
                    // Kinds with no case, such as File or Folder, return the shared fallback and
                    // add nothing to the cache.
                    return uncategorized;
            }
        }
    }
}
