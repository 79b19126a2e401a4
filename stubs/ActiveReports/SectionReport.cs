// Stand-in for GrapeCity ActiveReports (not served): a section report loads its RPX layout, runs
// over its data source (a DataTable, DataView, DataSet or data reader), lays out its sections'
// text boxes, labels and pictures onto pages and raises its events as it goes. Scripts are kept
// as text; the program runs them itself from the events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using GrapeCity.ActiveReports.Document;
using GrapeCity.ActiveReports.SectionReportModel;
using SectionPage = GrapeCity.ActiveReports.Document.Section.Page;
using SectionType = GrapeCity.ActiveReports.Document.Section.SectionType;
using PageOrientation = GrapeCity.ActiveReports.Document.Section.PageOrientation;

namespace GrapeCity.ActiveReports
{
    public class SectionReport : Component
    {
        public class FetchEventArgs : EventArgs
        {
            public bool EOF { get; set; }
        }
        public delegate void FetchEventHandler(object sender, FetchEventArgs eArgs);

        public SectionReport()
        {
            Sections = new SectionCollection();
            Document = new SectionDocument();
        }

        public SectionCollection Sections { get; }
        public SectionDocument Document { get; private set; }
        public Data.FieldCollection Fields { get; } = new Data.FieldCollection();
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        public string Name { get; set; } = "";
        public string Script { get; set; } = "";
        public string ScriptLanguage { get; set; } = "VB.NET";
        /// <summary>Width of the printed area in inches.</summary>
        public float PrintWidth { get; set; } = 6.5f;
        public PageSettings PageSettings { get; } = new PageSettings();
        public StyleSheet StyleSheet { get; } = new StyleSheet();
        public int PageNumber { get; private set; }
        public int MaxPages { get; set; }
        public SectionPage CurrentPage { get; private set; }

        public event EventHandler ReportStart, ReportEnd, PageStart, PageEnd, DataInitialize, NoData;
        public event FetchEventHandler FetchData;

        public static float CmToInch(float cm) => cm / 2.54f;
        public static float InchToCm(float inch) => inch * 2.54f;

        public void AddCode(string code) => Script += (Script.Length > 0 ? "\r\n" : "") + code;

        // layout files
        private const float Twips = 1440f;

        /// <summary>Reads an RPX layout: sections with their controls, page settings and script.</summary>
        public void LoadLayout(XmlReader reader)
        {
            var doc = new XmlDocument();
            doc.Load(reader);
            var root = doc.DocumentElement;
            Sections.Clear();
            PrintWidth = Float(root, "PrintWidth", PrintWidth * Twips) / Twips;
            ScriptLanguage = root.GetAttribute("ScriptLang") is string sl && sl != "" ? sl : ScriptLanguage;
            Document.Name = root.GetAttribute("DocumentName");
            Script = root.SelectSingleNode("Script")?.InnerText ?? "";
            var ps = root.SelectSingleNode("PageSettings") as XmlElement;
            if (ps != null)
            {
                PageSettings.Margins.Left = Float(ps, "LeftMargin", PageSettings.Margins.Left * Twips) / Twips;
                PageSettings.Margins.Right = Float(ps, "RightMargin", PageSettings.Margins.Right * Twips) / Twips;
                PageSettings.Margins.Top = Float(ps, "TopMargin", PageSettings.Margins.Top * Twips) / Twips;
                PageSettings.Margins.Bottom = Float(ps, "BottomMargin", PageSettings.Margins.Bottom * Twips) / Twips;
                PageSettings.PaperWidth = Float(ps, "PaperWidth", PageSettings.PaperWidth * Twips) / Twips;
                PageSettings.PaperHeight = Float(ps, "PaperHeight", PageSettings.PaperHeight * Twips) / Twips;
                if (ps.GetAttribute("Orientation") == "2") PageSettings.Orientation = PageOrientation.Landscape;
            }
            foreach (XmlElement s in root.SelectNodes("Sections/Section"))
            {
                var section = Section.Create(s.GetAttribute("Type"));
                section.Name = s.GetAttribute("Name");
                section.Height = Float(s, "Height", 0) / Twips;
                if (section is GroupHeader gh) gh.DataField = s.GetAttribute("DataField");
                foreach (XmlElement c in s.SelectNodes("Control"))
                {
                    var control = ARControl.Create(c.GetAttribute("Type"));
                    if (control == null) continue;
                    control.Name = c.GetAttribute("Name");
                    control.Location = new PointF(Float(c, "Left", 0) / Twips, Float(c, "Top", 0) / Twips);
                    control.Size = new SizeF(Float(c, "Width", 0) / Twips, Float(c, "Height", 0) / Twips);
                    control.DataField = c.GetAttribute("DataField");
                    control.Tag = c.HasAttribute("Tag") ? c.GetAttribute("Tag") : null;
                    control.ReadLayout(c);
                    section.Controls.Add(control);
                }
                Sections.Add(section);
            }
        }

