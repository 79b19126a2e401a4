<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSqlDesignerPanel
    Inherits frmDataPaneForm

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
        tabQueryDesigner = New ucStylableTabControl()
        tpVisualDesigner = New TabPage()
        tpSqlQuery = New TabPage()
        tabColumnConfigurationSettings = New TabPage()
        tabQueryDesigner.SuspendLayout()
        SuspendLayout()
        ' 
        ' tabQueryDesigner
        ' 
        tabQueryDesigner.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabQueryDesigner.Controls.Add(tpVisualDesigner)
        tabQueryDesigner.Controls.Add(tabColumnConfigurationSettings)
        tabQueryDesigner.Controls.Add(tpSqlQuery)
        tabQueryDesigner.Location = New Point(2, 0)
        tabQueryDesigner.Name = "tabQueryDesigner"
        tabQueryDesigner.SelectedIndex = 0
        tabQueryDesigner.Size = New Size(1106, 698)
        tabQueryDesigner.TabIndex = 12
        ' 
        ' tpVisualDesigner
        ' 
        tpVisualDesigner.Location = New Point(4, 22)
        tpVisualDesigner.Name = "tpVisualDesigner"
        tpVisualDesigner.Padding = New Padding(3)
        tpVisualDesigner.Size = New Size(1098, 672)
        tpVisualDesigner.TabIndex = 0
        tpVisualDesigner.Text = "Designer"
        tpVisualDesigner.UseVisualStyleBackColor = True
        ' 
        ' tpSqlQuery
        ' 
        tpSqlQuery.Location = New Point(4, 22)
        tpSqlQuery.Name = "tpSqlQuery"
        tpSqlQuery.Padding = New Padding(3)
        tpSqlQuery.Size = New Size(1098, 672)
        tpSqlQuery.TabIndex = 1
        tpSqlQuery.Text = "SQL"
        tpSqlQuery.UseVisualStyleBackColor = True
        ' 
        ' tabColumnConfigurationSettings
        ' 
        tabColumnConfigurationSettings.Location = New Point(4, 22)
        tabColumnConfigurationSettings.Name = "TabColumnConfigurationSettings"
        tabColumnConfigurationSettings.Padding = New Padding(3)
        tabColumnConfigurationSettings.Size = New Size(1098, 672)
        tabColumnConfigurationSettings.TabIndex = 2
        tabColumnConfigurationSettings.Text = "Einstellungen"
        tabColumnConfigurationSettings.UseVisualStyleBackColor = True
        ' 
        ' frmSqlDesignerPanel
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        AutoScroll = True
        BackColor = Color.White
        ClientSize = New Size(1106, 695)
        ControlBox = False
        Controls.Add(tabQueryDesigner)
        Name = "frmSqlDesignerPanel"
        ShowIcon = False
        ShowInTaskbar = False
        SizeGripStyle = SizeGripStyle.Show
        Text = ""
        tabQueryDesigner.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents tabQueryDesigner As ucStylableTabControl
    Friend WithEvents tpVisualDesigner As System.Windows.Forms.TabPage
    Friend WithEvents tpSqlQuery As System.Windows.Forms.TabPage
    Friend WithEvents tabColumnConfigurationSettings As TabPage
End Class
