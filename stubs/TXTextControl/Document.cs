// Stand-in for TX Text Control (not served): the text model shared by the controls, frames and
// headers/footers - plain text with application fields, selections and page settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;

namespace TXTextControl
{
    /// <summary>A piece of text with its fields: the body, a text frame or a header/footer.</summary>
    public interface IFormattedText
    {
        ApplicationFieldCollection ApplicationFields { get; }
        Selection Selection { get; set; }
        TextCharCollection TextChars { get; }
        ImageCollection Images { get; }
        TextFrameCollection TextFrames { get; }
    }

    /// <summary>The text of one part of a document; field positions follow every change.</summary>
    public class TextPart : IFormattedText
    {
        internal readonly StringBuilder Buffer = new StringBuilder();
        internal event Action Changed;
        private Selection selection;

        public TextPart()
        {
            ApplicationFields = new ApplicationFieldCollection(this);
            Images = new ImageCollection();
            TextFrames = new TextFrameCollection();
            selection = new Selection(0, 0) { Owner = this };
        }

        public ApplicationFieldCollection ApplicationFields { get; }
        public ImageCollection Images { get; }
        public TextFrameCollection TextFrames { get; }
        public TextCharCollection TextChars => new TextCharCollection(Buffer.ToString());

        public Selection Selection
        {
            get => selection;
            set { selection = value ?? new Selection(0, 0); selection.Owner = this; }
        }

        public virtual string Text
        {
            get => Buffer.ToString();
            set { ApplicationFields.Items.Clear(); Replace(0, Buffer.Length, value); }
        }

        /// <summary>Replaces the 0-based range; fields behind it move, fields inside it grow or shrink.</summary>
        internal void Replace(int start, int length, string text)
        {
            text = text ?? "";
            start = Math.Max(0, Math.Min(start, Buffer.Length));
            length = Math.Max(0, Math.Min(length, Buffer.Length - start));
            Buffer.Remove(start, length).Insert(start, text);
            var delta = text.Length - length;
            foreach (var f in ApplicationFields.Items)
            {
                int s = f.Start - 1, e = s + f.Length;
                if (s >= start + length) f.Start += delta;
                else if (e > start)
                {
                    var ns = Math.Min(s, start);
                    f.Start = ns + 1;
                    f.Length = Math.Max(e, start + length) + delta - ns;
                }
            }
            Changed?.Invoke();
        }

        internal void Clear()
        {
            ApplicationFields.Items.Clear();
            Images.Clear();
            TextFrames.Clear();
            Buffer.Clear();
            Changed?.Invoke();
        }
    }

    /// <summary>A 0-based range of a text part; setting its Text replaces that range.</summary>
    public class Selection
    {
        private int start, length;
        internal TextPart Owner;

        public Selection() { }
        public Selection(int start, int length) { this.start = start; this.length = length; }

        public int Start { get => Math.Min(start, Owner?.Buffer.Length ?? start); set => start = Math.Max(0, value); }
        public int Length { get => Owner == null ? length : Math.Max(0, Math.Min(length, Owner.Buffer.Length - Start)); set => length = Math.Max(0, value); }

        public string Text
        {
            get => Owner == null ? "" : Owner.Buffer.ToString(Start, Length);
            set
            {
                if (Owner == null) return;
                var s = Start;
                Owner.Replace(s, Length, value);
                start = s + (value ?? "").Length;
                length = 0;
            }
        }

        public ListFormat ListFormat { get; } = new ListFormat();
        public Color ForeColor { get; set; } = Color.Black;
        public Color TextBackColor { get; set; } = Color.Empty;

        /// <summary>Inserts a document in the given format in place of the selected text.</summary>
        public void Load(string buffer, StringStreamType type, LoadSettings settings)
        {
            var loaded = new TextPart();
            Formats.Read(loaded, Formats.FromString(buffer, type), type == StringStreamType.RichTextFormat ? "rtf" : "html", settings);
            Text = loaded.Text;
        }

        /// <summary>Writes the selected text in the given format.</summary>
        public void Save(out string buffer, StringStreamType type, SaveSettings settings)
        {
            var part = new TextPart();
            part.Replace(0, 0, Text);
            buffer = Formats.ToText(part, type);
        }
    }

