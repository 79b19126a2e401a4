<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewCodeSnippet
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
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmNewCodeSnippet))
        txtName = New ucCustomFormTextBox()
        Label1 = New Label()
        cmdOK = New MimevelControlsButton()
        cmdCancel = New MimevelControlsButton()
        Panel1 = New Panel()
        PictureBox1 = New ucMimevelPictureBox()
        Label5 = New Label()
        tpDownload = New TabPage()
        ucGridSearchTextbox = New ucTextBoxWithClearAndTimout()
        gridScripts = New ucDataGridView()
        tcOptions = New ucStylableTabControl()
        Panel1.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        tpDownload.SuspendLayout()
        CType(gridScripts, ComponentModel.ISupportInitialize).BeginInit()
        tcOptions.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtName
        ' 
        txtName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtName.Location = New Point(182, 73)
        txtName.Name = "txtName"
        txtName.Size = New Size(332, 20)
        txtName.TabIndex = 0
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(18, 76)
        Label1.Name = "Label1"
        Label1.Size = New Size(70, 13)
        Label1.TabIndex = 1
        Label1.Text = "Klassenname"
        ' 
        ' cmdOK
        ' 
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdOK.DialogResult = DialogResult.OK
        cmdOK.Location = New Point(279, 494)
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
        cmdCancel.Location = New Point(409, 494)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(109, 30)
        cmdCancel.TabIndex = 7
        cmdCancel.Text = "Abbrechen"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = SystemColors.Window
        Panel1.Controls.Add(PictureBox1)
        Panel1.Controls.Add(Label5)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(530, 61)
        Panel1.TabIndex = 4
        ' 
        ' PictureBox1
        ' 
        PictureBox1.ImageAutoDispose = CType(resources.GetObject("PictureBox1.Image"), Image)
        PictureBox1.InitialImage = Nothing
        PictureBox1.Location = New Point(21, 8)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(49, 50)
        PictureBox1.TabIndex = 0
        PictureBox1.TabStop = False
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Font = New Font("Microsoft Sans Serif", 15.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label5.Location = New Point(70, 20)
        Label5.Name = "Label5"
        Label5.Size = New Size(156, 25)
        Label5.TabIndex = 1
        Label5.Text = "Script einfügen"
        ' 
        ' tpDownload
        ' 
        tpDownload.Controls.Add(ucGridSearchTextbox)
        tpDownload.Controls.Add(gridScripts)
        tpDownload.Location = New Point(4, 22)
        tpDownload.Name = "tpDownload"
        tpDownload.Padding = New System.Windows.Forms.Padding(3)
        tpDownload.Size = New Size(489, 363)
        tpDownload.TabIndex = 3
        tpDownload.Text = "Musterfirma Vorlagen"
        tpDownload.UseVisualStyleBackColor = True
        ' 
        ' ucGridSearchTextbox
        ' 
        ucGridSearchTextbox.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ucGridSearchTextbox.BackColor = SystemColors.Window
        ucGridSearchTextbox.BorderStyle = BorderStyle.Fixed3D
        ucGridSearchTextbox.ControlName = Nothing
        ucGridSearchTextbox.Data = ""
        ucGridSearchTextbox.Location = New Point(295, 7)
        ucGridSearchTextbox.Margin = New System.Windows.Forms.Padding(0)
        ucGridSearchTextbox.MinimumSize = New Size(4, 21)
        ucGridSearchTextbox.Name = "ucGridSearchTextbox"
        ucGridSearchTextbox.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        ucGridSearchTextbox.Size = New Size(188, 21)
        ucGridSearchTextbox.TabIndex = 4
        ' 
        ' gridScripts
        ' 
        gridScripts.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridScripts.CheckedRows = 0
        gridScripts.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridScripts.Location = New Point(6, 31)
        gridScripts.Name = "gridScripts"
        gridScripts.Size = New Size(477, 326)
        gridScripts.TabIndex = 1
        ' 
        ' tcOptions
        ' 
        tcOptions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tcOptions.Controls.Add(tpDownload)
        tcOptions.Location = New Point(21, 99)
        tcOptions.Name = "tcOptions"
        tcOptions.SelectedIndex = 0
        tcOptions.Size = New Size(497, 389)
        tcOptions.TabIndex = 2
        ' 
        ' frmNewCodeSnippet
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(530, 532)
        Controls.Add(Panel1)
        Controls.Add(cmdCancel)
        Controls.Add(cmdOK)
        Controls.Add(tcOptions)
        Controls.Add(Label1)
        Controls.Add(txtName)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MinimumSize = New Size(515, 519)
        Name = "frmNewCodeSnippet"
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        tpDownload.ResumeLayout(False)
        CType(gridScripts, ComponentModel.ISupportInitialize).EndInit()
        tcOptions.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label5 As Label
    Friend WithEvents tpDownload As TabPage
    Friend WithEvents gridScripts As ucDataGridView
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents ucGridSearchTextbox As ucTextBoxWithClearAndTimout

End Class
