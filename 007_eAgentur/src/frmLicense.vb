''' <summary>
''' Activation and licence of the program. ShowLicense activates (online, or with an activation key
''' pasted from the licence service's page); ReNewLicense fetches the licence (online, or with the
''' licence data pasted after sending the shown request).
''' </summary>
Public Class frmLicense
    Inherits Form

    ''' <summary>
    ''' Set once by the constructor; it chooses the texts, the online call, the apply call and the
    ''' error message.
    ''' </summary>
    Private ReadOnly mbActivation As Boolean

    Friend WithEvents lblInfo As Label
    Friend WithEvents txtRequest As TextBox
    Friend WithEvents txtAnswer As TextBox
    Friend WithEvents btnOnline As Button
    Friend WithEvents btnApply As Button
    Friend WithEvents btnClose As Button

    Private Sub New(bActivation As Boolean)
        InitializeComponent()
        mbActivation = bActivation
        Text = SoftwareName & " - " & If(bActivation, _T("Aktivierung", Nothing), _T("Lizenz erneuern", Nothing))
        If bActivation Then
            lblInfo.Text = _T("Die Software ist nicht aktiviert. Aktivieren Sie sie online oder fügen Sie den Aktivierungsschlüssel von folgender Adresse ein:", Nothing)
            txtRequest.Text = ActivationURL()
        Else
            lblInfo.Text = _T("Es liegt keine gültige Lizenz vor. Erneuern Sie sie online oder senden Sie die folgende Anfrage an den Lizenzdienst und fügen Sie die Antwort ein:", Nothing)
            ' LicenseRequest can throw; the request box then shows the not-activated message.
            Try
                txtRequest.Text = LicenseRequest()
            Catch ex As Exception
                txtRequest.Text = _T("Die Software ist noch nicht aktiviert.", Nothing)
            End Try
        End If
    End Sub

    Public Shared Sub ShowLicense()
        ' In console-only mode no dialog is shown at all.
        If ConsoleOnly Then Return
        Using oFrm As New frmLicense(True)
            oFrm.ShowDialog()
        End Using
    End Sub

    Public Shared Sub ReNewLicense()
        If ConsoleOnly Then Return
        Using oFrm As New frmLicense(False)
            oFrm.ShowDialog()
        End Using
    End Sub

    Private Sub btnOnline_Click(sender As Object, e As EventArgs) Handles btnOnline.Click
        ' Either silent call counts as successful when it returns anything other than Nothing.
        Dim strResult = If(mbActivation, ActivationTrySilent(), LicenseTrySilent())
        Done(strResult IsNot Nothing)
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        ' The pasted answer is trimmed, so surrounding whitespace or line breaks from copying do
        ' not make the key or data fail.
        Done(If(mbActivation, ActivationSetKey(txtAnswer.Text.Trim), LicenseSetData(txtAnswer.Text.Trim)))
    End Sub

    Private Sub Done(bSuccess As Boolean)
        ' Setting DialogResult closes the modal dialog; on failure it stays open so the user can
        ' retry or close it.
        If bSuccess Then
            DialogResult = DialogResult.OK
        Else
            ShowError(Me, If(mbActivation, _T("Die Aktivierung ist fehlgeschlagen.", Nothing), _T("Die Lizenz konnte nicht erneuert werden.", Nothing)))
        End If
    End Sub

    Private Sub InitializeComponent()
        Me.lblInfo = New Label()
        Me.txtRequest = New TextBox()
        Me.txtAnswer = New TextBox()
        Me.btnOnline = New Button()
        Me.btnApply = New Button()
        Me.btnClose = New Button()
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.Location = New Point(12, 12)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New Size(456, 32)
        '
        'txtRequest
        '
        Me.txtRequest.Location = New Point(12, 48)
        Me.txtRequest.Multiline = True
        Me.txtRequest.Name = "txtRequest"
        Me.txtRequest.ReadOnly = True
        Me.txtRequest.ScrollBars = ScrollBars.Vertical
        Me.txtRequest.Size = New Size(456, 60)
        Me.txtRequest.TabIndex = 0
        '
        'txtAnswer
        '
        Me.txtAnswer.Location = New Point(12, 116)
        Me.txtAnswer.Multiline = True
        Me.txtAnswer.Name = "txtAnswer"
        Me.txtAnswer.ScrollBars = ScrollBars.Vertical
        Me.txtAnswer.Size = New Size(456, 80)
        Me.txtAnswer.TabIndex = 1
        '
        'btnOnline
        '
        Me.btnOnline.Location = New Point(12, 206)
        Me.btnOnline.Name = "btnOnline"
        Me.btnOnline.Size = New Size(120, 25)
        Me.btnOnline.TabIndex = 2
        Me.btnOnline.Text = "Online"
        '
        'btnApply
        '
        Me.btnApply.Location = New Point(262, 206)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New Size(100, 25)
        Me.btnApply.TabIndex = 3
        Me.btnApply.Text = "Übernehmen"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = DialogResult.Cancel
        Me.btnClose.Location = New Point(368, 206)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New Size(100, 25)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Schließen"
        '
        'frmLicense
        '
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(480, 243)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.txtRequest)
        Me.Controls.Add(Me.txtAnswer)
        Me.Controls.Add(Me.btnOnline)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLicense"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
