Imports eAgentur
Namespace Global.garveLin
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewDatabase
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNewDatabase))
        txtOwner = New ucCustomFormTextBox()
        Label1 = New Label()
        tcOptions = New ucStylableTabControl()
        tpPredefined = New TabPage()
        chkXmlEncodeDatabaseFields = New ucCustomFormCheckBox()
        gridDefaults = New ucDataGridView()
        tpBackup = New TabPage()
        cmdPickFile = New MimevelControlsButton()
        txtBackupFile = New ucCustomFormTextBox()
        cmdOK = New MimevelControlsButton()
        cmdCancel = New MimevelControlsButton()
        Label3 = New Label()
        Panel1 = New Panel()
        pbSoftwareIcon = New ucMimevelPictureBox()
        lblWelcome = New Label()
        tcOptions.SuspendLayout()
        tpPredefined.SuspendLayout()
        CType(gridDefaults, ComponentModel.ISupportInitialize).BeginInit()
        tpBackup.SuspendLayout()
        Panel1.SuspendLayout()
        CType(pbSoftwareIcon, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' txtOwner
        ' 
        txtOwner.Alignment = HorizontalAlignment.Left
        txtOwner.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtOwner.ControlName = Nothing
        txtOwner.Data = ""
        txtOwner.Format = ""
        txtOwner.IconColor = SystemColors.Window
        txtOwner.Location = New Point(182, 73)
        txtOwner.Name = "txtOwner"
        txtOwner.Size = New Size(461, 20)
        txtOwner.TabIndex = 0
        txtOwner.ValidatorType = clControlValidatorType.enCustomScript
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(18, 76)
        Label1.Name = "Label1"
        Label1.Size = New Size(139, 13)
        Label1.TabIndex = 1
        Label1.Text = "Kürzel für Mandant (Owner):"
        ' 
        ' tcOptions
        ' 
        tcOptions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tcOptions.Controls.Add(tpPredefined)
        tcOptions.Controls.Add(tpBackup)
        tcOptions.Location = New Point(12, 140)
        tcOptions.Name = "tcOptions"
        tcOptions.SelectedIndex = 0
        tcOptions.Size = New Size(635, 368)
        tcOptions.TabIndex = 2
        ' 
        ' tpPredefined
        ' 
        tpPredefined.Controls.Add(chkXmlEncodeDatabaseFields)
        tpPredefined.Controls.Add(gridDefaults)
        tpPredefined.Location = New Point(4, 22)
        tpPredefined.Name = "tpPredefined"
        tpPredefined.Padding = New Padding(3)
        tpPredefined.Size = New Size(627, 342)
        tpPredefined.TabIndex = 3
        tpPredefined.Text = "mimevel Vorlagen"
        tpPredefined.UseVisualStyleBackColor = True
        ' 
        ' chkXmlEncodeDatabaseFields
        ' 
        chkXmlEncodeDatabaseFields.AutoSize = True
        chkXmlEncodeDatabaseFields.Location = New Point(6, 6)
        chkXmlEncodeDatabaseFields.Name = "chkXmlEncodeDatabaseFields"
        chkXmlEncodeDatabaseFields.Size = New Size(243, 17)
        chkXmlEncodeDatabaseFields.TabIndex = 8
        chkXmlEncodeDatabaseFields.Text = "Datenbankfelder HTML-Codiert speichern (alt)"
        chkXmlEncodeDatabaseFields.UseVisualStyleBackColor = True
        ' 
        ' gridDefaults
        ' 
        gridDefaults.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridDefaults.CheckedRows = 0
        gridDefaults.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridDefaults.Location = New Point(6, 29)
        gridDefaults.Name = "gridDefaults"
        gridDefaults.Size = New Size(615, 307)
        gridDefaults.TabIndex = 1
        ' 
        ' tpBackup
        ' 
        tpBackup.Controls.Add(cmdPickFile)
        tpBackup.Controls.Add(txtBackupFile)
        tpBackup.Location = New Point(4, 22)
        tpBackup.Name = "tpBackup"
        tpBackup.Padding = New Padding(3)
        tpBackup.Size = New Size(627, 342)
        tpBackup.TabIndex = 4
        tpBackup.Text = "Restore Backup"
        tpBackup.UseVisualStyleBackColor = True
        ' 
        ' cmdPickFile
        ' 
        cmdPickFile.Location = New Point(380, 90)
        cmdPickFile.Name = "cmdPickFile"
        cmdPickFile.Size = New Size(73, 20)
        cmdPickFile.TabIndex = 1
        cmdPickFile.Text = "..."
        cmdPickFile.UseVisualStyleBackColor = True
        ' 
        ' txtBackupFile
        ' 
        txtBackupFile.Location = New Point(68, 90)
        txtBackupFile.Name = "txtBackupFile"
        txtBackupFile.Size = New Size(304, 20)
        txtBackupFile.TabIndex = 0
        ' 
        ' cmdOK
        ' 
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdOK.DialogResult = DialogResult.OK
        cmdOK.Location = New Point(408, 514)
        cmdOK.Name = "cmdOK"
        cmdOK.Size = New Size(109, 30)
        cmdOK.TabIndex = 6
        cmdOK.Text = "OK"
        cmdOK.UseVisualStyleBackColor = True
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdCancel.Location = New Point(538, 514)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(109, 30)
        cmdCancel.TabIndex = 7
        cmdCancel.Text = "Abbrechen"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(19, 114)
        Label3.Name = "Label3"
        Label3.Size = New Size(279, 13)
        Label3.TabIndex = 1
        Label3.Text = "Welche Konfigurationsdaten sollen übernommen werden?"
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = SystemColors.Window
        Panel1.Controls.Add(pbSoftwareIcon)
        Panel1.Controls.Add(lblWelcome)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(659, 61)
        Panel1.TabIndex = 4
        ' 
        ' pbSoftwareIcon
        ' 
        pbSoftwareIcon.ImageAutoDispose = CType(resources.GetObject("pbSoftwareIcon.Image"), Image)
        pbSoftwareIcon.InitialImage = Nothing
        pbSoftwareIcon.Location = New Point(21, 8)
        pbSoftwareIcon.Name = "pbSoftwareIcon"
        pbSoftwareIcon.Size = New Size(49, 50)
        pbSoftwareIcon.TabIndex = 0
        pbSoftwareIcon.TabStop = False
        ' 
        ' lblWelcome
        ' 
        lblWelcome.AutoSize = True
        lblWelcome.Font = New Font("Microsoft Sans Serif", 15.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblWelcome.Location = New Point(70, 20)
        lblWelcome.Name = "lblWelcome"
        lblWelcome.Size = New Size(169, 25)
        lblWelcome.TabIndex = 1
        lblWelcome.Text = "Willkommen bei "
        ' 
        ' frmNewDatabase
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(659, 552)
        Controls.Add(Panel1)
        Controls.Add(cmdCancel)
        Controls.Add(Label3)
        Controls.Add(cmdOK)
        Controls.Add(tcOptions)
        Controls.Add(Label1)
        Controls.Add(txtOwner)
        MinimumSize = New Size(515, 519)
        Name = "frmNewDatabase"
        StartPosition = FormStartPosition.CenterScreen
        Text = ""
        tcOptions.ResumeLayout(False)
        tpPredefined.ResumeLayout(False)
        tpPredefined.PerformLayout()
        CType(gridDefaults, ComponentModel.ISupportInitialize).EndInit()
        tpBackup.ResumeLayout(False)
        tpBackup.PerformLayout()
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(pbSoftwareIcon, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents txtOwner As ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Label3 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents pbSoftwareIcon As ucMimevelPictureBox
    Friend WithEvents lblWelcome As Label
    Friend WithEvents tpPredefined As TabPage
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents tpBackup As TabPage
    Friend WithEvents cmdPickFile As MimevelControlsButton
    Friend WithEvents txtBackupFile As ucCustomFormTextBox
    Friend WithEvents chkXmlEncodeDatabaseFields As ucCustomFormCheckBox
End Class
End Namespace
