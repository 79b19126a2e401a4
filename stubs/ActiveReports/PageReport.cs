// Stand-in for GrapeCity ActiveReports (not served): page (RDL) reports. The layout is kept as
// XML with its data sets and sources; rendering lays the located data out as a table of its
// fields and hands the pages to the section exports.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using GrapeCity.ActiveReports.Document;
using GrapeCity.ActiveReports.Extensibility.Rendering;
using GrapeCity.ActiveReports.PageReportModel;
using GrapeCity.ActiveReports.Rendering.IO;

namespace GrapeCity.ActiveReports
{
    public class PageReport : System.ComponentModel.Component
    {
        public PageReport() { Document = new PageDocument(this); }
        public Report Report { get; private set; } = new Report(new XDocument(new XElement("Report")));
        public PageDocument Document { get; }

        public void Load(TextReader reader) => Report = new Report(XDocument.Load(reader));
        internal void Load(System.Xml.XmlReader reader) => Report = new Report(XDocument.Load(reader));
        public void Save(TextWriter writer) => Report.ToXml().Save(writer);
        public void Save(System.Xml.XmlWriter writer) => Report.ToXml().Save(writer);
        public void Run() { }
    }

    public class PrinterSettings
    {
        public bool ShowPrintDialog { get; set; }
        public bool ShowPrintProgressDialog { get; set; }
        public bool UsePrintingThread { get; set; }
        public Printing.Printer Printer { get; } = new Printing.Printer();
    }
}

namespace GrapeCity.ActiveReports.Document
{
    public class LocateDataSourceEventArgs : EventArgs
    {
        public object Data { get; set; }
        public string DataSetName { get; set; }
    }

    /// <summary>The pages of a page report: the located data laid out as a table.</summary>
    public class PageDocument
    {
        private readonly PageReport report;
        internal PageDocument(PageReport report) { this.report = report; }

        public event EventHandler<LocateDataSourceEventArgs> LocateDataSource;

        internal SectionDocument Build()
        {
            // The layout's report items, fields, queries and data sources play no part in this
            // stub. The handler gets only the first data set's name, and only a DataTable it
            // returns is used. Any other data gives an empty table. ActiveReports lays out the
            // report items of the RDL layout instead of a plain table of columns.
            var args = new LocateDataSourceEventArgs { DataSetName = report.Report.DataSets.FirstOrDefault()?.Name };
            LocateDataSource?.Invoke(this, args);
            var table = args.Data as DataTable ?? new DataTable();
            var section = new SectionReport();
            var header = new SectionReportModel.PageHeader { Name = "PageHeader", Height = 0.3f };
            var detail = new SectionReportModel.Detail { Name = "Detail", Height = 0.25f };
            var width = section.PrintWidth / Math.Max(1, table.Columns.Count);
            var i = 0;
            foreach (DataColumn c in table.Columns)
            {
                header.Controls.Add(new SectionReportModel.Label { Text = c.ColumnName, Left = i * width, Width = width, Height = 0.25f, Font = new Drawing.Font("Arial", 10, Drawing.FontStyle.Bold) });
                detail.Controls.Add(new SectionReportModel.TextBox { DataField = c.ColumnName, Left = i * width, Width = width, Height = 0.25f });
                i++;
            }
            section.Sections.Add(header);
            section.Sections.Add(detail);
            if (report.Report.PaperOrientation == PaperOrientation.Landscape)
            {
                section.PageSettings.PaperWidth = 11.69f;
                section.PageSettings.PaperHeight = 8.27f;
            }
            section.DataSource = table;
            section.Run();
            return section.Document;
        }

        public void Render(IRenderingExtension extension, StreamProvider provider, NameValueCollection settings) => ((RenderingExtension)extension).Render(Build(), provider, settings ?? new NameValueCollection());

        public bool Print(ActiveReports.PrinterSettings settings)
        {
            var doc = Build();
            doc.Printer = settings.Printer;
            return doc.Print(settings.ShowPrintDialog, settings.ShowPrintProgressDialog, settings.UsePrintingThread);
        }
    }
}

namespace GrapeCity.ActiveReports.PageReportModel
{
    public enum QueryCommandType { Text = 0, StoredProcedure = 1 }
    public enum PaperOrientation { Portrait = 0, Landscape = 1 }

