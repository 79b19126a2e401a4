using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using Veldevik.Common;

namespace Veldevik.Editor.Common;

/// <summary>
/// FindResults window. This window lists file ranges found by search operations,
/// showing file name, line number and source text for each result.
/// </summary>
/// <exclude/>
public class FindResults : UserControl
{
    private IContainer components = null!;
    private StatusStrip statusStrip1 = null!;
    private ListView lvFindResults = null!;
    private ColumnHeader chFile = null!;
    private ColumnHeader chLine = null!;
    private ColumnHeader chCode = null!;
    private ContextMenuStrip cmFindResults = null!;
    private ToolStripMenuItem cmiCopy = null!;
    private ToolStripMenuItem cmiGoToSymbol = null!;
    private ToolStripMenuItem cmiClearAll = null!;
    private bool showFileNames = true;
    private bool showLineNumbers = true;
    private bool showSourceText = true;
    private ToolStripStatusLabel sslFindResults = null!;
    private IRangeList references = new RangeList();

    /// <summary>
    /// Initializes a new instance of the <see cref="FindResults"/> class.
    /// </summary>
    public FindResults()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Occurs when user clicks on a result item.
    /// </summary>
    public event EventHandler<FindResultClickEventArgs>? FindResultClick;

    /// <summary>
    /// Gets or sets a value indicating whether file names should be shown in
    /// the list view.
    /// </summary>
    public bool ShowFileNames
    {
        get => showFileNames;
        set
        {
            if (showFileNames != value)
            {
                showFileNames = value;
                ColumnsChanged();
            }
        }
    }

    /// <summary>
    /// Gets or sets a value indicating whether line numbers should be shown in
    /// the list view.
    /// </summary>
    public bool ShowLineNumbers
    {
        get => showLineNumbers;
        set
        {
            if (showLineNumbers != value)
            {
                showLineNumbers = value;
                ColumnsChanged();
            }
        }
    }

    /// <summary>
    /// Gets or sets a value indicating whether source text should be shown in
    /// the list view.
    /// </summary>
    public bool ShowSourceText
    {
        get => showSourceText;
        set
        {
            if (showSourceText != value)
            {
                showSourceText = value;
                ColumnsChanged();
            }
        }
    }

    /// <summary>
    /// Returns file range in source text associated with
    /// selected find result.
    /// </summary>
    public IFileRange? SelectedRange
    {
        get
        {
            // When several rows are selected, only the first one counts, so navigation uses that
            // range.
            if (lvFindResults.SelectedItems.Count > 0)
            {
                return lvFindResults
                    .SelectedItems[0].Tag as IFileRange;
            }

            return null;
        }
    }

    /// <summary>
    /// Gets or sets a value indicating whether the full file path should be
    /// shown in the list view.
    /// </summary>
    public bool ShowFilePath { get; set; } = true;

    /// <summary>
    /// Returns <c>True</c> if there are some find results available.
    /// </summary>
    public bool ResultsAvailable => lvFindResults.Items.Count > 0;

    /// <summary>
    /// Adds find results associated with <paramref name="references"/> parameter
    /// to the control view.
    /// </summary>
    /// <param name="references">A list of find results.</param>
    /// <param name="preserveExisting">
    /// If <c>True</c>, no current result items will be deleted and
    /// all <paramref name="references"/> items will be added
    /// to the existing ones.
    /// </param>
    public virtual void AddFindResults(
        IRangeList references,
        bool preserveExisting = false)
    {
        if (!preserveExisting)
        {
            // Without preserveExisting, earlier results are dropped before the new ones are added,
            // and the rebuild below shows only the new set.
            this.references.Clear();
        }

        foreach (IRange i in references)
        {
            // Every incoming range must implement ICloneable, or this cast throws. Ranges whose
            // clone is not an IFileRange are skipped, so the panel keeps only its own file-range
            // copies.
            if (((ICloneable)i).Clone() is IFileRange ref2)
            {
                this.references.Add(ref2!);
            }
        }

        // Rebuilds every row and the status count from the stored list in one pass, so appended
        // and existing results appear together.
        UpdateContent();
    }

    /// <summary>
    /// Adds a find result associated with <paramref name="range"/> parameter
    /// to the control view.
    /// </summary>
    /// <param name="range">A file range.</param>
    public virtual void AddFindResult(IFileRange range)
    {
        if (range.Clone() is IFileRange ref2)
        {
            references.Add(range);
            // Appends just this row instead of rebuilding the whole list.
            AddFindResultCore(range);
        }
    }

    /// <summary>
    /// Removes all find findings from the control view.
    /// </summary>
    public void Clear()
    {
        references.Clear();
        lvFindResults.Items.Clear();
    }

    /// <summary>
    /// Dispatches strings from resource for the current culture.
    /// </summary>
    public void Localize()
    {
        LoadFromResource();
    }

