<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewDistributor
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
        Me.txtKey = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdOK = New MimevelControlsButton()
        Me.cmdCancel = New MimevelControlsButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New eAgentur.ucMimevelPictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtFirm = New eAgentur.ucCustomFormTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tpCopy = New System.Windows.Forms.TabPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.sbDistributors = New eAgentur.ucSearchBox()
        Me.tpNew = New System.Windows.Forms.TabPage()
        Me.gridDefaults = New eAgentur.ucDataGridView()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpCopy.SuspendLayout()
        Me.tpNew.SuspendLayout()
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtKey
        '
        Me.txtKey.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtKey.Data = ""
        Me.txtKey.IconColor = System.Drawing.SystemColors.Window
        Me.txtKey.Location = New System.Drawing.Point(212, 84)
        Me.txtKey.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtKey.Name = "txtKey"
        Me.txtKey.Size = New System.Drawing.Size(521, 23)
        Me.txtKey.TabIndex = 0
        Me.txtKey.ValidatorType = clControlValidatorType.enCustomScript
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(21, 88)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(101, 15)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Kurzbezeichnung:"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(460, 593)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(127, 35)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(611, 593)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(127, 35)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 195)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(314, 15)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Welche Konfigurationsdaten sollen übernommen werden?"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(752, 70)
        Me.Panel1.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(24, 9)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(57, 58)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(82, 23)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(228, 25)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Vertriebsfirma anlegen"
        '
        'txtFirm
        '
        Me.txtFirm.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFirm.Data = ""
        Me.txtFirm.IconColor = System.Drawing.SystemColors.Window
        Me.txtFirm.Location = New System.Drawing.Point(212, 114)
        Me.txtFirm.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtFirm.Name = "txtFirm"
        Me.txtFirm.Size = New System.Drawing.Size(521, 23)
        Me.txtFirm.TabIndex = 1
        Me.txtFirm.ValidatorType = clControlValidatorType.enNotEmpty
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 118)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 15)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Firmenname:"
        '
        'tpCopy
        '
        Me.tpCopy.BackColor = System.Drawing.SystemColors.Window
        Me.tpCopy.Controls.Add(Me.Label4)
        Me.tpCopy.Controls.Add(Me.Label6)
        Me.tpCopy.Controls.Add(Me.sbDistributors)
        Me.tpCopy.Location = New System.Drawing.Point(4, 24)
        Me.tpCopy.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tpCopy.Name = "tpCopy"
        Me.tpCopy.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tpCopy.Size = New System.Drawing.Size(716, 333)
        Me.tpCopy.TabIndex = 1
        Me.tpCopy.Text = "Kopie einer bestehenden Vertriebsfirma"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(35, 153)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(413, 65)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Es werden alle Firmeneinstellungen und alle Stammdaten de Vertriebsfirma kopiert " &
    "und übernommen. Bitte prüfen Sie die Daten der neuen Vertriebsfirma genau."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(35, 60)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(261, 15)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Wählen Sie die zu kopierende Vertriebsfirma aus:"
        '
        'sbDistributors
        '
        Me.sbDistributors.Alignment = HorizontalAlignment.Left
        Me.sbDistributors.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sbDistributors.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.sbDistributors.CategoryControlName = Nothing
        Me.sbDistributors.CategoryFilterFieldID = Nothing
        Me.sbDistributors.ControlName = Nothing
        Me.sbDistributors.Data = Nothing
        Me.sbDistributors.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbDistributors.GroupByField = False
        Me.sbDistributors.Location = New System.Drawing.Point(38, 90)
        Me.sbDistributors.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.sbDistributors.MaxDropDownItems = 30
        Me.sbDistributors.MouseHovering = False
        Me.sbDistributors.Name = "sbDistributors"
        Me.sbDistributors.SelectedKey = Nothing
        Me.sbDistributors.ShowAllColumnsInTextbox = False
        Me.sbDistributors.Size = New System.Drawing.Size(409, 20)
        Me.sbDistributors.TabIndex = 0
        Me.sbDistributors.Tag = "list,23|listall,1|hideold"
        Me.sbDistributors.UnselectEnabled = False
        Me.sbDistributors.ValidatorErrorMessage = Nothing
        Me.sbDistributors.ValidatorRegEx = Nothing
        Me.sbDistributors.ValidatorType = clControlValidatorType.enNone
        '
        'tpNew
        '
        Me.tpNew.BackColor = System.Drawing.SystemColors.Window
        Me.tpNew.Controls.Add(Me.gridDefaults)
        Me.tpNew.Location = New System.Drawing.Point(4, 24)
        Me.tpNew.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tpNew.Name = "tpNew"
        Me.tpNew.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tpNew.Size = New System.Drawing.Size(716, 333)
        Me.tpNew.TabIndex = 3
        Me.tpNew.Text = "Neu"
        '
        'gridDefaults
        '
        Me.gridDefaults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridDefaults.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridDefaults.ColumnHeaderTextStyle = False
        Me.gridDefaults.Location = New System.Drawing.Point(7, 7)
        Me.gridDefaults.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.gridDefaults.Name = "gridDefaults"
        Me.gridDefaults.RowHeadersWidth = 51
        Me.gridDefaults.Size = New System.Drawing.Size(701, 317)
        Me.gridDefaults.TabIndex = 0
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpNew)
        Me.tcOptions.Controls.Add(Me.tpCopy)
        Me.tcOptions.Location = New System.Drawing.Point(14, 225)
        Me.tcOptions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(724, 361)
        Me.tcOptions.TabIndex = 2
        '
        'frmNewDistributor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(752, 637)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtFirm)
        Me.Controls.Add(Me.txtKey)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MinimumSize = New System.Drawing.Size(598, 592)
        Me.Name = "frmNewDistributor"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpCopy.ResumeLayout(False)
        Me.tpCopy.PerformLayout()
        Me.tpNew.ResumeLayout(False)
        CType(Me.gridDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcOptions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtKey As ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFirm As ucCustomFormTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tpCopy As System.Windows.Forms.TabPage
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents sbDistributors As ucSearchBox
    Friend WithEvents tpNew As System.Windows.Forms.TabPage
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents tcOptions As ucStylableTabControl
End Class
