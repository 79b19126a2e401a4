<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFondsAnteilspreise
    Inherits frmDataPaneForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.DataGrid = New System.Windows.Forms.DataGridView()
        Me.dateBeginn = New eAgentur.ucSftDate()
        Me.dateEnd = New eAgentur.ucSftDate()
        Me.lblDateFilter = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkShowObsoleteShareTypes = New eAgentur.ucCustomFormCheckBox()
        Me.cmdRefresh = New eAgentur.ucCustomFormPictureButton()
        Me.cmdNewRow = New eAgentur.ucCustomFormPictureButton()
        Me.frmActoins = New eAgentur.ucGroupBox()
        Me.frmFilter = New eAgentur.ucGroupBox()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.frmActoins.SuspendLayout()
        Me.frmFilter.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataGrid
        '
        Me.DataGrid.AllowUserToOrderColumns = True
        Me.DataGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGrid.Location = New System.Drawing.Point(3, 69)
        Me.DataGrid.Name = "DataGrid"
        Me.DataGrid.Size = New System.Drawing.Size(776, 385)
        Me.DataGrid.TabIndex = 0
        '
        'dateBeginn
        '
        Me.dateBeginn.DateValue = New Date?()
        Me.dateBeginn.Location = New System.Drawing.Point(37, 19)
        Me.dateBeginn.Name = "dateBeginn"
        Me.dateBeginn.Size = New System.Drawing.Size(80, 20)
        Me.dateBeginn.TabIndex = 1
        Me.dateBeginn.ValidatingType = GetType(Date)
        Me.dateBeginn.Value = Nothing
        Me.dateBeginn.WithTime = False
        '
        'dateEnd
        '
        Me.dateEnd.DateValue = New Date?()
        Me.dateEnd.Location = New System.Drawing.Point(164, 19)
        Me.dateEnd.Name = "dateEnd"
        Me.dateEnd.Size = New System.Drawing.Size(80, 20)
        Me.dateEnd.TabIndex = 2
        Me.dateEnd.ValidatingType = GetType(Date)
        Me.dateEnd.Value = Nothing
        Me.dateEnd.WithTime = False
        '
        'lblDateFilter
        '
        Me.lblDateFilter.AutoSize = True
        Me.lblDateFilter.Location = New System.Drawing.Point(6, 22)
        Me.lblDateFilter.Name = "lblDateFilter"
        Me.lblDateFilter.Size = New System.Drawing.Size(25, 13)
        Me.lblDateFilter.TabIndex = 3
        Me.lblDateFilter.Text = "von"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(138, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(20, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "bis"
        '
        'chkShowObsoleteShareTypes
        '
        Me.chkShowObsoleteShareTypes.AutoSize = True
        Me.chkShowObsoleteShareTypes.Caption = "veraltete Anteilsarten anzeigen"
        Me.chkShowObsoleteShareTypes.ControlName = Nothing
        Me.chkShowObsoleteShareTypes.Data = False
        Me.chkShowObsoleteShareTypes.Location = New System.Drawing.Point(260, 22)
        Me.chkShowObsoleteShareTypes.Name = "chkShowObsoleteShareTypes"
        Me.chkShowObsoleteShareTypes.Size = New System.Drawing.Size(171, 17)
        Me.chkShowObsoleteShareTypes.TabIndex = 4
        Me.chkShowObsoleteShareTypes.Text = "veraltete Anteilsarten anzeigen"
        Me.chkShowObsoleteShareTypes.UseVisualStyleBackColor = True
        Me.chkShowObsoleteShareTypes.Value = False
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Caption = "Aktualisieren"
        Me.cmdRefresh.ControlName = Nothing
        Me.cmdRefresh.Data = "Aktualisieren"
        Me.cmdRefresh.id = Nothing
        Me.cmdRefresh.Location = New System.Drawing.Point(6, 19)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Picture = "refresh,16"
        Me.cmdRefresh.Size = New System.Drawing.Size(110, 32)
        Me.cmdRefresh.TabIndex = 5
        Me.cmdRefresh.Text = "Aktualisieren"
        Me.cmdRefresh.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdRefresh.UseCustomPainting = True
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'cmdNewRow
        '
        Me.cmdNewRow.Caption = ""
        Me.cmdNewRow.ControlName = Nothing
        Me.cmdNewRow.Data = ""
        Me.cmdNewRow.id = Nothing
        Me.cmdNewRow.Location = New System.Drawing.Point(3, 12)
        Me.cmdNewRow.Name = "cmdNewRow"
        Me.cmdNewRow.Picture = "add,16"
        Me.cmdNewRow.Size = New System.Drawing.Size(29, 22)
        Me.cmdNewRow.TabIndex = 5
        Me.cmdNewRow.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdNewRow.UseCustomPainting = True
        Me.cmdNewRow.UseVisualStyleBackColor = True
        '
        'frmActoins
        '
        Me.frmActoins.Checked = True
        Me.frmActoins.Controls.Add(Me.cmdRefresh)
        Me.frmActoins.Location = New System.Drawing.Point(494, 3)
        Me.frmActoins.Name = "frmActoins"
        Me.frmActoins.Readonly = False
        Me.frmActoins.ShowCheckbox = False
        Me.frmActoins.Size = New System.Drawing.Size(125, 60)
        Me.frmActoins.TabIndex = 6
        Me.frmActoins.TabStop = False
        Me.frmActoins.Text = "Aktionen"
        '
        'frmFilter
        '
        Me.frmFilter.Checked = True
        Me.frmFilter.Controls.Add(Me.lblDateFilter)
        Me.frmFilter.Controls.Add(Me.dateBeginn)
        Me.frmFilter.Controls.Add(Me.dateEnd)
        Me.frmFilter.Controls.Add(Me.chkShowObsoleteShareTypes)
        Me.frmFilter.Controls.Add(Me.Label1)
        Me.frmFilter.Location = New System.Drawing.Point(38, 3)
        Me.frmFilter.Name = "frmFilter"
        Me.frmFilter.Readonly = False
        Me.frmFilter.ShowCheckbox = False
        Me.frmFilter.Size = New System.Drawing.Size(450, 60)
        Me.frmFilter.TabIndex = 7
        Me.frmFilter.TabStop = False
        Me.frmFilter.Text = "Filter"
        '
        'frmFondsAnteilspreise
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(782, 457)
        Me.Controls.Add(Me.frmFilter)
        Me.Controls.Add(Me.frmActoins)
        Me.Controls.Add(Me.cmdNewRow)
        Me.Controls.Add(Me.DataGrid)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(3, 23)
        Me.Name = "frmFondsAnteilspreise"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.frmActoins.ResumeLayout(False)
        Me.frmFilter.ResumeLayout(False)
        Me.frmFilter.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DataGrid As System.Windows.Forms.DataGridView
    Friend WithEvents dateBeginn As eAgentur.ucSftDate
    Friend WithEvents dateEnd As eAgentur.ucSftDate
    Friend WithEvents lblDateFilter As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkShowObsoleteShareTypes As eAgentur.ucCustomFormCheckBox
    Friend WithEvents cmdRefresh As eAgentur.ucCustomFormPictureButton
    Friend WithEvents cmdNewRow As eAgentur.ucCustomFormPictureButton
    Friend WithEvents frmActoins As eAgentur.ucGroupBox
    Friend WithEvents frmFilter As eAgentur.ucGroupBox
End Class
