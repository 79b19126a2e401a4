Partial Class frmMandatorStruktur
#Region "Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.treStructure = New eAgentur.frmMandatorStruktur.clMandatorTreeView()
        Me.ilsImages = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.UcGroupBox1 = New eAgentur.ucGroupBox()
        Me.btnRefresh = New eAgentur.ucCustomFormPictureButton()
        Me.groupMetaInfos = New eAgentur.ucGroupBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblMandator = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblTimeStamp = New System.Windows.Forms.Label()
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.txtMandator = New eAgentur.ucCustomFormTextBox()
        Me.txtUser = New eAgentur.ucCustomFormTextBox()
        Me.txtTimeStamp = New eAgentur.ucCustomFormTextBox()
        Me.groupShowLevel = New eAgentur.ucGroupBox()
        Me.lblShowLevel = New System.Windows.Forms.Label()
        Me.trackLevel = New System.Windows.Forms.TrackBar()
        Me.groupSpecialSettings = New eAgentur.ucGroupBox()
        Me.valDate = New eAgentur.ucCustomFormValidationResult()
        Me.mvReasons = New eAgentur.ucMultiValueBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.mvTypes = New eAgentur.ucMultiValueBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ucDate = New eAgentur.ucCustomFormDateField()
        Me.valTypes = New eAgentur.ucCustomFormValidationResult()
        Me.valReasons = New eAgentur.ucCustomFormValidationResult()
        Me.btnReset = New eAgentur.ucCustomFormPictureButton()
        Me.pnlTop.SuspendLayout()
        Me.UcGroupBox1.SuspendLayout()
        Me.groupMetaInfos.SuspendLayout()
        Me.groupShowLevel.SuspendLayout()
        CType(Me.trackLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupSpecialSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'treStructure
        '
        Me.treStructure.AllowDrop = True
        Me.treStructure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treStructure.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.treStructure.Location = mdTools.GetAutoScaled(New System.Drawing.Point(10, 124))
        Me.treStructure.Name = "treStructure"
        Me.treStructure.ShowNodeToolTips = True
        Me.treStructure.Size = mdTools.GetAutoScaled(New System.Drawing.Size(1355, 234))
        Me.treStructure.TabIndex = 1
        '
        'ilsImages
        '
        Me.ilsImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ilsImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.ilsImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.UcGroupBox1)
        Me.pnlTop.Controls.Add(Me.groupMetaInfos)
        Me.pnlTop.Controls.Add(Me.groupShowLevel)
        Me.pnlTop.Controls.Add(Me.groupSpecialSettings)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = mdTools.GetAutoScaled(New System.Drawing.Size(1355, 115))
        Me.pnlTop.TabIndex = 7
        '
        'UcGroupBox1
        '
        Me.UcGroupBox1.Checked = True
        Me.UcGroupBox1.Controls.Add(Me.btnReset)
        Me.UcGroupBox1.Controls.Add(Me.btnRefresh)
        Me.UcGroupBox1.Location = mdTools.GetAutoScaled(New System.Drawing.Point(488, 3))
        Me.UcGroupBox1.Name = "UcGroupBox1"
        Me.UcGroupBox1.Readonly = False
        Me.UcGroupBox1.ShowCheckbox = False
        Me.UcGroupBox1.Size = mdTools.GetAutoScaled(New System.Drawing.Size(134, 100))
        Me.UcGroupBox1.TabIndex = 15
        Me.UcGroupBox1.TabStop = False
        Me.UcGroupBox1.Text = "Aktionen"
        '
        'btnRefresh
        '
        Me.btnRefresh.Caption = "Aktualisieren"
        Me.btnRefresh.ControlName = Nothing
        Me.btnRefresh.Data = "Aktualisieren"
        Me.btnRefresh.id = Nothing
        Me.btnRefresh.Location = mdTools.GetAutoScaled(New System.Drawing.Point(6, 24))
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Picture = "refresh,16"
        Me.btnRefresh.Size = mdTools.GetAutoScaled(New System.Drawing.Size(120, 26))
        Me.btnRefresh.TabIndex = 16
        Me.btnRefresh.Text = "Aktualisieren"
        Me.btnRefresh.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRefresh.UseCustomPainting = True
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'groupMetaInfos
        '
        Me.groupMetaInfos.Checked = True
        Me.groupMetaInfos.Controls.Add(Me.lblName)
        Me.groupMetaInfos.Controls.Add(Me.lblMandator)
        Me.groupMetaInfos.Controls.Add(Me.lblUser)
        Me.groupMetaInfos.Controls.Add(Me.lblTimeStamp)
        Me.groupMetaInfos.Controls.Add(Me.txtName)
        Me.groupMetaInfos.Controls.Add(Me.txtMandator)
        Me.groupMetaInfos.Controls.Add(Me.txtUser)
        Me.groupMetaInfos.Controls.Add(Me.txtTimeStamp)
        Me.groupMetaInfos.Location = mdTools.GetAutoScaled(New System.Drawing.Point(628, 3))
        Me.groupMetaInfos.Name = "groupMetaInfos"
        Me.groupMetaInfos.Readonly = False
        Me.groupMetaInfos.ShowCheckbox = False
        Me.groupMetaInfos.Size = mdTools.GetAutoScaled(New System.Drawing.Size(561, 100))
        Me.groupMetaInfos.TabIndex = 15
        Me.groupMetaInfos.TabStop = False
        Me.groupMetaInfos.Text = "Verarbeitungsinfos"
        '
        'lblName
        '
        Me.lblName.Location = mdTools.GetAutoScaled(New System.Drawing.Point(10, 50))
        Me.lblName.Name = "lblName"
        Me.lblName.Size = mdTools.GetAutoScaled(New System.Drawing.Size(86, 22))
        Me.lblName.TabIndex = 7
        Me.lblName.Text = "Bezeichnung"
        '
        'lblMandator
        '
        Me.lblMandator.Location = mdTools.GetAutoScaled(New System.Drawing.Point(10, 24))
        Me.lblMandator.Name = "lblMandator"
        Me.lblMandator.Size = mdTools.GetAutoScaled(New System.Drawing.Size(101, 22))
        Me.lblMandator.TabIndex = 6
        Me.lblMandator.Text = "Mandant"
        '
        'lblUser
        '
        Me.lblUser.Location = mdTools.GetAutoScaled(New System.Drawing.Point(305, 50))
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = mdTools.GetAutoScaled(New System.Drawing.Size(80, 22))
        Me.lblUser.TabIndex = 5
        Me.lblUser.Text = "Benutzer"
        '
        'lblTimeStamp
        '
        Me.lblTimeStamp.Location = mdTools.GetAutoScaled(New System.Drawing.Point(305, 24))
        Me.lblTimeStamp.Name = "lblTimeStamp"
        Me.lblTimeStamp.Size = mdTools.GetAutoScaled(New System.Drawing.Size(80, 22))
        Me.lblTimeStamp.TabIndex = 4
        Me.lblTimeStamp.Text = "Zeitstempel"
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.SystemColors.Control
        Me.txtName.Location = mdTools.GetAutoScaled(New System.Drawing.Point(117, 49))
        Me.txtName.Size = mdTools.GetAutoScaled(New System.Drawing.Size(140, 22))
        Me.txtName.Name = "txtName"
        Me.txtName.ReadOnly = True
        Me.txtName.TabIndex = 3
        '
        'txtMandator
        '
        Me.txtMandator.BackColor = System.Drawing.SystemColors.Control
        Me.txtMandator.Location = mdTools.GetAutoScaled(New System.Drawing.Point(117, 23))
        Me.txtMandator.Size = mdTools.GetAutoScaled(New System.Drawing.Size(140, 22))
        Me.txtMandator.Name = "txtMandator"
        Me.txtMandator.ReadOnly = True
        Me.txtMandator.TabIndex = 2
        '
        'txtUser
        '
        Me.txtUser.BackColor = System.Drawing.SystemColors.Control
        Me.txtUser.Location = mdTools.GetAutoScaled(New System.Drawing.Point(391, 49))
        Me.txtUser.Size = mdTools.GetAutoScaled(New System.Drawing.Size(140, 22))
        Me.txtUser.Name = "txtUser"
        Me.txtUser.ReadOnly = True
        Me.txtUser.TabIndex = 1
        '
        'txtTimeStamp
        '
        Me.txtTimeStamp.BackColor = System.Drawing.SystemColors.Control
        Me.txtTimeStamp.Location = mdTools.GetAutoScaled(New System.Drawing.Point(391, 23))
        Me.txtTimeStamp.Size = mdTools.GetAutoScaled(New System.Drawing.Size(140, 22))
        Me.txtTimeStamp.Name = "txtTimeStamp"
        Me.txtTimeStamp.ReadOnly = True
        Me.txtTimeStamp.TabIndex = 0
        '
        'groupShowLevel
        '
        Me.groupShowLevel.Checked = True
        Me.groupShowLevel.Controls.Add(Me.lblShowLevel)
        Me.groupShowLevel.Controls.Add(Me.trackLevel)
        Me.groupShowLevel.Location = mdTools.GetAutoScaled(New System.Drawing.Point(292, 3))
        Me.groupShowLevel.Name = "groupShowLevel"
        Me.groupShowLevel.Readonly = False
        Me.groupShowLevel.ShowCheckbox = False
        Me.groupShowLevel.Size = mdTools.GetAutoScaled(New System.Drawing.Size(191, 100))
        Me.groupShowLevel.TabIndex = 14
        Me.groupShowLevel.TabStop = False
        Me.groupShowLevel.Text = "Anzeige bis Ebene"
        '
        'lblShowLevel
        '
        Me.lblShowLevel.Location = mdTools.GetAutoScaled(New System.Drawing.Point(56, 55))
        Me.lblShowLevel.Name = "lblShowLevel"
        Me.lblShowLevel.Size = mdTools.GetAutoScaled(New System.Drawing.Size(83, 17))
        Me.lblShowLevel.TabIndex = 14
        '
        'trackLevel
        '
        Me.trackLevel.AutoSize = False
        Me.trackLevel.LargeChange = 1
        Me.trackLevel.Location = mdTools.GetAutoScaled(New System.Drawing.Point(5, 24))
        Me.trackLevel.Name = "trackLevel"
        Me.trackLevel.Size = mdTools.GetAutoScaled(New System.Drawing.Size(180, 28))
        Me.trackLevel.TabIndex = 13
        '
        'groupSpecialSettings
        '
        Me.groupSpecialSettings.Checked = True
        Me.groupSpecialSettings.Controls.Add(Me.valReasons)
        Me.groupSpecialSettings.Controls.Add(Me.valTypes)
        Me.groupSpecialSettings.Controls.Add(Me.valDate)
        Me.groupSpecialSettings.Controls.Add(Me.mvReasons)
        Me.groupSpecialSettings.Controls.Add(Me.Label3)
        Me.groupSpecialSettings.Controls.Add(Me.mvTypes)
        Me.groupSpecialSettings.Controls.Add(Me.Label2)
        Me.groupSpecialSettings.Controls.Add(Me.Label1)
        Me.groupSpecialSettings.Controls.Add(Me.ucDate)
        Me.groupSpecialSettings.Location = mdTools.GetAutoScaled(New System.Drawing.Point(12, 3))
        Me.groupSpecialSettings.Name = "groupSpecialSettings"
        Me.groupSpecialSettings.Readonly = False
        Me.groupSpecialSettings.ShowCheckbox = False
        Me.groupSpecialSettings.Size = mdTools.GetAutoScaled(New System.Drawing.Size(274, 100))
        Me.groupSpecialSettings.TabIndex = 12
        Me.groupSpecialSettings.TabStop = False
        Me.groupSpecialSettings.Text = "Filter"
        '
        'valDate
        '
        Me.valDate.BackColor = System.Drawing.Color.Red
        Me.valDate.ControlName = Nothing
        Me.valDate.Data = Nothing
        Me.valDate.Location = mdTools.GetAutoScaled(New System.Drawing.Point(88, 24))
        Me.valDate.Name = "valDate"
        Me.valDate.Size = mdTools.GetAutoScaled(New System.Drawing.Size(19, 18))
        Me.valDate.TabIndex = 16
        Me.valDate.Text = "CheckBox1"
        Me.valDate.ValidatorErrorMessage = Nothing
        Me.valDate.ValidatorRegEx = Nothing
        '
        'mvReasons
        '
        Me.mvReasons.BackColor = System.Drawing.Color.Transparent
        Me.mvReasons.BitFieldMode = False
        Me.mvReasons.CategoryControlName = Nothing
        Me.mvReasons.CategoryFilterFieldID = Nothing
        Me.mvReasons.DropdownButtonVisible = True
        Me.mvReasons.DroppedDown = False
        Me.mvReasons.HiddenTags = Nothing
        Me.mvReasons.Location = mdTools.GetAutoScaled(New System.Drawing.Point(115, 70))
        Me.mvReasons.Margin = New System.Windows.Forms.Padding(0)
        Me.mvReasons.Name = "mvReasons"
        Me.mvReasons.Padding = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.mvReasons.SelectedValues = ""
        Me.mvReasons.Size = mdTools.GetAutoScaled(New System.Drawing.Size(153, 22))
        Me.mvReasons.TabIndex = 15
        '
        'Label3
        '
        Me.Label3.Location = mdTools.GetAutoScaled(New System.Drawing.Point(8, 48))
        Me.Label3.Name = "Label3"
        Me.Label3.Size = mdTools.GetAutoScaled(New System.Drawing.Size(101, 22))
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Typen"
        '
        'mvTypes
        '
        Me.mvTypes.BackColor = System.Drawing.Color.Transparent
        Me.mvTypes.BitFieldMode = False
        Me.mvTypes.CategoryControlName = Nothing
        Me.mvTypes.CategoryFilterFieldID = Nothing
        Me.mvTypes.DropdownButtonVisible = True
        Me.mvTypes.DroppedDown = False
        Me.mvTypes.HiddenTags = Nothing
        Me.mvTypes.Location = mdTools.GetAutoScaled(New System.Drawing.Point(115, 48))
        Me.mvTypes.Margin = New System.Windows.Forms.Padding(0)
        Me.mvTypes.Name = "mvTypes"
        Me.mvTypes.Padding = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.mvTypes.SelectedValues = ""
        Me.mvTypes.Size = mdTools.GetAutoScaled(New System.Drawing.Size(153, 22))
        Me.mvTypes.TabIndex = 13
        '
        'Label2
        '
        Me.Label2.Location = mdTools.GetAutoScaled(New System.Drawing.Point(8, 76))
        Me.Label2.Name = "Label2"
        Me.Label2.Size = mdTools.GetAutoScaled(New System.Drawing.Size(101, 22))
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Anlässe"
        '
        'Label1
        '
        Me.Label1.Location = mdTools.GetAutoScaled(New System.Drawing.Point(8, 24))
        Me.Label1.Name = "Label1"
        Me.Label1.Size = mdTools.GetAutoScaled(New System.Drawing.Size(101, 22))
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Stichtag"
        '
        'ucDate
        '
        Me.ucDate.ControlName = Nothing
        Me.ucDate.Data = Nothing
        Me.ucDate.DateValue = Nothing
        Me.ucDate.Location = mdTools.GetAutoScaled(New System.Drawing.Point(115, 24))
        Me.ucDate.Name = "ucDate"
        Me.ucDate.Size = mdTools.GetAutoScaled(New System.Drawing.Size(153, 22))
        Me.ucDate.TabIndex = 10
        Me.ucDate.ValidatingType = GetType(Date)
        Me.ucDate.Value = Nothing
        Me.ucDate.WithTime = False
        '
        'valTypes
        '
        Me.valTypes.BackColor = System.Drawing.Color.Red
        Me.valTypes.ControlName = Nothing
        Me.valTypes.Data = Nothing
        Me.valTypes.Location = mdTools.GetAutoScaled(New System.Drawing.Point(88, 50))
        Me.valTypes.Name = "valTypes"
        Me.valTypes.Size = mdTools.GetAutoScaled(New System.Drawing.Size(19, 18))
        Me.valTypes.TabIndex = 17
        Me.valTypes.Text = "CheckBox1"
        Me.valTypes.ValidatorErrorMessage = Nothing
        Me.valTypes.ValidatorRegEx = Nothing
        '
        'valReasons
        '
        Me.valReasons.BackColor = System.Drawing.Color.Red
        Me.valReasons.ControlName = Nothing
        Me.valReasons.Data = Nothing
        Me.valReasons.Location = mdTools.GetAutoScaled(New System.Drawing.Point(88, 76))
        Me.valReasons.Name = "valReasons"
        Me.valReasons.Size = mdTools.GetAutoScaled(New System.Drawing.Size(19, 18))
        Me.valReasons.TabIndex = 18
        Me.valReasons.Text = "CheckBox1"
        Me.valReasons.ValidatorErrorMessage = Nothing
        Me.valReasons.ValidatorRegEx = Nothing
        '
        'btnReset
        '
        Me.btnReset.Caption = "Rücksetzen"
        Me.btnReset.ControlName = Nothing
        Me.btnReset.Data = "Rücksetzen"
        Me.btnReset.id = Nothing
        Me.btnReset.Location = mdTools.GetAutoScaled(New System.Drawing.Point(6, 52))
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Picture = "return,16"
        Me.btnReset.Size = mdTools.GetAutoScaled(New System.Drawing.Size(120, 26))
        Me.btnReset.TabIndex = 17
        Me.btnReset.Text = "Rücksetzen"
        Me.btnReset.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnReset.UseCustomPainting = True
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'frmMandatorStruktur
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = mdTools.GetAutoScaled(New System.Drawing.Size(1355, 358))
        Me.Controls.Add(Me.treStructure)
        Me.Controls.Add(Me.pnlTop)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Location = mdTools.GetAutoScaled(New System.Drawing.Point(4, 30))
        Me.MinimumSize = mdTools.GetAutoScaled(New System.Drawing.Size(800, 358))
        Me.Name = "frmMandatorStruktur"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pnlTop.ResumeLayout(False)
        Me.UcGroupBox1.ResumeLayout(False)
        Me.groupMetaInfos.ResumeLayout(False)
        Me.groupMetaInfos.PerformLayout()
        Me.groupShowLevel.ResumeLayout(False)
        CType(Me.trackLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupSpecialSettings.ResumeLayout(False)
        Me.groupSpecialSettings.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip As System.Windows.Forms.ToolTip
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        treStructure.ImageList = Nothing
        MyBase.Dispose(Disposing)
    End Sub

#End Region

    Public WithEvents treStructure As clMandatorTreeView
    Public WithEvents ilsImages As System.Windows.Forms.ImageList
    Friend WithEvents ucDate As ucCustomFormDateField
    Friend WithEvents groupSpecialSettings As eAgentur.ucGroupBox
    Friend WithEvents trackLevel As System.Windows.Forms.TrackBar
    Friend WithEvents groupShowLevel As ucGroupBox
    Friend WithEvents lblShowLevel As System.Windows.Forms.Label
    Friend WithEvents groupMetaInfos As ucGroupBox
    Friend WithEvents txtMandator As ucCustomFormTextBox
    Friend WithEvents txtUser As ucCustomFormTextBox
    Friend WithEvents txtTimeStamp As ucCustomFormTextBox
    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents lblTimeStamp As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblMandator As System.Windows.Forms.Label
    Friend WithEvents mvTypes As ucMultiValueBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents mvReasons As ucMultiValueBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnRefresh As ucCustomFormPictureButton
    Friend WithEvents UcGroupBox1 As ucGroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents valDate As ucCustomFormValidationResult
    Friend WithEvents valReasons As ucCustomFormValidationResult
    Friend WithEvents valTypes As ucCustomFormValidationResult
    Friend WithEvents btnReset As ucCustomFormPictureButton
    Public WithEvents pnlTop As System.Windows.Forms.Panel
End Class