    /// <summary>A length of the layout, such as "21cm" or "8.5in".</summary>
    public struct Length
    {
        private readonly double mm;
        public Length(string text)
        {
            text = (text ?? "0mm").Trim();
            var unit = new string(text.SkipWhile(c => char.IsDigit(c) || c == '.' || c == '-').ToArray());
            var value = double.TryParse(text.Substring(0, text.Length - unit.Length), NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : 0;
            mm = value * (unit == "in" ? 25.4 : unit == "cm" ? 10 : unit == "pt" ? 25.4 / 72 : 1);
        }
        public float ToMillimeters() => (float)mm;
        public float ToInches() => (float)(mm / 25.4);
        public override string ToString() => mm.ToString(CultureInfo.InvariantCulture) + "mm";
    }

    public class ExpressionInfo
    {
        public ExpressionInfo(string expression) { Expression = expression; }
        public string Expression { get; set; }
        public static implicit operator ExpressionInfo(string expression) => new ExpressionInfo(expression);
        public override string ToString() => Expression;
    }

    public class ConnectionProperties
    {
        public string DataProvider { get; set; }
        public string ConnectString { get; set; }
        public bool IntegratedSecurity { get; set; }
    }

    public class DataSource
    {
        public string Name { get; set; }
        public ConnectionProperties ConnectionProperties { get; } = new ConnectionProperties();
    }

    public class Query
    {
        public string DataSourceName { get; set; }
        public QueryCommandType CommandType { get; set; }
        public ExpressionInfo CommandText { get; set; }
    }

    public class Field
    {
        public Field() { }
        public Field(string name, string dataField, string value) { Name = name; DataField = dataField; Value = value; }
        public string Name { get; set; }
        public string DataField { get; set; }
        public string Value { get; set; }
    }

    public class DataSet
    {
        public string Name { get; set; }
        public Query Query { get; set; }
        public List<Field> Fields { get; } = new List<Field>();
    }

    public abstract class ReportItem
    {
        public string Name { get; set; }
        public Length Left { get; set; }
        public Length Top { get; set; }
        public Length Width { get; set; }
        public Length Height { get; set; }
    }

    public class Image : ReportItem { }
    public class TextBox : ReportItem { public string Value { get; set; } }

    public class ReportSectionPage
    {
        public Length PageWidth { get; set; } = new Length("210mm");
        public Length PageHeight { get; set; } = new Length("297mm");
    }

    public class ReportSection
    {
        public ReportSectionPage Page { get; } = new ReportSectionPage();
        public List<ReportItem> Items { get; } = new List<ReportItem>();
    }

    /// <summary>The RDL layout: data sources and sets, sections with their page size and items.</summary>
    public class Report
    {
        private readonly XDocument xml;
        private static XName N(XElement root, string name) => root.Name.Namespace + name;

        internal Report(XDocument xml)
        {
            this.xml = xml;
            var root = xml.Root;
            foreach (var ds in root.Descendants(N(root, "DataSource")))
            {
                var source = new DataSource { Name = (string)ds.Attribute("Name") };
                var cp = ds.Element(N(root, "ConnectionProperties"));
                source.ConnectionProperties.DataProvider = (string)cp?.Element(N(root, "DataProvider"));
                source.ConnectionProperties.ConnectString = (string)cp?.Element(N(root, "ConnectString"));
                DataSources.Add(source);
            }
            foreach (var ds in root.Descendants(N(root, "DataSet")))
            {
                var set = new DataSet { Name = (string)ds.Attribute("Name") };
                var q = ds.Element(N(root, "Query"));
                if (q != null) set.Query = new Query { DataSourceName = (string)q.Element(N(root, "DataSourceName")), CommandText = (string)q.Element(N(root, "CommandText")) };
                foreach (var f in ds.Descendants(N(root, "Field"))) set.Fields.Add(new Field((string)f.Attribute("Name"), (string)f.Element(N(root, "DataField")), null));
                DataSets.Add(set);
            }
            var sections = root.Descendants(N(root, "ReportSection")).ToList();
            if (sections.Count == 0) sections.Add(root);
            foreach (var s in sections)
            {
                var section = new ReportSection();
                var page = s.Element(N(root, "Page")) ?? root;
                if (page.Element(N(root, "PageWidth")) != null) section.Page.PageWidth = new Length((string)page.Element(N(root, "PageWidth")));
                if (page.Element(N(root, "PageHeight")) != null) section.Page.PageHeight = new Length((string)page.Element(N(root, "PageHeight")));
                foreach (var item in s.Descendants().Where(e => e.Name.LocalName == "Image" || e.Name.LocalName == "Textbox"))
                {
                    ReportItem ri = item.Name.LocalName == "Image" ? new Image() : (ReportItem)new TextBox { Value = (string)item.Element(N(root, "Value")) };
                    ri.Name = (string)item.Attribute("Name");
                    ri.Left = new Length((string)item.Element(N(root, "Left")));
                    ri.Top = new Length((string)item.Element(N(root, "Top")));
                    ri.Width = new Length((string)item.Element(N(root, "Width")));
                    ri.Height = new Length((string)item.Element(N(root, "Height")));
                    section.Items.Add(ri);
                }
                ReportSections.Add(section);
            }
            PaperOrientation = ReportSections[0].Page.PageWidth.ToMillimeters() > ReportSections[0].Page.PageHeight.ToMillimeters() ? PaperOrientation.Landscape : PaperOrientation.Portrait;
        }

