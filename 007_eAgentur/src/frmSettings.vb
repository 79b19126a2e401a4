''' <summary>Program settings: the database properties (Settings.DBProps), grouped by category.</summary>
Public Class frmSettings
    Inherits frmManagedForm

    Friend WithEvents pgSettings As PropertyGrid
    Friend WithEvents btnClose As Button

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Einstellungen", Nothing)
        ' The grid edits the Settings.DBProps object itself; this form has no separate step that
        ' stores the changes.
        pgSettings.SelectedObject = Settings.DBProps
        Initialized = True
    End Sub

    Private Sub InitializeComponent()
        Me.pgSettings = New PropertyGrid()
        Me.btnClose = New Button()
        Me.SuspendLayout()
        '
        'pgSettings
        '
        Me.pgSettings.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.pgSettings.Location = New Point(12, 12)
        Me.pgSettings.Name = "pgSettings"
        Me.pgSettings.Size = New Size(560, 500)
        '
        'btnClose
        '
        Me.btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.btnClose.DialogResult = DialogResult.OK
        Me.btnClose.Location = New Point(472, 520)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New Size(100, 25)
        Me.btnClose.Text = "Schließen"
        '
        'frmSettings
        '
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(584, 557)
        Me.Controls.Add(Me.pgSettings)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmSettings"
        Me.ResumeLayout(False)
    End Sub
End Class
