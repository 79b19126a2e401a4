// Stand-in for GrapeCity ActiveReports (not served): sections and their controls. A section
// renders its controls at their places on a page; text boxes show their data field's value in
// their output format.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using GrapeCity.ActiveReports.Document.Section;
using DrawingFont = GrapeCity.ActiveReports.Document.Drawing.Font;

namespace GrapeCity.ActiveReports.SectionReportModel
{
    public abstract class Section : IDisposable
    {
        public string Name { get; set; } = "";
        public abstract SectionType Type { get; }
        /// <summary>In inches.</summary>
        public float Height { get; set; }
        public bool Visible { get; set; } = true;
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public object Tag { get; set; }
        public Color BackColor { get; set; } = Color.Transparent;
        public ControlCollection Controls { get; } = new ControlCollection();

        public event EventHandler Format, BeforePrint, AfterPrint;
        internal void OnFormat() => Format?.Invoke(this, EventArgs.Empty);
        internal void OnBeforePrint() => BeforePrint?.Invoke(this, EventArgs.Empty);
        internal void OnAfterPrint() => AfterPrint?.Invoke(this, EventArgs.Empty);

        internal static Section Create(string type)
        {
            switch (type)
            {
                case "ReportHeader": return new ReportHeader();
                case "ReportFooter": return new ReportFooter();
                case "PageHeader": return new PageHeader();
                case "PageFooter": return new PageFooter();
                case "GroupHeader": return new GroupHeader();
                case "GroupFooter": return new GroupFooter();
                default: return new Detail();
            }
        }

        internal float Measure() => Math.Max(Height, Controls.Cast<ARControl>().Where(c => c.Visible).Select(c => c.Top + c.Height).DefaultIfEmpty(0).Max());

        /// <summary>Shows the current row's values in the controls bound to a field.</summary>
        internal void Bind(Data.FieldCollection fields)
        {
            foreach (ARControl c in Controls)
                if (!string.IsNullOrEmpty(c.DataField) && fields.Contains(c.DataField)) c.Bind(fields[c.DataField].Value);
        }

        /// <summary>Draws the controls at the given place and returns the height used.</summary>
        internal float Render(Page page, float left, float top)
        {
            // Only the controls are drawn. The section's BackColor is never painted in this stub,
            // whereas ActiveReports fills the section's area with that color.
            foreach (ARControl c in Controls)
            {
                if (c.Visible) c.Render(page, left, top);
                page.CanvasItems.Add(new ControlInfo(c.Name, new RectangleF(left + c.Left, top + c.Top, c.Width, c.Height)));
            }
            return Measure();
        }

        public void Dispose() => Controls.Clear();
    }

    public class ReportHeader : Section { public override SectionType Type => SectionType.ReportHeader; }
    public class ReportFooter : Section { public override SectionType Type => SectionType.ReportFooter; }
    public class PageHeader : Section { public override SectionType Type => SectionType.PageHeader; }
    public class PageFooter : Section { public override SectionType Type => SectionType.PageFooter; }
    public class Detail : Section { public override SectionType Type => SectionType.Detail; }
    public class GroupHeader : Section
    {
        public override SectionType Type => SectionType.GroupHeader;
        public string DataField { get; set; } = "";
    }
    public class GroupFooter : Section { public override SectionType Type => SectionType.GroupFooter; }

    /// <summary>The report's sections; a name or an index finds one.</summary>
    public class SectionCollection : IEnumerable
    {
        private readonly List<Section> items = new List<Section>();
        public int Count => items.Count;
        public Section this[int index] => items[index];
        public Section this[string name] => items.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        public void Add(Section section) => items.Add(section);
        public Section Add(SectionType type, string name)
        {
            var section = Section.Create(type.ToString());
            section.Name = name;
            items.Add(section);
            return section;
        }
        public void Remove(Section section) => items.Remove(section);
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();

