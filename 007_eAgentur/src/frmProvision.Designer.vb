<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmProvision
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
        Me.lblCompany = New System.Windows.Forms.Label()
        Me.cboCompany = New System.Windows.Forms.ComboBox()
        Me.lblStichtag = New System.Windows.Forms.Label()
        Me.dtpStichtag = New System.Windows.Forms.DateTimePicker()
        Me.lblBetreuer = New System.Windows.Forms.Label()
        Me.txtBetreuer = New System.Windows.Forms.TextBox()
        Me.lblVertrag = New System.Windows.Forms.Label()
        Me.txtVertrag = New System.Windows.Forms.TextBox()
        Me.lblProdukt = New System.Windows.Forms.Label()
        Me.txtProdukt = New System.Windows.Forms.TextBox()
        Me.lblTarif = New System.Windows.Forms.Label()
        Me.txtTarif = New System.Windows.Forms.TextBox()
        Me.lblZahlfirma = New System.Windows.Forms.Label()
        Me.txtZahlfirma = New System.Windows.Forms.TextBox()
        Me.lblProvType = New System.Windows.Forms.Label()
        Me.txtProvType = New System.Windows.Forms.TextBox()
        Me.lblTransaction = New System.Windows.Forms.Label()
        Me.txtTransaction = New System.Windows.Forms.TextBox()
        Me.radAll = New System.Windows.Forms.RadioButton()
        Me.radContract = New System.Windows.Forms.RadioButton()
        Me.radOverall = New System.Windows.Forms.RadioButton()
        Me.cmdStart = New eAgentur.MimevelControlsButton()
        Me.cmdClose = New eAgentur.MimevelControlsButton()
        Me.SuspendLayout()
        '
        'lblCompany
        '
        Me.lblCompany.AutoSize = True
        Me.lblCompany.Location = New System.Drawing.Point(12, 15)
        Me.lblCompany.Name = "lblCompany"
        Me.lblCompany.Text = "Vertriebsfirma"
        '
        'cboCompany
        '
        Me.cboCompany.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCompany.Location = New System.Drawing.Point(130, 12)
        Me.cboCompany.Name = "cboCompany"
        Me.cboCompany.Size = New System.Drawing.Size(220, 20)
        Me.cboCompany.TabIndex = 0
        '
        'lblStichtag
        '
        Me.lblStichtag.AutoSize = True
        Me.lblStichtag.Location = New System.Drawing.Point(12, 43)
        Me.lblStichtag.Name = "lblStichtag"
        Me.lblStichtag.Text = "Stichtag"
        '
        'dtpStichtag
        '
        Me.dtpStichtag.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpStichtag.Location = New System.Drawing.Point(130, 40)
        Me.dtpStichtag.Name = "dtpStichtag"
        Me.dtpStichtag.Size = New System.Drawing.Size(220, 20)
        Me.dtpStichtag.TabIndex = 1
        '
        'lblBetreuer
        '
        Me.lblBetreuer.AutoSize = True
        Me.lblBetreuer.Location = New System.Drawing.Point(12, 71)
        Me.lblBetreuer.Name = "lblBetreuer"
        Me.lblBetreuer.Text = "Betreuer"
        '
        'txtBetreuer
        '
        Me.txtBetreuer.Location = New System.Drawing.Point(130, 68)
        Me.txtBetreuer.Name = "txtBetreuer"
        Me.txtBetreuer.Size = New System.Drawing.Size(220, 20)
        Me.txtBetreuer.TabIndex = 2
        '
        'lblVertrag
        '
        Me.lblVertrag.AutoSize = True
        Me.lblVertrag.Location = New System.Drawing.Point(12, 99)
        Me.lblVertrag.Name = "lblVertrag"
        Me.lblVertrag.Text = "Vertrag"
        '
        'txtVertrag
        '
        Me.txtVertrag.Location = New System.Drawing.Point(130, 96)
        Me.txtVertrag.Name = "txtVertrag"
        Me.txtVertrag.Size = New System.Drawing.Size(220, 20)
        Me.txtVertrag.TabIndex = 3
        '
        'lblProdukt
        '
        Me.lblProdukt.AutoSize = True
        Me.lblProdukt.Location = New System.Drawing.Point(12, 127)
        Me.lblProdukt.Name = "lblProdukt"
        Me.lblProdukt.Text = "Produkt"
        '
        'txtProdukt
        '
        Me.txtProdukt.Location = New System.Drawing.Point(130, 124)
        Me.txtProdukt.Name = "txtProdukt"
        Me.txtProdukt.Size = New System.Drawing.Size(220, 20)
        Me.txtProdukt.TabIndex = 4
        '
        'lblTarif
        '
        Me.lblTarif.AutoSize = True
        Me.lblTarif.Location = New System.Drawing.Point(12, 155)
        Me.lblTarif.Name = "lblTarif"
        Me.lblTarif.Text = "Tarif"
        '
        'txtTarif
        '
        Me.txtTarif.Location = New System.Drawing.Point(130, 152)
        Me.txtTarif.Name = "txtTarif"
        Me.txtTarif.Size = New System.Drawing.Size(220, 20)
        Me.txtTarif.TabIndex = 5
        '
        'lblZahlfirma
        '
        Me.lblZahlfirma.AutoSize = True
        Me.lblZahlfirma.Location = New System.Drawing.Point(12, 183)
        Me.lblZahlfirma.Name = "lblZahlfirma"
        Me.lblZahlfirma.Text = "Zahlfirma"
        '
        'txtZahlfirma
        '
        Me.txtZahlfirma.Location = New System.Drawing.Point(130, 180)
        Me.txtZahlfirma.Name = "txtZahlfirma"
        Me.txtZahlfirma.Size = New System.Drawing.Size(220, 20)
        Me.txtZahlfirma.TabIndex = 6
        '
        'lblProvType
        '
        Me.lblProvType.AutoSize = True
        Me.lblProvType.Location = New System.Drawing.Point(12, 211)
        Me.lblProvType.Name = "lblProvType"
        Me.lblProvType.Text = "Provisionsart"
        '
        'txtProvType
        '
        Me.txtProvType.Location = New System.Drawing.Point(130, 208)
        Me.txtProvType.Name = "txtProvType"
        Me.txtProvType.Size = New System.Drawing.Size(220, 20)
        Me.txtProvType.TabIndex = 7
        '
        'lblTransaction
        '
        Me.lblTransaction.AutoSize = True
        Me.lblTransaction.Location = New System.Drawing.Point(12, 239)
        Me.lblTransaction.Name = "lblTransaction"
        Me.lblTransaction.Text = "Transaktion"
        '
        'txtTransaction
        '
        Me.txtTransaction.Location = New System.Drawing.Point(130, 236)
        Me.txtTransaction.Name = "txtTransaction"
        Me.txtTransaction.Size = New System.Drawing.Size(220, 20)
        Me.txtTransaction.TabIndex = 8
        '
        'radAll
        '
        Me.radAll.AutoSize = True
        Me.radAll.Checked = True
        Me.radAll.Location = New System.Drawing.Point(130, 264)
        Me.radAll.Name = "radAll"
        Me.radAll.TabIndex = 9
        Me.radAll.Text = "Vertrags- und Gesamtprovision"
        '
        'radContract
        '
        Me.radContract.AutoSize = True
        Me.radContract.Location = New System.Drawing.Point(130, 288)
        Me.radContract.Name = "radContract"
        Me.radContract.TabIndex = 10
        Me.radContract.Text = "nur Vertragsprovision"
        '
        'radOverall
        '
        Me.radOverall.AutoSize = True
        Me.radOverall.Location = New System.Drawing.Point(130, 312)
        Me.radOverall.Name = "radOverall"
        Me.radOverall.TabIndex = 11
        Me.radOverall.Text = "nur Gesamtprovision"
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(130, 344)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(115, 24)
        Me.cmdStart.TabIndex = 12
        Me.cmdStart.Text = "Berechnung starten"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(250, 344)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(115, 24)
        Me.cmdClose.TabIndex = 13
        Me.cmdClose.Text = "Schließen"
        '
        'frmProvision
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(370, 380)
        Me.Controls.Add(Me.lblCompany)
        Me.Controls.Add(Me.cboCompany)
        Me.Controls.Add(Me.lblStichtag)
        Me.Controls.Add(Me.dtpStichtag)
        Me.Controls.Add(Me.lblBetreuer)
        Me.Controls.Add(Me.txtBetreuer)
        Me.Controls.Add(Me.lblVertrag)
        Me.Controls.Add(Me.txtVertrag)
        Me.Controls.Add(Me.lblProdukt)
        Me.Controls.Add(Me.txtProdukt)
        Me.Controls.Add(Me.lblTarif)
        Me.Controls.Add(Me.txtTarif)
        Me.Controls.Add(Me.lblZahlfirma)
        Me.Controls.Add(Me.txtZahlfirma)
        Me.Controls.Add(Me.lblProvType)
        Me.Controls.Add(Me.txtProvType)
        Me.Controls.Add(Me.lblTransaction)
        Me.Controls.Add(Me.txtTransaction)
        Me.Controls.Add(Me.radAll)
        Me.Controls.Add(Me.radContract)
        Me.Controls.Add(Me.radOverall)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.cmdClose)
        Me.Name = "frmProvision"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblCompany As System.Windows.Forms.Label
    Friend WithEvents cboCompany As System.Windows.Forms.ComboBox
    Friend WithEvents lblStichtag As System.Windows.Forms.Label
    Friend WithEvents dtpStichtag As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblBetreuer As System.Windows.Forms.Label
    Friend WithEvents txtBetreuer As System.Windows.Forms.TextBox
    Friend WithEvents lblVertrag As System.Windows.Forms.Label
    Friend WithEvents txtVertrag As System.Windows.Forms.TextBox
    Friend WithEvents lblProdukt As System.Windows.Forms.Label
    Friend WithEvents txtProdukt As System.Windows.Forms.TextBox
    Friend WithEvents lblTarif As System.Windows.Forms.Label
    Friend WithEvents txtTarif As System.Windows.Forms.TextBox
    Friend WithEvents lblZahlfirma As System.Windows.Forms.Label
    Friend WithEvents txtZahlfirma As System.Windows.Forms.TextBox
    Friend WithEvents lblProvType As System.Windows.Forms.Label
    Friend WithEvents txtProvType As System.Windows.Forms.TextBox
    Friend WithEvents lblTransaction As System.Windows.Forms.Label
    Friend WithEvents txtTransaction As System.Windows.Forms.TextBox
    Friend WithEvents radAll As System.Windows.Forms.RadioButton
    Friend WithEvents radContract As System.Windows.Forms.RadioButton
    Friend WithEvents radOverall As System.Windows.Forms.RadioButton
    Friend WithEvents cmdStart As eAgentur.MimevelControlsButton
    Friend WithEvents cmdClose As eAgentur.MimevelControlsButton
End Class
