// Stand-in for the editor core's Veldevik.Syntax.Lexer namespace: lexers, schemes and styles.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Veldevik.Syntax.Lexer
{
    /// <summary>Anything that colours lines of text: a parser, or a plain lexer.</summary>
    public interface ILexer
    {
        ILexScheme Scheme { get; set; }
        IStringList Strings { get; set; }
        string FileName { get; set; }
        int ParseText(int state, int line, string str, ref StringItemInfo[] colorData);
        void ReparseText();
    }

    public interface ILexScheme
    {
        string FileType { get; set; }
        ILexStyles Styles { get; }
    }

    public interface ILexStyle
    {
        string Name { get; set; }
        string Desc { get; set; }
        int Index { get; }
        Color ForeColor { get; set; }
        Color BackColor { get; set; }
        FontStyle FontStyle { get; set; }
        bool PlainText { get; set; }
    }

    public interface ILexStyles : IList<ILexStyle>
    {
        ILexStyle FindLexStyle(string name);
        int IndexOf(string name);
    }

    public class LexStyle : ILexStyle
    {
        private readonly ILexScheme scheme;

        public LexStyle() { }

        public LexStyle(ILexScheme scheme)
        {
            this.scheme = scheme;
        }

        public string Name { get; set; }
        public string Desc { get; set; }
        public int Index => scheme?.Styles.IndexOf(this) ?? -1;
        public Color ForeColor { get; set; }
        public Color BackColor { get; set; } = Color.Empty;
        public FontStyle FontStyle { get; set; }
        public bool PlainText { get; set; }
    }

    public class LexStyles : List<ILexStyle>, ILexStyles
    {
        public ILexStyle FindLexStyle(string name)
            => Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        public int IndexOf(string name)
            => FindIndex(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public class LexScheme : ILexScheme
    {
        public string FileType { get; set; }
        public ILexStyles Styles { get; } = new LexStyles();
    }
}