        public List<DataSource> DataSources { get; } = new List<DataSource>();
        public List<DataSet> DataSets { get; } = new List<DataSet>();
        public List<ReportSection> ReportSections { get; } = new List<ReportSection>();
        public PaperOrientation PaperOrientation { get; set; }

        /// <summary>The layout with its data sources and sets written back.</summary>
        internal XDocument ToXml()
        {
            // Only the DataSources and DataSets elements are rebuilt from the model. Changes made
            // to report items, page sizes or PaperOrientation are never written back.
            // ActiveReports saves the whole report model.
            var root = xml.Root;
            root.Elements(N(root, "DataSources")).Remove();
            root.Elements(N(root, "DataSets")).Remove();
            var sources = new XElement(N(root, "DataSources"), DataSources.Select(d => new XElement(N(root, "DataSource"), new XAttribute("Name", d.Name ?? ""),
                new XElement(N(root, "ConnectionProperties"), new XElement(N(root, "DataProvider"), d.ConnectionProperties.DataProvider ?? ""), new XElement(N(root, "ConnectString"), d.ConnectionProperties.ConnectString ?? "")))));
            var sets = new XElement(N(root, "DataSets"), DataSets.Select(d => new XElement(N(root, "DataSet"), new XAttribute("Name", d.Name ?? ""),
                new XElement(N(root, "Query"), new XElement(N(root, "DataSourceName"), d.Query?.DataSourceName ?? ""), new XElement(N(root, "CommandText"), d.Query?.CommandText?.Expression ?? "")),
                new XElement(N(root, "Fields"), d.Fields.Select(f => new XElement(N(root, "Field"), new XAttribute("Name", f.Name ?? ""), new XElement(N(root, "DataField"), f.DataField ?? "")))))));
            root.Add(sources, sets);
            return xml;
        }
    }
}

namespace GrapeCity.ActiveReports.Rdl.Tools
{
    public static class ReportExtensions
    {
        public static IEnumerable<ReportItem> GetAllReportItems(Report report) => report.ReportSections.SelectMany(s => s.Items);
    }
}

namespace GrapeCity.ActiveReports.Rendering.IO
{
    public class StreamInfo
    {
        private readonly Func<Stream> open;
        internal StreamInfo(string name, Func<Stream> open) { Name = name; this.open = open; }
        public string Name { get; }
        public Stream OpenStream() => open();
    }

    public abstract class StreamProvider
    {
        internal abstract Stream CreatePrimaryStream(string extension);
        internal abstract Stream CreateSecondaryStream(string extension);
    }

    /// <summary>Keeps the rendered streams in memory.</summary>
    public class MemoryStreamProvider : StreamProvider
    {
        private MemoryStream primary;
        private readonly List<MemoryStream> secondary = new List<MemoryStream>();
        internal override Stream CreatePrimaryStream(string extension) => primary = new MemoryStream();
        internal override Stream CreateSecondaryStream(string extension) { var s = new MemoryStream(); secondary.Add(s); return s; }
        public StreamInfo GetPrimaryStream() => new StreamInfo("primary", () => new MemoryStream(primary?.ToArray() ?? new byte[0]));
        public StreamInfo[] GetSecondaryStreams() => secondary.Select((s, i) => new StreamInfo("secondary" + i, () => new MemoryStream(s.ToArray()))).ToArray();
    }

    /// <summary>Writes the rendered streams as files of a folder.</summary>
    public class FileStreamProvider : StreamProvider
    {
        private readonly DirectoryInfo folder;
        private readonly string name;
        private int count;
        public FileStreamProvider(DirectoryInfo folder, string primaryFileName) { this.folder = folder; name = primaryFileName; }
        public bool OverwriteOutputFile { get; set; } = true;
        /// <summary>
        /// OverwriteOutputFile is never read here, and File.Create replaces an existing file either
        /// way. ActiveReports honors that setting.
        /// </summary>
        internal override Stream CreatePrimaryStream(string extension) => File.Create(Path.Combine(folder.FullName, name));
        internal override Stream CreateSecondaryStream(string extension) => File.Create(Path.Combine(folder.FullName, Path.GetFileNameWithoutExtension(name) + (++count) + extension));
    }
}

namespace GrapeCity.ActiveReports.Extensibility.Rendering
{
    public interface IRenderingExtension { }
    public interface ISettings { NameValueCollection GetSettings(); }

