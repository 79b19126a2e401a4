<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmNewIssuer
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
        txtKey = New ucCustomFormTextBox()
        Label1 = New Label()
        cmdOK = New MimevelControlsButton()
        cmdCancel = New MimevelControlsButton()
        Label3 = New Label()
        Panel1 = New Panel()
        PictureBox1 = New ucMimevelPictureBox()
        Label5 = New Label()
        txtFirm = New ucCustomFormTextBox()
        Label2 = New Label()
        tpCopy = New TabPage()
        Label4 = New Label()
        Label6 = New Label()
        sbDistributors = New ucSearchBox()
        tpNew = New TabPage()
        gridDefaults = New ucDataGridView()
        tcOptions = New ucStylableTabControl()
        Panel1.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        tpCopy.SuspendLayout()
        tpNew.SuspendLayout()
        CType(gridDefaults, ComponentModel.ISupportInitialize).BeginInit()
        tcOptions.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtKey
        ' 
        txtKey.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtKey.Data = ""
        txtKey.IconColor = SystemColors.Window
        txtKey.Location = New Point(212, 84)
        txtKey.Margin = New Padding(4, 3, 4, 3)
        txtKey.Name = "txtKey"
        txtKey.Size = New Size(521, 23)
        txtKey.TabIndex = 0
        txtKey.ValidatorType = clControlValidatorType.enCustomScript
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(21, 88)
        Label1.Margin = New Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(101, 15)
        Label1.TabIndex = 1
        Label1.Text = "Kurzbezeichnung:"
        ' 
        ' cmdOK
        ' 
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdOK.DialogResult = DialogResult.OK
        cmdOK.Location = New Point(460, 593)
        cmdOK.Margin = New Padding(4, 3, 4, 3)
        cmdOK.Name = "cmdOK"
        cmdOK.Size = New Size(127, 35)
        cmdOK.TabIndex = 2
        cmdOK.Text = "OK"
        cmdOK.UseVisualStyleBackColor = True
        ' 
        ' cmdCancel
        ' 
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.DialogResult = DialogResult.Cancel
        cmdCancel.Location = New Point(611, 593)
        cmdCancel.Margin = New Padding(4, 3, 4, 3)
        cmdCancel.Name = "cmdCancel"
        cmdCancel.Size = New Size(127, 35)
        cmdCancel.TabIndex = 7
        cmdCancel.Text = "Abbrechen"
        cmdCancel.UseVisualStyleBackColor = True
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(21, 195)
        Label3.Margin = New Padding(4, 0, 4, 0)
        Label3.Name = "Label3"
        Label3.Size = New Size(314, 15)
        Label3.TabIndex = 1
        Label3.Text = "Welche Konfigurationsdaten sollen übernommen werden?"
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = SystemColors.Window
        Panel1.Controls.Add(PictureBox1)
        Panel1.Controls.Add(Label5)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Margin = New Padding(4, 3, 4, 3)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(752, 70)
        Panel1.TabIndex = 4
        ' 
        ' PictureBox1
        ' 
        PictureBox1.InitialImage = Nothing
        PictureBox1.Location = New Point(24, 9)
        PictureBox1.Margin = New Padding(4, 3, 4, 3)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(57, 58)
        PictureBox1.TabIndex = 0
        PictureBox1.TabStop = False
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Font = New Font("Microsoft Sans Serif", 15.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label5.Location = New Point(82, 23)
        Label5.Margin = New Padding(4, 0, 4, 0)
        Label5.Name = "Label5"
        Label5.Size = New Size(228, 25)
        Label5.TabIndex = 1
        Label5.Text = "Gesellschaft anlegen"
        ' 
        ' txtFirm
        ' 
        txtFirm.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtFirm.Data = ""
        txtFirm.IconColor = SystemColors.Window
        txtFirm.Location = New Point(212, 114)
        txtFirm.Margin = New Padding(4, 3, 4, 3)
        txtFirm.Name = "txtFirm"
        txtFirm.Size = New Size(521, 23)
        txtFirm.TabIndex = 1
        txtFirm.ValidatorType = clControlValidatorType.enNotEmpty
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(22, 118)
        Label2.Margin = New Padding(4, 0, 4, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(77, 15)
        Label2.TabIndex = 1
        Label2.Text = "Firmenname:"
        ' 
        ' tpCopy
        ' 
        tpCopy.BackColor = SystemColors.Window
        tpCopy.Controls.Add(Label4)
        tpCopy.Controls.Add(Label6)
        tpCopy.Controls.Add(sbDistributors)
        tpCopy.Location = New Point(4, 24)
        tpCopy.Margin = New Padding(4, 3, 4, 3)
        tpCopy.Name = "tpCopy"
        tpCopy.Padding = New Padding(4, 3, 4, 3)
        tpCopy.Size = New Size(716, 333)
        tpCopy.TabIndex = 1
        tpCopy.Text = "Kopie einer bestehenden Gesellschaft"
        ' 
        ' Label4
        ' 
        Label4.Location = New Point(35, 153)
        Label4.Margin = New Padding(4, 0, 4, 0)
        Label4.Name = "Label4"
        Label4.Size = New Size(413, 65)
        Label4.TabIndex = 2
        Label4.Text = "Es werden alle Firmeneinstellungen und alle Stammdaten de Gesellschaft kopiert und übernommen. Bitte prüfen Sie die Daten der neuen Gesellschaft genau."
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(35, 60)
        Label6.Margin = New Padding(4, 0, 4, 0)
        Label6.Name = "Label6"
        Label6.Size = New Size(261, 15)
        Label6.TabIndex = 2
        Label6.Text = "Wählen Sie die zu kopierende Gesellschaft aus:"
        ' 
        ' sbDistributors
        ' 
        sbDistributors.Alignment = HorizontalAlignment.Left
        sbDistributors.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        sbDistributors.AutoCompleteSource = AutoCompleteSource.CustomSource
        sbDistributors.CategoryControlName = Nothing
        sbDistributors.CategoryFilterFieldID = Nothing
        sbDistributors.ControlName = Nothing
        sbDistributors.Data = Nothing
        sbDistributors.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        sbDistributors.GroupByField = False
        sbDistributors.Location = New Point(38, 90)
        sbDistributors.Margin = New Padding(4, 3, 4, 3)
        sbDistributors.MaxDropDownItems = 30
        sbDistributors.MouseHovering = False
        sbDistributors.Name = "sbDistributors"
        sbDistributors.SelectedKey = Nothing
        sbDistributors.ShowAllColumnsInTextbox = False
        sbDistributors.Size = New Size(409, 20)
        sbDistributors.TabIndex = 0
        sbDistributors.Tag = "list,2A|listall,1|hideold"
        sbDistributors.UnselectEnabled = False
        sbDistributors.ValidatorErrorMessage = Nothing
        sbDistributors.ValidatorRegEx = Nothing
        sbDistributors.ValidatorType = clControlValidatorType.enNone
        ' 
        ' tpNew
        ' 
        tpNew.BackColor = SystemColors.Window
        tpNew.Controls.Add(gridDefaults)
        tpNew.Location = New Point(4, 24)
        tpNew.Margin = New Padding(4, 3, 4, 3)
        tpNew.Name = "tpNew"
        tpNew.Padding = New Padding(4, 3, 4, 3)
        tpNew.Size = New Size(716, 333)
        tpNew.TabIndex = 3
        tpNew.Text = "Neu"
        ' 
        ' gridDefaults
        ' 
        gridDefaults.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridDefaults.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        gridDefaults.ColumnHeaderTextStyle = False
        gridDefaults.Location = New Point(7, 7)
        gridDefaults.Margin = New Padding(4, 3, 4, 3)
        gridDefaults.Name = "gridDefaults"
        gridDefaults.RowHeadersWidth = 51
        gridDefaults.Size = New Size(701, 317)
        gridDefaults.TabIndex = 0
        ' 
        ' tcOptions
        ' 
        tcOptions.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tcOptions.Controls.Add(tpNew)
        tcOptions.Controls.Add(tpCopy)
        tcOptions.Location = New Point(14, 225)
        tcOptions.Margin = New Padding(4, 3, 4, 3)
        tcOptions.Name = "tcOptions"
        tcOptions.SelectedIndex = 0
        tcOptions.Size = New Size(724, 361)
        tcOptions.TabIndex = 2
        ' 
        ' frmNewIssuer
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(752, 637)
        Controls.Add(Panel1)
        Controls.Add(cmdCancel)
        Controls.Add(Label3)
        Controls.Add(cmdOK)
        Controls.Add(tcOptions)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(txtFirm)
        Controls.Add(txtKey)
        Margin = New Padding(4, 3, 4, 3)
        MinimumSize = New Size(598, 592)
        Name = "frmNewIssuer"
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        tpCopy.ResumeLayout(False)
        tpCopy.PerformLayout()
        tpNew.ResumeLayout(False)
        CType(gridDefaults, ComponentModel.ISupportInitialize).EndInit()
        tcOptions.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents txtKey As eAgentur.ucCustomFormTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As eAgentur.MimevelControlsButton
    Friend WithEvents cmdCancel As eAgentur.MimevelControlsButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As ucMimevelPictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFirm As ucCustomFormTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents tpCopy As TabPage
    Friend WithEvents Label4 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents sbDistributors As eAgentur.ucSearchBox
    Friend WithEvents tpNew As TabPage
    Friend WithEvents gridDefaults As ucDataGridView
    Friend WithEvents tcOptions As ucStylableTabControl
End Class
