<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmAICodeReview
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
        Me.components = New System.ComponentModel.Container()
        Me.frmResults = New eAgentur.ucCustomFormGroupBox()
        Me.frmSummary = New eAgentur.ucCustomFormGroupBox()
        Me.txtSummary = New eAgentur.ucCustomFormTextBox()
        Me.frmActions = New eAgentur.ucCustomFormGroupBox()
        Me.btnAccept = New eAgentur.ucCustomFormPictureButton()
        Me.btnDiscard = New eAgentur.ucCustomFormPictureButton()
        Me.UcSplitter1 = New eAgentur.ucSplitter()
        Me.frmUpdatedCode = New eAgentur.ucCustomFormGroupBox()
        Me.UcCodeMax1 = New eAgentur.ucCodeMax()
        Me.frmDetails = New eAgentur.ucCustomFormGroupBox()
        Me.dgvDetails = New eAgentur.ucCustomDataGridView()
        Me.imgInfo = New eAgentur.ucCustomFormPictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.frmResults.SuspendLayout()
        Me.frmSummary.SuspendLayout()
        Me.frmActions.SuspendLayout()
        CType(Me.UcSplitter1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UcSplitter1.Panel1.SuspendLayout()
        Me.UcSplitter1.Panel2.SuspendLayout()
        Me.UcSplitter1.SuspendLayout()
        Me.frmUpdatedCode.SuspendLayout()
        Me.frmDetails.SuspendLayout()
        CType(Me.dgvDetails, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'frmResults
        '
        Me.frmResults.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.frmResults.BackColor = System.Drawing.SystemColors.Window
        Me.frmResults.Caption = "Ergebnisse des Code Review"
        Me.frmResults.Checked = True
        Me.frmResults.ControlName = Nothing
        Me.frmResults.Controls.Add(Me.frmSummary)
        Me.frmResults.Controls.Add(Me.frmActions)
        Me.frmResults.Controls.Add(Me.UcSplitter1)
        Me.frmResults.Data = CType(True, Object)
        Me.frmResults.Location = New System.Drawing.Point(3, 35)
        Me.frmResults.Name = "frmResults"
        Me.frmResults.Readonly = False
        Me.frmResults.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.frmResults.ShowCheckbox = False
        Me.frmResults.Size = New System.Drawing.Size(900, 758)
        Me.frmResults.TabIndex = 1
        Me.frmResults.TabStop = False
        Me.frmResults.Text = "Ergebnisse des Code Review"
        '
        'frmSummary
        '
        Me.frmSummary.Anchor = CType((System.Windows.Forms.AnchorStyles.Top _
            Or System.Windows.Forms.AnchorStyles.Left _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmSummary.BackColor = System.Drawing.SystemColors.Window
        Me.frmSummary.Caption = "Zusammenfassung"
        Me.frmSummary.Checked = True
        Me.frmSummary.ControlName = "frmSummary"
        Me.frmSummary.Controls.Add(Me.txtSummary)
        Me.frmSummary.Data = CType(True, Object)
        Me.frmSummary.Location = New System.Drawing.Point(6, 79)
        Me.frmSummary.Name = "frmSummary"
        Me.frmSummary.Readonly = False
        Me.frmSummary.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.frmSummary.ShowCheckbox = False
        Me.frmSummary.Size = New System.Drawing.Size(888, 100)
        Me.frmSummary.TabIndex = 1
        Me.frmSummary.TabStop = False
        Me.frmSummary.Text = "Zusammenfassung"
        '
        'txtSummary
        '
        Me.txtSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtSummary.Location = New System.Drawing.Point(6, 22)
        Me.txtSummary.Multiline = True
        Me.txtSummary.Name = "txtSummary"
        Me.txtSummary.Size = New System.Drawing.Size(876, 72)
        Me.txtSummary.TabIndex = 0
        '
        'frmActions
        '
        Me.frmActions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top _
            Or System.Windows.Forms.AnchorStyles.Left _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmActions.BackColor = System.Drawing.SystemColors.Window
        Me.frmActions.Caption = "Aktionen"
        Me.frmActions.Checked = True
        Me.frmActions.ControlName = Nothing
        Me.frmActions.Controls.Add(Me.btnAccept)
        Me.frmActions.Controls.Add(Me.btnDiscard)
        Me.frmActions.Data = CType(True, Object)
        Me.frmActions.Location = New System.Drawing.Point(6, 18)
        Me.frmActions.Name = "frmActions"
        Me.frmActions.Readonly = False
        Me.frmActions.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.frmActions.ShowCheckbox = False
        Me.frmActions.Size = New System.Drawing.Size(888, 60)
        Me.frmActions.TabIndex = 0
        Me.frmActions.TabStop = False
        Me.frmActions.Text = "Aktionen"
        '
        'btnAccept
        '
        Me.btnAccept.Caption = "Änderungen übernehmen"
        Me.btnAccept.ControlName = Nothing
        Me.btnAccept.Data = "Änderungen übernehmen"
        Me.btnAccept.id = Nothing
        Me.btnAccept.Location = New System.Drawing.Point(220, 20)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.Picture = "ok"
        Me.btnAccept.Size = New System.Drawing.Size(199, 32)
        Me.btnAccept.TabIndex = 1
        Me.btnAccept.Text = "Änderungen übernehmen"
        Me.btnAccept.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnAccept.UseCustomPainting = True
        Me.btnAccept.UseVisualStyleBackColor = True
        '
        'btnDiscard
        '
        Me.btnDiscard.Caption = "Änderungen verwerfen"
        Me.btnDiscard.ControlName = Nothing
        Me.btnDiscard.Data = "Änderungen verwerfen"
        Me.btnDiscard.id = Nothing
        Me.btnDiscard.Location = New System.Drawing.Point(6, 20)
        Me.btnDiscard.Name = "btnDiscard"
        Me.btnDiscard.Picture = "stop"
        Me.btnDiscard.Size = New System.Drawing.Size(199, 32)
        Me.btnDiscard.TabIndex = 0
        Me.btnDiscard.Text = "Änderungen verwerfen"
        Me.btnDiscard.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnDiscard.UseCustomPainting = True
        Me.btnDiscard.UseVisualStyleBackColor = True
        '
        'UcSplitter1
        '
        Me.UcSplitter1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UcSplitter1.Location = New System.Drawing.Point(6, 180)
        Me.UcSplitter1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcSplitter1.Name = "UcSplitter1"
        Me.UcSplitter1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'UcSplitter1.Panel1
        '
        Me.UcSplitter1.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UcSplitter1.Panel1.Controls.Add(Me.frmUpdatedCode)
        Me.UcSplitter1.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.UcSplitter1.Panel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcSplitter1.Panel1.Name = "Panel1"
        Me.UcSplitter1.Panel1.Size = New System.Drawing.Size(888, 340)
        Me.UcSplitter1.Panel1.TabIndex = 0
        Me.UcSplitter1.Panel1Collapsed = False
        Me.UcSplitter1.Panel1MinSize = 130
        '
        'UcSplitter1.Panel2
        '
        Me.UcSplitter1.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UcSplitter1.Panel2.Controls.Add(Me.frmDetails)
        Me.UcSplitter1.Panel2.Location = New System.Drawing.Point(0, 343)
        Me.UcSplitter1.Panel2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.UcSplitter1.Panel2.Name = "Panel2"
        Me.UcSplitter1.Panel2.Size = New System.Drawing.Size(888, 221)
        Me.UcSplitter1.Panel2.TabIndex = 1
        Me.UcSplitter1.Panel2Collapsed = False
        Me.UcSplitter1.Panel2MinSize = 100
        Me.UcSplitter1.Size = New System.Drawing.Size(888, 564)
        Me.UcSplitter1.SplitterDistance = 340
        Me.UcSplitter1.SplitterMode = eAgentur.ucSplitter.enSplitMode.enFirst
        Me.UcSplitter1.TabIndex = 2
        Me.UcSplitter1.Text = "UcSplitter1"
        '
        'frmUpdatedCode
        '
        Me.frmUpdatedCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.frmUpdatedCode.BackColor = System.Drawing.SystemColors.Window
        Me.frmUpdatedCode.Caption = "Verbesserter Code"
        Me.frmUpdatedCode.Checked = True
        Me.frmUpdatedCode.ControlName = Nothing
        Me.frmUpdatedCode.Controls.Add(Me.UcCodeMax1)
        Me.frmUpdatedCode.Data = CType(True, Object)
        Me.frmUpdatedCode.Location = New System.Drawing.Point(0, 5)
        Me.frmUpdatedCode.Name = "frmUpdatedCode"
        Me.frmUpdatedCode.Readonly = False
        Me.frmUpdatedCode.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.frmUpdatedCode.ShowCheckbox = False
        Me.frmUpdatedCode.Size = New System.Drawing.Size(894, 335)
        Me.frmUpdatedCode.TabIndex = 2
        Me.frmUpdatedCode.TabStop = False
        Me.frmUpdatedCode.Text = "Verbesserter Code"
        '
        'UcCodeMax1
        '
        Me.UcCodeMax1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UcCodeMax1.ControlName = Nothing
        Me.UcCodeMax1.Data = ""
        Me.UcCodeMax1.Language = Nothing
        Me.UcCodeMax1.Location = New System.Drawing.Point(5, 22)
        Me.UcCodeMax1.Modified = False
        Me.UcCodeMax1.Name = "UcCodeMax1"
        Me.UcCodeMax1.ReadOnly = False
        Me.UcCodeMax1.Size = New System.Drawing.Size(877, 310)
        Me.UcCodeMax1.TabIndex = 0
        '
        'frmDetails
        '
        Me.frmDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.frmDetails.BackColor = System.Drawing.SystemColors.Window
        Me.frmDetails.Caption = "Detaillierte Ergebnisse"
        Me.frmDetails.Checked = True
        Me.frmDetails.ControlName = Nothing
        Me.frmDetails.Controls.Add(Me.dgvDetails)
        Me.frmDetails.Data = CType(True, Object)
        Me.frmDetails.Location = New System.Drawing.Point(0, 3)
        Me.frmDetails.Name = "frmDetails"
        Me.frmDetails.Readonly = False
        Me.frmDetails.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.frmDetails.ShowCheckbox = False
        Me.frmDetails.Size = New System.Drawing.Size(888, 232)
        Me.frmDetails.TabIndex = 3
        Me.frmDetails.TabStop = False
        Me.frmDetails.Text = "Detaillierte Ergebnisse"
        '
        'dgvDetails
        '
        Me.dgvDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvDetails.ColumnHeadersHeight = 24
        Me.dgvDetails.ColumnHeaderTextStyle = False
        Me.dgvDetails.ControlName = Nothing
        Me.dgvDetails.Location = New System.Drawing.Point(6, 22)
        Me.dgvDetails.Name = "dgvDetails"
        Me.dgvDetails.Size = New System.Drawing.Size(876, 196)
        Me.dgvDetails.TabIndex = 0
        '
        'imgInfo
        '
        Me.imgInfo.ControlName = Nothing
        Me.imgInfo.Data = Nothing
        Me.imgInfo.Image = Nothing
        Me.imgInfo.Location = New System.Drawing.Point(9, 6)
        Me.imgInfo.Name = "imgInfo"
        Me.imgInfo.Picture = ""
        Me.imgInfo.Size = New System.Drawing.Size(41, 33)
        Me.imgInfo.TabIndex = 2
        Me.imgInfo.ToolTipText = Nothing
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(37, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(242, 15)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Änderungen gehen beim Schließen verloren."
        '
        'frmAICodeReview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(910, 798)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.imgInfo)
        Me.Controls.Add(Me.frmResults)
        Me.Name = "frmAICodeReview"
        Me.Text = "frmAICodeReview"
        Me.frmResults.ResumeLayout(False)
        Me.frmSummary.ResumeLayout(False)
        Me.frmSummary.PerformLayout()
        Me.frmActions.ResumeLayout(False)
        Me.UcSplitter1.Panel1.ResumeLayout(False)
        Me.UcSplitter1.Panel2.ResumeLayout(False)
        CType(Me.UcSplitter1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UcSplitter1.ResumeLayout(False)
        Me.frmUpdatedCode.ResumeLayout(False)
        Me.frmDetails.ResumeLayout(False)
        CType(Me.dgvDetails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents frmDetails As ucCustomFormGroupBox
    Friend WithEvents UcCustomFormGroupBox3 As ucCustomFormGroupBox
    Friend WithEvents UcCustomFormGroupBox2 As ucCustomFormGroupBox
    Friend WithEvents frmResults As ucCustomFormGroupBox
    Friend WithEvents frmSummary As ucCustomFormGroupBox
    Friend WithEvents frmActions As ucCustomFormGroupBox
    Friend WithEvents frmUpdatedCode As ucCustomFormGroupBox
    Friend WithEvents btnDiscard As ucCustomFormPictureButton
    Friend WithEvents txtSummary As ucCustomFormTextBox
    Friend WithEvents btnAccept As ucCustomFormPictureButton
    Friend WithEvents dgvDetails As ucCustomDataGridView
    Friend WithEvents UcCodeMax1 As ucCodeMax
    Friend WithEvents UcSplitter1 As eAgentur.ucSplitter
    Friend WithEvents imgInfo As ucCustomFormPictureBox
    Friend WithEvents UcCustomFormWindowlessLabel1 As ucCustomFormWindowlessLabel
    Friend WithEvents UcCustomFormLabel1 As ucCustomFormLabel
    Friend WithEvents Label1 As Label
End Class
