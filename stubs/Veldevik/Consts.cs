// Stand-in for the editor core's shared captions, internal style names and default colours.
using System.Drawing;

namespace Veldevik.Common
{
    public static class StringConsts
    {
        // status bar and panels
        public const string StatusText = "Ln {0}  Col {1}";
        public const string StatusModified = "Modified";
        public const string StatusReadOnly = "Read only";
        public const string StatusOverwrite = "OVR";
        public const string FolderNode = "<folder>";
        public const string NugetPrefix = "nuget:";
        public const string ColumnHeaderCode = "Code";
        public const string ColumnHeaderFile = "File";
        public const string ColumnHeaderLine = "Line";
        public const string CopyCaption = "Copy";
        public const string ClearAllCaption = "Clear All";
        public const string GotoLocationCaption = "Go To Location";
        public const string PressTabToInsertDelegate = "Press TAB to insert";

        // internal names of lexer styles
        public const string IdentsInternalName = "Identifiers";
        public const string NumbersInternalName = "Numbers";
        public const string ReswordsInternalName = "Reserved Words";
        public const string CommentsInternalName = "Comments";
        public const string XMLCommentsInternalName = "Xml Comments";
        public const string SymbolsInternalName = "Symbols";
        public const string WhiteSpaceInternalName = "Whitespace";
        public const string StringsInternalName = "Strings";
        public const string DirectivesInternalName = "Directives";
        public const string HTMLParamsInternalName = "Html Params";
        public const string SyntaxErrorsInternalName = "Syntax Errors";
        public const string CodeSnippetsInternalName = "Code Snippets";

        // completion categories
        public const string CategoryAssemblies = "Assemblies";
        public const string CategoryClasses = "Classes";
        public const string CategoryConstants = "Constants";
        public const string CategoryDelegates = "Delegates";
        public const string CategoryEnums = "Enums";
        public const string CategoryEvents = "Events";
        public const string CategoryExtensionMethods = "Extension Methods";
        public const string CategoryFields = "Fields";
        public const string CategoryFunctions = "Functions";
        public const string CategoryInterfaces = "Interfaces";
        public const string CategoryKeywords = "Keywords";
        public const string CategoryLocals = "Locals";
        public const string CategoryMethods = "Methods";
        public const string CategoryModules = "Modules";
        public const string CategoryNamespaces = "Namespaces";
        public const string CategoryOperators = "Operators";
        public const string CategoryParameters = "Parameters";
        public const string CategoryProperties = "Properties";
        public const string CategoryReferences = "References";
        public const string CategorySnippets = "Snippets";
        public const string CategoryStructs = "Structures";
        public const string CategoryTexts = "Texts";
        public const string CategoryTypeParameters = "Type Parameters";
        public const string CategoryUnits = "Units";
        public const string CategoryValues = "Values";
        public const string CategoryVariables = "Variables";
    }
}

namespace Veldevik.Syntax
{
    public static class SyntaxConsts
    {
        public const int DefaultParseInterval = 100;
        public const int DefaultCompletionDelay = 500;
        public const int MaxTriviaCommentLength = 100;
        public static bool DisplaySummaryForCommentOutline = true;
        public const string ReturnsDescription = "Returns";
        public const string DefaultCaretSymbol = "|";
        public const string DefaultCaretAndSelectSymbol = "||";
        public const string DefaultBoldTag = "<b>";
        public const string DefaultBoldEndTag = "</b>";
        public const string DefaultItalicTag = "<i>";
        public const string DefaultItalicEndTag = "</i>";
        public const string DefaultBrTag = "<br>";
        public static readonly Color DefaultTransparentColor = Color.Magenta;
        public static readonly Color DefaultIndentsForeColor = Color.Black;
        public static readonly Color DefaultNumbersForeColor = Color.Black;
        public static readonly Color DefaultReswordForeColor = Color.Blue;
        public static readonly Color DefaultCommentsForeColor = Color.Green;
        public static readonly Color DefaultXmlCommentsForeColor = Color.Gray;
        public static readonly Color DefaultSymbolForeColor = Color.Gray;
        public static readonly Color DefaultStringsForeColor = Color.Maroon;
        public static readonly Color DefaultDirectivesForeColor = Color.Blue;
        public static readonly Color DefaultHtmlParamsForeColor = Color.Red;
        public static readonly Color DefaultSyntaxErrorsForeColor = Color.Red;
        public static readonly Color DefaultCodeSnippetBackColor = Color.FromArgb(228, 228, 228);
    }
}
