''' <summary>Shows the licence in force: until when each licensed task may run.</summary>
Public Class frmShowLicense
    Inherits Form

    Friend WithEvents lvTasks As ListView
    Friend WithEvents btnClose As Button

    Public Sub New()
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Lizenz", Nothing)
        ' Without licence data, every task shows "nicht lizenziert" and not a date.
        Dim oLicense = GetLicenseData()
        ' The rows come from all values of the enum, so each task it defines gets a row here
        ' except StartAlways.
        For Each eTask As mdLicense.enLicenseTask In [Enum].GetValues(GetType(mdLicense.enLicenseTask))
            If eTask = mdLicense.enLicenseTask.StartAlways Then Continue For
            lvTasks.Items.Add(New ListViewItem({eTask.ToString(), If(oLicense Is Nothing, _T("nicht lizenziert", Nothing), oLicense.GetDate(eTask).ToShortDateString())}))
        Next
    End Sub

    Private Sub InitializeComponent()
        Me.lvTasks = New ListView()
        Me.btnClose = New Button()
        Me.SuspendLayout()
        '
        'lvTasks
        '
        Me.lvTasks.Columns.Add("Modul", 260)
        Me.lvTasks.Columns.Add("Gültig bis", 120)
        Me.lvTasks.FullRowSelect = True
        Me.lvTasks.Location = New Point(12, 12)
        Me.lvTasks.Name = "lvTasks"
        Me.lvTasks.Size = New Size(400, 300)
        Me.lvTasks.View = View.Details
        '
        'btnClose
        '
        Me.btnClose.DialogResult = DialogResult.Cancel
        Me.btnClose.Location = New Point(312, 320)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New Size(100, 25)
        Me.btnClose.Text = "Schließen"
        '
        'frmShowLicense
        '
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(424, 357)
        Me.Controls.Add(Me.lvTasks)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmShowLicense"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ResumeLayout(False)
    End Sub
End Class
