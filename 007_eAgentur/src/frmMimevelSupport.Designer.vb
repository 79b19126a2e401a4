<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMimevelSupport
    Inherits eAgentur.frmManagedForm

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
		Me.components = New System.ComponentModel.Container()
		Me.UcTextBoxWithClearAndTimout1 = New eAgentur.ucTextBoxWithClearAndTimout()
		Me.dgvMimevelSupport = New eAgentur.ucDataGridView()
		Me.lblWebsiteLink = New eAgentur.ucCustomFormHyperlink()
		Me.lblTalonecTeamviewer = New eAgentur.ucCustomFormHyperlink()
		Me.lblMaillLink = New eAgentur.ucCustomFormHyperlink()
		Me.lblFernwartungsClientLink = New eAgentur.ucCustomFormHyperlink()
		Me.lblxpectoSupport = New System.Windows.Forms.Label()
		CType(Me.dgvMimevelSupport, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'UcTextBoxWithClearAndTimout1
		'
		Me.UcTextBoxWithClearAndTimout1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.UcTextBoxWithClearAndTimout1.BackColor = System.Drawing.SystemColors.Window
		Me.UcTextBoxWithClearAndTimout1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.UcTextBoxWithClearAndTimout1.ControlName = Nothing
		Me.UcTextBoxWithClearAndTimout1.Data = ""
		Me.UcTextBoxWithClearAndTimout1.Location = New System.Drawing.Point(594, 13)
		Me.UcTextBoxWithClearAndTimout1.Margin = New System.Windows.Forms.Padding(0)
		Me.UcTextBoxWithClearAndTimout1.MinimumSize = New System.Drawing.Size(4, 21)
		Me.UcTextBoxWithClearAndTimout1.Name = "UcTextBoxWithClearAndTimout1"
		Me.UcTextBoxWithClearAndTimout1.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
		Me.UcTextBoxWithClearAndTimout1.Size = New System.Drawing.Size(194, 21)
		Me.UcTextBoxWithClearAndTimout1.TabIndex = 1
		'
		'dgvMimevelSupport
		'
		Me.dgvMimevelSupport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.dgvMimevelSupport.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.dgvMimevelSupport.Location = New System.Drawing.Point(12, 37)
		Me.dgvMimevelSupport.Name = "dgvMimevelSupport"
		Me.dgvMimevelSupport.Size = New System.Drawing.Size(775, 360)
		Me.dgvMimevelSupport.TabIndex = 2
		'
		'lblWebsiteLink
		'
		Me.lblWebsiteLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblWebsiteLink.AutoSize = True
		Me.lblWebsiteLink.Caption = "www.vendor.example"
		Me.lblWebsiteLink.ControlName = Nothing
		Me.lblWebsiteLink.Data = "www.vendor.example"
		Me.lblWebsiteLink.Location = New System.Drawing.Point(181, 424)
		Me.lblWebsiteLink.Name = "lblWebsiteLink"
		Me.lblWebsiteLink.Size = New System.Drawing.Size(124, 13)
		Me.lblWebsiteLink.TabIndex = 4
		Me.lblWebsiteLink.TabStop = True
		Me.lblWebsiteLink.Text = "www.vendor.example"
		'
		'lblTalonecTeamviewer
		'
		Me.lblTalonecTeamviewer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblTalonecTeamviewer.AutoSize = True
		Me.lblTalonecTeamviewer.Caption = "Teamviewer"
		Me.lblTalonecTeamviewer.ControlName = Nothing
		Me.lblTalonecTeamviewer.Data = "Teamviewer"
		Me.lblTalonecTeamviewer.LinkVisited = True
		Me.lblTalonecTeamviewer.Location = New System.Drawing.Point(327, 424)
		Me.lblTalonecTeamviewer.Name = "lblTalonecTeamviewer"
		Me.lblTalonecTeamviewer.Size = New System.Drawing.Size(65, 13)
		Me.lblTalonecTeamviewer.TabIndex = 5
		Me.lblTalonecTeamviewer.TabStop = True
		Me.lblTalonecTeamviewer.Text = "Teamviewer"
		'
		'lblMaillLink
		'
		Me.lblMaillLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblMaillLink.AutoSize = True
		Me.lblMaillLink.Caption = "mailto:ticket@vendor.example"
		Me.lblMaillLink.ControlName = Nothing
		Me.lblMaillLink.Data = "mailto:ticket@vendor.example"
		Me.lblMaillLink.Location = New System.Drawing.Point(23, 424)
		Me.lblMaillLink.Name = "lblMaillLink"
		Me.lblMaillLink.Size = New System.Drawing.Size(129, 13)
		Me.lblMaillLink.TabIndex = 6
		Me.lblMaillLink.TabStop = True
		Me.lblMaillLink.Text = "mailto:ticket@vendor.example"
		'
		'lblFernwartungsClientLink
		'
		Me.lblFernwartungsClientLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblFernwartungsClientLink.AutoSize = True
		Me.lblFernwartungsClientLink.Caption = "Fernwartung"
		Me.lblFernwartungsClientLink.ControlName = Nothing
		Me.lblFernwartungsClientLink.Data = "Fernwartung"
		Me.lblFernwartungsClientLink.Location = New System.Drawing.Point(432, 424)
		Me.lblFernwartungsClientLink.Name = "lblFernwartungsClientLink"
		Me.lblFernwartungsClientLink.Size = New System.Drawing.Size(66, 13)
		Me.lblFernwartungsClientLink.TabIndex = 7
		Me.lblFernwartungsClientLink.TabStop = True
		Me.lblFernwartungsClientLink.Text = "Fernwartung"
		'
		'lblxpectoSupport
		'
		Me.lblxpectoSupport.AutoSize = True
		Me.lblxpectoSupport.Location = New System.Drawing.Point(13, 13)
		Me.lblxpectoSupport.Name = "lblxpectoSupport"
		Me.lblxpectoSupport.Size = New System.Drawing.Size(131, 13)
		Me.lblxpectoSupport.TabIndex = 8
		Me.lblxpectoSupport.Text = "Hersteller-Support Mitarbeiter"
		'
		'frmMimevelSupport
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(800, 450)
		Me.Controls.Add(Me.lblxpectoSupport)
		Me.Controls.Add(Me.lblFernwartungsClientLink)
		Me.Controls.Add(Me.lblMaillLink)
		Me.Controls.Add(Me.lblTalonecTeamviewer)
		Me.Controls.Add(Me.lblWebsiteLink)
		Me.Controls.Add(Me.dgvMimevelSupport)
		Me.Controls.Add(Me.UcTextBoxWithClearAndTimout1)
		Me.Name = "frmMimevelSupport"
		Me.Text = "frmMimevelSupport"
		CType(Me.dgvMimevelSupport, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Friend WithEvents UcTextBoxWithClearAndTimout1 As eAgentur.ucTextBoxWithClearAndTimout
	Friend WithEvents dgvMimevelSupport As eAgentur.ucDataGridView
	Friend WithEvents lblWebsiteLink As eAgentur.ucCustomFormHyperlink
	Friend WithEvents lblTalonecTeamviewer As eAgentur.ucCustomFormHyperlink
	Friend WithEvents lblMaillLink As eAgentur.ucCustomFormHyperlink
	Friend WithEvents lblFernwartungsClientLink As eAgentur.ucCustomFormHyperlink
	Friend WithEvents lblxpectoSupport As System.Windows.Forms.Label
End Class
