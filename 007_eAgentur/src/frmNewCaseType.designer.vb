<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmNewCaseType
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
        Me.txtName = New eAgentur.ucCustomFormTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tpNewCase = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tcOptions = New eAgentur.ucStylableTabControl()
        Me.tpDefaults = New System.Windows.Forms.TabPage()
        Me.ucGridSearchTextbox = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.gridCaseTypes = New eAgentur.ucDataGridView()
        Me.cmdOK = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBoxTableImage = New eAgentur.ucMimevelPictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tpNewCase.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.tpDefaults.SuspendLayout()
        CType(Me.gridCaseTypes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBoxTableImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(182, 73)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(301, 20)
        Me.txtName.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(123, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "ID für neue Vorgangsart:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(0, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 23)
        Me.Label6.TabIndex = 0
        '
        'tpNewCase
        '
        Me.tpNewCase.Controls.Add(Me.Label2)
        Me.tpNewCase.Location = New System.Drawing.Point(4, 22)
        Me.tpNewCase.Name = "tpNewCase"
        Me.tpNewCase.Padding = New System.Windows.Forms.Padding(3)
        Me.tpNewCase.Size = New System.Drawing.Size(458, 311)
        Me.tpNewCase.TabIndex = 0
        Me.tpNewCase.Text = "Vorgangsart"
        Me.tpNewCase.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(30, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(232, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Es soll eine neue Vorgangsart angelegt werden."
        '
        'tcOptions
        '
        Me.tcOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcOptions.Controls.Add(Me.tpNewCase)
        Me.tcOptions.Controls.Add(Me.tpDefaults)
        Me.tcOptions.Location = New System.Drawing.Point(21, 151)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(466, 337)
        Me.tcOptions.TabIndex = 2
        '
        'tpDefaults
        '
        Me.tpDefaults.Controls.Add(Me.ucGridSearchTextbox)
        Me.tpDefaults.Controls.Add(Me.gridCaseTypes)
        Me.tpDefaults.Location = New System.Drawing.Point(4, 22)
        Me.tpDefaults.Name = "tpDefaults"
        Me.tpDefaults.Padding = New System.Windows.Forms.Padding(3)
        Me.tpDefaults.Size = New System.Drawing.Size(458, 311)
        Me.tpDefaults.TabIndex = 3
        Me.tpDefaults.Text = "Contoso Vorlagen"
        Me.tpDefaults.UseVisualStyleBackColor = True
        '
        'ucGridSearchTextbox
        '
        Me.ucGridSearchTextbox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucGridSearchTextbox.BackColor = System.Drawing.SystemColors.Window
        Me.ucGridSearchTextbox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ucGridSearchTextbox.ControlName = Nothing
        Me.ucGridSearchTextbox.Data = ""
        Me.ucGridSearchTextbox.Location = New System.Drawing.Point(264, 16)
        Me.ucGridSearchTextbox.Margin = New System.Windows.Forms.Padding(0)
        Me.ucGridSearchTextbox.MinimumSize = New System.Drawing.Size(4, 21)
        Me.ucGridSearchTextbox.Name = "ucGridSearchTextbox"
        Me.ucGridSearchTextbox.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.ucGridSearchTextbox.Size = New System.Drawing.Size(188, 21)
        Me.ucGridSearchTextbox.TabIndex = 3
        '
        'gridCaseTypes
        '
        Me.gridCaseTypes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridCaseTypes.CheckedRows = 0
        Me.gridCaseTypes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridCaseTypes.Location = New System.Drawing.Point(6, 40)
        Me.gridCaseTypes.Name = "gridCaseTypes"
        Me.gridCaseTypes.Size = New System.Drawing.Size(446, 244)
        Me.gridCaseTypes.TabIndex = 1
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(248, 494)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(109, 30)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(378, 494)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 30)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(22, 116)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(225, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Wie soll die neue Vorgangsart erstellt werden?"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.PictureBoxTableImage)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(499, 61)
        Me.Panel1.TabIndex = 4
        '
        'PictureBoxTableImage
        '
        Me.PictureBoxTableImage.InitialImage = Nothing
        Me.PictureBoxTableImage.Location = New System.Drawing.Point(21, 8)
        Me.PictureBoxTableImage.Name = "PictureBoxTableImage"
        Me.PictureBoxTableImage.Size = New System.Drawing.Size(49, 50)
        Me.PictureBoxTableImage.TabIndex = 0
        Me.PictureBoxTableImage.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(70, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(217, 25)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Vorgangsart erstellen"
        '
        'frmNewCaseType
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(499, 532)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtName)
        Me.MinimumSize = New System.Drawing.Size(515, 519)
        Me.Name = "frmNewCaseType"
        Me.tpNewCase.ResumeLayout(False)
        Me.tpNewCase.PerformLayout()
        Me.tcOptions.ResumeLayout(False)
        Me.tpDefaults.ResumeLayout(False)
        CType(Me.gridCaseTypes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBoxTableImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtName As ucCustomFormTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents tpNewCase As TabPage
    Friend WithEvents tcOptions As ucStylableTabControl
    Friend WithEvents cmdOK As MimevelControlsButton
    Friend WithEvents cmdCancel As MimevelControlsButton
    Friend WithEvents Label3 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBoxTableImage As ucMimevelPictureBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents tpDefaults As TabPage
    Friend WithEvents Label2 As Label
    Friend WithEvents gridCaseTypes As ucDataGridView
    Friend WithEvents ucGridSearchTextbox As ucTextBoxWithClearAndTimout
End Class