        public void LoadLayout(string fileName) { using (var r = XmlReader.Create(fileName)) LoadLayout(r); }
        public void LoadLayout(Stream stream) => LoadLayout(XmlReader.Create(stream));

        public void SaveLayout(XmlWriter writer)
        {
            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("ActiveReportsLayout")) as XmlElement;
            root.SetAttribute("Version", "3.2");
            root.SetAttribute("PrintWidth", Str(PrintWidth * Twips));
            root.SetAttribute("DocumentName", Document.Name ?? "");
            root.SetAttribute("ScriptLang", ScriptLanguage);
            var ps = (XmlElement)root.AppendChild(doc.CreateElement("PageSettings"));
            ps.SetAttribute("LeftMargin", Str(PageSettings.Margins.Left * Twips));
            ps.SetAttribute("RightMargin", Str(PageSettings.Margins.Right * Twips));
            ps.SetAttribute("TopMargin", Str(PageSettings.Margins.Top * Twips));
            ps.SetAttribute("BottomMargin", Str(PageSettings.Margins.Bottom * Twips));
            ps.SetAttribute("PaperWidth", Str(PageSettings.PaperWidth * Twips));
            ps.SetAttribute("PaperHeight", Str(PageSettings.PaperHeight * Twips));
            ps.SetAttribute("Orientation", PageSettings.Orientation == PageOrientation.Landscape ? "2" : "1");
            var sections = root.AppendChild(doc.CreateElement("Sections"));
            foreach (Section s in Sections)
            {
                var se = (XmlElement)sections.AppendChild(doc.CreateElement("Section"));
                se.SetAttribute("Type", s.Type.ToString());
                se.SetAttribute("Name", s.Name ?? "");
                se.SetAttribute("Height", Str(s.Height * Twips));
                if (s is GroupHeader gh && !string.IsNullOrEmpty(gh.DataField)) se.SetAttribute("DataField", gh.DataField);
                foreach (ARControl c in s.Controls)
                {
                    var ce = (XmlElement)se.AppendChild(doc.CreateElement("Control"));
                    ce.SetAttribute("Type", c.LayoutType);
                    ce.SetAttribute("Name", c.Name ?? "");
                    ce.SetAttribute("Left", Str(c.Left * Twips));
                    ce.SetAttribute("Top", Str(c.Top * Twips));
                    ce.SetAttribute("Width", Str(c.Width * Twips));
                    ce.SetAttribute("Height", Str(c.Height * Twips));
                    if (!string.IsNullOrEmpty(c.DataField)) ce.SetAttribute("DataField", c.DataField);
                    if (c.Tag != null) ce.SetAttribute("Tag", c.Tag.ToString());
                    c.WriteLayout(ce);
                }
            }
            root.AppendChild(doc.CreateElement("Script")).AppendChild(doc.CreateCDataSection(Script ?? ""));
            doc.Save(writer);
            writer.Flush();
        }

        public void SaveLayout(TextWriter writer) => SaveLayout(XmlWriter.Create(writer));
        public void SaveLayout(Stream stream) => SaveLayout(XmlWriter.Create(stream));
        public void SaveLayout(string fileName) { using (var w = XmlWriter.Create(fileName)) SaveLayout(w); }

