<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWordInsertTable
    Inherits System.Windows.Forms.Form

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

    Friend WithEvents btnOK As MimevelControlsButton
    Friend WithEvents btnCancel As MimevelControlsButton
    Friend WithEvents lblRows As System.Windows.Forms.Label
    Friend WithEvents numRows As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblColumns As System.Windows.Forms.Label
    Friend WithEvents numColumns As System.Windows.Forms.NumericUpDown

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnOK = New MimevelControlsButton()
        Me.btnCancel = New MimevelControlsButton()
        Me.lblRows = New System.Windows.Forms.Label()
        Me.numRows = New System.Windows.Forms.NumericUpDown()
        Me.lblColumns = New System.Windows.Forms.Label()
        Me.numColumns = New System.Windows.Forms.NumericUpDown()
        Me.SuspendLayout()
        '
        'lblRows
        '
        Me.lblRows.AutoSize = True
        Me.lblRows.Location = New System.Drawing.Point(10, 18)
        Me.lblRows.Name = "lblRows"
        Me.lblRows.Text = "Zeilen"
        '
        'numRows
        '
        Me.numRows.Location = New System.Drawing.Point(150, 14)
        Me.numRows.Size = New System.Drawing.Size(220, 23)
        Me.numRows.TabIndex = 0
        Me.numRows.Name = "numRows"
        Me.numRows.Minimum = 1
        Me.numRows.Maximum = 100
        Me.numRows.Value = 2
        '
        'lblColumns
        '
        Me.lblColumns.AutoSize = True
        Me.lblColumns.Location = New System.Drawing.Point(10, 47)
        Me.lblColumns.Name = "lblColumns"
        Me.lblColumns.Text = "Spalten"
        '
        'numColumns
        '
        Me.numColumns.Location = New System.Drawing.Point(150, 43)
        Me.numColumns.Size = New System.Drawing.Size(220, 23)
        Me.numColumns.TabIndex = 1
        Me.numColumns.Name = "numColumns"
        Me.numColumns.Minimum = 1
        Me.numColumns.Maximum = 30
        Me.numColumns.Value = 2
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(10, 84)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(88, 27)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(282, 84)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 27)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Abbrechen"
        '
        'frmWordInsertTable
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(380, 123)
        Me.Controls.Add(Me.lblRows)
        Me.Controls.Add(Me.numRows)
        Me.Controls.Add(Me.lblColumns)
        Me.Controls.Add(Me.numColumns)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWordInsertTable"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Tabelle einfügen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
