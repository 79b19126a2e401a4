<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVertragEreignisse
    Inherits eAgentur.frmDataPaneForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If

            clNotificationBroker.Unregister(clEvent.cstrListChanged, Me)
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
        CType(gridEvents, ComponentModel.ISupportInitialize).BeginInit()
        grpActions.SuspendLayout()
        SuspendLayout()
        ' 
        ' gridEvents
        ' 
        gridEvents.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridEvents.ColumnConfig = Nothing
        gridEvents.ColumnHeadersHeight = 20
        gridEvents.ColumnHeaderTextStyle = False
        gridEvents.ColumnsName = Nothing
        gridEvents.Location = New Point(0, 64)
        gridEvents.Name = "gridEvents"
        gridEvents.ReadOnly = True
        gridEvents.Size = New Size(984, 460)
        gridEvents.TabIndex = 44
        ' 
        ' btDelete
        ' 
        btDelete.BackColor = SystemColors.Window
        btDelete.Cursor = Cursors.Default
        btDelete.ForeColor = SystemColors.WindowText
        btDelete.Location = New Point(0, 31)
        btDelete.Name = "btDelete"
        btDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
        btDelete.Size = New Size(29, 22)
        btDelete.TabIndex = 58
        btDelete.TextAlign = ContentAlignment.BottomCenter
        btDelete.UseVisualStyleBackColor = True
        ' 
        ' SearchTextBox
        ' 
        SearchTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        SearchTextBox.BackColor = SystemColors.Window
        SearchTextBox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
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
        btReEditDocument.RightToLeft = System.Windows.Forms.RightToLeft.No
        btReEditDocument.Size = New Size(40, 32)
        btReEditDocument.TabIndex = 58
        btReEditDocument.TextAlign = ContentAlignment.BottomCenter
        btReEditDocument.UseVisualStyleBackColor = True
        btReEditDocument.Visible = False
        ' 
        ' chkShowChilds
        ' 
        chkShowChilds.AutoSize = True
        chkShowChilds.Caption = "Untereinträge anzeigen"
        chkShowChilds.ControlName = Nothing
        chkShowChilds.Data = False
        chkShowChilds.Location = New Point(228, 28)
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
        btExport.RightToLeft = System.Windows.Forms.RightToLeft.No
        btExport.Size = New Size(170, 32)
        btExport.TabIndex = 67
        btExport.Text = "Ereignisse exportieren"
        btExport.TextAlign = ContentAlignment.MiddleRight
        btExport.UseVisualStyleBackColor = True
        ' 
        ' btAdd
        ' 
        btAdd.Location = New Point(0, 3)
        btAdd.Name = "btAdd"
        btAdd.Size = New Size(29, 22)
        btAdd.TabIndex = 68
        btAdd.UseVisualStyleBackColor = True
        ' 
        ' grpActions
        ' 
        grpActions.Checked = True
        grpActions.Controls.Add(btExport)
        grpActions.Controls.Add(chkShowChilds)
        grpActions.Controls.Add(btReEditDocument)
        grpActions.Location = New Point(35, 1)
        grpActions.Name = "grpActions"
        grpActions.Readonly = False
        grpActions.ShowCheckbox = False
        grpActions.Size = New Size(370, 55)
        grpActions.TabIndex = 69
        grpActions.TabStop = False
        grpActions.Text = "Aktionen"
        ' 
        ' frmVertragEreignisse
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(984, 524)
        Controls.Add(grpActions)
        Controls.Add(btAdd)
        Controls.Add(SearchTextBox)
        Controls.Add(btDelete)
        Controls.Add(gridEvents)
        Name = "frmVertragEreignisse"
        CType(gridEvents, ComponentModel.ISupportInitialize).EndInit()
        grpActions.ResumeLayout(False)
        grpActions.PerformLayout()
        ResumeLayout(False)
    End Sub
    Friend WithEvents gridEvents As ucDataGridView
    Public WithEvents btDelete As MimevelControlsButton
    Friend WithEvents SearchTextBox As ucTextBoxWithClearAndTimout
    Public WithEvents btReEditDocument As MimevelControlsButton
    Friend WithEvents ToolTips As System.Windows.Forms.ToolTip
    Friend WithEvents chkShowChilds As ucCustomFormCheckBox
    Public WithEvents btExport As MimevelControlsButton
    Public WithEvents btAdd As MimevelControlsButton
    Friend WithEvents grpActions As ucGroupBox

End Class
