<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPepSelection
    Inherits eAgentur.frmManagedForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPepSelection))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.GridLabels = New eAgentur.ucDataGridView()
        Me.btnPep = New MimevelControlsButton()
        Me.picIcon = New eAgentur.ucMimevelPictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnNoPep = New MimevelControlsButton()
        Me.picWorldCheckOne = New eAgentur.ucMimevelPictureBox()
        CType(Me.GridLabels, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picWorldCheckOne, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GridLabels
        '
        Me.GridLabels.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GridLabels.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridLabels.Location = New System.Drawing.Point(2, 74)
        Me.GridLabels.Name = "GridLabels"
        Me.GridLabels.RowHeadersVisible = False
        Me.GridLabels.Size = New System.Drawing.Size(1030, 247)
        Me.GridLabels.TabIndex = 16
        '
        'btnPep
        '
        Me.btnPep.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPep.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnPep.Enabled = False
        Me.btnPep.Location = New System.Drawing.Point(746, 327)
        Me.btnPep.Name = "btnPep"
        Me.btnPep.Size = New System.Drawing.Size(140, 32)
        Me.btnPep.TabIndex = 1
        Me.btnPep.Text = "Kein Eintrag ausgewählt"
        Me.btnPep.UseVisualStyleBackColor = True
        '
        'picIcon
        '
        Me.picIcon.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picIcon.Cursor = System.Windows.Forms.Cursors.Default
        Me.picIcon.ImageAutoDispose = CType(resources.GetObject("picIcon.Image"), System.Drawing.Image)
        Me.picIcon.Location = New System.Drawing.Point(825, 2)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(207, 66)
        Me.picIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picIcon.TabIndex = 14
        Me.picIcon.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 2)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(655, 69)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'btnNoPep
        '
        Me.btnNoPep.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNoPep.DialogResult = System.Windows.Forms.DialogResult.No
        Me.btnNoPep.Location = New System.Drawing.Point(892, 327)
        Me.btnNoPep.Name = "btnNoPep"
        Me.btnNoPep.Size = New System.Drawing.Size(140, 32)
        Me.btnNoPep.TabIndex = 40
        Me.btnNoPep.Text = "Person ist keine PeP"
        Me.btnNoPep.UseVisualStyleBackColor = True
        '
        'picWorldCheckOne
        '
        Me.picWorldCheckOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picWorldCheckOne.Location = New System.Drawing.Point(601, 1)
        Me.picWorldCheckOne.Name = "picWorldCheckOne"
        Me.picWorldCheckOne.Size = New System.Drawing.Size(218, 67)
        Me.picWorldCheckOne.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picWorldCheckOne.TabIndex = 41
        Me.picWorldCheckOne.TabStop = False
        '
        'frmPepSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1044, 361)
        Me.Controls.Add(Me.picWorldCheckOne)
        Me.Controls.Add(Me.btnNoPep)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GridLabels)
        Me.Controls.Add(Me.btnPep)
        Me.Controls.Add(Me.picIcon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(2000, 32000)
        Me.MinimumSize = New System.Drawing.Size(1060, 400)
        Me.Name = "frmPepSelection"
        CType(Me.GridLabels, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picWorldCheckOne, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents picIcon As ucMimevelPictureBox
    Friend WithEvents btnPep As MimevelControlsButton
    Friend WithEvents GridLabels As ucDataGridView
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnNoPep As MimevelControlsButton
    Friend WithEvents picWorldCheckOne As ucMimevelPictureBox
End Class
