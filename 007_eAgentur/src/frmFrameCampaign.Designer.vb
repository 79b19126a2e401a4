<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFrameCampaign
    Inherits eAgentur.frmDataExplorerForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public WithEvents ctrDataExplorer As eAgentur.ucDataExplorer
    Public WithEvents asMain As System.Windows.Forms.Panel

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFrameCampaign))
        asMain = New Panel
        ctrDataExplorer = New ucDataExplorer
        asMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' asMain
        ' 
        asMain.AutoSize = True
        asMain.BackColor = SystemColors.Window
        asMain.Controls.Add(ctrDataExplorer)
        asMain.Location = New Point(0, 26)
        asMain.Name = "asMain"
        asMain.Size = New Size(992, 656)
        asMain.TabIndex = 2
        ' 
        ' ctrDataExplorer
        ' 
        ctrDataExplorer.ActiveTab = Nothing
        ctrDataExplorer.Dirty = False
        ctrDataExplorer.Location = New Point(1, 1)
        ctrDataExplorer.Name = "ctrDataExplorer"
        ctrDataExplorer.Size = New Size(984, 648)
        ctrDataExplorer.SplitterPos = 403
        ctrDataExplorer.TabIndex = 4
        ' 
        ' frmFrameCampaign
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(992, 699)
        Cursor = Cursors.Default
        Icon = Icon.FromHandle(mimevel.res.Icons.campaign_32.GetHicon())
        Location = New Point(4, 30)
        Name = "frmFrameCampaign"
        RightToLeft = RightToLeft.No
        Text = SoftwareName & " Kampagnen und Massendruck"
        asMain.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
End Class
