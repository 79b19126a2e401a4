// Stand-in for GrapeCity ActiveReports (not served): the report designer, its toolbox and report
// explorer, and the viewer are plain controls; the designer holds the report it loads and lists
// its sections and controls, with no drawing surface.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace GrapeCity.ActiveReports.Design
{
    public enum DesignerReportType { Section = 0, Page = 1, Rdl = 2 }

    public class LayoutChangedArgs : EventArgs { }
    public class ScripEditorEventArgs : EventArgs { }
    public class EditModeEnteringEventArgs : EventArgs
    {
        public EditModeEnteringEventArgs(object control) { Control = control; }
        public object Control { get; }
        public bool Cancel { get; set; }
    }

    /// <summary>The selected items of the designer.</summary>
    public class Selection : IEnumerable
    {
        private readonly List<object> items = new List<object>();
        public int Count => items.Count;
        public object this[int index] => items[index];
        /// <summary>
        /// Holds at most one item in this stub; the ActiveReports designer can select several
        /// controls at once.
        /// </summary>
        public void Select(object item) { items.Clear(); if (item != null) items.Add(item); }
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class Designer : UserControl
    {
        private readonly ListBox outline = new ListBox { Dock = DockStyle.Fill };

        public Designer()
        {
            Controls.Add(outline);
            outline.SelectedIndexChanged += (s, e) =>
            {
                Selection.Select(outline.SelectedItem is Item i ? i.Value : null);
                SelectionChanged?.Invoke(this, EventArgs.Empty);
            };
            outline.DoubleClick += (s, e) =>
            {
                if (outline.SelectedItem is Item i && i.Value is SectionReportModel.ARControl c) EditModeEntering?.Invoke(this, new EditModeEnteringEventArgs(c));
            };
        }

        /// <summary>The loaded report: a SectionReport or a PageReport.</summary>
        public object Report { get; private set; } = new SectionReport();
        public DesignerReportType ReportType { get; private set; } = DesignerReportType.Section;
        public Selection Selection { get; } = new Selection();
        public bool IsDirty { get; set; }
        /// <summary>
        /// This and the other settings here are only stored, and nothing in the stub reads them,
        /// while the ActiveReports designer acts on them.
        /// </summary>
        public bool EnablePreview { get; set; }
        public bool EnableScripting { get; set; }
        public bool LockControls { get; set; }
        public int PreviewPages { get; set; }
        public bool PromptUser { get; set; }
        public PropertyGrid PropertyGrid { get; set; }
        public string ReportPartsDirectory { get; set; }
        public bool ReportTabsPanelVisible { get; set; }
        public bool ReportTabsVisible { get; set; }
        public bool ShowDataSourceIcon { get; set; }
        public Toolbox.Toolbox Toolbox { get; set; }
        public object ToolBoxItem { get; set; }

        public event EventHandler<EditModeEnteringEventArgs> EditModeEntering;
        /// <summary>
        /// Never raised in this stub, since there is no script editor; the ActiveReports designer
        /// raises it when a report's script is edited.
        /// </summary>
        public event EventHandler<ScripEditorEventArgs> ScriptChanged;
        public event EventHandler SelectionChanged;
        public event EventHandler StatusChanged;

        /// <summary>Loads an RPX file and lists its sections and controls.</summary>
        public void LoadReport(FileInfo file)
        {
            using (var reader = System.Xml.XmlReader.Create(file.FullName)) LoadReport(reader, DesignerReportType.Section);
        }

        /// <summary>Loads a section (RPX) or page (RDL) layout and lists its parts.</summary>
        public void LoadReport(System.Xml.XmlReader reader, DesignerReportType type)
        {
            outline.Items.Clear();
            if (type == DesignerReportType.Section)
            {
                var report = new SectionReport();
                report.LoadLayout(reader);
                Report = report;
                foreach (SectionReportModel.Section s in report.Sections)
                {
                    outline.Items.Add(new Item(s.Name, s));
                    foreach (SectionReportModel.ARControl c in s.Controls) outline.Items.Add(new Item("    " + c.Name + (string.IsNullOrEmpty(c.DataField) ? "" : " [" + c.DataField + "]"), c));
                }
            }
            else
            {
                var report = new PageReport();
                report.Load(reader);
                Report = report;
                foreach (var item in Rdl.Tools.ReportExtensions.GetAllReportItems(report.Report)) outline.Items.Add(new Item(item.Name, item));
            }
            ReportType = type;
            IsDirty = false;
            StatusChanged?.Invoke(this, EventArgs.Empty);
        }

        private sealed class Item
        {
            public Item(string text, object value) { Text = text; Value = value; }
            public string Text { get; }
            public object Value { get; }
            public override string ToString() => Text;
        }
    }
}

namespace GrapeCity.ActiveReports.Design.Toolbox
{
    public class Toolbox : UserControl { }
}

namespace GrapeCity.ActiveReports.Design.ReportExplorer
{
    public class ReportExplorer : UserControl
    {
        public Designer ReportDesigner { get; set; }
    }
}

namespace GrapeCity.ActiveReports.Viewer.Win
{
    /// <summary>Shows a report's pages one below the other.</summary>
    public class Viewer : Panel
    {
        public Viewer() { AutoScroll = true; }

        public void LoadDocument(Document.SectionDocument document)
        {
            Controls.Clear();
            var top = 0;
            foreach (Document.Section.Page page in document.Pages)
            {
                // Each page is drawn once as a 96 dpi picture, so there is no zoom, toolbar or
                // page navigation as in the ActiveReports viewer.
                var bmp = Export.Pages.Bitmap(page, 96);
                Controls.Add(new PictureBox { Image = bmp, Size = bmp.Size, Top = top });
                top += bmp.Height + 8;
            }
        }
    }
}

namespace GrapeCity.ActiveReports.Chart
{
    public class ChartArea { }
}
