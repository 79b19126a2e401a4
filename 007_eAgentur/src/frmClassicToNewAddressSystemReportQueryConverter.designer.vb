<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmClassicToNewAddressSystemReportQueryConverter
    Inherits eAgentur.frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        dgvReports = New ucDataGridView()
        ucCodeOriginal = New ucCodeMax()
        ucCodeConverted = New ucCodeMax()
        UcSyntaxEdit1 = New ucCodeMax()
        lblOriginal = New Label()
        lblConverted = New Label()
        btnAcceptAndNext = New MimevelControlsButton()
        btnWrongSkip = New MimevelControlsButton()
        btnTest = New MimevelControlsButton()
        TextSearch = New ucTextBoxWithClearAndTimout()
        lblQueryTestResult = New Label()
        btnDiffWithWinmerge = New MimevelControlsButton()
        lblErrorMessage = New Label()
        btnNext = New MimevelControlsButton()
        btnPrev = New MimevelControlsButton()
        chkAutoCheck = New ucCustomFormCheckBox()
        btnCheckAll = New MimevelControlsButton()
        CType(dgvReports, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' dgvReports
        ' 
        dgvReports.BackgroundColor = SystemColors.Window
        dgvReports.CheckedRows = 0
        dgvReports.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvReports.Location = New Point(12, 39)
        dgvReports.Name = "dgvReports"
        dgvReports.Size = New Size(726, 164)
        dgvReports.TabIndex = 0
        ' 
        ' ucCodeOriginal
        ' 
        ucCodeOriginal.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ucCodeOriginal.ControlName = Nothing
        ucCodeOriginal.Data = ""
        ucCodeOriginal.Language = "SQL"
        ucCodeOriginal.Location = New Point(12, 229)
        ucCodeOriginal.Modified = False
        ucCodeOriginal.Name = "ucCodeOriginal"
        ucCodeOriginal.ReadOnly = False
        ucCodeOriginal.Size = New Size(726, 336)
        ucCodeOriginal.TabIndex = 1
        ' 
        ' ucCodeConverted
        ' 
        ucCodeConverted.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ucCodeConverted.ControlName = Nothing
        ucCodeConverted.Data = ""
        ucCodeConverted.Language = "SQL"
        ucCodeConverted.Location = New Point(748, 229)
        ucCodeConverted.Modified = False
        ucCodeConverted.Name = "ucCodeConverted"
        ucCodeConverted.ReadOnly = False
        ucCodeConverted.Size = New Size(726, 336)
        ucCodeConverted.TabIndex = 1
        ' 
        ' UcSyntaxEdit1
        ' 
        UcSyntaxEdit1.BackColor = SystemColors.Window
        UcSyntaxEdit1.Font = New Font("Courier New", 10F)
        UcSyntaxEdit1.Location = New Point(0, 0)
        UcSyntaxEdit1.Name = "UcSyntaxEdit1"
        UcSyntaxEdit1.Size = New Size(100, 96)
        UcSyntaxEdit1.TabIndex = 0
        UcSyntaxEdit1.Text = ""
        ' 
        ' lblOriginal
        ' 
        lblOriginal.AutoSize = True
        lblOriginal.Location = New Point(13, 210)
        lblOriginal.Name = "lblOriginal"
        lblOriginal.Size = New Size(42, 13)
        lblOriginal.TabIndex = 2
        lblOriginal.Text = "Original"
        ' 
        ' lblConverted
        ' 
        lblConverted.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblConverted.AutoSize = True
        lblConverted.Location = New Point(745, 213)
        lblConverted.Name = "lblConverted"
        lblConverted.Size = New Size(58, 13)
        lblConverted.TabIndex = 2
        lblConverted.Text = "Konvertiert"
        ' 
        ' btnAcceptAndNext
        ' 
        btnAcceptAndNext.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnAcceptAndNext.Location = New Point(883, 571)
        btnAcceptAndNext.Name = "btnAcceptAndNext"
        btnAcceptAndNext.Size = New Size(134, 35)
        btnAcceptAndNext.TabIndex = 3
        btnAcceptAndNext.Text = "Speichern und weiter"
        btnAcceptAndNext.UseVisualStyleBackColor = True
        ' 
        ' btnWrongSkip
        ' 
        btnWrongSkip.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnWrongSkip.Location = New Point(883, 609)
        btnWrongSkip.Name = "btnWrongSkip"
        btnWrongSkip.Size = New Size(134, 35)
        btnWrongSkip.TabIndex = 3
        btnWrongSkip.Text = "überspringen"
        btnWrongSkip.UseVisualStyleBackColor = True
        ' 
        ' btnTest
        ' 
        btnTest.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnTest.Location = New Point(688, 591)
        btnTest.Name = "btnTest"
        btnTest.Size = New Size(134, 35)
        btnTest.TabIndex = 3
        btnTest.Text = "Queries testen"
        btnTest.UseVisualStyleBackColor = True
        ' 
        ' TextSearch
        ' 
        TextSearch.BackColor = SystemColors.Window
        TextSearch.BorderStyle = BorderStyle.Fixed3D
        TextSearch.ControlName = Nothing
        TextSearch.Data = ""
        TextSearch.Location = New Point(548, 9)
        TextSearch.Margin = New Padding(0)
        TextSearch.MinimumSize = New Size(4, 21)
        TextSearch.Name = "TextSearch"
        TextSearch.Padding = New Padding(0, 0, 4, 0)
        TextSearch.Size = New Size(190, 21)
        TextSearch.TabIndex = 4
        ' 
        ' lblQueryTestResult
        ' 
        lblQueryTestResult.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        lblQueryTestResult.Location = New Point(883, 571)
        lblQueryTestResult.Name = "lblQueryTestResult"
        lblQueryTestResult.Size = New Size(341, 35)
        lblQueryTestResult.TabIndex = 5
        ' 
        ' btnDiffWithWinmerge
        ' 
        btnDiffWithWinmerge.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnDiffWithWinmerge.Location = New Point(688, 631)
        btnDiffWithWinmerge.Name = "btnDiffWithWinmerge"
        btnDiffWithWinmerge.Size = New Size(134, 35)
        btnDiffWithWinmerge.TabIndex = 3
        btnDiffWithWinmerge.Text = "Diff"
        btnDiffWithWinmerge.UseVisualStyleBackColor = True
        ' 
        ' lblErrorMessage
        ' 
        lblErrorMessage.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        lblErrorMessage.Location = New Point(930, 477)
        lblErrorMessage.Name = "lblErrorMessage"
        lblErrorMessage.Size = New Size(532, 77)
        lblErrorMessage.TabIndex = 5
        ' 
        ' btnNext
        ' 
        btnNext.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnNext.Location = New Point(828, 571)
        btnNext.Name = "btnNext"
        btnNext.Size = New Size(49, 35)
        btnNext.TabIndex = 3
        btnNext.Text = ">"
        btnNext.UseVisualStyleBackColor = True
        ' 
        ' btnPrev
        ' 
        btnPrev.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnPrev.Location = New Point(633, 571)
        btnPrev.Name = "btnPrev"
        btnPrev.Size = New Size(49, 35)
        btnPrev.TabIndex = 3
        btnPrev.Text = "<"
        btnPrev.UseVisualStyleBackColor = True
        ' 
        ' chkAutoCheck
        ' 
        chkAutoCheck.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        chkAutoCheck.AutoSize = True
        chkAutoCheck.Checked = True
        chkAutoCheck.CheckState = CheckState.Checked
        chkAutoCheck.Location = New Point(721, 571)
        chkAutoCheck.Name = "chkAutoCheck"
        chkAutoCheck.Size = New Size(82, 17)
        chkAutoCheck.TabIndex = 6
        chkAutoCheck.Text = "Auto-Check"
        chkAutoCheck.UseVisualStyleBackColor = True
        ' 
        ' btnCheckAll
        ' 
        btnCheckAll.Location = New Point(748, 39)
        btnCheckAll.Name = "btnCheckAll"
        btnCheckAll.Size = New Size(134, 35)
        btnCheckAll.TabIndex = 3
        btnCheckAll.Text = "Alle testen"
        btnCheckAll.UseVisualStyleBackColor = True
        ' 
        ' frmClassicToNewAddressSystemReportQueryConverter
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1484, 678)
        Controls.Add(chkAutoCheck)
        Controls.Add(lblErrorMessage)
        Controls.Add(TextSearch)
        Controls.Add(btnWrongSkip)
        Controls.Add(btnDiffWithWinmerge)
        Controls.Add(btnPrev)
        Controls.Add(btnNext)
        Controls.Add(btnCheckAll)
        Controls.Add(btnTest)
        Controls.Add(btnAcceptAndNext)
        Controls.Add(lblConverted)
        Controls.Add(lblOriginal)
        Controls.Add(ucCodeOriginal)
        Controls.Add(dgvReports)
        Controls.Add(ucCodeConverted)
        Controls.Add(lblQueryTestResult)
        Name = "frmClassicToNewAddressSystemReportQueryConverter"
        Text = "Berichtsabfragen auf neues Adressystem konvertieren"
        CType(dgvReports, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents dgvReports As ucDataGridView
    Friend WithEvents ucCodeOriginal As ucCodeMax
    Friend WithEvents ucCodeConverted As ucCodeMax
    Friend WithEvents UcSyntaxEdit1 As ucCodeMax
    Friend WithEvents lblOriginal As Label
    Friend WithEvents lblConverted As Label
    Friend WithEvents btnAcceptAndNext As MimevelControlsButton
    Friend WithEvents btnWrongSkip As MimevelControlsButton
    Friend WithEvents btnTest As eAgentur.MimevelControlsButton
    Friend WithEvents TextSearch As eAgentur.ucTextBoxWithClearAndTimout
    Friend WithEvents lblQueryTestResult As Label
    Friend WithEvents btnDiffWithWinmerge As eAgentur.MimevelControlsButton
    Friend WithEvents lblErrorMessage As Label
    Friend WithEvents btnNext As MimevelControlsButton
    Friend WithEvents btnPrev As MimevelControlsButton
    Friend WithEvents chkAutoCheck As ucCustomFormCheckBox
    Friend WithEvents btnCheckAll As MimevelControlsButton
End Class