    public class ListFormat
    {
        public ListType Type { get; set; }
        public NumberFormat NumberFormat { get; set; }
        public int Level { get; set; } = 1;
        public int LeftIndent { get; set; }
        public int HangingIndent { get; set; } = 360;
    }

    /// <summary>A named field of the text: Start is 1-based, as the text's callers count.</summary>
    public class TextField
    {
        internal TextPart Owner;
        private string text;

        public int Start { get; internal set; } = 1;
        public int Length { get; internal set; }
        public string Name { get; set; }
        public bool Editable { get; set; } = true;
        public bool DoubledInputPosition { get; set; }
        public bool ShowActivated { get; set; }
        public int ID { get; set; }
        public bool Deleteable { get; set; } = true;
        public HighlightMode HighlightMode { get; set; }
        public Color HighlightColor { get; set; }

        public string Text
        {
            get => Owner == null ? text : Owner.Buffer.ToString(Start - 1, Math.Min(Length, Owner.Buffer.Length - Start + 1));
            set
            {
                if (Owner == null) { text = value; Length = (value ?? "").Length; return; }
                var s = Start - 1; var l = Length;
                Owner.ApplicationFields.Items.Remove((ApplicationField)this);
                Owner.Replace(s, l, value);
                Owner.ApplicationFields.Items.Add((ApplicationField)this);
                Start = s + 1; Length = (value ?? "").Length;
            }
        }

        /// <summary>Puts the input position on the field.</summary>
        public void ScrollTo() { if (Owner != null) Owner.Selection = new Selection(Start - 1, 0); }
    }

    /// <summary>A form or merge field; Parameters hold its settings as "tag value" strings.</summary>
    public class ApplicationField : TextField
    {
        public ApplicationField(ApplicationFieldFormat format, string typeName, string text, string[] parameters)
        {
            Format = format;
            TypeName = typeName;
            Parameters = parameters;
            Text = text;
        }

        public ApplicationFieldFormat Format { get; }
        public string TypeName { get; }
        public string[] Parameters { get; set; }
    }

    public class TextFieldCollectionBase : IEnumerable
    {
        internal readonly List<ApplicationField> Items = new List<ApplicationField>();
        public int Count => Items.Count;
        public IEnumerator GetEnumerator() => Items.OrderBy(f => f.Start).ToList().GetEnumerator();
        public void CopyTo(Array array, int index) => Items.OrderBy(f => f.Start).ToArray().CopyTo(array, index);
    }

    public class ApplicationFieldCollection : TextFieldCollectionBase
    {
        private readonly TextPart owner;
        internal ApplicationFieldCollection(TextPart owner) { this.owner = owner; }

        /// <summary>Inserts the field's text at the input position.</summary>
        public bool Add(ApplicationField field)
        {
            var at = owner.Selection.Start;
            var text = field.Text ?? "";
            field.Owner = null;
            owner.Replace(at, 0, text);
            field.Owner = owner; field.Start = at + 1; field.Length = text.Length;
            Items.Add(field);
            return true;
        }

        /// <summary>Removes the field, keeping its text when keepText is True.</summary>
        public bool Remove(ApplicationField field, bool keepText)
        {
            if (!Items.Remove(field)) return false;
            if (!keepText) owner.Replace(field.Start - 1, field.Length, "");
            field.Owner = null;
            return true;
        }

        /// <summary>The field at the input position, or Nothing.</summary>
        public ApplicationField GetItem()
        {
            var pos = owner.Selection.Start + 1;
            return Items.FirstOrDefault(f => pos >= f.Start && pos <= f.Start + f.Length);
        }
    }

    public class TextChar
    {
        public TextChar(char c) { Char = c; }
        public char Char { get; }
    }

    public class TextCharCollection : IEnumerable
    {
        private readonly string text;
        internal TextCharCollection(string text) { this.text = text; }
        public int Count => text.Length;
        public IEnumerator GetEnumerator() => text.Select(c => new TextChar(c)).GetEnumerator();
    }

    public class PageSize
    {
        public PageSize(float width, float height) { Width = width; Height = height; }
        /// <summary>In hundredths of an inch, A4 by default.</summary>
        public float Width { get; set; }
        public float Height { get; set; }
    }

    public class PageMargins
    {
        public PageMargins(float left, float top, float right, float bottom) { Left = left; Top = top; Right = right; Bottom = bottom; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Right { get; set; }
        public float Bottom { get; set; }
    }
}