        /// <summary>Puts a group header right before the details and its footer right after them.</summary>
        public void InsertGroupHF(string headerName = null, string footerName = null)
        {
            var detail = items.FindIndex(s => s.Type == SectionType.Detail);
            if (detail < 0) detail = items.Count;
            items.Insert(detail, new GroupHeader { Name = headerName ?? "GroupHeader" + (items.OfType<GroupHeader>().Count() + 1) });
            items.Insert(detail + 2 > items.Count ? items.Count : detail + 2, new GroupFooter { Name = footerName ?? "GroupFooter" + (items.OfType<GroupFooter>().Count() + 1) });
        }

        public void InsertPageHF()
        {
            items.Insert(0, new PageHeader { Name = "PageHeader" });
            items.Add(new PageFooter { Name = "PageFooter" });
        }

        public void InsertReportHF()
        {
            items.Insert(0, new ReportHeader { Name = "ReportHeader" });
            items.Add(new ReportFooter { Name = "ReportFooter" });
        }
    }

    public class ControlCollection : IEnumerable
    {
        private readonly List<ARControl> items = new List<ARControl>();
        public int Count => items.Count;
        public ARControl this[int index] => items[index];
        public ARControl this[string name] => items.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        public void Add(ARControl control) => items.Add(control);
        public void AddRange(ARControl[] controls) => items.AddRange(controls);
        public void Remove(ARControl control) => items.Remove(control);
        public void Clear() => items.Clear();
        public bool Contains(ARControl control) => items.Contains(control);
        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();
    }

    public abstract class ARControl : IDisposable
    {
        public string Name { get; set; } = "";
        /// <summary>Place and size in inches, relative to the section.</summary>
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public PointF Location { get => new PointF(Left, Top); set { Left = value.X; Top = value.Y; } }
        public SizeF Size { get => new SizeF(Width, Height); set { Width = value.Width; Height = value.Height; } }
        public RectangleF Bounds => new RectangleF(Left, Top, Width, Height);
        public object Tag { get; set; }
        public bool Visible { get; set; } = true;
        public string DataField { get; set; } = "";

        internal abstract string LayoutType { get; }
        internal virtual void ReadLayout(XmlElement e) { }
        internal virtual void WriteLayout(XmlElement e) { }
        internal virtual void Bind(object value) { }
        internal abstract void Render(Page page, float left, float top);

        internal static ARControl Create(string type)
        {
            switch (type)
            {
                case "AR.Field": return new TextBox();
                case "AR.Label": return new Label();
                case "AR.Image": return new Picture();
                case "AR.SubReport": return new SubReport();
                case "AR.RichTextBox": return new RichTextBox();
                default: return null;
            }
        }

        public void Dispose() { }
    }

    /// <summary>Text with a font, alignment and wrapping; the layout keeps the font in its Style attribute.</summary>
    public abstract class TextControl : ARControl
    {
        public string Text { get; set; } = "";
        public DrawingFont Font { get; set; } = new DrawingFont("Arial", 10);
        public TextAlignment Alignment { get; set; }
        public bool MultiLine { get; set; } = true;
        public WrapMode WrapMode { get; set; } = WrapMode.WordWrap;
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }

        internal override void ReadLayout(XmlElement e)
        {
            Text = e.GetAttribute("Text");
            var style = e.GetAttribute("Style");
            var size = Regex.Match(style, @"font-size:\s*([\d.]+)pt");
            var family = Regex.Match(style, @"font-family:\s*([^;]+)");
            var bold = Regex.IsMatch(style, @"font-weight:\s*bold");
            Font = new DrawingFont(family.Success ? family.Groups[1].Value.Trim().Trim('\'', '"') : "Arial",
                size.Success ? float.Parse(size.Groups[1].Value, CultureInfo.InvariantCulture) : 10f, bold ? Document.Drawing.FontStyle.Bold : Document.Drawing.FontStyle.Regular);
            var align = Regex.Match(style, @"text-align:\s*(\w+)");
            if (align.Success) Alignment = align.Groups[1].Value == "right" ? TextAlignment.Right : align.Groups[1].Value == "center" ? TextAlignment.Center : TextAlignment.Left;
        }

