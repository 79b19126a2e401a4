<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmProvTest
    Inherits frmManagedForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.lblVertragsNr = New System.Windows.Forms.Label()
        Me.txtVertragsNr = New System.Windows.Forms.TextBox()
        Me.lblOwner = New System.Windows.Forms.Label()
        Me.txtOwner = New System.Windows.Forms.TextBox()
        Me.lblStichtag = New System.Windows.Forms.Label()
        Me.dtpStichtag = New System.Windows.Forms.DateTimePicker()
        Me.cmdRun = New eAgentur.MimevelControlsButton()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lblVertragsNr
        '
        Me.lblVertragsNr.AutoSize = True
        Me.lblVertragsNr.Location = New System.Drawing.Point(12, 15)
        Me.lblVertragsNr.Name = "lblVertragsNr"
        Me.lblVertragsNr.Text = "Vertrags-Nr."
        '
        'txtVertragsNr
        '
        Me.txtVertragsNr.Location = New System.Drawing.Point(100, 12)
        Me.txtVertragsNr.Name = "txtVertragsNr"
        Me.txtVertragsNr.Size = New System.Drawing.Size(150, 20)
        Me.txtVertragsNr.TabIndex = 0
        '
        'lblOwner
        '
        Me.lblOwner.AutoSize = True
        Me.lblOwner.Location = New System.Drawing.Point(270, 15)
        Me.lblOwner.Name = "lblOwner"
        Me.lblOwner.Text = "Produkt"
        '
        'txtOwner
        '
        Me.txtOwner.Location = New System.Drawing.Point(330, 12)
        Me.txtOwner.Name = "txtOwner"
        Me.txtOwner.Size = New System.Drawing.Size(150, 20)
        Me.txtOwner.TabIndex = 1
        '
        'lblStichtag
        '
        Me.lblStichtag.AutoSize = True
        Me.lblStichtag.Location = New System.Drawing.Point(12, 44)
        Me.lblStichtag.Name = "lblStichtag"
        Me.lblStichtag.Text = "Stichtag"
        '
        'dtpStichtag
        '
        Me.dtpStichtag.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpStichtag.Location = New System.Drawing.Point(100, 40)
        Me.dtpStichtag.Name = "dtpStichtag"
        Me.dtpStichtag.Size = New System.Drawing.Size(150, 20)
        Me.dtpStichtag.TabIndex = 2
        '
        'cmdRun
        '
        Me.cmdRun.Location = New System.Drawing.Point(330, 38)
        Me.cmdRun.Name = "cmdRun"
        Me.cmdRun.Size = New System.Drawing.Size(150, 24)
        Me.cmdRun.TabIndex = 3
        Me.cmdRun.Text = "Test starten"
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(12, 72)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ReadOnly = True
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtResult.Size = New System.Drawing.Size(660, 370)
        Me.txtResult.TabIndex = 4
        Me.txtResult.WordWrap = False
        '
        'frmProvTest
        '
        Me.ClientSize = New System.Drawing.Size(684, 454)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.cmdRun)
        Me.Controls.Add(Me.dtpStichtag)
        Me.Controls.Add(Me.lblStichtag)
        Me.Controls.Add(Me.txtOwner)
        Me.Controls.Add(Me.lblOwner)
        Me.Controls.Add(Me.txtVertragsNr)
        Me.Controls.Add(Me.lblVertragsNr)
        Me.Name = "frmProvTest"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblVertragsNr As System.Windows.Forms.Label
    Friend WithEvents txtVertragsNr As System.Windows.Forms.TextBox
    Friend WithEvents lblOwner As System.Windows.Forms.Label
    Friend WithEvents txtOwner As System.Windows.Forms.TextBox
    Friend WithEvents lblStichtag As System.Windows.Forms.Label
    Friend WithEvents dtpStichtag As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmdRun As eAgentur.MimevelControlsButton
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
End Class
