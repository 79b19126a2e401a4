// Stand-in for the editor core's code snippets: snippet records, providers, and loading of code snippet XML files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Veldevik.Syntax.CodeCompletion
{
    public class CodeSnippetHeader
    {
        public string Title { get; set; }
        public string Shortcut { get; set; }
        public string Description { get; set; }
        public string Author { get; set; }
    }

    public class CodeSnippetCode
    {
        public string Code { get; set; }
        public string Delimiter { get; set; } = "$";
        public string Language { get; set; }
    }

    public class CodeSnippetLiteral
    {
        public string ID { get; set; }
        public string Default { get; set; }
        public string ToolTip { get; set; }
    }

    public interface ICodeSnippetDeclaration
    {
        IList<CodeSnippetLiteral> Literals { get; }
    }

    public class CodeSnippetDeclaration : ICodeSnippetDeclaration
    {
        public IList<CodeSnippetLiteral> Literals { get; } = new List<CodeSnippetLiteral>();
    }

    public class CodeSnippetDeclarations : List<ICodeSnippetDeclaration>
    {
        public ICodeSnippetDeclaration AddDeclaration()
        {
            var declaration = new CodeSnippetDeclaration();
            Add(declaration);
            return declaration;
        }
    }

    public class CodeSnippet
    {
        public CodeSnippetHeader Header { get; } = new CodeSnippetHeader();
        public CodeSnippetCode Code { get; } = new CodeSnippetCode();
        public CodeSnippetDeclarations Declarations { get; } = new CodeSnippetDeclarations();
        public int ImageIndex { get; set; } = -1;
    }

    public interface ICodeSnippetsProvider : IEnumerable
    {
        System.Windows.Forms.ImageList Images { get; set; }
        Veldevik.Common.AlphaImageList AlphaImages { get; set; }
        int Count { get; }
        CodeSnippet this[int index] { get; }
        CodeSnippet Add(CodeSnippet snippet);
    }

    public interface IImport
    {
        bool LoadStream(TextReader reader);
    }

    /// <summary>A list of snippets; it loads the code snippet XML format (CodeSnippets/CodeSnippet/Header, Snippet).</summary>
    public class CodeSnippets : ICodeSnippetsProvider, IImport
    {
        private readonly List<CodeSnippet> snippets = new List<CodeSnippet>();

        public System.Windows.Forms.ImageList Images { get; set; }
        public Veldevik.Common.AlphaImageList AlphaImages { get; set; }

        public int Count => snippets.Count;
        public CodeSnippet this[int index] => snippets[index];

        public CodeSnippet Add(CodeSnippet snippet)
        {
            snippets.Add(snippet);
            return snippet;
        }

        public bool LoadStream(TextReader reader)
        {
            var doc = XDocument.Load(reader);
            foreach (var el in doc.Descendants().Where(e => e.Name.LocalName == "CodeSnippet"))
            {
                var snippet = new CodeSnippet();
                var header = el.Elements().FirstOrDefault(e => e.Name.LocalName == "Header");
                snippet.Header.Title = Value(header, "Title");
                snippet.Header.Shortcut = Value(header, "Shortcut");
                snippet.Header.Description = Value(header, "Description");
                snippet.Header.Author = Value(header, "Author");
                var body = el.Elements().FirstOrDefault(e => e.Name.LocalName == "Snippet");
                var literals = body?.Descendants().Where(e => e.Name.LocalName == "Literal" || e.Name.LocalName == "Object").ToList();
                if (literals != null && literals.Count > 0)
                {
                    var declaration = snippet.Declarations.AddDeclaration();
                    foreach (var lit in literals)
                        declaration.Literals.Add(new CodeSnippetLiteral { ID = Value(lit, "ID"), Default = Value(lit, "Default"), ToolTip = Value(lit, "ToolTip") });
                }
                var code = body?.Elements().FirstOrDefault(e => e.Name.LocalName == "Code");
                if (code != null)
                {
                    snippet.Code.Code = code.Value;
                    snippet.Code.Language = (string)code.Attribute("Language");
                    snippet.Code.Delimiter = (string)code.Attribute("Delimiter") ?? "$";
                }
                Add(snippet);
            }
            return true;
        }

        private static string Value(XElement parent, string name)
            => parent?.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value;

        public IEnumerator GetEnumerator() => snippets.GetEnumerator();
    }

    /// <summary>Snippets shown as completion members: each snippet is one list member.</summary>
    public class CodeSnippetMembers : ListMembers, ICodeSnippetsProvider, IImport
    {
        private readonly CodeSnippets snippets = new CodeSnippets();

        CodeSnippet ICodeSnippetsProvider.this[int index] => snippets[index];
        int ICodeSnippetsProvider.Count => snippets.Count;

        public CodeSnippet Add(CodeSnippet snippet)
        {
            snippets.Add(snippet);
            var member = Add();
            member.Name = snippet.Header.Shortcut ?? snippet.Header.Title;
            member.Description = snippet.Header.Description;
            member.InsertText = snippet.Code.Code;
            member.ImageIndex = snippet.ImageIndex;
            member.Tag = snippet;
            return snippet;
        }

        public bool LoadStream(TextReader reader)
        {
            var loaded = new CodeSnippets();
            loaded.LoadStream(reader);
            foreach (CodeSnippet s in loaded) Add(s);
            return true;
        }
    }
}
