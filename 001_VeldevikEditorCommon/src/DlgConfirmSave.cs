/*
 * Shows a fixed-size dialog listing unsaved item names, with Yes, No and Cancel buttons that each
 * close it with the matching DialogResult.
 */
using System.Collections.Generic;

using System.Windows.Forms;

namespace Veldevik.Editor.Common;

/// <summary>
/// Asks whether to save changes to the listed unsaved items.
/// </summary>
public class DlgConfirmSave : Form
{
    public DlgConfirmSave()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Chains to the parameterless constructor so the controls exist before the title and list are
    /// filled.
    /// </summary>
    public DlgConfirmSave(string title, IList<string> unsavedFiles)
        : this()
    {
        Text = title;

        lbUnsavedFiles.Items.Clear();
        foreach (var file in unsavedFiles)
        {
            lbUnsavedFiles.Items.Add(file);
        }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        label1 = new Label();
        lbUnsavedFiles = new ListBox();
        btYes = new Button();
        btNo = new Button();
        btCancel = new Button();
        SuspendLayout();

        label1.AutoSize = true;
        label1.Location = new System.Drawing.Point(9, 20);
        label1.Name = "label1";
        label1.Size = new System.Drawing.Size(183, 13);
        label1.TabIndex = 0;
        label1.Text = "&Save changes to the following items?";

        lbUnsavedFiles.FormattingEnabled = true;
        lbUnsavedFiles.Location = new System.Drawing.Point(12, 39);
        lbUnsavedFiles.Name = "lbUnsavedFiles";
        lbUnsavedFiles.Size = new System.Drawing.Size(418, 186);
        lbUnsavedFiles.TabIndex = 1;

        btYes.DialogResult = DialogResult.Yes;
        btYes.Location = new System.Drawing.Point(157, 251);
        btYes.Name = "btYes";
        btYes.Size = new System.Drawing.Size(88, 26);
        btYes.TabIndex = 2;
        btYes.Text = "&Yes";
        btYes.UseVisualStyleBackColor = true;

        btNo.DialogResult = DialogResult.No;
        btNo.Location = new System.Drawing.Point(250, 251);
        btNo.Name = "btNo";
        btNo.Size = new System.Drawing.Size(88, 26);
        btNo.TabIndex = 3;
        btNo.Text = "&No";
        btNo.UseVisualStyleBackColor = true;

        btCancel.DialogResult = DialogResult.Cancel;
        btCancel.Location = new System.Drawing.Point(343, 251);
        btCancel.Name = "btCancel";
        btCancel.Size = new System.Drawing.Size(88, 26);
        btCancel.TabIndex = 4;
        btCancel.Text = "Cancel";
        btCancel.UseVisualStyleBackColor = true;

        AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        AutoScaleMode = AutoScaleMode.Font;
        CancelButton = btCancel;
        ClientSize = new System.Drawing.Size(443, 291);
        Controls.Add(btCancel);
        Controls.Add(btNo);
        Controls.Add(btYes);
        Controls.Add(lbUnsavedFiles);
        Controls.Add(label1);
        FormBorderStyle = FormBorderStyle.FixedSingle;
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "DlgConfirmSave";
        ShowIcon = false;
        StartPosition = FormStartPosition.CenterParent;
        Text = "Save Confirmation";
        ResumeLayout(false);
        PerformLayout();
    }

    /// <summary>
    /// InitializeComponent never assigns this, so Dispose skips it.
    /// </summary>
    private System.ComponentModel.IContainer components = null;
    private Label label1;
    private ListBox lbUnsavedFiles;
    private Button btYes;
    private Button btNo;
    private Button btCancel;
}
