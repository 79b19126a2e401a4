<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProvPayOut
    Inherits frmManagedForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        If tcCompany IsNot Nothing Then
            tcCompany.ImageList = Nothing
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public WithEvents tbSteps As ucCustomFormTextBox
    Public WithEvents Image1_0 As ucMimevelPictureBox
    Public WithEvents Picture1 As System.Windows.Forms.Panel
    Public WithEvents ActiveSizer1 As System.Windows.Forms.Panel
    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProvPayOut))
        ActiveSizer1 = New System.Windows.Forms.Panel()
        tcCompany = New ucStylableTabControl()
        tpTemp = New System.Windows.Forms.TabPage()
        Navigator = New ucDateNavigator()
        Picture1 = New System.Windows.Forms.Panel()
        tbSteps = New ucCustomFormTextBox()
        Image1_0 = New ucMimevelPictureBox()
        ActiveSizer1.SuspendLayout()
        tcCompany.SuspendLayout()
        Picture1.SuspendLayout()
        CType(Image1_0, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' ActiveSizer1
        ' 
        ActiveSizer1.Controls.Add(tcCompany)
        ActiveSizer1.Controls.Add(Navigator)
        ActiveSizer1.Controls.Add(Picture1)
        ActiveSizer1.Dock = DockStyle.Fill
        ActiveSizer1.Location = New Point(0, 0)
        ActiveSizer1.Margin = New Padding(4, 3, 4, 3)
        ActiveSizer1.Name = "ActiveSizer1"
        ActiveSizer1.Size = New Size(1176, 842)
        ActiveSizer1.TabIndex = 0
        ' 
        ' tcCompany
        ' 
        tcCompany.Controls.Add(tpTemp)
        tcCompany.Dock = DockStyle.Fill
        tcCompany.Location = New Point(0, 90)
        tcCompany.Margin = New Padding(4, 3, 4, 3)
        tcCompany.Name = "tcCompany"
        tcCompany.SelectedIndex = 0
        tcCompany.Size = New Size(1176, 752)
        tcCompany.TabIndex = 5
        ' 
        ' tpTemp
        ' 
        tpTemp.BackColor = SystemColors.Window
        tpTemp.Location = New Point(4, 24)
        tpTemp.Margin = New Padding(4, 3, 4, 3)
        tpTemp.Name = "tpTemp"
        tpTemp.Size = New Size(1168, 724)
        tpTemp.TabIndex = 0
        tpTemp.Text = "TabPage1"
        ' 
        ' Navigator
        ' 
        Navigator.BackColor = SystemColors.Window
        Navigator.Dock = DockStyle.Top
        Navigator.EnableInfinityButton = False
        Navigator.FilterEnabled = True
        Navigator.FixedIntervall = ""
        Navigator.Location = New Point(0, 63)
        Navigator.Margin = New Padding(5, 3, 5, 3)
        Navigator.MaximumSize = New Size(23333, 27)
        Navigator.MinimumSize = New Size(467, 27)
        Navigator.Name = "Navigator"
        Navigator.RunsOnTerms = True
        Navigator.Size = New Size(1176, 27)
        Navigator.SlaveNavigator = Nothing
        Navigator.TabIndex = 5
        ' 
        ' Picture1
        ' 
        Picture1.BackColor = SystemColors.Window
        Picture1.BorderStyle = BorderStyle.FixedSingle
        Picture1.Controls.Add(tbSteps)
        Picture1.Controls.Add(Image1_0)
        Picture1.Dock = DockStyle.Top
        Picture1.ForeColor = SystemColors.WindowText
        Picture1.Location = New Point(0, 0)
        Picture1.Margin = New Padding(4, 3, 4, 3)
        Picture1.Name = "Picture1"
        Picture1.RightToLeft = RightToLeft.No
        Picture1.Size = New Size(1176, 63)
        Picture1.TabIndex = 2
        Picture1.TabStop = True
        ' 
        ' tbSteps
        ' 
        tbSteps.AcceptsReturn = True
        tbSteps.Alignment = HorizontalAlignment.Left
        tbSteps.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tbSteps.BackColor = SystemColors.Window
        tbSteps.BorderStyle = BorderStyle.None
        tbSteps.Cursor = Cursors.IBeam
        tbSteps.Data = "Auszahlung und Belege"
        tbSteps.Enabled = False
        tbSteps.Font = New Font("Microsoft Sans Serif", 15.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbSteps.ForeColor = SystemColors.WindowText
        tbSteps.Location = New Point(66, 9)
        tbSteps.Margin = New Padding(4, 3, 4, 3)
        tbSteps.MaxLength = 0
        tbSteps.Name = "tbSteps"
        tbSteps.RightToLeft = RightToLeft.No
        tbSteps.Size = New Size(1095, 24)
        tbSteps.TabIndex = 3
        tbSteps.Text = "Auszahlung und Belege"
        tbSteps.TextAlign = HorizontalAlignment.Center
        ' 
        ' Image1_0
        ' 
        Image1_0.ImageAutoDispose = CType(resources.GetObject("Image1_0.ImageAutoDispose"), Image)
        Image1_0.Location = New Point(0, 0)
        Image1_0.Margin = New Padding(4, 3, 4, 3)
        Image1_0.Name = "Image1_0"
        Image1_0.Size = New Size(58, 58)
        Image1_0.TabIndex = 4
        Image1_0.TabStop = False
        ' 
        ' frmProvPayOut
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1176, 842)
        Controls.Add(ActiveSizer1)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Location = New Point(4, 23)
        Margin = New Padding(4, 3, 4, 3)
        MinimumSize = New Size(1192, 880)
        Name = "frmProvPayOut"
        RightToLeft = RightToLeft.No
        ActiveSizer1.ResumeLayout(False)
        tcCompany.ResumeLayout(False)
        Picture1.ResumeLayout(False)
        Picture1.PerformLayout()
        CType(Image1_0, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Friend WithEvents tcCompany As ucStylableTabControl
    Friend WithEvents tpTemp As TabPage
    Friend WithEvents Navigator As ucDateNavigator
End Class
