/*
 * Holds the XAML parser defaults: the characters that trigger completion, the word delimiters, an
 * empty set of auto-indent characters, and the default option flags.
 */
namespace Veldevik.Syntax.Parsers.XAML
{
    public static class XAMLConsts
    {
        public static string DefaultCodeCompletionChars = "<>.{ ";

        public static string DefaultDelimibers = " \t.,=<>\":{}";
        
        public static string DefaultXAMLAutoIndentChars = string.Empty;

        public static SyntaxOptions DefaultXAMLOptions =
            SyntaxOptions.Outline |
            SyntaxOptions.SmartIndent |
            SyntaxOptions.CodeCompletion |
            SyntaxOptions.SyntaxErrors;
    }
}
