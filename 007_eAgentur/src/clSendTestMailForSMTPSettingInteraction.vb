' Sends a test e-mail through an SMTP setting handed in before the task runs, after asking the
' user for recipient, sender, subject and body. WorkAsync first stops if the setting is missing or
' has no server. It then shows one input dialog per value, prefilled with the current user's
' e-mail, the setting's From address, a subject naming the server and a demo body. Every cancel or
' failure writes a message at progress 100 and returns False. True is returned only when sending
' raises no exception.
Imports System.Net.Mail

<TableID("24")>
Public Class clSendTestMailForSMTPSettingInteraction

    Inherits clInteractionTask


    ''' <summary>
    ''' Filled only through SMTPSetting; if it is still Nothing, WorkAsync stops before showing any
    ''' dialog.
    ''' </summary>
    Private mSMTPSetting As clSettings.clSMTPSetting


    Public Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier)
        MyBase.New(oProgress, ri)
    End Sub

    ''' <summary>
    ''' Write-only, so it has to be set before the task runs, because WorkAsync reads only the
    ''' backing field.
    ''' </summary>
    Public WriteOnly Property SMTPSetting As clSettings.clSMTPSetting
        Set(value As clSettings.clSMTPSetting)
            mSMTPSetting = value
        End Set
    End Property


    Protected Overrides Function ProgressMax() As Integer
        Return 3
    End Function

    Protected Overrides Async Function WorkAsync() As Task(Of Boolean)

        If mSMTPSetting Is Nothing Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen"))
            Return False
        End If

        If mdTools.IsEmpty(mSMTPSetting.Server) Then
            Progress.SetProgress(100, _T("Der Server ist nicht hinterlegt"))
            Return False
        End If

        ' The dialog writes the user's entry back into Result, which is read only after all
        ' dialogs have closed.
        Dim partEmpfaenger As New clUserInteraction.clPart("testmailTo") With
            {
                .Title = _T("Test E-Mail konfigurieren"),
                .Message = _T("Empfänger der Test E-Mail"),
                .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
                .Result = SessionInfo.User.EMail
            }
        Dim dlgRes = Await Progress.ShowUserActionAsync(
            New clUserInteraction() With
            {
                .Parts = {partEmpfaenger},
                .Style = New clUserInteraction.clStyle With {.Icon = "info"}
            })
        If dlgRes <> DialogResult.OK Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen"))
            Return False
        End If

        Dim partAbsender As New clUserInteraction.clPart("testmailFrom") With
            {
                .Title = _T("Test E-Mail konfigurieren"),
                .Message = _T("Absender der Test E-Mail"),
                .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
                .Result = mSMTPSetting.From
            }

        ' The sender dialog appears only when the prefilled From address does not parse. For
        ' example, a malformed From value makes the MailAddress constructor throw, this flag
        ' becomes False, and the user is asked for a sender.
        Dim isValidEmail As Boolean = True
        Try

            ' The parsed address is thrown away; building it only tests whether the string is a
            ' valid address.
            Dim AddressParser = New System.Net.Mail.MailAddress(partAbsender.Result)
        Catch ex As Exception
            isValidEmail = False
        End Try

        If Not isValidEmail Then
            dlgRes = Await Progress.ShowUserActionAsync(
                New clUserInteraction() With
            {
                .Parts = {partAbsender},
                .Style = New clUserInteraction.clStyle With {.Icon = "info"}
            })
        End If
        ' When the sender dialog was skipped, dlgRes still holds the recipient dialog's OK, so
        ' this check passes.
        If dlgRes <> DialogResult.OK Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen"))
            Return False
        End If

        Dim partSubject As New clUserInteraction.clPart("testmailSubject") With
            {
                .Title = _T("Test E-Mail konfigurieren"),
                .Message = _T("Betreff der Test E-Mail"),
                .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
                .Result = _TF("Test E-Mail für die SMTP Einstellung vom SMTP-Server {0}",
                                mSMTPSetting.Server)
            }
        dlgRes = Await Progress.ShowUserActionAsync(
            New clUserInteraction() With
            {
                .Parts = {partSubject},
                .Style = New clUserInteraction.clStyle With {.Icon = "info"}
            })

        If dlgRes <> DialogResult.OK Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen"))
            Return False
        End If

        Dim partBody As New clUserInteraction.clPart("testmailBody") With
            {
                .Title = _T("Test E-Mail konfigurieren"),
                .Message = _T("Inhalt der Test E-Mail"),
                .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield,
                .Result = _T("Demo Inhalt")
            }
        dlgRes = Await Progress.ShowUserActionAsync(
            New clUserInteraction() With
            {
                .Parts = {partBody},
                .Style = New clUserInteraction.clStyle With {.Icon = "info"}
            })

        If dlgRes <> DialogResult.OK Then
            Progress.SetProgress(100, _T("Vorgang abgebrochen"))
            Return False
        End If


        ' The empty checks run only after every dialog has closed, so a blank entry is reported at
        ' the end rather than at its own step.
        Dim sEmpfaenger = partEmpfaenger.Result
        If mdTools.IsEmpty(sEmpfaenger) Then
            Progress.SetProgress(100, _T("Empfänger ist leer"))
            Return False
        End If

        Dim sAbsender = partAbsender.Result
        If mdTools.IsEmpty(sAbsender) Then
            Progress.SetProgress(100, _T("Absender ist leer"))
            Return False
        End If


        Dim sBetreff = partSubject.Result
        If mdTools.IsEmpty(sBetreff) Then
            Progress.SetProgress(100, _T("Betreff ist leer"))
            Return False
        End If

        ' The body is not checked and is passed on even if empty.
        Dim sInhalt = partBody.Result

        Try
            mdEMail.SendMail(mdEMail.CreateMail(sAbsender, sEmpfaenger, "", sBetreff, sInhalt),
                             Nothing,
                             Nothing,
                             mSMTPSetting)

        Catch ex As Exception
            ' Any exception from building or sending the mail ends the task with its message shown
            ' instead of letting it propagate.
            Progress.SetProgress(100, _T("Fehler: " & ex.Message))
            Return False
        End Try

        Return True

    End Function


End Class