    /// <summary>Writes a rendered document to the provider's streams.</summary>
    public abstract class RenderingExtension : IRenderingExtension
    {
        internal abstract void Render(SectionDocument document, StreamProvider provider, NameValueCollection settings);

        protected static void Write(Stream stream, Action<Stream> export)
        {
            using (stream) export(stream);
        }
    }

    /// <summary>Settings as the name/value pairs handed to a rendering extension.</summary>
    public abstract class SettingsBase : ISettings
    {
        public NameValueCollection GetSettings()
        {
            var values = new NameValueCollection();
            foreach (var p in GetType().GetProperties()) values[p.Name] = Convert.ToString(p.GetValue(this), CultureInfo.InvariantCulture);
            return values;
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Pdf.Page
{
    using GrapeCity.ActiveReports.Extensibility.Rendering;
    public enum FontEmbedding { DoNotEmbed = 0, Embed = 1, Subset = 2, Global = 3 }
    public class Settings : SettingsBase { public FontEmbedding EmbedFonts { get; set; } = FontEmbedding.Subset; }
    public class PdfRenderingExtension : RenderingExtension
    {
        /// <summary>
        /// The settings are ignored in this stub, so EmbedFonts has no effect on the PDF.
        /// ActiveReports applies the chosen font embedding.
        /// </summary>
        internal override void Render(SectionDocument document, StreamProvider provider, NameValueCollection settings) =>
            Write(provider.CreatePrimaryStream(".pdf"), s => new Section.PdfExport().Export(document, s));
    }
}

namespace GrapeCity.ActiveReports.Export.Word.Page
{
    using GrapeCity.ActiveReports.Extensibility.Rendering;
    public class Settings : SettingsBase { public bool UseMhtOutput { get; set; } }
    /// <summary>RTF, or HTML when the settings ask for MHT output.</summary>
    public class WordRenderingExtension : RenderingExtension
    {
        internal override void Render(SectionDocument document, StreamProvider provider, NameValueCollection settings)
        {
            if (settings["UseMhtOutput"] == bool.TrueString) Write(provider.CreatePrimaryStream(".mht"), s => new Html.Section.HtmlExport().Export(document, s));
            else Write(provider.CreatePrimaryStream(".rtf"), s => new Word.Section.RtfExport().Export(document, s));
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Image.Page.Renderers
{
    public enum ImageType { BMP = 0, EMF = 1, GIF = 2, JPEG = 3, TIFF = 4, PNG = 5 }
}

namespace GrapeCity.ActiveReports.Export.Image.Page
{
    using GrapeCity.ActiveReports.Extensibility.Rendering;
    public class Settings : SettingsBase
    {
        public Renderers.ImageType ImageType { get; set; } = Renderers.ImageType.TIFF;
        public int StartPage { get; set; }
        public int EndPage { get; set; }
    }
    /// <summary>Writes the pages as one TIFF, the first secondary stream.</summary>
    public class ImageRenderingExtension : RenderingExtension
    {
        /// <summary>
        /// Only the page range is taken from the settings. ImageType is ignored and the output is
        /// always TIFF. ActiveReports writes the image type the settings name.
        /// </summary>
        internal override void Render(SectionDocument document, StreamProvider provider, NameValueCollection settings) =>
            Write(provider.CreateSecondaryStream(".tif"), s => new Tiff.Section.TiffExport().Export(document, s,
                int.TryParse(settings["StartPage"], out var from) && from > 0 ? $"{from}-{(int.TryParse(settings["EndPage"], out var to) && to >= from ? to : document.Pages.Count)}" : ""));
    }
}

namespace GrapeCity.ActiveReports.Export.Excel.Page
{
    using GrapeCity.ActiveReports.Extensibility.Rendering;
    public enum FileFormat { Xls = 0, Xlsx = 1 }
    public class ExcelRenderingExtensionSettings : SettingsBase { public FileFormat FileFormat { get; set; } = FileFormat.Xlsx; }
    public class ExcelRenderingExtension : RenderingExtension
    {
        /// <summary>
        /// The FileFormat setting is ignored and the output is always xlsx. ActiveReports writes
        /// the older Xls format when the settings ask for it.
        /// </summary>
        internal override void Render(SectionDocument document, StreamProvider provider, NameValueCollection settings) =>
            Write(provider.CreatePrimaryStream(".xlsx"), s => new Excel.Section.XlsExport().Export(document, s));
    }
}
