<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWebDocuments
    Inherits frmDataPaneForm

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
        Me.dataGridSearchBox = New eAgentur.ucTextBoxWithClearAndTimout()
        Me.dgvDocumentList = New eAgentur.ucDataGridView()
        Me.btnGetList = New eAgentur.MimevelControlsButton()
        Me.GroupBox1 = New eAgentur.ucGroupBox()
        Me.cbRecipientType = New System.Windows.Forms.ComboBox()
        Me.txtDocumentName = New eAgentur.ucCustomFormTextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSubject = New eAgentur.ucCustomFormTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.labelDateTo = New System.Windows.Forms.Label()
        Me.ucSearchRecipient = New eAgentur.ucSearchBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnDownloadAndShow = New eAgentur.MimevelControlsButton()
        Me.btnDeleteFromWeb = New eAgentur.MimevelControlsButton()
        Me.ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Empfaenger = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Beschreibung = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Betreff = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Documentname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.delivery = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.read = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgvDocumentList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dataGridSearchBox
        '
        Me.dataGridSearchBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataGridSearchBox.BackColor = System.Drawing.SystemColors.Window
        Me.dataGridSearchBox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dataGridSearchBox.Location = New System.Drawing.Point(451, 128)
        Me.dataGridSearchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.dataGridSearchBox.MinimumSize = New System.Drawing.Size(4, 28)
        Me.dataGridSearchBox.Name = "dataGridSearchBox"
        Me.dataGridSearchBox.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.dataGridSearchBox.Size = New System.Drawing.Size(244, 28)
        Me.dataGridSearchBox.TabIndex = 0
        '
        'dgvDocumentList
        '
        Me.dgvDocumentList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvDocumentList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDocumentList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ID, Me.Empfaenger, Me.Beschreibung, Me.Betreff, Me.Documentname, Me.delivery, Me.read})
        Me.dgvDocumentList.Location = New System.Drawing.Point(12, 162)
        Me.dgvDocumentList.MultiSelect = True
        Me.dgvDocumentList.Name = "dgvDocumentList"
        Me.dgvDocumentList.ReadOnly = True
        Me.dgvDocumentList.Size = New System.Drawing.Size(602, 354)
        Me.dgvDocumentList.TabIndex = 1
        '
        'btnGetList
        '
        Me.btnGetList.Location = New System.Drawing.Point(609, 19)
        Me.btnGetList.Name = "btnGetList"
        Me.btnGetList.Size = New System.Drawing.Size(85, 103)
        Me.btnGetList.TabIndex = 2
        Me.btnGetList.Text = "Start!"
        Me.btnGetList.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbRecipientType)
        Me.GroupBox1.Controls.Add(Me.txtDocumentName)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtSubject)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.dateTo)
        Me.GroupBox1.Controls.Add(Me.dateFrom)
        Me.GroupBox1.Controls.Add(Me.labelDateTo)
        Me.GroupBox1.Controls.Add(Me.ucSearchRecipient)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(591, 110)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filter"
        '
        'cbRecipientType
        '
        Me.cbRecipientType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbRecipientType.FormattingEnabled = True
        Me.cbRecipientType.Location = New System.Drawing.Point(377, 73)
        Me.cbRecipientType.MaxDropDownItems = 2
        Me.cbRecipientType.Name = "cbRecipientType"
        Me.cbRecipientType.Size = New System.Drawing.Size(200, 21)
        Me.cbRecipientType.TabIndex = 14
        '
        'txtDocumentName
        '
        Me.txtDocumentName.Location = New System.Drawing.Point(377, 47)
        Me.txtDocumentName.Name = "txtDocumentName"
        Me.txtDocumentName.Size = New System.Drawing.Size(200, 20)
        Me.txtDocumentName.TabIndex = 13
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(289, 76)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 13)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Empfängertyp"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(289, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Dokumentname"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(377, 21)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(200, 20)
        Me.txtSubject.TabIndex = 13
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(289, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(38, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Betreff"
        '
        'dateTo
        '
        Me.dateTo.Location = New System.Drawing.Point(70, 76)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(200, 20)
        Me.dateTo.TabIndex = 10
        '
        'dateFrom
        '
        Me.dateFrom.Location = New System.Drawing.Point(70, 50)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(200, 20)
        Me.dateFrom.TabIndex = 11
        '
        'labelDateTo
        '
        Me.labelDateTo.AutoSize = True
        Me.labelDateTo.Location = New System.Drawing.Point(7, 79)
        Me.labelDateTo.Name = "labelDateTo"
        Me.labelDateTo.Size = New System.Drawing.Size(21, 13)
        Me.labelDateTo.TabIndex = 8
        Me.labelDateTo.Text = "Bis"
        '
        'ucSearchRecipient
        '
        Me.ucSearchRecipient.Alignment = HorizontalAlignment.Left
        Me.ucSearchRecipient.ControlName = Nothing
        Me.ucSearchRecipient.Data = Nothing
        Me.ucSearchRecipient.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucSearchRecipient.GroupByField = False
        Me.ucSearchRecipient.Location = New System.Drawing.Point(70, 24)
        Me.ucSearchRecipient.MaxDropDownItems = 20
        Me.ucSearchRecipient.Name = "ucSearchRecipient"
        Me.ucSearchRecipient.SelectedKey = Nothing
        Me.ucSearchRecipient.Size = New System.Drawing.Size(154, 20)
        Me.ucSearchRecipient.TabIndex = 9
        Me.ucSearchRecipient.Tag = "list,50"
        Me.ucSearchRecipient.UnselectEnabled = True
        Me.ucSearchRecipient.ValidatorErrorMessage = Nothing
        Me.ucSearchRecipient.ValidatorRegEx = Nothing
        Me.ucSearchRecipient.ValidatorType = clControlValidatorType.enNone
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Von"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Empfänger"
        '
        'btnDownloadAndShow
        '
        Me.btnDownloadAndShow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDownloadAndShow.Location = New System.Drawing.Point(620, 162)
        Me.btnDownloadAndShow.Name = "btnDownloadAndShow"
        Me.btnDownloadAndShow.Size = New System.Drawing.Size(75, 46)
        Me.btnDownloadAndShow.TabIndex = 7
        Me.btnDownloadAndShow.Text = "Anzeigen"
        Me.btnDownloadAndShow.UseVisualStyleBackColor = True
        '
        'btnDeleteFromWeb
        '
        Me.btnDeleteFromWeb.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDeleteFromWeb.Location = New System.Drawing.Point(620, 214)
        Me.btnDeleteFromWeb.Name = "btnDeleteFromWeb"
        Me.btnDeleteFromWeb.Size = New System.Drawing.Size(75, 46)
        Me.btnDeleteFromWeb.TabIndex = 7
        Me.btnDeleteFromWeb.Text = "Löschen"
        Me.btnDeleteFromWeb.UseVisualStyleBackColor = True
        '
        'ID
        '
        Me.ID.DataPropertyName = "documentID"
        Me.ID.HeaderText = "ID"
        Me.ID.Name = "ID"
        Me.ID.ReadOnly = True
        Me.ID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.ID.Width = 80
        '
        'Empfaenger
        '
        Me.Empfaenger.DataPropertyName = "recipient"
        Me.Empfaenger.HeaderText = "Empfänger"
        Me.Empfaenger.Name = "Empfaenger"
        Me.Empfaenger.ReadOnly = True
        Me.Empfaenger.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'Beschreibung
        '
        Me.Beschreibung.DataPropertyName = "docDescription"
        Me.Beschreibung.FillWeight = 500.0!
        Me.Beschreibung.HeaderText = "Beschreibung"
        Me.Beschreibung.Name = "Beschreibung"
        Me.Beschreibung.ReadOnly = True
        Me.Beschreibung.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'Betreff
        '
        Me.Betreff.DataPropertyName = "subject"
        Me.Betreff.FillWeight = 500.0!
        Me.Betreff.HeaderText = "Betreff"
        Me.Betreff.Name = "Betreff"
        Me.Betreff.ReadOnly = True
        Me.Betreff.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'Documentname
        '
        Me.Documentname.DataPropertyName = "docName"
        Me.Documentname.FillWeight = 500.0!
        Me.Documentname.HeaderText = "Dateiname"
        Me.Documentname.Name = "Documentname"
        Me.Documentname.ReadOnly = True
        Me.Documentname.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'delivery
        '
        Me.delivery.DataPropertyName = "delivery"
        Me.delivery.HeaderText = "Gesendet"
        Me.delivery.Name = "delivery"
        Me.delivery.ReadOnly = True
        Me.delivery.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'read
        '
        Me.read.DataPropertyName = "read"
        Me.read.HeaderText = "Gelesen"
        Me.read.Name = "read"
        Me.read.ReadOnly = True
        Me.read.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'frmWebDocuments
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(707, 528)
        Me.Controls.Add(Me.btnDeleteFromWeb)
        Me.Controls.Add(Me.btnDownloadAndShow)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnGetList)
        Me.Controls.Add(Me.dgvDocumentList)
        Me.Controls.Add(Me.dataGridSearchBox)
        Me.Name = "frmWebDocuments"
        CType(Me.dgvDocumentList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dataGridSearchBox As ucTextBoxWithClearAndTimout
    Friend WithEvents dgvDocumentList As ucDataGridView
    Friend WithEvents btnGetList As MimevelControlsButton
    Friend WithEvents GroupBox1 As ucGroupBox
    Friend WithEvents dateTo As Windows.Forms.DateTimePicker
    Friend WithEvents dateFrom As Windows.Forms.DateTimePicker
    Friend WithEvents labelDateTo As Windows.Forms.Label
    Friend WithEvents ucSearchRecipient As ucSearchBox
    Friend WithEvents Label2 As Windows.Forms.Label
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents txtDocumentName As ucCustomFormTextBox
    Friend WithEvents Label4 As Windows.Forms.Label
    Friend WithEvents txtSubject As ucCustomFormTextBox
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents cbRecipientType As Windows.Forms.ComboBox
    Friend WithEvents Label5 As Windows.Forms.Label
    Friend WithEvents btnDownloadAndShow As MimevelControlsButton
    Friend WithEvents btnDeleteFromWeb As MimevelControlsButton
    Friend WithEvents ID As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Empfaenger As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Beschreibung As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Betreff As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Documentname As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents delivery As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents read As Windows.Forms.DataGridViewTextBoxColumn
End Class
