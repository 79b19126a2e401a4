/*
 * Modal dialog that collects a language, project type, name and folder for a new project and hands
 * them back as a ProjectCreationData. The data constructor narrows ProjectTypes.ProjectItems to
 * the requested types. On Load the two combo boxes are filled and the caller's initial values are
 * restored. Choosing a type or a folder proposes a project name that no subfolder of the chosen
 * location already ends with. After the dialog closes, the caller reads ProjectData, which is
 * rebuilt from the controls at that moment.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Veldevik.Common.Projects;

namespace Veldevik.Editor.Common;

/// <summary>
/// Allows users to create a new project.
/// </summary>
public class DlgNewProject : Form
{
    /// <summary>
    /// Holds the caller's initial settings, which LoadFromData reads; the ProjectData getter also
    /// reuses this field for its result.
    /// </summary>
    private ProjectCreationData projectData;
    private string[] supportedLanguages;
    /// <summary>
    /// Index i of cbProjectType shows projectItems[i], because FillProjectTypes adds the
    /// descriptions in list order; CurrentProjectData depends on that match.
    /// </summary>
    private IList<ProjectCreationData> projectItems = new List<ProjectCreationData>();
    private IContainer components = null;
    private Label laProjectType;
    private ComboBox cbProjectType;
    private TextBox tbProjectName;
    private Label laProjectName;
    private TextBox tbLocation;
    private Label laProjectLocation;
    private Button btCreate;
    private Button btCancel;
    private Label laProjectLanguage;
    private ComboBox cbProjectLanguage;
    private Button btProjectLocation;

    /// <summary>
    /// Initializes a new instance of the <see cref="DlgNewProject"/> class.
    /// </summary>
    public DlgNewProject()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="DlgNewProject"/> class.
    /// </summary>
    /// <param name="projectData">Initial project settings.</param>
    /// <param name="supportedLanguages">Languages offered for selection.</param>
    /// <param name="supportedProjectTypes">Project types offered for selection.</param>
    public DlgNewProject(
        ProjectCreationData projectData,
        string[] supportedLanguages,
        string[] supportedProjectTypes)
        : this()
    {
        this.projectData = projectData;
        this.supportedLanguages = supportedLanguages;
        // Matching is by substring: an item stays when any supported type string contains its
        // ProjectType. The kept items stay in their ProjectTypes.ProjectItems order.
        this.projectItems = ProjectTypes.ProjectItems
            .Where(x => supportedProjectTypes.Any(b => b.Contains(x.ProjectType))).ToList();
    }

    /// <summary>
    /// Gets the settings of the project which should be created.
    /// </summary>
    public ProjectCreationData ProjectData
    {
        get
        {
            projectData = default;
            projectData.Language = this.Language;
            // The type is found by its displayed description, while TemplatePath below comes from
            // the selected index.
            var data = projectItems.Where(x => x.Description == this.cbProjectType.Text).FirstOrDefault();
            projectData.ProjectType = data!.ProjectType;
            projectData.ProjectName = tbProjectName.Text;
            projectData.ProjectLocation = tbLocation.Text;
            projectData.TemplatePath = this.CurrentProjectData.TemplatePath;
            return projectData;
        }
    }

    private ProjectCreationData CurrentProjectData
    {
        get
        {
            // Returns default when nothing is selected (index -1), so callers get empty fields
            // instead of an index error.
            if (this.cbProjectType.SelectedIndex >= 0
                && this.cbProjectType.SelectedIndex < this.cbProjectType.Items.Count)
            {
                return this.projectItems[this.cbProjectType.SelectedIndex];
            }

            return default;
        }
    }

    private string Language => this.cbProjectLanguage.Text;

    /// <summary>
    /// Order matters here. FillProjectTypes sets index 0, which raises SelectedIndexChanged and
    /// proposes a name before LoadFromData applies the caller's values. Only non-empty caller
    /// values replace what the fills chose.
    /// </summary>
    private void DlgNewProject_Load(object sender, EventArgs e)
    {
        FillProjectLanguages();
        FillProjectTypes();
        LoadFromData();
    }

    private void LoadFromData()
    {
        if (!string.IsNullOrEmpty(projectData.Language))
        {
            cbProjectLanguage.Text = projectData.Language;
        }

        if (!string.IsNullOrEmpty(projectData.ProjectLocation))
        {
            tbLocation.Text = projectData.ProjectLocation;
        }

        if (!string.IsNullOrEmpty(projectData.ProjectName))
        {
            tbProjectName.Text = projectData.ProjectName;
        }

        if (!string.IsNullOrEmpty(projectData.ProjectType))
        {
            var data = projectItems.Where(x => x.ProjectType == projectData.ProjectType).FirstOrDefault();
            // When no type matches, IndexOf gives -1 and the selection is cleared. Any change of
            // index raises SelectedIndexChanged, so a freshly proposed name then replaces the one
            // restored above.
            var index = projectItems.IndexOf(data);
            cbProjectType.SelectedIndex = index;
        }
    }

    private void FillProjectLanguages()
    {
        foreach (var item in supportedLanguages)
        {
            cbProjectLanguage.Items.Add(item);
        }

        cbProjectLanguage.SelectedIndex = 0;
    }

    private void FillProjectTypes()
    {
        foreach (var item in projectItems)
        {
            cbProjectType.Items.Add(item.Description);
        }

        cbProjectType.SelectedIndex = 0;
    }

    private void ProjectLocationButton_Click(object sender, EventArgs e)
    {
        using (FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog())
        {
            // Opens in the typed location when that folder exists, otherwise in the application's
            // startup folder.
            folderBrowserDialog.SelectedPath = !string.IsNullOrEmpty(tbLocation.Text) && Directory.Exists(tbLocation.Text) ? tbLocation.Text : Application.StartupPath;

            DialogResult result = folderBrowserDialog.ShowDialog();
            if (result == DialogResult.OK && !string.IsNullOrWhiteSpace(folderBrowserDialog.SelectedPath))
            {
                tbLocation.Text = folderBrowserDialog.SelectedPath;
                // Passing false keeps the current name if it is still free in the new folder.
                UpdateProjectName(false);
            }
        }
    }

    private void ProjectTypeComboBox_SelectedIndexChanged(object sender, EventArgs e)
    {
        UpdateProjectName(true);
    }

    /// <summary>
    /// A useBase value of true discards the typed name and starts from the selected type's base
    /// name.
    /// </summary>
    private void UpdateProjectName(bool useBase)
    {
        string projectName = tbProjectName.Text;
        FindUniqueName(this.CurrentProjectData.ProjectName, ref projectName, useBase);
        tbProjectName.Text = projectName;
    }

    private void FindUniqueName(string baseName, ref string newName, bool useBase)
    {
        int num = 1;
        // Example with base "App": the first candidate is "App1", or the typed name when it is
        // kept. On a clash the loop tries "App2", "App3" and so on, so a clashing typed name
        // becomes "App2".
        string uniqueName = ((string.IsNullOrEmpty(newName) || useBase) ? (baseName + num) : newName);

        while (!IsNameUnique(this.tbLocation.Text, uniqueName))
        {
            num++;
            uniqueName = baseName + num;
        }

        newName = uniqueName;
    }

    /// <summary>
    /// A name counts as taken when any subfolder's full path ends with it, so a folder "MyApp1"
    /// also blocks "App1". An empty or missing path makes every name free.
    /// </summary>
    private bool IsNameUnique(string path, string name)
    {
        if (!string.IsNullOrEmpty(path) && Directory.Exists(path))
        {
            string[] directories = Directory.GetDirectories(path);
            foreach (string directory in directories)
            {
                if (directory.EndsWith(name))
                {
                    return false;
                }
            }
        }

        return true;
    }

    /// <inheritdoc/>
    protected override void Dispose(bool disposing)
    {
        // Releases the designer container only on explicit disposal, then lets the base form
        // dispose its controls.
        if (disposing && (components != null))
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    /// <summary>
    /// Create and Cancel close the dialog through their DialogResult values, and Enter and Esc map
    /// to them through AcceptButton and CancelButton. Type changes and the "..." button are wired
    /// to the handlers above.
    /// </summary>
    private void InitializeComponent()
    {
        this.laProjectType = new System.Windows.Forms.Label();
        this.cbProjectType = new System.Windows.Forms.ComboBox();
        this.tbProjectName = new System.Windows.Forms.TextBox();
        this.laProjectName = new System.Windows.Forms.Label();
        this.tbLocation = new System.Windows.Forms.TextBox();
        this.laProjectLocation = new System.Windows.Forms.Label();
        this.btCreate = new System.Windows.Forms.Button();
        this.btCancel = new System.Windows.Forms.Button();
        this.laProjectLanguage = new System.Windows.Forms.Label();
        this.cbProjectLanguage = new System.Windows.Forms.ComboBox();
        this.btProjectLocation = new System.Windows.Forms.Button();
        this.SuspendLayout();
        //
        // laProjectType
        //
        this.laProjectType.AutoSize = true;
        this.laProjectType.Location = new System.Drawing.Point(12, 50);
        this.laProjectType.Name = "laProjectType";
        this.laProjectType.Size = new System.Drawing.Size(67, 13);
        this.laProjectType.TabIndex = 0;
        this.laProjectType.Text = "Project Type";
        //
        // cbProjectType
        //
        this.cbProjectType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
        this.cbProjectType.FormattingEnabled = true;
        this.cbProjectType.Location = new System.Drawing.Point(15, 66);
        this.cbProjectType.Name = "cbProjectType";
        this.cbProjectType.Size = new System.Drawing.Size(411, 21);
        this.cbProjectType.TabIndex = 1;
        this.cbProjectType.SelectedIndexChanged += new System.EventHandler(this.ProjectTypeComboBox_SelectedIndexChanged);
        //
        // tbProjectName
        //
        this.tbProjectName.Location = new System.Drawing.Point(15, 106);
        this.tbProjectName.Name = "tbProjectName";
        this.tbProjectName.Size = new System.Drawing.Size(411, 20);
        this.tbProjectName.TabIndex = 5;
        //
        // laProjectName
        //
        this.laProjectName.AutoSize = true;
        this.laProjectName.Location = new System.Drawing.Point(12, 90);
        this.laProjectName.Name = "laProjectName";
        this.laProjectName.Size = new System.Drawing.Size(71, 13);
        this.laProjectName.TabIndex = 4;
        this.laProjectName.Text = "Project Name";
        //
        // tbLocation
        //
        this.tbLocation.Location = new System.Drawing.Point(15, 147);
        this.tbLocation.Name = "tbLocation";
        this.tbLocation.Size = new System.Drawing.Size(371, 20);
        this.tbLocation.TabIndex = 7;
        //
        // laProjectLocation
        //
        this.laProjectLocation.AutoSize = true;
        this.laProjectLocation.Location = new System.Drawing.Point(12, 131);
        this.laProjectLocation.Name = "laProjectLocation";
        this.laProjectLocation.Size = new System.Drawing.Size(48, 13);
        this.laProjectLocation.TabIndex = 6;
        this.laProjectLocation.Text = "Location";
        //
        // btCreate
        //
        this.btCreate.DialogResult = System.Windows.Forms.DialogResult.OK;
        this.btCreate.Location = new System.Drawing.Point(275, 256);
        this.btCreate.Name = "btCreate";
        this.btCreate.Size = new System.Drawing.Size(75, 23);
        this.btCreate.TabIndex = 10;
        this.btCreate.Text = "Create";
        this.btCreate.UseVisualStyleBackColor = true;
        //
        // btCancel
        //
        this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        this.btCancel.Location = new System.Drawing.Point(356, 256);
        this.btCancel.Name = "btCancel";
        this.btCancel.Size = new System.Drawing.Size(75, 23);
        this.btCancel.TabIndex = 11;
        this.btCancel.Text = "Cancel";
        this.btCancel.UseVisualStyleBackColor = true;
        //
        // laProjectLanguage
        //
        this.laProjectLanguage.AutoSize = true;
        this.laProjectLanguage.Location = new System.Drawing.Point(12, 9);
        this.laProjectLanguage.Name = "laProjectLanguage";
        this.laProjectLanguage.Size = new System.Drawing.Size(55, 13);
        this.laProjectLanguage.TabIndex = 12;
        this.laProjectLanguage.Text = "Language";
        //
        // cbProjectLanguage
        //
        this.cbProjectLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
        this.cbProjectLanguage.FormattingEnabled = true;
        this.cbProjectLanguage.Location = new System.Drawing.Point(15, 26);
        this.cbProjectLanguage.Name = "cbProjectLanguage";
        this.cbProjectLanguage.Size = new System.Drawing.Size(411, 21);
        this.cbProjectLanguage.TabIndex = 13;
        //
        // btProjectLocation
        //
        this.btProjectLocation.Location = new System.Drawing.Point(392, 145);
        this.btProjectLocation.Name = "btProjectLocation";
        this.btProjectLocation.Size = new System.Drawing.Size(34, 23);
        this.btProjectLocation.TabIndex = 14;
        this.btProjectLocation.Text = "...";
        this.btProjectLocation.UseVisualStyleBackColor = true;
        this.btProjectLocation.Click += new System.EventHandler(this.ProjectLocationButton_Click);
        //
        // DlgNewProject
        //
        this.AcceptButton = this.btCreate;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.CancelButton = this.btCancel;
        this.ClientSize = new System.Drawing.Size(443, 291);
        this.Controls.Add(this.btProjectLocation);
        this.Controls.Add(this.cbProjectLanguage);
        this.Controls.Add(this.laProjectLanguage);
        this.Controls.Add(this.btCancel);
        this.Controls.Add(this.btCreate);
        this.Controls.Add(this.tbLocation);
        this.Controls.Add(this.laProjectLocation);
        this.Controls.Add(this.tbProjectName);
        this.Controls.Add(this.laProjectName);
        this.Controls.Add(this.cbProjectType);
        this.Controls.Add(this.laProjectType);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "DlgNewProject";
        this.ShowIcon = false;
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        this.Text = "Create New Project";
        this.Load += new System.EventHandler(this.DlgNewProject_Load);
        this.ResumeLayout(false);
        this.PerformLayout();
    }
}
