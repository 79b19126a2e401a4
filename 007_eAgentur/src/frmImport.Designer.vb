<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImport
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.txtFile = New System.Windows.Forms.TextBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.lblDelimiter = New System.Windows.Forms.Label()
        Me.txtDelimiter = New System.Windows.Forms.TextBox()
        Me.chkHasHeader = New System.Windows.Forms.CheckBox()
        Me.lblProduct = New System.Windows.Forms.Label()
        Me.txtProduct = New System.Windows.Forms.TextBox()
        Me.grdPreview = New System.Windows.Forms.DataGridView()
        Me.grdColumns = New System.Windows.Forms.DataGridView()
        Me.chkAllowAdd = New System.Windows.Forms.CheckBox()
        Me.chkAllowUpdate = New System.Windows.Forms.CheckBox()
        Me.chkAutoConnect = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblFile
        '
        Me.lblFile.Location = New System.Drawing.Point(12, 15)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(80, 20)
        Me.lblFile.TabIndex = 0
        Me.lblFile.Text = "Datei:"
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(100, 12)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(440, 20)
        Me.txtFile.TabIndex = 1
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(546, 10)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(30, 23)
        Me.cmdBrowse.TabIndex = 2
        Me.cmdBrowse.Text = "..."
        '
        'lblDelimiter
        '
        Me.lblDelimiter.Location = New System.Drawing.Point(12, 41)
        Me.lblDelimiter.Name = "lblDelimiter"
        Me.lblDelimiter.Size = New System.Drawing.Size(80, 20)
        Me.lblDelimiter.TabIndex = 3
        Me.lblDelimiter.Text = "Trennzeichen:"
        '
        'txtDelimiter
        '
        Me.txtDelimiter.Location = New System.Drawing.Point(100, 38)
        Me.txtDelimiter.Name = "txtDelimiter"
        Me.txtDelimiter.Size = New System.Drawing.Size(30, 20)
        Me.txtDelimiter.TabIndex = 4
        Me.txtDelimiter.Text = ";"
        '
        'chkHasHeader
        '
        Me.chkHasHeader.Location = New System.Drawing.Point(150, 38)
        Me.chkHasHeader.Name = "chkHasHeader"
        Me.chkHasHeader.Size = New System.Drawing.Size(140, 20)
        Me.chkHasHeader.TabIndex = 5
        Me.chkHasHeader.Text = "Überschriftenzeile"
        Me.chkHasHeader.Checked = True
        '
        'lblProduct
        '
        Me.lblProduct.Location = New System.Drawing.Point(300, 41)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(60, 20)
        Me.lblProduct.TabIndex = 6
        Me.lblProduct.Text = "Produkt:"
        '
        'txtProduct
        '
        Me.txtProduct.Location = New System.Drawing.Point(366, 38)
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.Size = New System.Drawing.Size(210, 20)
        Me.txtProduct.TabIndex = 7
        '
        'grdPreview
        '
        Me.grdPreview.Location = New System.Drawing.Point(12, 66)
        Me.grdPreview.Name = "grdPreview"
        Me.grdPreview.Size = New System.Drawing.Size(564, 200)
        Me.grdPreview.TabIndex = 8
        Me.grdPreview.ReadOnly = True
        Me.grdPreview.AllowUserToAddRows = False
        '
        'grdColumns
        '
        Me.grdColumns.Location = New System.Drawing.Point(12, 274)
        Me.grdColumns.Name = "grdColumns"
        Me.grdColumns.Size = New System.Drawing.Size(564, 140)
        Me.grdColumns.TabIndex = 9
        Me.grdColumns.AllowUserToAddRows = False
        '
        'chkAllowAdd
        '
        Me.chkAllowAdd.Location = New System.Drawing.Point(12, 422)
        Me.chkAllowAdd.Name = "chkAllowAdd"
        Me.chkAllowAdd.Size = New System.Drawing.Size(180, 20)
        Me.chkAllowAdd.TabIndex = 10
        Me.chkAllowAdd.Text = "Neue Datensätze anlegen"
        Me.chkAllowAdd.Checked = True
        '
        'chkAllowUpdate
        '
        Me.chkAllowUpdate.Location = New System.Drawing.Point(200, 422)
        Me.chkAllowUpdate.Name = "chkAllowUpdate"
        Me.chkAllowUpdate.Size = New System.Drawing.Size(200, 20)
        Me.chkAllowUpdate.TabIndex = 11
        Me.chkAllowUpdate.Text = "Bestehende Datensätze ändern"
        Me.chkAllowUpdate.Checked = True
        '
        'chkAutoConnect
        '
        Me.chkAutoConnect.Location = New System.Drawing.Point(410, 422)
        Me.chkAutoConnect.Name = "chkAutoConnect"
        Me.chkAutoConnect.Size = New System.Drawing.Size(170, 20)
        Me.chkAutoConnect.TabIndex = 12
        Me.chkAutoConnect.Text = "Automatischer Anschluss"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 454)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(380, 20)
        Me.lblStatus.TabIndex = 13
        Me.lblStatus.Text = ""
        '
        'cmdImport
        '
        Me.cmdImport.Location = New System.Drawing.Point(420, 450)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(75, 23)
        Me.cmdImport.TabIndex = 14
        Me.cmdImport.Text = "Importieren"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(501, 450)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 15
        Me.cmdClose.Text = "Schließen"
        '
        'frmImport
        '
        Me.ClientSize = New System.Drawing.Size(588, 485)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.lblDelimiter)
        Me.Controls.Add(Me.txtDelimiter)
        Me.Controls.Add(Me.chkHasHeader)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.txtProduct)
        Me.Controls.Add(Me.grdPreview)
        Me.Controls.Add(Me.grdColumns)
        Me.Controls.Add(Me.chkAllowAdd)
        Me.Controls.Add(Me.chkAllowUpdate)
        Me.Controls.Add(Me.chkAutoConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.cmdImport)
        Me.Controls.Add(Me.cmdClose)
        Me.Name = "frmImport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Import"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents lblDelimiter As System.Windows.Forms.Label
    Friend WithEvents txtDelimiter As System.Windows.Forms.TextBox
    Friend WithEvents chkHasHeader As System.Windows.Forms.CheckBox
    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents txtProduct As System.Windows.Forms.TextBox
    Friend WithEvents grdPreview As System.Windows.Forms.DataGridView
    Friend WithEvents grdColumns As System.Windows.Forms.DataGridView
    Friend WithEvents chkAllowAdd As System.Windows.Forms.CheckBox
    Friend WithEvents chkAllowUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoConnect As System.Windows.Forms.CheckBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
