<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucProvAbrechnungTab4
    Inherits System.Windows.Forms.UserControl

    'Das Steuerelement überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.data = New eAgentur.ucDataGridView()
        Me.cmdPaymentFile = New eAgentur.MimevelControlsButton()
        Me.cmdPrint = New eAgentur.MimevelControlsButton()
        Me.cmdDelete = New eAgentur.MimevelControlsButton()
        Me.ucProgress = New eAgentur.ucSpecialProgress()
        CType(Me.data, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'data
        '
        Me.data.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.data.Location = New System.Drawing.Point(3, 3)
        Me.data.Name = "data"
        Me.data.Size = New System.Drawing.Size(694, 380)
        Me.data.TabIndex = 0
        '
        'cmdPaymentFile
        '
        Me.cmdPaymentFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdPaymentFile.Location = New System.Drawing.Point(3, 389)
        Me.cmdPaymentFile.Name = "cmdPaymentFile"
        Me.cmdPaymentFile.Size = New System.Drawing.Size(140, 24)
        Me.cmdPaymentFile.TabIndex = 1
        Me.cmdPaymentFile.Text = "Zahlungsdatei"
        '
        'cmdPrint
        '
        Me.cmdPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdPrint.Location = New System.Drawing.Point(149, 389)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(140, 24)
        Me.cmdPrint.TabIndex = 2
        Me.cmdPrint.Text = "Abrechnungen drucken"
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Location = New System.Drawing.Point(295, 389)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(140, 24)
        Me.cmdDelete.TabIndex = 3
        Me.cmdDelete.Text = "Provisionen löschen"
        '
        'ucProgress
        '
        Me.ucProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucProgress.Location = New System.Drawing.Point(441, 389)
        Me.ucProgress.Name = "ucProgress"
        Me.ucProgress.Size = New System.Drawing.Size(256, 24)
        Me.ucProgress.TabIndex = 4
        '
        'ucProvAbrechnungTab4
        '
        Me.Controls.Add(Me.ucProgress)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdPrint)
        Me.Controls.Add(Me.cmdPaymentFile)
        Me.Controls.Add(Me.data)
        Me.Name = "ucProvAbrechnungTab4"
        Me.Size = New System.Drawing.Size(700, 416)
        CType(Me.data, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents data As eAgentur.ucDataGridView
    Friend WithEvents cmdPaymentFile As eAgentur.MimevelControlsButton
    Friend WithEvents cmdPrint As eAgentur.MimevelControlsButton
    Friend WithEvents cmdDelete As eAgentur.MimevelControlsButton
    Friend WithEvents ucProgress As eAgentur.ucSpecialProgress
End Class