    /// <summary>
    /// Invokes when column visibility changed.
    /// </summary>
    protected virtual void ColumnsChanged()
    {
        UpdateColumnVisibility();
        UpdateContent();
    }

    /// <summary>
    /// Adds a result list view item specified by parameter <paramref name="range"/>.
    /// </summary>
    /// <param name="range">A file range to add.</param>
    protected virtual void AddFindResultCore(IFileRange range)
    {
        // Cells are added in File, Line, Code order under the same Show flags that
        // UpdateColumnVisibility uses, so each text stays under its matching header.
        IList<string> items = new List<string>();

        if (ShowFileNames)
        {
            // ShowFilePath is read only while rows are built, and its setter does not rebuild the
            // list.
            if (ShowFilePath)
                items.Add($"{range.FileName}");
            else
                items.Add($"{Path.GetFileName(range.FileName)}");
        }

        if (ShowLineNumbers)
        {
            items.Add($"{range.StartPoint.Y + 1}");
        }

        if (ShowSourceText)
        {
            items.Add($"{range.SourceText.Trim()}");
        }

        ListViewItem item = new(items.ToArray())
        {
            Tag = range,
        };

        lvFindResults.Items.Add(item);
    }

    /// <summary>
    /// Update all control views.
    /// </summary>
    protected virtual void UpdateContent()
    {
        // BeginUpdate stops repainting during the rebuild. The finally block makes sure EndUpdate
        // runs even if building a row throws, so the list never stays frozen.
        lvFindResults.BeginUpdate();

        try
        {
            lvFindResults.Items.Clear();
            // Both add paths store only IFileRange items, so the count shown below matches the
            // number of rows.
            foreach (IRange i in references)
            {
                if (i is IFileRange range)
                {
                    AddFindResultCore(range);
                }
            }
        }
        finally
        {
            lvFindResults.EndUpdate();
        }

        UpdateButtonText(references.Count);
    }

    private void UpdateButtonText(int count)
    {
        // Uses the singular text only for exactly one match. Zero and every other count use the
        // plural, for example "0 matches found".
        sslFindResults.Text = count == 1 ?
            string.Format("Find Symbols Result - {0} match found", count) :
            string.Format("Find Symbols Results - {0} matches found", count);
    }

    private void UpdateColumnVisibility()
    {
        // Columns are cleared and re-added in a fixed order so the visible headers keep lining up
        // with the cell order.
        lvFindResults.Columns.Clear();
        if (ShowFileNames)
        {
            lvFindResults.Columns.Add(chFile);
        }

        if (ShowLineNumbers)
        {
            lvFindResults.Columns.Add(chLine);
        }

        if (ShowSourceText)
        {
            lvFindResults.Columns.Add(chCode);
        }
    }

    private void NavigateToRange()
    {
        // Nothing happens when no handler is attached or no row is selected.
        if (FindResultClick != null)
        {
            IFileRange? range = SelectedRange;
            if (range != null)
            {
                FindResultClick(this, new FindResultClickEventArgs()
                {
                    FileRange = range,
                });
            }
        }
    }

    private void FindResultsListView_MouseDoubleClick(
        object? sender,
        MouseEventArgs e)
    {
        NavigateToRange();
    }

    private void CopyMenuItem_Click(object? sender, EventArgs e)
    {
        StringBuilder items = new();

        if (lvFindResults.SelectedItems.Count > 0)
        {
            for (int i = 0; i < lvFindResults.SelectedItems.Count; i++)
            {
                IFileRange? range = lvFindResults.SelectedItems[i].Tag
                    as IFileRange;
                if (range != null)
                {
                    // Entries are separated by a line break, and each entry itself spans three
                    // lines.
                    if (items.Length > 0)
                    {
                        items.AppendLine();
                    }

                    items.Append(
                        $"Code File: {range.FileName} \r\n Line: {range.StartPoint.Y + 1}" +
                        $" \r\n Source Text: {range.SourceText.Trim()}");
                }
            }

            // The clipboard is written only when rows are selected. With no selection, its
            // previous content is left as it was.
            Clipboard.SetText(items.ToString());
        }
    }

    private void GoToSymbolMenuItem_Click(object? sender, EventArgs e)
    {
        NavigateToRange();
    }

    private void ClearAllMenuItem_Click(object? sender, EventArgs e)
    {
        Clear();
    }

    private void FindResults_Load(object? sender, EventArgs e)
    {
        // Replaces the designer's default captions with the resource strings. Localize reapplies
        // them later.
        LoadFromResource();
    }