        internal override void WriteLayout(XmlElement e)
        {
            e.SetAttribute("Text", Text ?? "");
            e.SetAttribute("Style", $"font-family: {Font.Name}; font-size: {Font.Size.ToString(CultureInfo.InvariantCulture)}pt; "
                + (Font.Style.HasFlag(Document.Drawing.FontStyle.Bold) ? "font-weight: bold; " : "") + $"text-align: {Alignment.ToString().ToLowerInvariant()}");
        }

        internal override void Render(Page page, float left, float top) =>
            page.CanvasItems.Add(new TextItem(Text ?? "", new RectangleF(left + Left, top + Top, Width, Height), Font, Alignment));
    }

    public class Label : TextControl
    {
        internal override string LayoutType => "AR.Label";
    }

    public class TextBox : TextControl
    {
        public string OutputFormat { get; set; } = "";
        public object Value { get; set; }
        internal override string LayoutType => "AR.Field";

        internal override void ReadLayout(XmlElement e)
        {
            base.ReadLayout(e);
            OutputFormat = e.GetAttribute("OutputFormat");
        }

        internal override void WriteLayout(XmlElement e)
        {
            base.WriteLayout(e);
            if (!string.IsNullOrEmpty(OutputFormat)) e.SetAttribute("OutputFormat", OutputFormat);
        }

        /// <summary>Shows the value in the output format.</summary>
        internal override void Bind(object value)
        {
            Value = value;
            Text = value == null || value is DBNull ? "" : value is IFormattable f && !string.IsNullOrEmpty(OutputFormat) ? f.ToString(OutputFormat, CultureInfo.CurrentCulture) : value.ToString();
        }
    }

    /// <summary>
    /// RTF or HTML set on this control keeps only its plain text. Fonts, colors and other
    /// formatting are lost both when shown and when read back. The ActiveReports RichTextBox keeps
    /// and renders that formatting.
    /// </summary>
    public class RichTextBox : TextControl
    {
        internal override string LayoutType => "AR.RichTextBox";
        /// <summary>The text as RTF; it is shown as its plain text.</summary>
        public string RTF
        {
            get => Rtf.FromText(Text);
            set => Text = Rtf.ToText(value);
        }
        internal override void Bind(object value) => Text = value?.ToString() ?? "";
        /// <summary>The text as HTML; it is shown as its plain text.</summary>
        public string Html
        {
            get => System.Net.WebUtility.HtmlEncode(Text ?? "").Replace("\n", "<br>");
            set => Text = System.Net.WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(value ?? "", @"<(br|/p|/div)[^>]*>", "\n", RegexOptions.IgnoreCase), "<[^>]*>", ""));
        }
    }

    public class Picture : ARControl
    {
        public System.Drawing.Image Image { get; set; }
        internal override string LayoutType => "AR.Image";
        internal override void Bind(object value)
        {
            if (value is byte[] bytes && bytes.Length > 0) Image = System.Drawing.Image.FromStream(new System.IO.MemoryStream(bytes));
        }
        internal override void Render(Page page, float left, float top)
        {
            if (Image != null) page.DrawImage(Image, new RectangleF(left + Left, top + Top, Width, Height));
        }
    }

    /// <summary>A report inside a section: it runs over the value of its data field, or over no data.</summary>
    public class SubReport : ARControl
    {
        public SectionReport Report { get; set; }
        public string ReportName { get; set; } = "";
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        internal override string LayoutType => "AR.SubReport";
        internal override void ReadLayout(XmlElement e) => ReportName = e.GetAttribute("ReportName");
        internal override void WriteLayout(XmlElement e) => e.SetAttribute("ReportName", ReportName ?? "");
        internal override void Bind(object value) { if (Report != null && value != null && !(value is DBNull)) Report.DataSource = value; }

        internal override void Render(Page page, float left, float top)
        {
            if (Report == null) return;
            Report.PageSettings.Margins.Top = Report.PageSettings.Margins.Left = 0;
            Report.Run();
            foreach (Page p in Report.Document.Pages)
                foreach (var item in p.CanvasItems) page.CanvasItems.Add(item.Offset(left + Left, top + Top));
        }
    }
}