        internal static float Float(XmlElement e, string name, float fallback) =>
            float.TryParse(e.GetAttribute(name), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : fallback;
        internal static string Str(float v) => v.ToString("0.###", CultureInfo.InvariantCulture);

        // running

        public void Run() => Run(false);

        /// <summary>Lays the report out page by page over its data: each section's controls are bound to
        /// the current row, then the section is formatted and printed.</summary>
        public void Run(bool syncDocument)
        {
            Document = new SectionDocument { Name = Document.Name, Printer = Document.Printer };
            PageNumber = 0;
            CurrentPage = null;
            ReportStart?.Invoke(this, EventArgs.Empty);
            var rows = Rows();
            foreach (DataColumn column in rows.Columns) Fields.Add(column.ColumnName);
            DataInitialize?.Invoke(this, EventArgs.Empty);
            var byType = Sections.Cast<Section>().ToLookup(s => s.Type);
            var footerHeight = byType[SectionType.PageFooter].Sum(s => s.Height);
            var size = PageSettings.PageSize;
            var bottom = size.Height - PageSettings.Margins.Bottom - footerHeight;
            float y = 0;

            bool Emit(Section s, bool mayBreak)
            {
                s.Bind(Fields);
                s.OnFormat();
                if (!s.Visible) return true;
                if (mayBreak && y + s.Measure() > bottom && y > PageSettings.Margins.Top + byType[SectionType.PageHeader].Sum(h => h.Height)) NewPage();
                if (CurrentPage == null) return false;
                s.OnBeforePrint();
                y += s.Render(CurrentPage, PageSettings.Margins.Left, y);
                s.OnAfterPrint();
                return true;
            }
            void EndPage()
            {
                y = Math.Max(y, bottom);
                foreach (var s in byType[SectionType.PageFooter]) Emit(s, false);
                PageEnd?.Invoke(this, EventArgs.Empty);
            }
            void NewPage()
            {
                if (CurrentPage != null) EndPage();
                CurrentPage = null;
                if (MaxPages > 0 && PageNumber >= MaxPages) return;
                PageNumber++;
                CurrentPage = new SectionPage(size.Width, size.Height);
                Document.Pages.Add(CurrentPage);
                PageStart?.Invoke(this, EventArgs.Empty);
                y = PageSettings.Margins.Top;
                foreach (var s in byType[SectionType.PageHeader]) Emit(s, false);
            }
            bool Place(IEnumerable<Section> sections) => sections.All(s => Emit(s, true));

            NewPage();
            Place(byType[SectionType.ReportHeader]);
            var groups = Sections.OfType<GroupHeader>().ToList();
            // Group footers stand innermost first, the reverse of their headers.
            var footers = byType[SectionType.GroupFooter].ToList();
            var lastKeys = new object[groups.Count];
            var index = 0;
            while (CurrentPage != null)
            {
                var fetch = new FetchEventArgs { EOF = index >= rows.Rows.Count };
                if (!fetch.EOF) Fields.SetRow(rows, index);
                FetchData?.Invoke(this, fetch);
                if (fetch.EOF) break;
                // The first group whose value changed closes its inner groups and opens them again.
                var changed = Enumerable.Range(0, groups.Count).Where(g => index == 0 || !Equals(Fields.Value(groups[g].DataField ?? ""), lastKeys[g])).DefaultIfEmpty(-1).First();
                if (changed >= 0)
                {
                    if (index > 0) Place(footers.Take(groups.Count - changed));
                    for (var g = changed; g < groups.Count; g++) lastKeys[g] = Fields.Value(groups[g].DataField ?? "");
                    Place(groups.Skip(changed));
                }
                Place(byType[SectionType.Detail]);
                index++;
            }
            if (index == 0) NoData?.Invoke(this, EventArgs.Empty);
            else Place(footers);
            Place(byType[SectionType.ReportFooter]);
            if (CurrentPage != null) EndPage();
            ReportEnd?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The data source as a table of rows.</summary>
        private DataTable Rows()
        {
            switch (DataSource)
            {
                case DataTable t: return t;
                case DataView v: return v.ToTable();
                case DataSet ds: return string.IsNullOrEmpty(DataMember) ? (ds.Tables.Count > 0 ? ds.Tables[0] : new DataTable()) : ds.Tables[DataMember];
                case IDataReader r: { var t = new DataTable(); t.Load(r); return t; }
                case Data.SqlDBDataSource sql: return sql.Fetch();
                case null: { var t = new DataTable(); t.Rows.Add(t.NewRow()); return t; }
                // Any other source, such as a list of objects, throws here, whereas ActiveReports
                // also binds a section report to object collections.
                default: throw new NotSupportedException("Data source " + DataSource.GetType());
            }
        }
    }

    public class PageSettings
    {
        public Margins Margins { get; } = new Margins();
        public PageOrientation Orientation { get; set; } = PageOrientation.Portrait;
        private Printing.PaperKind paperKind = Printing.PaperKind.A4;
        /// <summary>Setting a known paper kind sets its size.</summary>
        public Printing.PaperKind PaperKind
        {
            get => paperKind;
            set
            {
                paperKind = value;
                switch (value)
                {
                    case Printing.PaperKind.A3: (PaperWidth, PaperHeight, PaperName) = (11.69f, 16.54f, "A3"); break;
                    case Printing.PaperKind.A4: (PaperWidth, PaperHeight, PaperName) = (8.27f, 11.69f, "A4"); break;
                    case Printing.PaperKind.A5: (PaperWidth, PaperHeight, PaperName) = (5.83f, 8.27f, "A5"); break;
                    case Printing.PaperKind.Letter: (PaperWidth, PaperHeight, PaperName) = (8.5f, 11f, "Letter"); break;
                    case Printing.PaperKind.Legal: (PaperWidth, PaperHeight, PaperName) = (8.5f, 14f, "Legal"); break;
                }
            }
        }
        /// <summary>The page size in inches as the orientation turns it.</summary>
        internal SizeF PageSize => Orientation == PageOrientation.Landscape ? new SizeF(Math.Max(PaperWidth, PaperHeight), Math.Min(PaperWidth, PaperHeight)) : new SizeF(PaperWidth, PaperHeight);
        /// <summary>In inches, A4 by default.</summary>
        public float PaperWidth { get; set; } = 8.27f;
        public float PaperHeight { get; set; } = 11.69f;
        public string PaperName { get; set; } = "A4";
        public Printing.Duplex Duplex { get; set; }
    }

    public class Margins
    {
        public float Top { get; set; } = 1f;
        public float Bottom { get; set; } = 1f;
        public float Left { get; set; } = 1f;
        public float Right { get; set; } = 1f;
    }

    public class StyleSheet
    {
        /// <summary>
        /// This stub keeps no styles, so Clear has nothing to remove, whereas in ActiveReports the
        /// style sheet holds named styles that Clear removes.
        /// </summary>
        public void Clear() { }
    }
}
