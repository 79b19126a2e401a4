' Offers a program update from the configured update path and runs it on request. UpdateAvailable
' counts either an update package there or a program file newer than the running one. The label
' names the package path when it exists and the plain executable path otherwise.
' CheckCurrentStable opens the dialog only when UpdateAvailable holds, and
' ShowDialogSuggestingUpdateToVersion is called before showing to add the version the database
' expects.
Imports System.IO

''' <summary>
''' Update of the program from the update path (Settings.UpdatePath): shows the running version and
''' the package there, and runs mdAutoUpdate.AutoUpdate on request.
''' </summary>
Public Class frmExeUpdate
    Inherits frmManagedForm

    Friend WithEvents lblVersion As Label
    Friend WithEvents lblPackage As Label
    Friend WithEvents lblSuggestion As Label
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnClose As Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Aktualisierung", Nothing)
        lblVersion.Text = _TF("Installierte Version: {0}", GetMyVersion(True))
        lblPackage.Text = _TF("Aktualisierung aus: {0}", If(File.Exists(PackagePath), PackagePath, ClassicExePath))
        btnUpdate.Enabled = UpdateAvailable
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        Me.New()
        ' DataBlock is set after the parameterless constructor has built and filled the controls.
        DataBlock = oDataBlock
    End Sub

    Private Shared ReadOnly Property PackagePath As String
        Get
            Return GetUpdatePackageName(Settings.UpdatePath)
        End Get
    End Property

    Private Shared ReadOnly Property ClassicExePath As String
        Get
            Return Path.Combine(Settings.UpdatePath, ExecutableName & ".exe")
        End Get
    End Property

    ''' <summary>A package lies in the update path, or a newer program file.</summary>
    Public Shared ReadOnly Property UpdateAvailable As Boolean
        Get
            ' A package counts whatever its version; a plain program file counts only when it is
            ' newer than the running executable.
            Return File.Exists(PackagePath) OrElse (File.Exists(ClassicExePath) AndAlso IsNewerVersion(ClassicExePath, CurrentExePath()))
        End Get
    End Property

    ''' <summary>Names the version that the database expects; the caller then shows the dialog.</summary>
    Public Sub ShowDialogSuggestingUpdateToVersion(strVersion As String)
        lblSuggestion.Text = _TF("Die Datenbank erwartet die Version {0}.", strVersion)
        lblSuggestion.Visible = True
    End Sub

    ''' <summary>Offers the update when one lies in the update path.</summary>
    Public Shared Sub CheckCurrentStable(oDataBlock As clDataBlock)
        If Not UpdateAvailable Then Return
        Using oFrm As New frmExeUpdate(oDataBlock)
            oFrm.ShowDialogWithPos()
        End Using
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' The button stays disabled during the run so a second click cannot start the update
        ' again, and it is enabled again afterwards, also after an error.
        btnUpdate.Enabled = False
        Try
            mdAutoUpdate.AutoUpdate(Settings.UpdatePath, StartupProgress, False, True)
        Catch ex As Exception
            ShowError(Me, ex)
        End Try
        btnUpdate.Enabled = True
    End Sub

    Private Sub InitializeComponent()
        Me.lblVersion = New Label()
        Me.lblPackage = New Label()
        Me.lblSuggestion = New Label()
        Me.btnUpdate = New Button()
        Me.btnClose = New Button()
        Me.SuspendLayout()
        '
        'lblVersion
        '
        Me.lblVersion.Location = New Point(12, 12)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New Size(456, 17)
        '
        'lblPackage
        '
        Me.lblPackage.Location = New Point(12, 34)
        Me.lblPackage.Name = "lblPackage"
        Me.lblPackage.Size = New Size(456, 34)
        '
        'lblSuggestion
        '
        Me.lblSuggestion.Location = New Point(12, 72)
        Me.lblSuggestion.Name = "lblSuggestion"
        Me.lblSuggestion.Size = New Size(456, 17)
        Me.lblSuggestion.Visible = False
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New Point(262, 100)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New Size(100, 25)
        Me.btnUpdate.TabIndex = 0
        Me.btnUpdate.Text = "Aktualisieren"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = DialogResult.Cancel
        Me.btnClose.Location = New Point(368, 100)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New Size(100, 25)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Schließen"
        '
        'frmExeUpdate
        '
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(480, 137)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblPackage)
        Me.Controls.Add(Me.lblSuggestion)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmExeUpdate"
        Me.ResumeLayout(False)
    End Sub
End Class
