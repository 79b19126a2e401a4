<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdresseRollen
    Inherits eAgentur.frmDataPaneForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            Static bDisposed As Boolean
            If Not bDisposed Then
                bDisposed = True
            End If
            If Not IsNothing(components) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ucMasterDetail = New ucMasterDetail
        Me.ucBetAdressenMasterDetail = New ucMasterDetail
        Me.Label1 = New System.Windows.Forms.Label
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.Panel1 = New System.Windows.Forms.Panel
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ucMasterDetail
        '
        Me.ucMasterDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucMasterDetail.GroupBoxText = Nothing
        Me.ucMasterDetail.Location = New System.Drawing.Point(0, 0)
        Me.ucMasterDetail.Mode = eAgentur.ucMasterDetail.enMasterDetailMode.enList
        Me.ucMasterDetail.Name = "ucMasterDetail"
        Me.ucMasterDetail.Size = New System.Drawing.Size(482, 228)
        Me.ucMasterDetail.TabIndex = 1
        Me.ucMasterDetail.QueryLimit = -1
        '
        'ucBetAdressenMasterDetail
        '
        Me.ucBetAdressenMasterDetail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ucBetAdressenMasterDetail.GroupBoxText = Nothing
        Me.ucBetAdressenMasterDetail.Location = New System.Drawing.Point(0, 19)
        Me.ucBetAdressenMasterDetail.Mode = eAgentur.ucMasterDetail.enMasterDetailMode.enList
        Me.ucBetAdressenMasterDetail.Name = "ucBetAdressenMasterDetail"
        Me.ucBetAdressenMasterDetail.Size = New System.Drawing.Size(482, 206)
        Me.ucBetAdressenMasterDetail.TabIndex = 2
        Me.ucBetAdressenMasterDetail.QueryLimit = -1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(198, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Pro Beteiligung abweichende Adressen"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ucMasterDetail)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ucBetAdressenMasterDetail)
        Me.SplitContainer1.Size = New System.Drawing.Size(482, 457)
        Me.SplitContainer1.SplitterDistance = 228
        Me.SplitContainer1.TabIndex = 4
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(479, 16)
        Me.Panel1.TabIndex = 3
        '
        'frmAdresseRollen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(482, 457)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Maximize = False
        Me.Name = "frmAdresseRollen"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region

    Public WithEvents ucMasterDetail As eAgentur.ucMasterDetail
    Public WithEvents ucBetAdressenMasterDetail As eAgentur.ucMasterDetail
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
End Class
