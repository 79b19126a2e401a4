<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCarerTransaction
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
        Me.components = New System.ComponentModel.Container()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.txtBuchungssumme = New eAgentur.ucCustomFormTextBox()
        Me.comboBuchungsschluessel = New eAgentur.ucCustomFormComboBox()
        Me.lbl2 = New System.Windows.Forms.Label()
        Me.lbl1 = New System.Windows.Forms.Label()
        Me.txtBuchungstext = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtVAT = New eAgentur.ucCustomFormTextBox()
        Me.chkVAT = New eAgentur.ucCustomFormCheckBox()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCurrency = New eAgentur.ucSearchBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.cmdOK, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdCancel, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(301, 94)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdOK.Location = New System.Drawing.Point(3, 3)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(67, 23)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(76, 3)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(67, 23)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Abbrechen"
        '
        'txtBuchungssumme
        '
        Me.txtBuchungssumme.Location = New System.Drawing.Point(152, 57)
        Me.txtBuchungssumme.Name = "txtBuchungssumme"
        Me.txtBuchungssumme.Size = New System.Drawing.Size(107, 20)
        Me.txtBuchungssumme.TabIndex = 2
        Me.txtBuchungssumme.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'comboBuchungsschluessel
        '
        Me.comboBuchungsschluessel.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.comboBuchungsschluessel.ControlName = Nothing
        Me.comboBuchungsschluessel.Data = Nothing
        Me.comboBuchungsschluessel.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.comboBuchungsschluessel.Location = New System.Drawing.Point(152, 4)
        Me.comboBuchungsschluessel.MaxDropDownItems = 30
        Me.comboBuchungsschluessel.Name = "comboBuchungsschluessel"
        Me.comboBuchungsschluessel.SelectedKey = Nothing
        Me.comboBuchungsschluessel.ShowAllColumnsInTextbox = False
        Me.comboBuchungsschluessel.Size = New System.Drawing.Size(295, 21)
        Me.comboBuchungsschluessel.TabIndex = 0
        Me.comboBuchungsschluessel.Tag = "list,52000,52000,52800"
        Me.comboBuchungsschluessel.Timestamp = 0
        Me.comboBuchungsschluessel.UnselectEnabled = False
        '
        'lbl2
        '
        Me.lbl2.BackColor = System.Drawing.SystemColors.Window
        Me.lbl2.Location = New System.Drawing.Point(4, 60)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(142, 24)
        Me.lbl2.TabIndex = 4
        Me.lbl2.Text = "Buchungssumme (brutto)"
        '
        'lbl1
        '
        Me.lbl1.BackColor = System.Drawing.SystemColors.Window
        Me.lbl1.Location = New System.Drawing.Point(4, 7)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(129, 21)
        Me.lbl1.TabIndex = 4
        Me.lbl1.Text = "Buchungsschluessel"
        '
        'txtBuchungstext
        '
        Me.txtBuchungstext.Location = New System.Drawing.Point(152, 31)
        Me.txtBuchungstext.Name = "txtBuchungstext"
        Me.txtBuchungstext.Size = New System.Drawing.Size(295, 20)
        Me.txtBuchungstext.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Window
        Me.Label1.Location = New System.Drawing.Point(4, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 20)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Buchungstext"
        '
        'txtVAT
        '
        Me.txtVAT.Enabled = False
        Me.txtVAT.Location = New System.Drawing.Point(381, 57)
        Me.txtVAT.Name = "txtVAT"
        Me.txtVAT.Size = New System.Drawing.Size(66, 20)
        Me.txtVAT.TabIndex = 4
        Me.txtVAT.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkVAT
        '
        Me.chkVAT.AutoSize = True
        Me.chkVAT.Location = New System.Drawing.Point(304, 60)
        Me.chkVAT.Name = "chkVAT"
        Me.chkVAT.Size = New System.Drawing.Size(53, 17)
        Me.chkVAT.TabIndex = 3
        Me.chkVAT.Text = "MwSt"
        Me.chkVAT.UseVisualStyleBackColor = True
        '
        'ToolTip
        '
        Me.ToolTip.IsBalloon = True
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Window
        Me.Label2.Location = New System.Drawing.Point(4, 86)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(142, 24)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Währung"
        '
        'txtCurrency
        '
        Me.txtCurrency.Alignment = 1
        Me.txtCurrency.ControlName = Nothing
        Me.txtCurrency.Data = Nothing
        Me.txtCurrency.DataQuery = Nothing
        Me.txtCurrency.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrency.GroupByField = False
        Me.txtCurrency.Location = New System.Drawing.Point(152, 83)
        Me.txtCurrency.MaxDropDownItems = 20
        Me.txtCurrency.Name = "txtCurrency"
        Me.txtCurrency.SelectedKey = Nothing
        Me.txtCurrency.Size = New System.Drawing.Size(107, 20)
        Me.txtCurrency.TabIndex = 5
        Me.txtCurrency.Tag = "list,54"
        Me.txtCurrency.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtCurrency.UnselectEnabled = False
        '
        'frmCarerTransaction
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(459, 135)
        Me.Controls.Add(Me.chkVAT)
        Me.Controls.Add(Me.lbl1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbl2)
        Me.Controls.Add(Me.comboBuchungsschluessel)
        Me.Controls.Add(Me.txtBuchungstext)
        Me.Controls.Add(Me.txtVAT)
        Me.Controls.Add(Me.txtCurrency)
        Me.Controls.Add(Me.txtBuchungssumme)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCarerTransaction"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Buchung ändern"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents txtBuchungssumme As ucCustomFormTextBox
    Friend WithEvents comboBuchungsschluessel As ucCustomFormComboBox
    Friend WithEvents lbl2 As System.Windows.Forms.Label
    Friend WithEvents lbl1 As System.Windows.Forms.Label
    Friend WithEvents txtBuchungstext As ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtVAT As ucCustomFormTextBox
    Friend WithEvents chkVAT As ucCustomFormCheckBox
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtCurrency As ucSearchBox
End Class
