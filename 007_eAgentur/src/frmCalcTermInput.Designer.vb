<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCalcTermInput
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.IntervallDaily = New eAgentur.ucCustomFormRadioButton()
        Me.GroupIntervall = New eAgentur.ucGroupBox()
        Me.IntervallThreeQuarterly = New eAgentur.ucCustomFormRadioButton()
        Me.IntervallYearly = New eAgentur.ucCustomFormRadioButton()
        Me.IntervallMonthly = New eAgentur.ucCustomFormRadioButton()
        Me.Intervall4Weekly = New eAgentur.ucCustomFormRadioButton()
        Me.Intervall2Weekly = New eAgentur.ucCustomFormRadioButton()
        Me.IntervallHalfmonthly = New eAgentur.ucCustomFormRadioButton()
        Me.IntervallHalfyearly = New eAgentur.ucCustomFormRadioButton()
        Me.IntervallQuarterly = New eAgentur.ucCustomFormRadioButton()
        Me.IntervallWeekly = New eAgentur.ucCustomFormRadioButton()
        Me.cmdOk = New eAgentur.MimevelControlsButton()
        Me.cmdCancel = New eAgentur.MimevelControlsButton()
        Me.Navigator = New eAgentur.ucDateNavigator()
        Me.GroupIntervall.SuspendLayout()
        Me.SuspendLayout()
        '
        'IntervallDaily
        '
        Me.IntervallDaily.AutoSize = True
        Me.IntervallDaily.Location = New System.Drawing.Point(6, 17)
        Me.IntervallDaily.Name = "IntervallDaily"
        Me.IntervallDaily.Size = New System.Drawing.Size(60, 17)
        Me.IntervallDaily.TabIndex = 10
        Me.IntervallDaily.TabStop = True
        Me.IntervallDaily.Tag = "0"
        Me.IntervallDaily.Text = "Täglich"
        Me.IntervallDaily.UseVisualStyleBackColor = True
        '
        'GroupIntervall
        '
        Me.GroupIntervall.Controls.Add(Me.IntervallThreeQuarterly)
        Me.GroupIntervall.Controls.Add(Me.IntervallYearly)
        Me.GroupIntervall.Controls.Add(Me.IntervallMonthly)
        Me.GroupIntervall.Controls.Add(Me.Intervall4Weekly)
        Me.GroupIntervall.Controls.Add(Me.Intervall2Weekly)
        Me.GroupIntervall.Controls.Add(Me.IntervallHalfmonthly)
        Me.GroupIntervall.Controls.Add(Me.IntervallHalfyearly)
        Me.GroupIntervall.Controls.Add(Me.IntervallQuarterly)
        Me.GroupIntervall.Controls.Add(Me.IntervallWeekly)
        Me.GroupIntervall.Controls.Add(Me.IntervallDaily)
        Me.GroupIntervall.Location = New System.Drawing.Point(3, 3)
        Me.GroupIntervall.Name = "GroupIntervall"
        Me.GroupIntervall.Size = New System.Drawing.Size(397, 87)
        Me.GroupIntervall.TabIndex = 20
        Me.GroupIntervall.TabStop = False
        Me.GroupIntervall.Text = "Intervall-Typ"
        '
        'IntervallThreeQuarterly
        '
        Me.IntervallThreeQuarterly.AutoSize = True
        Me.IntervallThreeQuarterly.Location = New System.Drawing.Point(270, 39)
        Me.IntervallThreeQuarterly.Name = "IntervallThreeQuarterly"
        Me.IntervallThreeQuarterly.Size = New System.Drawing.Size(125, 17)
        Me.IntervallThreeQuarterly.TabIndex = 19
        Me.IntervallThreeQuarterly.TabStop = True
        Me.IntervallThreeQuarterly.Tag = "9"
        Me.IntervallThreeQuarterly.Text = "Halbjährlich (1/3|4/2)"
        Me.IntervallThreeQuarterly.UseVisualStyleBackColor = True
        '
        'IntervallYearly
        '
        Me.IntervallYearly.AutoSize = True
        Me.IntervallYearly.Location = New System.Drawing.Point(270, 61)
        Me.IntervallYearly.Name = "IntervallYearly"
        Me.IntervallYearly.Size = New System.Drawing.Size(61, 17)
        Me.IntervallYearly.TabIndex = 18
        Me.IntervallYearly.TabStop = True
        Me.IntervallYearly.Tag = "7"
        Me.IntervallYearly.Text = "Jährlich"
        Me.IntervallYearly.UseVisualStyleBackColor = True
        '
        'IntervallMonthly
        '
        Me.IntervallMonthly.AutoSize = True
        Me.IntervallMonthly.Location = New System.Drawing.Point(172, 39)
        Me.IntervallMonthly.Name = "IntervallMonthly"
        Me.IntervallMonthly.Size = New System.Drawing.Size(71, 17)
        Me.IntervallMonthly.TabIndex = 15
        Me.IntervallMonthly.TabStop = True
        Me.IntervallMonthly.Tag = "4"
        Me.IntervallMonthly.Text = "Monatlich"
        Me.IntervallMonthly.UseVisualStyleBackColor = True
        '
        'Intervall4Weekly
        '
        Me.Intervall4Weekly.AutoSize = True
        Me.Intervall4Weekly.Location = New System.Drawing.Point(72, 61)
        Me.Intervall4Weekly.Name = "Intervall4Weekly"
        Me.Intervall4Weekly.Size = New System.Drawing.Size(94, 17)
        Me.Intervall4Weekly.TabIndex = 13
        Me.Intervall4Weekly.TabStop = True
        Me.Intervall4Weekly.Tag = "3"
        Me.Intervall4Weekly.Text = "4-Wöchentlich"
        Me.Intervall4Weekly.UseVisualStyleBackColor = True
        '
        'Intervall2Weekly
        '
        Me.Intervall2Weekly.AutoSize = True
        Me.Intervall2Weekly.Location = New System.Drawing.Point(72, 39)
        Me.Intervall2Weekly.Name = "Intervall2Weekly"
        Me.Intervall2Weekly.Size = New System.Drawing.Size(94, 17)
        Me.Intervall2Weekly.TabIndex = 12
        Me.Intervall2Weekly.TabStop = True
        Me.Intervall2Weekly.Tag = "2"
        Me.Intervall2Weekly.Text = "2-Wöchentlich"
        Me.Intervall2Weekly.UseVisualStyleBackColor = True
        '
        'IntervallHalfmonthly
        '
        Me.IntervallHalfmonthly.AutoSize = True
        Me.IntervallHalfmonthly.Location = New System.Drawing.Point(172, 17)
        Me.IntervallHalfmonthly.Name = "IntervallHalfmonthly"
        Me.IntervallHalfmonthly.Size = New System.Drawing.Size(92, 17)
        Me.IntervallHalfmonthly.TabIndex = 14
        Me.IntervallHalfmonthly.TabStop = True
        Me.IntervallHalfmonthly.Tag = "8"
        Me.IntervallHalfmonthly.Text = "Halbmonatlich"
        Me.IntervallHalfmonthly.UseVisualStyleBackColor = True
        '
        'IntervallHalfyearly
        '
        Me.IntervallHalfyearly.AutoSize = True
        Me.IntervallHalfyearly.Location = New System.Drawing.Point(270, 17)
        Me.IntervallHalfyearly.Name = "IntervallHalfyearly"
        Me.IntervallHalfyearly.Size = New System.Drawing.Size(80, 17)
        Me.IntervallHalfyearly.TabIndex = 17
        Me.IntervallHalfyearly.TabStop = True
        Me.IntervallHalfyearly.Tag = "6"
        Me.IntervallHalfyearly.Text = "Halbjährlich"
        Me.IntervallHalfyearly.UseVisualStyleBackColor = True
        '
        'IntervallQuarterly
        '
        Me.IntervallQuarterly.AutoSize = True
        Me.IntervallQuarterly.Location = New System.Drawing.Point(172, 61)
        Me.IntervallQuarterly.Name = "IntervallQuarterly"
        Me.IntervallQuarterly.Size = New System.Drawing.Size(87, 17)
        Me.IntervallQuarterly.TabIndex = 16
        Me.IntervallQuarterly.TabStop = True
        Me.IntervallQuarterly.Tag = "5"
        Me.IntervallQuarterly.Text = "Vierteljährlich"
        Me.IntervallQuarterly.UseVisualStyleBackColor = True
        '
        'IntervallWeekly
        '
        Me.IntervallWeekly.AutoSize = True
        Me.IntervallWeekly.Location = New System.Drawing.Point(72, 17)
        Me.IntervallWeekly.Name = "IntervallWeekly"
        Me.IntervallWeekly.Size = New System.Drawing.Size(85, 17)
        Me.IntervallWeekly.TabIndex = 11
        Me.IntervallWeekly.TabStop = True
        Me.IntervallWeekly.Tag = "1"
        Me.IntervallWeekly.Text = "Wöchentlich"
        Me.IntervallWeekly.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOk.Location = New System.Drawing.Point(103, 147)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(75, 23)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Text = "Ok"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(196, 147)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Navigator
        '
        Me.Navigator.BackColor = System.Drawing.SystemColors.Window
        Me.Navigator.EnableInfinityButton = False
        Me.Navigator.FilterEnabled = True
        Me.Navigator.FixedIntervall = ""
        Me.Navigator.Location = New System.Drawing.Point(0, 101)
        Me.Navigator.MaximumSize = New System.Drawing.Size(20000, 23)
        Me.Navigator.MinimumSize = New System.Drawing.Size(400, 23)
        Me.Navigator.Name = "Navigator"
        Me.Navigator.RunsOnTerms = True
        Me.Navigator.Size = New System.Drawing.Size(400, 23)
        Me.Navigator.SlaveNavigator = Nothing
        Me.Navigator.TabIndex = 0
        '
        'frmCalcTermInput
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(402, 190)
        Me.Controls.Add(Me.Navigator)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.GroupIntervall)
        Me.Name = "frmCalcTermInput"
        Me.Text = "Zeitraum wählen"
        Me.GroupIntervall.ResumeLayout(False)
        Me.GroupIntervall.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents IntervallDaily As eAgentur.ucCustomFormRadioButton
    Friend WithEvents GroupIntervall As eAgentur.ucGroupBox
    Friend WithEvents IntervallMonthly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents Intervall4Weekly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents Intervall2Weekly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents IntervallHalfmonthly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents IntervallHalfyearly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents IntervallQuarterly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents IntervallWeekly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents IntervallYearly As eAgentur.ucCustomFormRadioButton
    Friend WithEvents cmdOk As eAgentur.MimevelControlsButton
    Friend WithEvents cmdCancel As eAgentur.MimevelControlsButton
    Friend WithEvents Navigator As eAgentur.ucDateNavigator
    Friend WithEvents IntervallThreeQuarterly As eAgentur.ucCustomFormRadioButton
End Class
