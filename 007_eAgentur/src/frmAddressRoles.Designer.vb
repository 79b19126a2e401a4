<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddressRoles
    Inherits eAgentur.frmDataPaneForm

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
        Me.grpRols = New eAgentur.ucCustomFormGroupBox()
        Me.mdRoles = New eAgentur.ucMasterDetail()
        Me.grpRols.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpRols
        '
        Me.grpRols.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grpRols.BackColor = System.Drawing.SystemColors.Window
        Me.grpRols.Caption = "Übersicht über alle erfassten Rollen und abweichenden Anschriften"
        Me.grpRols.Checked = True
        Me.grpRols.ControlName = Nothing
        Me.grpRols.Controls.Add(Me.mdRoles)
        Me.grpRols.Data = True
        Me.grpRols.Location = New System.Drawing.Point(3, 3)
        Me.grpRols.Name = "grpRols"
        Me.grpRols.Readonly = False
        Me.grpRols.RightsStateCreate = eAgentur.clRightsManagement.enRightsState.enAllow
        Me.grpRols.ShowCheckbox = False
        Me.grpRols.Size = New System.Drawing.Size(478, 155)
        Me.grpRols.TabIndex = 0
        Me.grpRols.TabStop = False
        Me.grpRols.Text = "Übersicht über alle erfassten Rollen und abweichenden Anschriften"
        '
        'mdRoles
        '
        Me.mdRoles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.mdRoles.ControlName = Nothing
        Me.mdRoles.Data = Nothing
        Me.mdRoles.FilterOptions = Nothing
        Me.mdRoles.GroupBoxText = Nothing
        Me.mdRoles.Location = New System.Drawing.Point(6, 19)
        Me.mdRoles.Mode = eAgentur.ucMasterDetail.enMasterDetailMode.enList
        Me.mdRoles.Name = "mdRoles"
        Me.mdRoles.ReadOnly = False
        Me.mdRoles.Size = New System.Drawing.Size(466, 127)
        Me.mdRoles.TabIndex = 0
        '
        'frmAddressRoles
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 161)
        Me.Controls.Add(Me.grpRols)
        Me.Name = "frmAddressRoles"
        Me.grpRols.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grpRols As ucCustomFormGroupBox
    Friend WithEvents mdRoles As ucMasterDetail
End Class
