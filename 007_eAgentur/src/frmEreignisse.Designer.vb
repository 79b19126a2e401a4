<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEreignisse
    Inherits frmDataPaneForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents gridEvents As ucDataGridView
    Public WithEvents btDelete As MimevelControlsButton
    Friend WithEvents SearchTextBox As ucTextBoxWithClearAndTimout
    Public WithEvents btReEditDocument As MimevelControlsButton
    Friend WithEvents ToolTips As System.Windows.Forms.ToolTip
    Friend WithEvents chkShowChilds As ucCustomFormCheckBox
    Friend WithEvents btExport As MimevelControlsButton
    Friend WithEvents grpActions As ucGroupBox
    Public WithEvents btAdd As MimevelControlsButton

    Protected Overrides Sub Dispose(disposing As Boolean)
      Try
         If disposing Then

            If Not components Is Nothing Then
               components.Dispose()
            End If

         End If


         clNotificationBroker.Unregister(clEvent_New.cstrListChanged, Me)
      Finally
         MyBase.Dispose(disposing)
      End Try
    End Sub

     'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        gridEvents = New ucDataGridView()
        btDelete = New MimevelControlsButton()
        SearchTextBox = New ucTextBoxWithClearAndTimout()
        btReEditDocument = New MimevelControlsButton()
        ToolTips = New ToolTip(components)
        chkShowChilds = New ucCustomFormCheckBox()
        btExport = New MimevelControlsButton()
        btAdd = New MimevelControlsButton()
        grpActions = New ucGroupBox()
        DirectCast(gridEvents, System.ComponentModel.ISupportInitialize).BeginInit()
        grpActions.SuspendLayout()
        SuspendLayout()
        ' 
        ' gridEvents
        ' 
        gridEvents.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        gridEvents.ColumnConfig = Nothing
        gridEvents.ColumnHeadersHeight = 20
        gridEvents.ColumnHeaderTextStyle = False
        gridEvents.ColumnsName = Nothing
        gridEvents.Location = New Point(0, 64)
        gridEvents.Name = "gridEvents"
        gridEvents.ReadOnly = True
        gridEvents.Size = New Size(984, 397)
        gridEvents.TabIndex = 44
        ' 
        ' btDelete
        ' 
        btDelete.BackColor = SystemColors.Window
        btDelete.Cursor = Cursors.Default
        btDelete.ForeColor = SystemColors.WindowText
        btDelete.Location = New Point(0, 29)
        btDelete.Name = "btDelete"
        btDelete.RightToLeft = RightToLeft.No
        btDelete.Size = New Size(29, 22)
        btDelete.TabIndex = 58
        btDelete.UseVisualStyleBackColor = True
        ' 
        ' SearchTextBox
        ' 
        SearchTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        SearchTextBox.BackColor = SystemColors.Window
        SearchTextBox.BorderStyle = BorderStyle.Fixed3D
        SearchTextBox.ControlName = Nothing
        SearchTextBox.Data = ""
        SearchTextBox.Location = New Point(865, 37)
        SearchTextBox.Margin = New Padding(0)
        SearchTextBox.MinimumSize = New Size(4, 21)
        SearchTextBox.Name = "SearchTextBox"
        SearchTextBox.Padding = New Padding(0, 0, 4, 0)
        SearchTextBox.Size = New Size(119, 24)
        SearchTextBox.TabIndex = 61
        ' 
        ' btReEditDocument
        ' 
        btReEditDocument.BackColor = SystemColors.Window
        btReEditDocument.Cursor = Cursors.Default
        btReEditDocument.ForeColor = SystemColors.WindowText
        btReEditDocument.Location = New Point(6, 19)
        btReEditDocument.Name = "btReEditDocument"
        btReEditDocument.RightToLeft = RightToLeft.No
        btReEditDocument.Size = New Size(40, 32)
        btReEditDocument.TabIndex = 58
        btReEditDocument.TextAlign = ContentAlignment.MiddleRight
        btReEditDocument.UseVisualStyleBackColor = True
        btReEditDocument.Visible = False
        ' 
        ' chkShowChilds
        ' 
        chkShowChilds.AutoSize = True
        chkShowChilds.Caption = "Untereinträge anzeigen"
        chkShowChilds.ControlName = Nothing
        chkShowChilds.Data = False
        chkShowChilds.Location = New Point(228, 30)
        chkShowChilds.Name = "chkShowChilds"
        chkShowChilds.Size = New Size(136, 17)
        chkShowChilds.TabIndex = 64
        chkShowChilds.Text = "Untereinträge anzeigen"
        chkShowChilds.UseVisualStyleBackColor = True
        chkShowChilds.Value = False
        ' 
        ' btExport
        ' 
        btExport.BackColor = SystemColors.Window
        btExport.Cursor = Cursors.Default
        btExport.ForeColor = SystemColors.WindowText
        btExport.ImageAlign = ContentAlignment.MiddleLeft
        btExport.Location = New Point(52, 19)
        btExport.Name = "btExport"
        btExport.RightToLeft = RightToLeft.No
        btExport.Size = New Size(170, 32)
        btExport.TabIndex = 67
        btExport.Text = "Ereignisse exportieren"
        btExport.TextAlign = ContentAlignment.MiddleRight
        btExport.UseVisualStyleBackColor = True
        ' 
        ' btAdd
        ' 
        btAdd.BackColor = SystemColors.Window
        btAdd.Cursor = Cursors.Default
        btAdd.ForeColor = SystemColors.WindowText
        btAdd.Location = New Point(0, 3)
        btAdd.Name = "btAdd"
        btAdd.RightToLeft = RightToLeft.No
        btAdd.Size = New Size(29, 22)
        btAdd.TabIndex = 70
        btAdd.UseVisualStyleBackColor = True
        ' 
        ' grpActions
        ' 
        grpActions.Checked = True
        grpActions.Controls.Add(btExport)
        grpActions.Controls.Add(chkShowChilds)
        grpActions.Controls.Add(btReEditDocument)
        grpActions.Location = New Point(35, 3)
        grpActions.Name = "grpActions"
        grpActions.Readonly = False
        grpActions.ShowCheckbox = False
        grpActions.Size = New Size(380, 55)
        grpActions.TabIndex = 72
        grpActions.TabStop = False
        grpActions.Text = "Aktionen"
        ' 
        ' frmEreignisse
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(984, 461)
        Controls.Add(grpActions)
        Controls.Add(btAdd)
        Controls.Add(SearchTextBox)
        Controls.Add(btDelete)
        Controls.Add(gridEvents)
        Name = "frmEreignisse"
        CType(gridEvents, System.ComponentModel.ISupportInitialize).EndInit()
        grpActions.ResumeLayout(False)
        grpActions.PerformLayout()
        ResumeLayout(False)
    End Sub
End Class
