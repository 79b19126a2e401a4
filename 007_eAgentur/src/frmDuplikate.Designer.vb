<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDuplikate
    Inherits frmManagedForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SplitterMain = New eAgentur.ucSplitter()
        Me.SearchList = New eAgentur.ucDataGridView()
        Me.cmdRefresh = New eAgentur.ucCustomFormButton()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnIgnoreDupe = New eAgentur.ucCustomFormButton()
        Me.cmdSave = New eAgentur.ucCustomFormButton()
        Me.RecordMerge = New eAgentur.ucRecordMerge()
        Me.SplitterMain.Panel1.SuspendLayout()
        Me.SplitterMain.Panel2.SuspendLayout()
        Me.SplitterMain.SuspendLayout()
        CType(Me.SearchList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitterMain
        '
        Me.SplitterMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitterMain.Location = New System.Drawing.Point(0, 0)
        Me.SplitterMain.Name = "SplitterMain"
        Me.SplitterMain.Orientation = System.Windows.Forms.Orientation.Vertical
        '
        'SplitterMain.Panel1
        '
        Me.SplitterMain.Panel1.Controls.Add(Me.SearchList)
        Me.SplitterMain.Panel1.Controls.Add(Me.cmdRefresh)
        Me.SplitterMain.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.SplitterMain.Panel1.Name = "Panel1"
        Me.SplitterMain.Panel1.Size = New System.Drawing.Size(360, 462)
        Me.SplitterMain.Panel1.TabIndex = 0
        Me.SplitterMain.Panel1Collapsed = False
        Me.SplitterMain.Panel1MinSize = 100
        '
        'SplitterMain.Panel2
        '
        Me.SplitterMain.Panel2.Controls.Add(Me.lblStatus)
        Me.SplitterMain.Panel2.Controls.Add(Me.btnIgnoreDupe)
        Me.SplitterMain.Panel2.Controls.Add(Me.cmdSave)
        Me.SplitterMain.Panel2.Controls.Add(Me.RecordMerge)
        Me.SplitterMain.Panel2.Location = New System.Drawing.Point(363, 0)
        Me.SplitterMain.Panel2.Name = "Panel2"
        Me.SplitterMain.Panel2.Size = New System.Drawing.Size(621, 462)
        Me.SplitterMain.Panel2.TabIndex = 1
        Me.SplitterMain.Panel2Collapsed = False
        Me.SplitterMain.Panel2MinSize = 100
        Me.SplitterMain.Size = New System.Drawing.Size(984, 462)
        Me.SplitterMain.SplitterDistance = 360
        Me.SplitterMain.SplitterMode = eAgentur.ucSplitter.enSplitMode.enFirst
        Me.SplitterMain.TabIndex = 3
        '
        'SearchList
        '
        Me.SearchList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchList.BackgroundColor = System.Drawing.SystemColors.Window
        Me.SearchList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.SearchList.Location = New System.Drawing.Point(0, 31)
        Me.SearchList.Name = "SearchList"
        Me.SearchList.Size = New System.Drawing.Size(360, 431)
        Me.SearchList.TabIndex = 0
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRefresh.Caption = "Duplikate suchen"
        Me.cmdRefresh.ControlName = Nothing
        Me.cmdRefresh.Data = "Duplikate suchen"
        Me.cmdRefresh.Location = New System.Drawing.Point(0, 0)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(360, 25)
        Me.cmdRefresh.TabIndex = 1
        Me.cmdRefresh.Text = "Duplikate suchen"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(3, 6)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(615, 22)
        Me.lblStatus.TabIndex = 3
        '
        'btnIgnoreDupe
        '
        Me.btnIgnoreDupe.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnIgnoreDupe.Caption = "Kein Duplikat"
        Me.btnIgnoreDupe.ControlName = Nothing
        Me.btnIgnoreDupe.Data = "Kein Duplikat"
        Me.btnIgnoreDupe.Enabled = False
        Me.btnIgnoreDupe.Location = New System.Drawing.Point(340, 428)
        Me.btnIgnoreDupe.Name = "btnIgnoreDupe"
        Me.btnIgnoreDupe.Size = New System.Drawing.Size(135, 29)
        Me.btnIgnoreDupe.TabIndex = 1
        Me.btnIgnoreDupe.Text = "Kein Duplikat"
        Me.btnIgnoreDupe.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Caption = "Duplikat auflösen"
        Me.cmdSave.ControlName = Nothing
        Me.cmdSave.Data = "Duplikat auflösen"
        Me.cmdSave.Enabled = False
        Me.cmdSave.Location = New System.Drawing.Point(481, 428)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(135, 29)
        Me.cmdSave.TabIndex = 1
        Me.cmdSave.Text = "Duplikat auflösen"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'RecordMerge
        '
        Me.RecordMerge.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RecordMerge.Local = True
        Me.RecordMerge.LocalCaption = "lokale Daten"
        Me.RecordMerge.Location = New System.Drawing.Point(0, 31)
        Me.RecordMerge.Merge = False
        Me.RecordMerge.Name = "RecordMerge"
        Me.RecordMerge.SelectRecordButtonsVisible = True
        Me.RecordMerge.Server = False
        Me.RecordMerge.ServerCaption = "zentrale Daten"
        Me.RecordMerge.Size = New System.Drawing.Size(620, 393)
        Me.RecordMerge.TabIndex = 2
        '
        'frmDuplikate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 462)
        Me.Controls.Add(Me.SplitterMain)
        Me.MinimumSize = New System.Drawing.Size(1000, 500)
        Me.Name = "frmDuplikate"
        Me.Text = "eAgentur Dublettenprüfung"
        Me.SplitterMain.Panel1.ResumeLayout(False)
        Me.SplitterMain.Panel2.ResumeLayout(False)
        Me.SplitterMain.ResumeLayout(False)
        CType(Me.SearchList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnIgnoreDupe As eAgentur.ucCustomFormButton
    Friend WithEvents lblStatus As Label
    Friend WithEvents cmdSave As eAgentur.ucCustomFormButton
    Friend WithEvents RecordMerge As eAgentur.ucRecordMerge
    Friend WithEvents SplitterMain As eAgentur.ucSplitter
    Friend WithEvents SearchList As eAgentur.ucDataGridView
    Friend WithEvents cmdRefresh As eAgentur.ucCustomFormButton
End Class
