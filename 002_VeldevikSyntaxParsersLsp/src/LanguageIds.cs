namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// Provides recognized LSP language identifiers.
/// </summary>
/// <remarks>
/// Some of the LSP identifiers.
/// </remarks>
public static class LanguageIds
{
    /// <summary>
    /// ABAP language ID.
    /// </summary>
    public const string Abap = "abap";

    /// <summary>
    /// Windows bat language ID.
    /// </summary>
    public const string WindowsBat = "bat";

    /// <summary>
    /// BibTeX language ID.
    /// </summary>
    public const string BibTeX = "bibtex";

    /// <summary>
    /// Clojure language ID.
    /// </summary>
    public const string Clojure = "clojure";

    /// <summary>
    /// Coffeescript language ID.
    /// </summary>
    public const string Coffeescript = "coffeescript";

    /// <summary>
    /// C language ID.
    /// </summary>
    public const string C = "c";

    /// <summary>
    /// C++ language ID.
    /// </summary>
    public const string Cpp = "cpp";

    /// <summary>
    /// C# language ID.
    /// </summary>
    public const string CSharp = "csharp";

    /// <summary>
    /// Cascading Style Sheets language ID.
    /// LSP servers take into account that language ID in this case can be configured
    /// by several variants based on source code.
    /// </summary>
    public const string Css = "css";

    /// <summary>
    /// Diff language ID.
    /// </summary>
    public const string Diff = "diff";

    /// <summary>
    /// Dart language ID.
    /// </summary>
    public const string Dart = "dart";

    /// <summary>
    /// Dockerfile Language ID.
    /// </summary>
    public const string Dockerfile = "dockerfile";

    /// <summary>
    /// F# language ID.
    /// </summary>
    public const string FSharp = "fsharp";

    /// <summary>
    /// Git commit and git rebase language ID.
    /// LSP servers take into account that language ID in this case can contain
    /// a very similar value.
    /// </summary>
    public const string Git = "git-commit and git-rebase";

    /// <summary>
    /// Go language ID.
    /// </summary>
    public const string Go = "go";

    /// <summary>
    /// Groovy language ID.
    /// </summary>
    public const string Groovy = "groovy";

    /// <summary>
    /// Handlebars language ID.
    /// </summary>
    public const string Handlebars = "handlebars";

    /// <summary>
    /// HTML language ID.
    /// </summary>
    public const string Html = "html";

    /// <summary>
    /// Ini language ID.
    /// </summary>
    public const string Ini = "ini";

    /// <summary>
    /// Java language ID.
    /// </summary>
    public const string Java = "java";

    /// <summary>
    /// Java Script language ID.
    /// </summary>
    public const string JavaScript = "javascript";

    /// <summary>
    /// Java Script React language ID.
    /// </summary>
    public const string JavaScriptReact = "javascriptreact";

    /// <summary>
    /// JSON language ID.
    /// </summary>
    public const string Json = "json";

    /// <summary>
    /// LaTeX language ID.
    /// </summary>
    public const string LaTeX = "latex";

    /// <summary>
    /// Less language ID.
    /// </summary>
    public const string Less = "less";

    /// <summary>
    /// Lua language ID.
    /// </summary>
    public const string Lua = "lua";

    /// <summary>
    /// Makefile language ID.
    /// </summary>
    public const string Makefile = "makefile";

    /// <summary>
    /// Markdown language ID.
    /// </summary>
    public const string Markdown = "markdown";

    /// <summary>
    /// Objective-C language ID.
    /// </summary>
    public const string ObjectiveC = "objective-c";

    /// <summary>
    /// Objective-CPP language ID.
    /// </summary>
    public const string ObjectiveCpp = "objective-cpp";

    /// <summary>
    /// Perl language ID.
    /// </summary>
    public const string Perl = "perl";

    /// <summary>
    /// Perl 6 language ID.
    /// </summary>
    public const string Perl6 = "perl6";

    /// <summary>
    /// Hypertext Preprocessor language ID.
    /// </summary>
    public const string Php = "php";

    /// <summary>
    /// PowerShell language ID.
    /// </summary>
    public const string Powershell = "powershell";

    /// <summary>
    /// Pug language ID.
    /// </summary>
    public const string Pug = "jade";

    /// <summary>
    /// Python language ID.
    /// </summary>
    public const string Python = "python";

    /// <summary>
    /// R language ID.
    /// </summary>
    public const string R = "r";

    /// <summary>
    /// .NET Razor language ID.
    /// </summary>
    public const string Razor = "razor";

    /// <summary>
    /// Ruby language ID.
    /// </summary>
    public const string Ruby = "ruby";

    /// <summary>
    /// Rust language ID.
    /// </summary>
    public const string Rust = "rust";

    /// <summary>
    /// SCSS language ID.
    /// LSP servers take into account that language ID in this case can be configured
    /// by several variants based on source code.
    /// </summary>
    public const string Scss = "scss (syntax using curly brackets)";

    /// <summary>
    /// Scala language ID.
    /// </summary>
    public const string Scala = "scala";

    /// <summary>
    /// ShaderLab language ID.
    /// </summary>
    public const string ShaderLab = "shaderlab";

    /// <summary>
    /// Shell Script (Bash) language ID.
    /// </summary>
    public const string ShellScriptBash = "shellscript";

    /// <summary>
    /// SQL language ID.
    /// </summary>
    public const string Sql = "sql";

    /// <summary>
    /// Swift language ID.
    /// </summary>
    public const string Swift = "swift";

    /// <summary>
    /// TypeScript language ID.
    /// </summary>
    public const string TypeScript = "typescript";

    /// <summary>
    /// TypeScript React language ID.
    /// </summary>
    public const string TypeScriptReact = "typescriptreact";

    /// <summary>
    /// TeX language ID.
    /// </summary>
    public const string TeX = "tex";

    /// <summary>
    /// Visual Basic language ID.
    /// </summary>
    public const string VisualBasic = "vb";

    /// <summary>
    /// XML language ID.
    /// </summary>
    public const string Xml = "xml";

    /// <summary>
    /// XSL language ID.
    /// </summary>
    public const string Xsl = "xsl";

    /// <summary>
    /// YAML language ID.
    /// </summary>
    public const string Yaml = "yaml";
}
