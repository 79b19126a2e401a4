<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewProcess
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNewProcess))
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tpCopy = New System.Windows.Forms.TabPage()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboProcesss = New eAgentur.ucCustomFormComboBox()
        Me.tpEmptyProcess = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.tpDownload = New System.Windows.Forms.TabPage()
        Me.ucGridSearchTextbox = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.gridProcesss = New eAgentur.ucDataGridView()
        Me.cmdDownloadList = New MimevelControlsButton()
        Me.cmdOK = New MimevelControlsButton()
        Me.cmdCancel = New MimevelControlsButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tpCopy.SuspendLayout()
        Me.tpEmptyProcess.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.tpDownload.SuspendLayout()
        CType(Me.gridProcesss, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(182, 73)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(301, 20)
        Me.txtName.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(126, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Name für neuen Prozess:"
        '
        'tpCopy
        '
        Me.tpCopy.Controls.Add(Me.Label6)
        Me.tpCopy.Controls.Add(Me.cboProcesss)
        Me.tpCopy.Location = New System.Drawing.Point(4, 22)
        Me.tpCopy.Name = "tpCopy"
        Me.tpCopy.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCopy.Size = New System.Drawing.Size(458, 311)
        Me.tpCopy.TabIndex = 1
        Me.tpCopy.Text = "Kopie eines bestehenden Prozesses"
        Me.tpCopy.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(30, 52)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(222, 13)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Wählen Sie den zu kopierenden Prozess aus:"
        '
        'cboProcesss
        '
        Me.cboProcesss.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboProcesss.CategoryControlName = Nothing
        Me.cboProcesss.CategoryFilterFieldID = Nothing
        Me.cboProcesss.EditEntriesDelegate = Nothing
        Me.cboProcesss.FormattingEnabled = True
        Me.cboProcesss.Location = New System.Drawing.Point(33, 78)
        Me.cboProcesss.MaxDropDownItems = 30
        Me.cboProcesss.Name = "cboProcesss"
        Me.cboProcesss.ShowAllColumnsInTextbox = False
        Me.cboProcesss.Size = New System.Drawing.Size(342, 21)
        Me.cboProcesss.TabIndex = 0
        Me.cboProcesss.Tag = "list,A0800"
        Me.cboProcesss.UnselectEnabled = False
        Me.cboProcesss.ValidatorErrorMessage = Nothing
        Me.cboProcesss.ValidatorRegEx = Nothing
        Me.cboProcesss.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'tpEmptyProcess
        '
        Me.tpEmptyProcess.Controls.Add(Me.Label2)
        Me.tpEmptyProcess.Location = New System.Drawing.Point(4, 22)
        Me.tpEmptyProcess.Name = "tpEmptyProcess"
        Me.tpEmptyProcess.Padding = New System.Windows.Forms.Padding(3)
        Me.tpEmptyProcess.Size = New System.Drawing.Size(458, 311)
        Me.tpEmptyProcess.TabIndex = 0
        Me.tpEmptyProcess.Text = "leerer Prozess"
        Me.tpEmptyProcess.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(30, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(222, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Der Prozess soll ohne Vorlage erstellt werden."
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpEmptyProcess)
        Me.tcOptions.Controls.Add(Me.tpCopy)
        Me.tcOptions.Controls.Add(Me.tpDownload)
        Me.tcOptions.Location = New System.Drawing.Point(21, 151)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(466, 337)
        Me.tcOptions.TabIndex = 2
        '
        'tpDownload
        '
        Me.tpDownload.Controls.Add(Me.ucGridSearchTextbox)
        Me.tpDownload.Controls.Add(Me.gridProcesss)
        Me.tpDownload.Controls.Add(Me.cmdDownloadList)
        Me.tpDownload.Location = New System.Drawing.Point(4, 22)
        Me.tpDownload.Name = "tpDownload"
        Me.tpDownload.Padding = New System.Windows.Forms.Padding(3)
        Me.tpDownload.Size = New System.Drawing.Size(458, 311)
        Me.tpDownload.TabIndex = 3
        Me.tpDownload.Text = "mimevel Vorlagen"
        Me.tpDownload.UseVisualStyleBackColor = True
        '
        'ucGridSearchTextbox
        '
        Me.ucGridSearchTextbox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucGridSearchTextbox.BackColor = System.Drawing.SystemColors.Window
        Me.ucGridSearchTextbox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ucGridSearchTextbox.ControlName = Nothing
        Me.ucGridSearchTextbox.Data = ""
        Me.ucGridSearchTextbox.Location = New System.Drawing.Point(264, 13)
        Me.ucGridSearchTextbox.Margin = New System.Windows.Forms.Padding(0)
        Me.ucGridSearchTextbox.MinimumSize = New System.Drawing.Size(4, 21)
        Me.ucGridSearchTextbox.Name = "ucGridSearchTextbox"
        Me.ucGridSearchTextbox.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.ucGridSearchTextbox.Size = New System.Drawing.Size(188, 21)
        Me.ucGridSearchTextbox.TabIndex = 4
        '
        'gridProcesss
        '
        Me.gridProcesss.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridProcesss.CheckedRows = 0
        Me.gridProcesss.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridProcesss.Location = New System.Drawing.Point(6, 40)
        Me.gridProcesss.Name = "gridProcesss"
        Me.gridProcesss.Size = New System.Drawing.Size(446, 244)
        Me.gridProcesss.TabIndex = 1
        '
        'cmdDownloadList
        '
        Me.cmdDownloadList.Location = New System.Drawing.Point(12, 6)
        Me.cmdDownloadList.Name = "cmdDownloadList"
        Me.cmdDownloadList.Size = New System.Drawing.Size(109, 28)
        Me.cmdDownloadList.TabIndex = 0
        Me.cmdDownloadList.Text = "Liste herunterladen"
        Me.cmdDownloadList.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(248, 494)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(378, 494)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(22, 116)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(206, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Wie soll der neue Prozess erstellt werden?"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(499, 61)
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.ImageAutoDispose = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(21, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(70, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(178, 25)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Prozess erstellen"
        '
        'frmNewProcess
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(499, 532)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtName)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewProcess"
        Me.tpCopy.ResumeLayout(False)
        Me.tpCopy.PerformLayout()
        Me.tpEmptyProcess.ResumeLayout(False)
        Me.tpEmptyProcess.PerformLayout()
        Me.tcOptions.ResumeLayout(False)
        Me.tpDownload.ResumeLayout(False)
        CType(Me.gridProcesss, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tpCopy As System.Windows.Forms.TabPage
    Friend WithEvents tpEmptyProcess As System.Windows.Forms.TabPage
    Friend WithEvents tcOptions As eAgentur.ucStylableTabControl
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As eAgentur.ucMimevelPictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cboProcesss As eAgentur.ucCustomFormComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tpDownload As System.Windows.Forms.TabPage
    Friend WithEvents cmdDownloadList As MimevelControlsButton
    Friend WithEvents gridProcesss As eAgentur.ucDataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ucGridSearchTextbox As eAgentur.ucTextBoxWithClearAndTimout
End Class
