using System.Drawing;

using Veldevik.Common;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// Contains some parser constants.
    /// </summary>
    public class ParserConsts
    {
        /// <summary>
        /// Index of enum member image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int EnumMemberIndex = 1;

        /// <summary>
        /// Index of namespace image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int NamespaceIndex = 2;

        /// <summary>
        /// Index of class image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int ClassIndex = 3;

        /// <summary>
        /// Index of const changeable value image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int ConstIndex = 4;

        /// <summary>
        /// Index of delegate image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int DelegateIndex = 5;

        /// <summary>
        /// Index of enum image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int EnumIndex = 6;

        /// <summary>
        /// Index of event image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int EventIndex = 7;

        /// <summary>
        /// Index of field image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int FieldIndex = 8;

        /// <summary>
        /// Index of interface image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int InterfaceIndex = 9;

        /// <summary>
        /// Index of method image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int MethodIndex = 10;

        /// <summary>
        /// Index of property image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int PropertyIndex = 11;

        /// <summary>
        /// Index of struct image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int StructIndex = 12;

        /// <summary>
        /// Index of local variable image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int LocalIndex = 13;

        /// <summary>
        /// Index of keyword image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int KeywordIndex = 14;

        /// <summary>
        /// Index of snippet image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int SnippetIndex = 15;

        /// <summary>
        /// Index of type image <see cref="RoslynParser.ImageIndex"/>.
        /// </summary>
        public const int TypeIndex = ClassIndex;

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Types field.
        /// </summary>
        /// <seealso cref="RoslynParser.TypesAdornment"/>.
        public const string TypeInternalName = "Types";

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Methods field.
        /// </summary>
        /// <seealso cref="RoslynParser.MethodsAdornment"/>.
        public const string MethodInternalName = "Methods";

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Warnings field.
        /// </summary>
        /// <seealso cref="RoslynParser.WarningsAdornment"/>.
        public const string WarningsInternalName = "Warnings";

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Xml Params field.
        /// </summary>
        /// <seealso cref="RoslynParser.XmlParamsAdornment"/>.
        public const string XmlParamsInternalName = "XmlParams";

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Reswords Control field.
        /// </summary>
        /// <seealso cref="RoslynParser.ReswordsControlAdornment"/>.
        public const string ReswordsControlInternalName = "ReswordsControl";

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Excluded Code field.
        /// </summary>
        /// <seealso cref="RoslynParser.ExcludedCodeAdornment"/>.
        public const string ExcludedCodeInternalName = "ExcludedCode";

        /// <summary>
        /// <see cref="RoslynParser"/> internal name for Locals Name field.
        /// </summary>
        /// <seealso cref="RoslynParser.LocalsNameAdornment"/>.
        public const string LocalsNameInternalName = "LocalsName";

        /// <summary>
        /// Comment start for xml documentation for cs language.
        /// </summary>
        public const string XmlCommentStart = "///";

        /// <summary>
        /// Comment start for xml documentation for vb language.
        /// </summary>
        public const string XmlVbCommentStart = "'''";

        /// <summary>
        /// Value modifier in code completion.
        /// </summary>
        public const string ValueModifier = "value";

        /// <summary>
        /// Control keyword for Caret completion.
        /// </summary>
        public const string ControlKeyword = "keyword - control";

        /// <summary>
        /// Local name for Caret completion.
        /// </summary>
        public const string LocalName = "local name";

        /// <summary>
        /// Method name for Caret completion.
        /// </summary>
        public const string MethodName = "method name";

        /// <summary>
        /// Method name for Caret completion.
        /// </summary>
        public const string ExtensionMethodName = "extension method name";

        /// <summary>
        /// Class or struct name symbol for Caret completion.
        /// </summary>
        public const string StaticSymbol = "static symbol";

        /// <summary>
        /// Look ahead lines number, if async is using.
        /// </summary>
        public static int LookAheadLinesAsync = 512;

        /// <summary>
        /// Look ahead lines number, if async is not using.
        /// </summary>
        public static int LookAheadLines = 128;

        /// <summary>
        /// Is using default syntax options.
        /// </summary>
        /// <seealso cref="SyntaxOptions"/>
        public static SyntaxOptions DefaultSyntaxOptions = SyntaxOptions.FolderOutline |
                     SyntaxOptions.PortableLexer | SyntaxOptions.StatementsGuideLines |
                     SyntaxOptions.DeclarationGuideLines | SyntaxOptions.AutoCodeCompletion |
                     SyntaxOptions.CodeCompletionInString | SyntaxOptions.AsyncSyntax |
                     SyntaxOptions.FastParsing;

        /// <summary>
        /// Is using default syntax options for visual basic parser.
        /// </summary>
        /// <seealso cref="SyntaxOptions"/>
        public static SyntaxOptions DefaultVbSyntaxOptions = ParserConsts.DefaultSyntaxOptions |
                    SyntaxOptions.CaseSensitive | SyntaxOptions.VbSyntax;

        /// <summary>
        /// If <c>True</c> code completion for other lists (once) will refresh together with main one while typing.
        /// </summary>
        public static bool ImmediateCodeCompletionWhileTyping = true;

        /// <summary>
        /// Default code completion delay.
        /// </summary>
        public static int DefaultCodeCompletionDelay = 200;

        /// <summary>
        /// Example of using: <see cref="RoslynParser.TypesAdornment"/>.
        /// </summary>
        public static Color DefaultTypeForeColor = Color.FromArgb(49, 145, 179);

        /// <summary>
        /// Example of using: <see cref="RoslynParser.WarningsAdornment"/>.
        /// /// </summary>
        public static Color DefaultWarningsForeColor = Color.Navy;

        /// <summary>
        /// Example of using: <see cref="RoslynParser.XmlParamsAdornment"/>.
        /// </summary>
        public static Color DefaultXmlParamsForeColor = Color.Black;

        /// <summary>
        /// Example of using: <see cref="RoslynParser.MethodsAdornment"/>.
        /// </summary>
        public static Color DefaultMethodForeColor = Color.SaddleBrown;

        /// <summary>
        /// Example of using: <see cref="RoslynParser.ReswordsControlAdornment"/>.
        /// </summary>
        public static Color DefaultReswordsControlForeColor = Color.Purple;

        /// <summary>
        /// Example of using: <see cref="RoslynParser.ExcludedCodeAdornment"/>.
        /// </summary>
        public static Color DefaultExcludedCodeForeColor = Color.Gray;

        /// <summary>
        /// Example of using: <see cref="RoslynParser.LocalsNameAdornment"/>.
        /// </summary>
        public static Color DefaultLocalsNameForeColor = Color.FromArgb(31, 55, 127);

        /// <summary>
        /// Example of using is <see cref="Veldevik.Syntax.Parsers.Roslyn.RoslynParser.SmartFormatChars"/>.
        /// </summary>
        public static string DefaultCsSmartFormatChars = "};";

        /// <summary>
        /// Default smart format characters for visual basic parser.
        /// </summary>
        public static string DefaultVbSmartFormatChars = string.Empty;

        /// <summary>
        /// This characters used as default normal code completion chars in the case sensitive languages.
        /// </summary>
        /// <seealso cref="Veldevik.Syntax.Lexer.Lexer.CodeCompletionChars"/>.
        public static string DefaultCsCodeCompletionChars = ".(<>,/abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ= ";

        /// <summary>
        /// This characters used as default extended code completion chars in the case sensitive languages.
        /// If they was typed in code completion list will activated automatically.
        /// </summary>
        /// <seealso cref="Veldevik.Syntax.Lexer.Lexer.CodeCompletionChars"/>.
        public static string DefaultCsExtendedCodeCompletionChars = ".(<>,{[\"'/abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ= ";

        /// <summary>
        /// This characters used as default normal code completion chars in the visual basic language.
        /// /// </summary>
        /// <seealso cref="Veldevik.Syntax.Lexer.Lexer.CodeCompletionChars"/>.
        public static string DefaultVbCodeCompletionChars = ".(=,<>'abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ ";

        /// <summary>
        /// This characters used as default extended code completion chars in the visual basic language.
        /// If they was typed in code completion list will activated automatically.
        /// </summary>
        /// <seealso cref="Veldevik.Syntax.Lexer.Lexer.CodeCompletionChars"/>.
        public static string DefaultVbExtendedCodeCompletionChars = ".(=,<>\"'abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ ";

        /// <summary>
        /// Default automatic auto indent characters for cs language.
        /// </summary>
        public static string DefaultCsAutoIndentChars = "{";

        /// <summary>
        /// Default automatic auto indent characters for visual basic language.
        /// </summary>
        public static string DefaultVbAutoIndentChars = string.Empty;

        /// <summary>
        /// Default control delimiters.
        /// </summary>
        public static string DefaultDelimiters = ";.,:'\"{}[]()?!@$%^&*-+=|\\/<>";

        /// <summary>
        /// Gets self created xml tag with substitute.
        /// </summary>
        /// <remarks>It allows to not depend from specific class implemented by some xml document.</remarks>
        public static string XmlTag = "<{0}>";

        /// <summary>
        /// Gets self created xml tag with substitute.
        /// </summary>
        /// <remarks>It allows to not depend from specific class implemented by some xml document.</remarks>
        public static string XmlEndTag = "</{0}>";

        /// <summary>
        /// Gets self created xml tag with substitute.
        /// </summary>
        /// <remarks>It allows to not depend from specific class implemented by some xml document.</remarks>
        public static string XmlComplexTag = "<{0} {1}=\"{2}\"></{0}>";

        /// <summary>
        /// Syntax reparse interval in milliseconds.
        /// </summary>
        public static int DefaultSyntaxInterval = 200;

        /// <summary>
        /// Parsing interval in milliseconds.
        /// </summary>
        public static int DefaultParseInterval = 200;

        /// <summary>
        /// Gets or sets maximal number of diagnostic messages will be kept.
        /// </summary>
        public static int MaxDiagnosticCount = -1;

        /// <summary>
        /// Gets or sets a value indicating whether it is necessary to process as
        /// Javascript or as Css processor is called.
        /// ***.css
        /// *.js
        /// This is for Asp.Net Web Form and MVC documents (*.aspx, *.razor).
        /// </summary>
        public static bool ProcessEmbeddedScriptDocuments = true;

        /// <summary>
        /// Default value for Parser.StatementsGuideLines property.
        /// </summary>
        public static bool StatementsGuideLines = true;

        /// <summary>
        /// Default value for Parser.DeclarationGuideLines property.
        /// </summary>
        public static bool DeclarationGuideLines = true;

        /// <summary>
        /// Default namespace list for Win forms editor.
        /// </summary>
        public static string DefaultWinFormsNamespaces =
            "Microsoft.VisualBasic, System, " +
            "System.Collections, System.Collections.Generic, System.Data, " +
            "System.Diagnostics, System.Drawing, System.Linq, System.Threading.Tasks, " +
            "System.Windows.Forms, System.Xml.Linq";

        /// <summary>
        /// Default namespace list for WPF editor.
        /// </summary>
        public static string DefaultWPFNamespaces =
            "Microsoft.VisualBasic, System, " +
            "System.Collections, System.Collections.Generic, System.Data, " +
            "System.Diagnostics, System.Linq, System.Threading.Tasks, " +
            "System.Windows, System.Windows.Controls, System.Windows.Data, " +
            "System.Windows.Documents, System.Windows.Input, System.Windows.Media, " +
            "System.Windows.Media.Imaging, System.Windows.Navigation, System.Windows.Shapes, " +
            "System.Xml.Linq";
    }
}
