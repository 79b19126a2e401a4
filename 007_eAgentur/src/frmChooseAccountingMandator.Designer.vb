<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseAccountingMandator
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseAccountingMandator))
        Me.filtertreeAccountingMandator = New eAgentur.ucFilterTree()
        Me.cmdOK = New MimevelControlsButton()
        Me.cmdCancel = New MimevelControlsButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblAccountingMandatorType = New System.Windows.Forms.Label()
        Me.cboAccountingMandatorType = New eAgentur.ucCustomFormComboBox()
        Me.chkOldAccountingMandators = New MimevelControlsCheckBox()
        Me.chkOnlyWithOpenSolltransactions = New MimevelControlsCheckBox()
        Me.SuspendLayout()
        '
        'filtertreeAccountingMandator
        '
        Me.filtertreeAccountingMandator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.filtertreeAccountingMandator.Expanded = True
        Me.filtertreeAccountingMandator.InitialSearchCount = 100
        Me.filtertreeAccountingMandator.Location = New System.Drawing.Point(14, 37)
        Me.filtertreeAccountingMandator.Margin = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.filtertreeAccountingMandator.Name = "filtertreeAccountingMandator"
        Me.filtertreeAccountingMandator.ReadOnly = False
        Me.filtertreeAccountingMandator.Size = New System.Drawing.Size(582, 489)
        Me.filtertreeAccountingMandator.TabIndex = 1
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(324, 533)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(131, 38)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(462, 533)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(131, 38)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblAccountingMandatorType
        '
        Me.lblAccountingMandatorType.BackColor = System.Drawing.SystemColors.Window
        Me.lblAccountingMandatorType.Location = New System.Drawing.Point(14, 7)
        Me.lblAccountingMandatorType.Name = "lblAccountingMandatorType"
        Me.lblAccountingMandatorType.Size = New System.Drawing.Size(140, 23)
        Me.lblAccountingMandatorType.TabIndex = 3
        Me.lblAccountingMandatorType.Text = "Buchhaltungstyp"
        '
        'cboAccountingMandatorType
        '
        Me.cboAccountingMandatorType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboAccountingMandatorType.CategoryControlName = Nothing
        Me.cboAccountingMandatorType.CategoryFilterFieldID = Nothing
        Me.cboAccountingMandatorType.EditEntriesDelegate = Nothing
        Me.cboAccountingMandatorType.ItemHeight = 19
        Me.cboAccountingMandatorType.Location = New System.Drawing.Point(194, 7)
        Me.cboAccountingMandatorType.MaxDropDownItems = 30
        Me.cboAccountingMandatorType.Name = "cboAccountingMandatorType"
        Me.cboAccountingMandatorType.ShowAllColumnsInTextbox = False
        Me.cboAccountingMandatorType.Size = New System.Drawing.Size(402, 25)
        Me.cboAccountingMandatorType.TabIndex = 4
        Me.cboAccountingMandatorType.UnselectEnabled = False
        Me.cboAccountingMandatorType.ValidatorErrorMessage = Nothing
        Me.cboAccountingMandatorType.ValidatorRegEx = Nothing
        Me.cboAccountingMandatorType.ValidatorType = eAgentur.clControlValidatorType.enNone
        '
        'chkOldAccountingMandators
        '
        Me.chkOldAccountingMandators.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkOldAccountingMandators.AutoSize = True
        Me.chkOldAccountingMandators.Location = New System.Drawing.Point(14, 533)
        Me.chkOldAccountingMandators.Name = "chkOldAccountingMandators"
        Me.chkOldAccountingMandators.Size = New System.Drawing.Size(258, 19)
        Me.chkOldAccountingMandators.TabIndex = 5
        Me.chkOldAccountingMandators.Text = "veraltete Buchhaltungsmandanten anzeigen"
        Me.chkOldAccountingMandators.UseVisualStyleBackColor = True
        '
        'chkOnlyWithOpenSolltransactions
        '
        Me.chkOnlyWithOpenSolltransactions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkOnlyWithOpenSolltransactions.AutoSize = True
        Me.chkOnlyWithOpenSolltransactions.Location = New System.Drawing.Point(14, 552)
        Me.chkOnlyWithOpenSolltransactions.Name = "chkOnlyWithOpenSolltransactions"
        Me.chkOnlyWithOpenSolltransactions.Size = New System.Drawing.Size(206, 19)
        Me.chkOnlyWithOpenSolltransactions.TabIndex = 6
        Me.chkOnlyWithOpenSolltransactions.Text = "Nur mit offenem Zahlungsverkehr"
        Me.chkOnlyWithOpenSolltransactions.UseVisualStyleBackColor = True
        '
        'frmChooseAccountingMandator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(602, 580)
        Me.Controls.Add(Me.chkOnlyWithOpenSolltransactions)
        Me.Controls.Add(Me.chkOldAccountingMandators)
        Me.Controls.Add(Me.cboAccountingMandatorType)
        Me.Controls.Add(Me.lblAccountingMandatorType)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.filtertreeAccountingMandator)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MinimumSize = New System.Drawing.Size(610, 565)
        Me.Name = "frmChooseAccountingMandator"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Protected WithEvents filtertreeAccountingMandator As ucFilterTree
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents lblAccountingMandatorType As System.Windows.Forms.Label
    Friend WithEvents cboAccountingMandatorType As eAgentur.ucCustomFormComboBox
    Friend WithEvents chkOldAccountingMandators As MimevelControlsCheckBox
    Friend WithEvents chkOnlyWithOpenSolltransactions As MimevelControlsCheckBox
End Class
