using System.Text;
using System.Text.RegularExpressions;
using Veldevik.Syntax.CodeCompletion;
using TextMateSharp.Grammars;

namespace Veldevik.Syntax.Parsers.TextMate
{
    /// <summary>
    /// Represents a collection of extension methods to interoperate with other assemblies.
    /// </summary>
    public static class CodeSnippetExtensions
    {
        /// <summary>
        /// Represents a stub string that is used during string processing.
        /// </summary>
        private const string DelimStr = "dummydelim";

        /// <summary>
        /// Fills the members of the code snippets provider for the specified language snippets.
        /// </summary>
        /// <param name="provider">
        /// The code snippets provider to store generated snippets.
        /// </param>
        /// <param name="languageSnippets">
        /// The language snippets for a particular language.
        /// </param>
        /// <param name="imageIndex">
        /// The index of the image associated with the snippet.
        /// </param>
        public static void FillMembers(
            this ICodeSnippetsProvider provider,
            LanguageSnippets languageSnippets,
            int imageIndex)
        {
            // Each key of the snippet dictionary becomes both the title and the shortcut, so
            // snippet names must be unique per language and are typed as-is to expand.
            foreach (string key in languageSnippets.Snippets.Keys)
            {
                CodeSnippet codeSnippet = new();
                LanguageSnippet snippet = languageSnippets.Snippets[key];
                codeSnippet.Header.Title = key;
                codeSnippet.Header.Shortcut = key;
                codeSnippet.Header.Description = snippet.Description;
                StringBuilder code = new();
                AppendSnippetCode(code, codeSnippet, snippet.Body);
                codeSnippet.Code.Code = code.ToString();
                // The code built above writes each placeholder as $name$, so the delimiter must
                // stay "$" for the literals to be recognised.
                codeSnippet.Code.Delimiter = "$";
                codeSnippet.ImageIndex = imageIndex;
                provider.Add(codeSnippet);
            }
        }

        /// <summary>
        /// Appends code for a given snippet to a StringBuilder.
        /// </summary>
        /// <param name="sb">
        /// A StringBuilder to which code will be appended.
        /// </param>
        /// <param name="snippet">
        /// A snippet to be processed.
        /// </param>
        /// <param name="code">
        /// An array of strings containing the snippet code.
        /// </param>
        private static void AppendSnippetCode(
            StringBuilder sb,
            CodeSnippet snippet,
            string[] code)
        {
            // Each body line is appended with its own line break, so a body of three strings
            // yields three lines; an empty body yields empty code.
            foreach (string codeItem in code)
            {
                // Remove the final cursor position markers:
                string codeValue = codeItem.Replace("$0", string.Empty);

                // Search for variables:
                string nameDelim = "(\\$\\{[0-9]+:)([A-Za-z]+)(\\})";
                // The pattern matches only ${n:word} with a purely alphabetic default;
                // ${1:foo_bar}, ${1:x1} or a bare $1 are left untouched in the output.
                Regex nameRegex = new(
                    nameDelim,
                    RegexOptions.Compiled | RegexOptions.Singleline);
                MatchCollection? nameMatches = nameRegex?.Matches(codeValue);

                // If there are any variables, assign them into the first declaration:
                if (nameMatches != null)
                {
                    // Group 2 is the alphabetic name, so "${1:name}" yields the literal ID "name".
                    foreach (Match nameMatch in nameMatches)
                    {
                        if (nameMatch.Success)
                        {
                            if (nameMatch.Groups != null && nameMatch.Groups.Count > 2)
                            {
                                // All literals share the first declaration, which is created on
                                // the first match; a snippet without matches gets no declaration.
                                ICodeSnippetDeclaration declaration = snippet.Declarations.Count == 0
                                    ? snippet.Declarations.AddDeclaration() : snippet.Declarations[0];
                                var id = nameMatch.Groups[2].Value;
                                // IDs are compared case-insensitively, so "Name" and "name" in the
                                // same or later lines collapse into one literal, with the first
                                // spelling kept.
                                if (!declaration.Literals.Where(
                                    e => string.Compare(e.ID, id, true) == 0).Any())
                                {
                                    CodeSnippetLiteral literal = new();
                                    literal.ID = id;
                                    // The placeholder text doubles as the default value, so an
                                    // expanded snippet initially shows the name itself.
                                    literal.Default = id;
                                    declaration.Literals.Add(literal);
                                }
                            }
                        }
                    }
                }

                // Enclose all declarations by dollar signs ($).
                codeValue = Regex.Replace(
                    codeValue,
                    nameDelim,
                    DelimStr + "$2" + DelimStr);

                // Next, replace dummy delimiter with an actual symbol of the delimiter:
                codeValue = codeValue.Replace(DelimStr, "$");

                // The two-step replace writes "$" through a stub because "$" in a regex
                // replacement string is itself a substitution marker; ${1:name} becomes $name$.
                sb.AppendLine(codeValue);
            }
        }
    }
}