    private void LoadFromResource()
    {
        chCode.Text = StringConsts.ColumnHeaderCode;
        chFile.Text = StringConsts.ColumnHeaderFile;
        chLine.Text = StringConsts.ColumnHeaderLine;

        cmiCopy.Text = StringConsts.CopyCaption;
        cmiClearAll.Text = StringConsts.ClearAllCaption;
        cmiGoToSymbol.Text = StringConsts.GotoLocationCaption;
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">If true, release managed resources.</param>
    protected override void Dispose(bool disposing)
    {
        // The context menu was created with components, so disposing components releases the menu
        // too.
        if (disposing && components != null)
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        components = new Container();
        statusStrip1 = new StatusStrip();
        sslFindResults = new ToolStripStatusLabel();
        lvFindResults = new ListView();
        chFile = new ColumnHeader();
        chLine = new ColumnHeader();
        chCode = new ColumnHeader();
        cmFindResults = new ContextMenuStrip(components);
        cmiCopy = new ToolStripMenuItem();
        cmiGoToSymbol = new ToolStripMenuItem();
        cmiClearAll = new ToolStripMenuItem();
        statusStrip1.SuspendLayout();
        cmFindResults.SuspendLayout();
        SuspendLayout();
        //
        // statusStrip1
        //
        statusStrip1.Dock = DockStyle.Top;
        statusStrip1.Enabled = false;
        statusStrip1.Items.AddRange(new ToolStripItem[] { sslFindResults });
        statusStrip1.Location = new System.Drawing.Point(0, 0);
        statusStrip1.Name = "statusStrip1";
        statusStrip1.Size = new System.Drawing.Size(150, 24);
        statusStrip1.TabIndex = 13;
        statusStrip1.Text = "statusStrip1";
        //
        // sslFindResults
        //
        sslFindResults.BackColor = SystemColors.Info;
        sslFindResults.BorderSides =
            ToolStripStatusLabelBorderSides.Left |
            ToolStripStatusLabelBorderSides.Top |
            ToolStripStatusLabelBorderSides.Right |
            ToolStripStatusLabelBorderSides.Bottom;
        sslFindResults.Name = "sslFindResults";
        sslFindResults.Size = new System.Drawing.Size(80, 19);
        sslFindResults.Text = "FindResults 0";
        //
        // lvFindResults
        //
        lvFindResults.Columns.AddRange(new ColumnHeader[]
        {
            chFile,
            chLine,
            chCode,
        });
        lvFindResults.ContextMenuStrip = cmFindResults;
        lvFindResults.Dock = DockStyle.Fill;
        lvFindResults.FullRowSelect = true;
        lvFindResults.GridLines = true;
        lvFindResults.HeaderStyle = ColumnHeaderStyle.Nonclickable;
        lvFindResults.Location = new System.Drawing.Point(0, 24);
        lvFindResults.Name = "lvFindResults";
        lvFindResults.Size = new System.Drawing.Size(150, 126);
        lvFindResults.TabIndex = 14;
        lvFindResults.UseCompatibleStateImageBehavior = false;
        lvFindResults.View = View.Details;
        lvFindResults.MouseDoubleClick +=
            new MouseEventHandler(FindResultsListView_MouseDoubleClick);
        //
        // chFile
        //
        chFile.Text = "File";
        chFile.Width = 620;
        //
        // chLine
        //
        chLine.Text = "Line";
        chLine.Width = 100;
        //
        // chCode
        //
        chCode.Text = "Code";
        chCode.Width = 1000;
        //
        // cmFindResults
        //
        cmFindResults.Items.AddRange(new ToolStripItem[]
        {
            cmiCopy,
            cmiGoToSymbol,
            cmiClearAll,
        });
        cmFindResults.Name = "cmFindResults";
        cmFindResults.Size = new System.Drawing.Size(153, 70);
        //
        // cmiCopy
        //
        cmiCopy.Name = "cmiCopy";
        cmiCopy.ShortcutKeys = Keys.Control | Keys.C;
        cmiCopy.Size = new System.Drawing.Size(152, 22);
        cmiCopy.Text = "Copy";
        cmiCopy.Click += new EventHandler(CopyMenuItem_Click);
        //
        // cmiGoToSymbol
        //
        cmiGoToSymbol.Name = "cmiGoToSymbol";
        cmiGoToSymbol.Size = new System.Drawing.Size(152, 22);
        cmiGoToSymbol.Text = "Go to Location";
        cmiGoToSymbol.Click += new EventHandler(GoToSymbolMenuItem_Click);
        //
        // cmiClearAll
        //
        cmiClearAll.Name = "cmiClearAll";
        cmiClearAll.Size = new System.Drawing.Size(152, 22);
        cmiClearAll.Text = "Clear All";
        cmiClearAll.Click += new EventHandler(ClearAllMenuItem_Click);
        //
        // FindResults
        //
        AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        AutoScaleMode = AutoScaleMode.Font;
        Controls.Add(lvFindResults);
        Controls.Add(statusStrip1);
        Name = "FindResults";
        Load += new EventHandler(FindResults_Load);
        statusStrip1.ResumeLayout(false);
        statusStrip1.PerformLayout();
        cmFindResults.ResumeLayout(false);
        ResumeLayout(false);
        PerformLayout();
    }
}
