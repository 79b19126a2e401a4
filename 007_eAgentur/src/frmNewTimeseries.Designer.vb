<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewTimeseries
    Inherits frmManagedForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNewTimeseries))
        txtName = New ucCustomFormTextBox()
        lblName = New Label()
        tpCopy = New TabPage()
        Label3 = New Label()
        Label2 = New Label()
        cboTimeseriesMandator = New ucCustomFormComboBox()
        chkNewAccounts = New ucCustomFormCheckBox()
        lblForms = New Label()
        cboTimeSeries = New ucSearchBox()
        tpEmptyReport = New TabPage()
        tcOptions = New ucStylableTabControl()
        cmdOK = New MimevelControlsButton()
        cmdCancel = New MimevelControlsButton()
        lblChoice = New Label()
        Panel1 = New Panel()
        TimeSeries = New ucMimevelPictureBox()
        lblHeader = New Label()
        Label1 = New Label()
        cboMandator = New ucCustomFormComboBox()
        tpCopy.SuspendLayout()
        tcOptions.SuspendLayout()
        Panel1.SuspendLayout()
        CType(TimeSeries, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' txtName
        ' 
        txtName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtName.Location = New Point(212, 84)
        txtName.Margin = New Padding(4, 3, 4, 3)
        txtName.Name = "txtName"
        txtName.Size = New Size(387, 23)
        txtName.TabIndex = 0
        ' 
        ' lblName
        ' 
        lblName.AutoSize = True
        lblName.Location = New Point(21, 88)
        lblName.Margin = New Padding(4, 0, 4, 0)
        lblName.Name = "lblName"
        lblName.Size = New Size(138, 15)
        lblName.TabIndex = 1
        lblName.Text = "Name für neue Zeitreihe:"
        ' 
        ' tpCopy
        ' 
        tpCopy.Controls.Add(Label3)
        tpCopy.Controls.Add(Label2)
        tpCopy.Controls.Add(cboTimeseriesMandator)
        tpCopy.Controls.Add(chkNewAccounts)
        tpCopy.Controls.Add(lblForms)
        tpCopy.Controls.Add(cboTimeSeries)
        tpCopy.Location = New Point(4, 24)
        tpCopy.Margin = New Padding(4, 3, 4, 3)
        tpCopy.Name = "tpCopy"
        tpCopy.Padding = New Padding(4, 3, 4, 3)
        tpCopy.Size = New Size(572, 356)
        tpCopy.TabIndex = 1
        tpCopy.Text = "Kopie einer bestehenden Zeitreihe"
        tpCopy.UseVisualStyleBackColor = True
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(35, 92)
        Label3.Margin = New Padding(4, 0, 4, 0)
        Label3.Name = "Label3"
        Label3.Size = New Size(53, 15)
        Label3.TabIndex = 12
        Label3.Text = "Zeitreihe"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(35, 55)
        Label2.Margin = New Padding(4, 0, 4, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(55, 15)
        Label2.TabIndex = 11
        Label2.Text = "Mandant"
        ' 
        ' cboTimeseriesMandator
        ' 
        cboTimeseriesMandator.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        cboTimeseriesMandator.CategoryControlName = Nothing
        cboTimeseriesMandator.CategoryFilterFieldID = Nothing
        cboTimeseriesMandator.EditEntriesDelegate = Nothing
        cboTimeseriesMandator.ItemHeight = 19
        cboTimeseriesMandator.Location = New Point(164, 46)
        cboTimeseriesMandator.Margin = New Padding(4, 3, 4, 3)
        cboTimeseriesMandator.MaxDropDownItems = 30
        cboTimeseriesMandator.Name = "cboTimeseriesMandator"
        cboTimeseriesMandator.ShowAllColumnsInTextbox = False
        cboTimeseriesMandator.Size = New Size(310, 25)
        cboTimeseriesMandator.TabIndex = 10
        cboTimeseriesMandator.Tag = "list,H0"
        cboTimeseriesMandator.UnselectEnabled = False
        cboTimeseriesMandator.ValidatorErrorMessage = Nothing
        cboTimeseriesMandator.ValidatorRegEx = Nothing
        cboTimeseriesMandator.ValidatorType = clControlValidatorType.enNone
        ' 
        ' chkNewAccounts
        ' 
        chkNewAccounts.AutoSize = True
        chkNewAccounts.Caption = "neue Schlüssel vergeben"
        chkNewAccounts.ControlName = Nothing
        chkNewAccounts.Data = False
        chkNewAccounts.Location = New Point(44, 160)
        chkNewAccounts.Margin = New Padding(4, 3, 4, 3)
        chkNewAccounts.Name = "chkNewAccounts"
        chkNewAccounts.Size = New Size(155, 19)
        chkNewAccounts.TabIndex = 3
        chkNewAccounts.Text = "neue Schlüssel vergeben"
        chkNewAccounts.UseVisualStyleBackColor = True
        chkNewAccounts.Value = False
        ' 
        ' lblForms
        ' 
        lblForms.AutoSize = True
        lblForms.Location = New Point(35, 16)
        lblForms.Margin = New Padding(4, 0, 4, 0)
        lblForms.Name = "lblForms"
        lblForms.Size = New Size(234, 15)
        lblForms.TabIndex = 2
        lblForms.Text = "Wählen Sie die zu kopierende Zeitreihe aus:"
        ' 
        ' cboTimeSeries
        ' 
        cboTimeSeries.Alignment = HorizontalAlignment.Left
        cboTimeSeries.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        cboTimeSeries.AutoCompleteSource = AutoCompleteSource.CustomSource
        cboTimeSeries.CategoryControlName = Nothing
        cboTimeSeries.CategoryFilterFieldID = Nothing
        cboTimeSeries.ControlName = Nothing
        cboTimeSeries.Data = Nothing
        cboTimeSeries.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cboTimeSeries.GroupByField = False
        cboTimeSeries.Location = New Point(164, 89)
        cboTimeSeries.Margin = New Padding(0)
        cboTimeSeries.MaxDropDownItems = 30
        cboTimeSeries.MouseHovering = False
        cboTimeSeries.Name = "cboTimeSeries"
        cboTimeSeries.SelectedKey = Nothing
        cboTimeSeries.ShowAllColumnsInTextbox = False
        cboTimeSeries.Size = New Size(310, 22)
        cboTimeSeries.TabIndex = 0
        cboTimeSeries.Tag = "list,I0000,I0800,I0999|filter,I06Q2,empty"
        cboTimeSeries.UnselectEnabled = False
        cboTimeSeries.ValidatorErrorMessage = Nothing
        cboTimeSeries.ValidatorRegEx = Nothing
        cboTimeSeries.ValidatorType = clControlValidatorType.enNone
        ' 
        ' tpEmptyReport
        ' 
        tpEmptyReport.Location = New Point(4, 24)
        tpEmptyReport.Margin = New Padding(4, 3, 4, 3)
        tpEmptyReport.Name = "tpEmptyReport"
        tpEmptyReport.Padding = New Padding(4, 3, 4, 3)
        tpEmptyReport.Size = New Size(572, 356)
        tpEmptyReport.TabIndex = 0
        tpEmptyReport.Text = "leere Zeitreihe"
        tpEmptyReport.UseVisualStyleBackColor = True
        ' 
        ' tcOptions
        ' 
        tcOptions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tcOptions.Controls.Add(tpEmptyReport)
        tcOptions.Controls.Add(tpCopy)
        tcOptions.Location = New Point(24, 202)
        tcOptions.Margin = New Padding(4, 3, 4, 3)
        tcOptions.Name = "tcOptions"
        tcOptions.SelectedIndex = 0
        tcOptions.Size = New Size(580, 384)
        tcOptions.TabIndex = 2
        ' 
        ' cmdOK
        ' 
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdOK.DialogResult = DialogResult.OK
        cmdOK.Location = New Point(326, 593)
        cmdOK.Margin = New Padding(4, 3, 4, 3)
        cmdOK.Name = "cmdOK"
        cmdOK.Size = New Size(127, 35)
        cmdOK.TabIndex = 6
        cmdOK.Text = "OK"
        cmdOK.UseVisualStyleBackColor = True
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdCancel.Location = New Point(477, 593)
        cmdCancel.Margin = New Padding(4, 3, 4, 3)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(127, 35)
        cmdCancel.TabIndex = 7
        cmdCancel.Text = "Abbrechen"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' lblChoice
        ' 
        lblChoice.AutoSize = True
        lblChoice.Location = New Point(21, 180)
        lblChoice.Margin = New Padding(4, 0, 4, 0)
        lblChoice.Name = "lblChoice"
        lblChoice.Size = New Size(230, 15)
        lblChoice.TabIndex = 1
        lblChoice.Text = "Wie soll die neue Zeitreihe erstellt werden?"
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = SystemColors.Window
        Panel1.Controls.Add(TimeSeries)
        Panel1.Controls.Add(lblHeader)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Margin = New Padding(4, 3, 4, 3)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(618, 70)
        Panel1.TabIndex = 4
        ' 
        ' TimeSeries
        ' 
        TimeSeries.InitialImage = Nothing
        TimeSeries.Location = New Point(24, 9)
        TimeSeries.Margin = New Padding(4, 3, 4, 3)
        TimeSeries.Name = "TimeSeries"
        TimeSeries.Size = New Size(57, 58)
        TimeSeries.TabIndex = 0
        TimeSeries.TabStop = False
        ' 
        ' lblHeader
        ' 
        lblHeader.AutoSize = True
        lblHeader.Font = New Font("Microsoft Sans Serif", 15.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblHeader.Location = New Point(82, 23)
        lblHeader.Margin = New Padding(4, 0, 4, 0)
        lblHeader.Name = "lblHeader"
        lblHeader.Size = New Size(184, 25)
        lblHeader.TabIndex = 1
        lblHeader.Text = "Zeitreihe erstellen"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(21, 122)
        Label1.Margin = New Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(154, 15)
        Label1.TabIndex = 8
        Label1.Text = "Mandant für neue Zeitreihe:"
        ' 
        ' cboMandator
        ' 
        cboMandator.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        cboMandator.CategoryControlName = Nothing
        cboMandator.CategoryFilterFieldID = Nothing
        cboMandator.EditEntriesDelegate = Nothing
        cboMandator.ItemHeight = 19
        cboMandator.Location = New Point(212, 122)
        cboMandator.Margin = New Padding(4, 3, 4, 3)
        cboMandator.MaxDropDownItems = 30
        cboMandator.Name = "cboMandator"
        cboMandator.ShowAllColumnsInTextbox = False
        cboMandator.Size = New Size(387, 25)
        cboMandator.TabIndex = 9
        cboMandator.Tag = "list,H0"
        cboMandator.UnselectEnabled = False
        cboMandator.ValidatorErrorMessage = Nothing
        cboMandator.ValidatorRegEx = Nothing
        cboMandator.ValidatorType = clControlValidatorType.enNone
        ' 
        ' frmNewTimeseries
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(618, 637)
        Controls.Add(cboMandator)
        Controls.Add(Label1)
        Controls.Add(Panel1)
        Controls.Add(cmdCancel)
        Controls.Add(lblChoice)
        Controls.Add(cmdOK)
        Controls.Add(tcOptions)
        Controls.Add(lblName)
        Controls.Add(txtName)
        Margin = New Padding(4, 3, 4, 3)
        MinimumSize = New Size(598, 593)
        Name = "frmNewTimeseries"
        tpCopy.ResumeLayout(False)
        tpCopy.PerformLayout()
        tcOptions.ResumeLayout(False)
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(TimeSeries, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents lblName As Label
    Friend WithEvents tpCopy As TabPage
    Friend WithEvents tpEmptyReport As TabPage
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents lblChoice As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents TimeSeries As ucMimevelPictureBox
    Friend WithEvents lblHeader As Label
    Friend WithEvents cboTimeSeries As ucSearchBox
    Friend WithEvents lblForms As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cboMandator As ucCustomFormComboBox
    Friend WithEvents chkNewAccounts As ucCustomFormCheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cboTimeseriesMandator As ucCustomFormComboBox
    Friend WithEvents chkCopyPost As ucCustomFormCheckBox
End Class
