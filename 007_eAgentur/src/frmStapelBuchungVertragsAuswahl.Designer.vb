<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStapelBuchungVertragsAuswahl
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
        Me.radioProduct = New eAgentur.ucCustomFormRadioButton()
        Me.radioContract = New eAgentur.ucCustomFormRadioButton()
        Me.filtertreeContract = New eAgentur.ucFilterTree()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.cmdSetCurrent = New eAgentur.MimevelControlsButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'radioProduct
        '
        Me.radioProduct.AutoSize = True
        Me.radioProduct.Location = New System.Drawing.Point(12, 12)
        Me.radioProduct.Name = "radioProduct"
        Me.radioProduct.Size = New System.Drawing.Size(115, 17)
        Me.radioProduct.TabIndex = 0
        Me.radioProduct.TabStop = True
        Me.radioProduct.Text = "Buchung für Fonds"
        Me.radioProduct.UseVisualStyleBackColor = True
        '
        'radioContract
        '
        Me.radioContract.AutoSize = True
        Me.radioContract.Location = New System.Drawing.Point(12, 35)
        Me.radioContract.Name = "radioContract"
        Me.radioContract.Size = New System.Drawing.Size(170, 17)
        Me.radioContract.TabIndex = 0
        Me.radioContract.TabStop = True
        Me.radioContract.Text = "Buchung für Beteiligung/Vertrag"
        Me.radioContract.UseVisualStyleBackColor = True
        '
        'filtertreeContract
        '
        Me.filtertreeContract.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.filtertreeContract.InitialSearchCount = 100
        Me.filtertreeContract.Location = New System.Drawing.Point(29, 58)
        Me.filtertreeContract.Name = "filtertreeContract"
        Me.filtertreeContract.Size = New System.Drawing.Size(425, 385)
        Me.filtertreeContract.TabIndex = 1
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(221, 449)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(112, 33)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(339, 449)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(112, 33)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdSetCurrent
        '
        Me.cmdSetCurrent.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSetCurrent.Location = New System.Drawing.Point(339, 31)
        Me.cmdSetCurrent.Name = "cmdSetCurrent"
        Me.cmdSetCurrent.Size = New System.Drawing.Size(112, 24)
        Me.cmdSetCurrent.TabIndex = 2
        Me.cmdSetCurrent.Text = "aktueller Vertrag"
        Me.cmdSetCurrent.UseVisualStyleBackColor = True
        '
        'frmStapelBuchungVertragsAuswahl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 490)
        Me.Controls.Add(Me.cmdSetCurrent)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.filtertreeContract)
        Me.Controls.Add(Me.radioContract)
        Me.Controls.Add(Me.radioProduct)
        Me.Name = "frmStapelBuchungVertragsAuswahl"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents radioProduct As ucCustomFormRadioButton
    Friend WithEvents radioContract As ucCustomFormRadioButton
    Friend WithEvents filtertreeContract As ucFilterTree
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents cmdSetCurrent As MimevelControlsButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
End Class
