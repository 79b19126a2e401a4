' Provides the interactive side of tickets: creating one through dialogs, editing an existing one,
' requesting a callback, and attaching files. Creating and editing both carry a List(Of clRowData)
' of attachments in the dialog's Tag. After the ticket is stored, SaveNewAttachments walks that
' list, uploads each new file through mdEService and, when the upload succeeds, records it locally
' through AddTicketAttachmentRecord as an archive file linked to the ticket row. SaveAttachment
' follows the same upload-then-record order for a single byte array but throws on failure, while
' the dialog paths show their errors to the user.
Imports eAgentur.Net.Tools

Partial Public Class clTicket

    ''' <summary>
    ''' Saves a ticket attachment via eService 
    ''' </summary>
    ''' <param name="arrFiledata"></param>
    ''' <param name="strFileType"></param>
    ''' <param name="strFilename"></param>
    Public Sub SaveAttachment(arrFiledata As Byte(), strFileType As String, strFilename As String)
        ' Nothing and an empty array both fail with the same localized message before any upload.
        ' The upload comes first, and the archive copy and clFile record are created only when it
        ' returns zero or more.
        If arrFiledata Is Nothing Then Throw New ArgumentException(_T("file_attach_ticket_fail", "Die Datei konnte nicht an das Ticket angehängt werden."))
        If arrFiledata.Length = 0 Then Throw New ArgumentException(_T("file_attach_ticket_fail", "Die Datei konnte nicht an das Ticket angehängt werden."))

        Dim intRet As Integer = mdEService.UploadTicketAttachment(TicketNr, strFilename, arrFiledata)

        If intRet >= 0 Then
            Dim oFile As New clFile(DataBlock)
            oFile.Target = New clRowIdentifier(MakeText(TicketNr), xtbl.TS.Table)
            oFile.DMSType = "Ticketanhang"
            oFile.Designation = _TF("Attachment zu Ticket #{0}", TicketNr)
            ' The bytes go to archive storage under a name built by GetFileName for the given file
            ' type, and the returned location is stored as an archive path; strFilename is used
            ' only for the upload.
            oFile.File = MakeArchivePath(clArchiveStorage.WriteAllBytes(oFile.GetFileName("", strFileType), arrFiledata))
            oFile.Save()
        Else
            ' A negative upload result leaves no local record and reaches the caller as an
            ' exception.
            Throw New mimevel.common.Exceptions.MimevelException(_T("file_attach_ticket_fail", "Die Datei konnte nicht an das Ticket angehängt werden."))
        End If
    End Sub

    ''' <summary>
    ''' Creates a new ticket
    ''' </summary>
    ''' <returns>Created Ticket</returns>
    Public Shared Function CreateNewTicket(ByVal oDataBlock As clDataBlock, ByVal oParentForm As Form, Optional strCategory As String = "UserAssistance",
                                           Optional strSubject As String = "",
                                           Optional strDescription As String = "",
                                           Optional colAttachments As List(Of clRowData) = Nothing) As clTicket

        ' Every cancel or validation failure returns Nothing. A ticket is returned only after the
        ' service assigned it a positive number and the local row was saved.
        Dim strUserMail As String = String.Empty

        ' A logged-in user must already have a valid address; an invalid one ends creation with an
        ' error instead of a prompt.
        If Not mdGlobals.User Is Nothing Then
            strUserMail = mdGlobals.User.EMail
            If Not IsValidEMailAddress(strUserMail) Then
                ShowError(String.Format(_T("Ihre Benutzerdaten enthalten keine gültige E-Mail-Adresse. Bitten Sie den Administrator, in den Benutzerdaten zu ""{0}"" eine gültige Adresse anzugeben."), mdGlobals.User.LogonUserID))
                Return Nothing
            End If
        End If

        ' Ask for email address if needed
        If IsEmpty(strUserMail) Then
            ' The prompt appears only while no address is known. Cancelling it or entering an
            ' invalid address returns Nothing, with a separate message for an empty entry.
            If TextInputBox(_T("Ticket anlegen"), _T("Für ein neues Ticket müssen Sie uns Ihre E-Mail-Adresse angeben, damit wir Ihnen antworten können."), strUserMail) <> DialogResult.OK Then
                Return Nothing
            End If
            If Not IsValidEMailAddress(strUserMail) Then
                If IsEmpty(strUserMail) Then
                    ShowError(_T("Die angegebene E-Mail-Adresse ist ungültig. Tickets können nur mit E-Mail-Adresse angelegt werden."))
                Else
                    ShowError(_TF("Die E-Mail-Adresse {0} ist ungültig. Tickets können nur mit E-Mail-Adresse angelegt werden.", strUserMail))
                End If
                Return Nothing
            End If
        End If

        'Customized Ticket Creation: Asks for Help category
        Dim iShowInfoResult As Integer = 100
        ' The request-type chooser appears only for a plain UserAssistance call with no subject
        ' and no description. Result codes 100 to 400 pick a category, 500 opens the callback
        ' dialog instead of a ticket, and any other result aborts.
        If strCategory = "UserAssistance" AndAlso IsEmpty(strSubject) AndAlso IsEmpty(strDescription) Then
            iShowInfoResult = ShowInfo(oParentForm,
                                                 _T("Info"),
                                                 _T("Bitte wählen Sie aus, welche Art Anfrage Sie uns stellen wollen."),
                                                 Nothing,
                                                 Nothing,
                                                 {_T("How Do I?"), _T("Was gibt's Neues?"), _T("Fehlermeldung"), _T("Bearbeitung eines Arbeitsfalls"), _T("Systemaccounts anlegen"), _T("Rückruf anfordern")})
            Select Case iShowInfoResult
                Case 100
                    strCategory = "UserAssistance"
                Case 200
                    strCategory = "NewStuff"
                Case 300
                    strCategory = "SystemError"
                Case 400
                    strCategory = "UserWork"
                Case 500
                    clTicket.RequestCallback(oDataBlock)
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        End If
        ' A subject longer than 250 characters is cut after confirmation, so a 300-character
        ' subject keeps its first 250; choosing the 2000 option aborts.
        If IsNotEmpty(strSubject) AndAlso strSubject.Length > 250 Then

            If ShowInfo(New mdGlobals.clFormWrapper.clWinformsParentForm(Form.ActiveForm),
                        _T("Ihr Ticket kann nicht angelegt werden"),
                        _T("Ihr Betreff/Problemstellung ist zu lang. Es werden die ersten 250 Zeichen als Betreff verwendet. Das Ticket kann im Anschluss angepasst werden."),
                        Nothing,
                        Nothing,
                        {_Option("Ja", 1000), _Option("Abbrechen", 2000)}) = 2000 Then
                Return Nothing
            Else
                strSubject = strSubject.Substring(0, 250)
            End If
        End If
        ' === Ask for intent if type is SystemError ===
        If strCategory = "SystemError" AndAlso Not oDataBlock Is Nothing Then
            Dim qrySystemError As New clSQLQueryNew(xtbl.TS.Table)
            qrySystemError.Where.AddSimplePart("9T810", strCategory)
            qrySystemError.Where.AddSimplePart("9T800", strSubject)
            qrySystemError.Where.AddSimplePart("9T804", CInt(enStatus.enFixed), enClause_Operator.Clause_NotEqual)
            Dim lstTickets As List(Of clRowData) = oDataBlock.GetDataEngine.GetRowDataList(qrySystemError.GetSQL(), Nothing, True, True)
            If lstTickets.Count > 0 Then
                If ShowInfo(Nothing,
                     _T("Möchten Sie noch ein Ticket erstellen?"),
                     _TF("Es ist schon ein Ticket mit dem Betreff ""{0}"" vorhanden. Soll trotzdem ein neues Ticket angelegt werden?", strSubject),
                                 _TF("Vorhandene Tickets: {0}", String.Join(", ", lstTickets.Select(Function(rdTicket) rdTicket.Key).ToArray)),
                             Nothing,
                             {_Option("Ja", 1000), _Option("Nein", 2000)}) = 2000 Then
                    Return Nothing
                End If
            End If
        End If
        Dim oDialog As New frmCustomFormDialog(oDataBlock, "Ticket_Einzelticket", _T("Neues Ticket"), strCategory, True, False, mdGlobals.SoftwareIconName, False, False)
        ' The identifier -1 makes the dialog open as a new 9T record, prefilled with the given
        ' subject and description.
        Dim oIden As New clRowIdentifier(-1, xtbl.TS.Table.DefaultOwner, "9T")
        Dim oPrefill As New Dictionary(Of String, Object)
        oPrefill.Add("Description", strDescription)
        oPrefill.Add("Subject", strSubject)
        If colAttachments Is Nothing Then
            colAttachments = New List(Of clRowData)
        End If
        ' The attachment list travels in the dialog's Tag, so rows the user adds there are still
        ' available after it closes; a missing list is replaced by an empty one first.
        oDialog.Tag = colAttachments
        If oDialog.ShowAndFill(oIden, True, oPrefill) = DialogResult.OK Then

            ' === Get user data ===
            strCategory = mdGlobals.LookupList.GetKeyByDescription("TicketKategorie", MakeText(oDialog.GetControlData("Category")))
            strSubject = MakeText(oDialog.GetControlData("Betreff"))
            strDescription = MakeText(oDialog.GetControlData("Beschreibung"))

            ' === Create and save ticket ===
            Dim oTicket As New clTicket(oDataBlock)
            oTicket.Subject = strSubject
            oTicket.Description = strDescription
            oTicket.Priority = CInt(oDialog.GetControlData("Prio"))
            oTicket.Typ = "S"
            oTicket.Category = strCategory
            oTicket.Created = Date.Now
            oTicket.RequestedCompletion = MakedateNullable(oDialog.GetControlData("RequestedCompletion"))
            oTicket.CreatedBy = mdGlobals.User.EMail

            If IsEmpty(oTicket.Subject) OrElse IsEmpty(oTicket.Description) Then
                ShowHint(_T("Sie haben nicht alle Pflichtfelder ausgefüllt. Bitte machen sie ihre Eingaben erneut."))
                ' Missing mandatory fields restart the whole flow with the entered values and the
                ' same attachment list, so nothing typed or attached is lost; each retry is a
                ' further recursive call.
                Return CreateNewTicket(oDataBlock, oParentForm, strCategory, strSubject, strDescription, TryCast(oDialog.Tag, List(Of clRowData)))
            End If

            ' The ticket is created remotely first. Only a positive number leads to the local save
            ' and the attachment uploads; otherwise the method falls through to Nothing.
            Dim iTicketNr As Integer = mdEService.AddTicket(oTicket)
            If iTicketNr > 0 Then
                oTicket.TicketNr = iTicketNr
                oTicket.Save()

                ' == Save all added attachments to mtTickets ==
                oTicket.SaveNewAttachments(TryCast(oDialog.Tag, List(Of clRowData)))

                Return oTicket
            End If

        End If

        Return Nothing

    End Function

    Public Shared Sub RequestCallback(ByVal oDataBlock As clDataBlock)

        ' On OK, the Telno, Supporters and Message texts go to the service. The controls are
        ' searched by name through all child controls, so the form must contain each of them or
        ' reading .Text fails.
        Dim oDialog As New frmCustomFormDialog(oDataBlock, "Ticket_Rueckruf", _T("Rückruf anfordern"), Nothing, False, False, mdGlobals.SoftwareIconName, False, False)

        If oDialog.ShowAndFill(Nothing, True, Nothing, Nothing) = DialogResult.OK Then
            mdEService.RequestCallback(oDialog.Controls.Find("Telno", True).FirstOrDefault().Text, oDialog.Controls.Find("Supporters", True).FirstOrDefault().Text, oDialog.Controls.Find("Message", True).FirstOrDefault().Text)
        End If

    End Sub

    Public Sub ShowEditDialog(oParent As clFormWrapper, bModal As Boolean)
        Try

            ' The work after editing runs in the FormClosed handler. On OK, the form's control
            ' data goes to UpdateTicket, which saves only if something changed, and then the
            ' attachments added in the form are uploaded.
            Dim frmTIcketEinzelposition As New frmCustomFormDialog(DataBlock,
                                                                     "Ticket_Einzelticket",
                                                                     _T("Ticket bearbeiten") & "#" & TicketNr,
                                                                     Nothing, True, True, mdGlobals.SoftwareIconName, False, False)
            ' Starts empty, so SaveNewAttachments later sees only rows added during this edit.
            Dim listAttach As New List(Of clRowData)
            frmTIcketEinzelposition.Tag = listAttach
            AddHandler frmTIcketEinzelposition.FormClosed, Sub()
                                                               If frmTIcketEinzelposition.DialogResult = DialogResult.OK Then
                                                                   UpdateTicket(DataBlock, Me, clDataBlock.GatherControlDataForUpdate(frmTIcketEinzelposition.Controls, Nothing))
                                                                   If Me.TicketNr > -1 Then
                                                                       ' == Save all added attachments to mtTickets ==
                                                                       Me.SaveNewAttachments(TryCast(frmTIcketEinzelposition.Tag, List(Of clRowData)))
                                                                   Else
                                                                       ' Attachments are uploaded under TicketNr, so a
                                                                       ' ticket still numbered -1 raises an exception
                                                                       ' instead.
                                                                       Throw New mdGlobals.clLocalizedException("TicketNr = -1")
                                                                   End If
                                                               End If
                                                               ' The handler disposes the form on every close,
                                                               ' whatever the dialog result.
                                                               frmTIcketEinzelposition.Dispose()
                                                           End Sub
            frmTIcketEinzelposition.ShowAndFill(Identifier, bModal, Nothing, If(oParent Is Nothing, Nothing, oParent.Form))
        Catch ex As Exception
            ' Errors while building or showing the form are shown to the user with the exception
            ' message appended and are not rethrown.
            ShowError(ex, _T("Es ist ein Fehler aufgetreten.") & ex.Message, True)
        End Try
    End Sub

    ' == Helper to save a ticket and a ticket attachment ==

    Public Sub AddTicketAttachmentRecord(rdAttachment As clRowData)
        ' Links the attachment row to this ticket, copies its file into the archive through the
        ' clVBA helper and stores the returned path before saving. Any error is shown and
        ' swallowed, so SaveNewAttachments still counts the upload as done.
        Try
            Dim oFile As New clFile(DataBlock, rdAttachment)
            oFile.Target = New clRowIdentifier(MakeText(TicketNr), xtbl.TS.Table)
            oFile.DMSType = "Ticketanhang"
            oFile.Designation = _TF("Attachment zu Ticket #{0}", TicketNr)
            Dim ocl As New clVBA(DataBlock, "clCase.AddFile")
            Dim strPath As String = ocl.CopyFileToArchive(oFile.File, oFile.Identifier)
            oFile.File = strPath
            oFile.Save()
        Catch oEX As Exception
            ShowError(oEX)
        End Try
    End Sub
    ' == Save newly added attachments to mtTickets ==
    Public Sub SaveNewAttachments(lstAttachments As List(Of clRowData))
        ' Only rows still in enPreparedForAdding status are handled, and lstAttachments must not
        ' be Nothing.
        Dim lstFailedAdds As New List(Of String)
        For Each rdAttachment In lstAttachments
            If rdAttachment.Status = clRowData.enRowStatus.enPreparedForAdding Then
                ' Field 7Q801 holds the local file path; its bytes are uploaded under the bare
                ' file name, and an unreadable file throws from File.ReadAllBytes, which stops the
                ' loop before later rows.
                Dim strFullPath As String = rdAttachment.FieldData("7Q801").ValueString

                'Add to eService
                Dim intRet As Integer = mdEService.UploadTicketAttachment(TicketNr, IO.Path.GetFileName(strFullPath), IO.File.ReadAllBytes(strFullPath))

                ' A non-negative result counts as success and creates the local record; otherwise
                ' the path is kept for a single summary message.
                If intRet >= 0 Then
                    'Add to mtTickets
                    Me.AddTicketAttachmentRecord(rdAttachment)
                Else
                    lstFailedAdds.Add(rdAttachment.FieldData("7Q801").ValueString)
                End If

            End If
        Next

        ' One failure names that file, and several are listed one per line; when nothing failed,
        ' no message appears.
        If lstFailedAdds.Count = 1 Then
            ShowInfo(_T("Ticket Anhang"), _TF("Die Datei {0} konnte nicht an das Ticket angehängt werden.", lstFailedAdds(0)))

        ElseIf lstFailedAdds.Count > 1 Then
            ShowInfo(_T("Ticket Anhang"), _TF("Die Dateien {0} konnten nicht an das Ticket angehängt werden.", String.Join(vbCrLf, lstFailedAdds)))
        End If
    End Sub
End Class
