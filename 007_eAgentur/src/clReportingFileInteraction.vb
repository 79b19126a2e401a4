' Builds and runs workflow tasks on reporting files: creating report variants, approving,
' uploading and annulling, plus optional notification mails afterwards. The constructor turns the
' requested action into one concrete clInteractionTask, and Run hands control to that task. The
' approve and upload tasks call SendSubmissionMail once their main step succeeds.
' SendSubmissionMail first asks CheckRequirementsAsync whether mail can and should be sent, then
' resolves recipients through GetRecipient and sends each one through SendMail.
Imports eAgentur.Meldewesen
Imports System.Net.Mail
Imports System.Security.Cryptography

Public Class clReportingFileInteraction
	''' <summary>
	''' Requested operation. enNothing and enStore are not matched in the constructor, so they
	''' create no task.
	''' </summary>
	Public Enum enReportingFileAction
		enNothing
		enCreate
		enApprove
		enSubmit
		enStore
		enInvalidate
		enCreateCancelationFile
		enCreateCorrectionFile
		enCreateDeletionFile
		enCreateChangeFile
	End Enum
	''' <summary>
	''' Task chosen by the constructor. Run forwards to it.
	''' </summary>
	Public Property ReportingInteraction As clInteractionTask
	Public Property ActionType As enReportingFileAction = enReportingFileAction.enNothing
	''' <summary>
	''' When no ReportingType is passed, it is read from the data block, or from the main form's
	''' block when oDataBlock is Nothing. The five create actions share one task whose submission
	''' type comes from GetSubmissionType. An explicit oDataBlock replaces the task's DataBlock
	''' after construction.
	''' </summary>
	Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, ActionType As enReportingFileAction, Optional oDataBlock As clDataBlock = Nothing, Optional ReportingType As String = Nothing, Optional bTest As Boolean = False)
		Me.ActionType = ActionType
		If mdTools.IsEmpty(ReportingType) Then
			' GetReportingType takes only one of its two optionals in each branch: a block when
			' one was given, otherwise the row identifier.
			ReportingType = If(oDataBlock Is Nothing, GetReportingType(, oRI), GetReportingType(oDataBlock))
		End If
		Select Case ActionType
			Case enReportingFileAction.enApprove
				ReportingInteraction = New clApproveFileInteraction(oProgress, oRI, ReportingType)
			Case enReportingFileAction.enSubmit
				ReportingInteraction = New clSubmitFileInteraction(oProgress, oRI, ReportingType)
			Case enReportingFileAction.enInvalidate
				ReportingInteraction = New clInvalidateFileInteraction(oProgress, oRI, ReportingType)
			' ReportingType is not passed to the create task; only the action and bTest reach it,
			' through the submission type.
			Case enReportingFileAction.enCreate, enReportingFileAction.enCreateCancelationFile, enReportingFileAction.enCreateCorrectionFile,
				 enReportingFileAction.enCreateDeletionFile, enReportingFileAction.enCreateChangeFile
				ReportingInteraction = New clReportingCreateReportInteraction(oProgress, oRI, GetSubmissionType(bTest), Nothing)
		End Select
		If Not oDataBlock Is Nothing Then ReportingInteraction.DataBlock = oDataBlock
	End Sub

	Sub Run()
		ReportingInteraction.Run()
	End Sub

	''' <summary>
	''' Maps the action to a numeric submission type, with test runs offset by 1000. Examples:
	''' enCreate gives 1 live and 0 + 1000 = 1000 in test; enCreateCorrectionFile gives 50 live and
	''' 1050 in test. Any other action returns Nothing, which for this enum is the value 0.
	''' </summary>
	Private Function GetSubmissionType(Optional bTest As Boolean = False) As mdReporting.enSubmissionType
		Dim nSubType As Integer = 0
		Select Case ActionType
			Case enReportingFileAction.enCreate
				nSubType = If(bTest, 0, 1)
			Case enReportingFileAction.enCreateCorrectionFile
				nSubType = 50
			Case enReportingFileAction.enCreateChangeFile
				nSubType = 60
			Case enReportingFileAction.enCreateCancelationFile
				nSubType = 100
			Case enReportingFileAction.enCreateDeletionFile
				nSubType = 150
			Case Else
				Return Nothing
		End Select
		If bTest Then nSubType += 1000
		Return nSubType
	End Function

	''' <summary>
	''' Reads field Q3815 from the block when it holds a row of xtbl.MK.Table. Otherwise, for a row
	''' identifier of table Q3, it reads Q3815 from that queried row. Any other table gives Nothing.
	''' </summary>
	Private Function GetReportingType(Optional oDataBlock As clDataBlock = Nothing, Optional oRI As clRowIdentifier = Nothing) As String
		If oDataBlock Is Nothing Then oDataBlock = mdForm.GetRunningMainForm().DataBlock
		If oDataBlock.Rows.ContainsKey(xtbl.MK.Table) Then
			Return oDataBlock("Q3815").ValueString
		ElseIf oRI.TableID = "Q3" Then
			Dim oRowData As New clRowData
			Return oDataBlock.QueryRow(oRI, False).FieldData("Q3815", Nothing).ValueString
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns False only when the requirements check fails, meaning no SMTP server, no creator
	''' address or the user cancelled. Send failures are reported to oProgress but still return
	''' True. The creator is mailed first. The second recipient is mailed only when it differs from
	''' the creator's address and is non-empty, so one address is never mailed twice.
	''' </summary>
	Public Shared Function SendSubmissionMail(oDataBlock As clDataBlock, strAction As String, oFile As clFileTransmission, oProgress As clProgressCallback) As Boolean
		If Not CheckRequirementsAsync(oDataBlock, "Q3808", strAction, oFile, oProgress).Result Then
			Return False
		End If
		Dim strCreatorRecipient = GetRecipient(oDataBlock, True, "Q3808", oFile, oProgress)
		If Not String.IsNullOrEmpty(strCreatorRecipient) Then
			SendMail(oDataBlock, strCreatorRecipient, strAction, oProgress)
		End If
		Dim strOtherRecipient = GetRecipient(oDataBlock, False, "Q3808", oFile, oProgress)
		If strCreatorRecipient <> strOtherRecipient AndAlso Not String.IsNullOrEmpty(strOtherRecipient) Then
			SendMail(oDataBlock, strOtherRecipient, strAction, oProgress)
		End If
		Return True
	End Function

	''' <summary>
	''' For the creator, finds the US_EMail of the user whose US_Group is a prefix of the file's
	''' CreatedBy, using a LIKE pattern of US_Group followed by '%'. For the other recipient,
	''' txtMail itself is returned through MakeText.
	''' </summary>
	Public Shared Function GetRecipient(oDataBlock As clDataBlock, bRecipientIsCreator As Boolean, txtMail As String, oFile As clFileTransmission, oProgress As clProgressCallback) As String
		If Not bRecipientIsCreator Then
			Return MakeText(txtMail)
		Else
			' Single quotes in CreatedBy are doubled so the value stays inside the SQL string
			' literal.
			Return MakeText(oDataBlock.GetDataEngine().GetValueFromQuery($"Select US_EMail From Config_US_Users Where '{MakeText(oFile.CreatedBy).Replace("'", "''")}' LIKE US_Group + '%'", False, Nothing, True))
		End If

	End Function

	''' <summary>
	''' The subject combines Q3815, Q3800, Q3000 and the action word, and the body is empty. Any
	''' exception is caught, reported to oProgress and turned into False, so callers continue.
	''' </summary>
	Public Shared Function SendMail(oDataBlock As clDataBlock, strRecipient As String, strAction As String, oProgress As clProgressCallback) As Boolean
		Try
			Dim emailMessage = CreateMail(strRecipient, Nothing, _TF("dalmeRia - {0} Die Meldung {1} - {2} wurde {3}.", oDataBlock("Q3815").ValueString, oDataBlock("Q3800").ValueString, oDataBlock("Q3000").ValueString, strAction), "")
			mdEMail.SendMail(emailMessage, Nothing, Nothing, Nothing)
			Return True
		Catch ex As Exception
			oProgress.AddError(_TF("Beim Senden der Freigabebestätigung ist ein Fehler aufgetreten: {0}", ex.Message))
			Return False
		End Try

	End Function


	''' <summary>
	''' Approves a transmission-file row of table C6. ProgressMax of 3 matches the three Increment
	''' calls made on the way to the approval.
	''' </summary>
	<TableID("C6")>
	Private Class clApproveFileInteraction : Inherits clInteractionTask
		Public Property ReportingType As String
		Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, strRepType As String)
			MyBase.New(oProgress, oRI)
			ReportingType = strRepType
		End Sub

		Protected Overrides Function ProgressMax() As Integer
			Return 3
		End Function

		''' <summary>
		''' Order: table check, load file, four-eyes check, confirmation, approve, success notice,
		''' then optional mail. Any refusal or cancel returns False before oFile.Approve runs.
		''' </summary>
		Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
			If Not RowIdentifer.TableID = "C6" Then
				Progress.AddError(_T("clApproveFileInteraction benötigt einen DU-Datensatz", Nothing))
				Return False
			End If
			Dim oFile As New clFileTransmission(DataBlock, RowIdentifer)

			Progress.Increment(1, Nothing)

			' Check 4 eyes principle
			If Settings.DBProps.SecondSetOfEyesReporting.Value AndAlso oFile.CreatedBy = User.UserID Then
				Progress.AddError(_T("Das Vier-Augen-Prinzip ist aktiv, daher muss die Datei von einem anderen Benutzer freigegeben werden", Nothing))
				Return False
			End If
			Progress.Increment(1, Nothing)

			Dim oActionPart As clUserInteraction.clPart = New clUserInteraction.clPart("approve") With {
	.Title = _T("Datei freigeben", Nothing),
	.Message = _TF("Soll die Datei {0} freigegeben werden?", FixPath(oFile.FileName)),
	.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption,
	.Options = New List(Of KeyValuePair(Of String, String)) From {
		New KeyValuePair(Of String, String)("approveFile", _T("Datei freigeben", Nothing))
	}}

			' Cancel ends the task through Progress.Terminate with a cancel title rather than an
			' error.
			If Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oActionPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}) = DialogResult.Cancel Then
				SuccessTitle = _T("Freigabe abgebrochen", Nothing)
				Progress.Terminate()
				Return False
			End If
			Progress.Increment(1, Nothing)

			Try
				If oFile.Approve() Then
					Dim oIfoPart As New clUserInteraction.clPart("success") With {
.Title = _T("Datei freigeben", Nothing),
.Message = _TF("Die Datei {0} wurde erfolgreich freigegeben", oFile.FileName),
.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
}

					Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oIfoPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})
					' SuccessTitle changes only when mail was actually offered and accepted. A
					' False here does not undo the approval.
					If SendSubmissionMail(DataBlock, "freigegeben", oFile, Progress) Then
						SuccessTitle = _T("Eine Benachrichtigung, dass die Datei freigegeben wurde, wurde per Mail versandt.", Nothing)
					End If
				Else
					Progress.AddError(_TF("Bei der Freigabe der Datei {0} ist ein Fehler aufgetreten.", oFile.FileName))
					Return False
				End If
			Catch ex As Exception
				Progress.AddError(_TF("Bei der Freigabe der Datei {0} ist ein Fehler aufgetreten. {1}", oFile.FileName, ex))
				Return False
			End Try
			Return True
		End Function
	End Class

	''' <summary>
	''' Uploads a C6 transmission file. The prefix of field Q3815 decides between electronic
	''' transmission and a manual path.
	''' </summary>
	<TableID("C6")>
	Private Class clSubmitFileInteraction : Inherits clInteractionTask
		Public Property ReportingType As String
		Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, strRepType As String)
			MyBase.New(oProgress, oRI)
			ReportingType = strRepType
		End Sub

		Protected Overrides Function ProgressMax() As Integer
			Return 3
		End Function

		Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
			If Not RowIdentifer.TableID = "C6" Then
				Progress.AddError(_T("clSubmitFileInteraction benötigt einen DU-Datensatz", Nothing))
				Return False
			End If
			' Q3815 is both shown, through the MeldungsEmpfaenger lookup, and used as the routing
			' key.
			Dim strRecipient = DataBlock.GetFieldData("Q3815").ToString()
			Progress.Increment(1, Nothing)

			Dim oActionPart As New clUserInteraction.clPart("submit") With {
.Title = _T("Meldung hochladen", Nothing),
.Message = _TF("Soll die Meldung zum {0} hochgeladen werden?", LookupList.GetDescription("MeldungsEmpfaenger", strRecipient)),
.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption,
.Options = New List(Of KeyValuePair(Of String, String)) From {
	New KeyValuePair(Of String, String)("submitFile", _T("Datei hochladen", Nothing))
}}

			If Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oActionPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}) = DialogResult.Cancel Then
				SuccessTitle = _T("Upload abgebrochen", Nothing)
				Progress.Terminate()
				Return False
			End If
			Progress.Increment(1, Nothing)

			Dim oFile As New clFileTransmission(DataBlock, RowIdentifer)

			' For recipients starting with "CRS", the file must exist and oFile.Submit sends it,
			' filling strErrorText on failure.
			If strRecipient.Substring(0, 3) = "CRS" Then
				Using oMsgBoxProgress As clProgressCallback = Progress
					Try
						Dim strErrorText As String = ""
						If Not mdTools.FileExist(oFile.FilePath) Then
							Progress.AddError(_T("Die Datei konnte nicht gefunden werden. Bitte überprüfen Sie, ob die Datei noch vorhanden ist.", Nothing))
							Return False
						End If
						If oFile.Submit(strErrorText) Then
							Dim oIfoPart As New clUserInteraction.clPart("success") With {
.Title = _T("Datei hochladen", Nothing),
.Message = _TF("Die Meldung {0} wurde erfolgreich übertragen", oFile.FileName),
.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
}
							Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oIfoPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

							If SendSubmissionMail(DataBlock, "hochgeladen", oFile, Progress) Then
								SuccessTitle = _T("Eine Benachrichtigung, dass die Meldung hochgeladen wurde, wurde per Mail versandt.", Nothing)
							Else
								' Reached when the upload succeeded but no mail was sent, so the
								' title reports a cancel even though the file was transmitted.
								SuccessTitle = _T("Hochladen abgebrochen", Nothing)
							End If
						Else
							Progress.AddError(_TF("Bei der Übertragung der Datei {0} ist ein Fehler aufgetreten: {1}", oFile.FileName, strErrorText))
							Return False
						End If

						' Runs only after a successful Submit. Three ELMA types get events and
						' DAC6 gets none. Any other type throws, and the Catch below turns that
						' into an error and False even though the transmission already took place.
						Select Case oFile.Type
							Case clFileTransmission.enTransmissionType.enELMAFSAK, clFileTransmission.enTransmissionType.enELMACRS, clFileTransmission.enTransmissionType.enELMAFATCA
								oFile.CreateElmaEvents(oFile.Type)
							Case clFileTransmission.enTransmissionType.enELMADAC6
							Case Else
								Throw New mimevel.common.Exceptions.MimevelException("Unknown Elma ReportingType " & mdTools.GetDescription(oFile.Type))
						End Select
					Catch ex As Exception
						Progress.AddError(_TF("Bei der Übertragung der Meldung ist ein Fehler aufgetreten. Bitte Zugangsdaten und Zertifikat überprüfen. {1}", oFile.FileName, ex))
						Return False
					End Try
				End Using
			Else
				' Non-CRS route: the file is only marked as submitted with the current time and
				' saved. Its path is then opened with the shell for manual handling, and the mail
				' result is ignored.
				oFile.Submitted = Now()
				oFile.Save(DataBlock)

				Dim oFileName As New clFileName(FixPath(oFile.FilePath))
				ShellExecute("OPEN", oFileName.Path, Nothing)
				SendSubmissionMail(DataBlock, _T("eingereicht", Nothing), oFile, Progress)
			End If
			Return True
		End Function
	End Class

	''' <summary>
	''' Annuls a C6 transmission file after confirmation.
	''' </summary>
	<TableID("C6")>
	Private Class clInvalidateFileInteraction : Inherits clInteractionTask
		Public Property ReportingType As String
		Sub New(oProgress As clProgressCallback, oRI As clRowIdentifier, strRepType As String)
			MyBase.New(oProgress, oRI)
			ReportingType = strRepType
		End Sub

		Protected Overrides Function ProgressMax() As Integer
			Return 3
		End Function

		Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
			If Not RowIdentifer.TableID = "C6" Then
				Progress.AddError(_T("clSubmitFileInteraction benötigt einen DU-Datensatz", Nothing))
				Return False
			End If
			Dim oFile As New clFileTransmission(DataBlock, RowIdentifer)
			' When the file cannot be annulled, the task returns False without adding an error of
			' its own here.
			If Not oFile.CanInvalidate() Then Return False
			Progress.Increment(1, Nothing)

			Dim oActionPart As New clUserInteraction.clPart("invalidate") With {
.Title = _T("Meldung annullieren", Nothing),
.Message = _T("Soll die Meldung annulliert werden?", Nothing),
.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption,
.Options = New List(Of KeyValuePair(Of String, String)) From {
	New KeyValuePair(Of String, String)("invalidateFile", _T("Datei annullieren", Nothing))
}}

			If Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oActionPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}) = DialogResult.Cancel Then
				SuccessTitle = _T("Annullierung abgebrochen", Nothing)
				Progress.Terminate()
				Return False
			End If
			Progress.Increment(1, Nothing)

			Using oMsgBoxProgress As clProgressCallback = Progress
				Try
					' Success shows an information notice only. No mail is sent for an annulment.
					If oFile.Invalidate() Then
						Dim oIfoPart As New clUserInteraction.clPart("success") With {
.Title = _T("Meldung annullieren", Nothing),
.Message = _T("Die Meldung wurde erfolgreich annulliert", Nothing),
.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
}
						Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oIfoPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})

					Else
						Progress.AddError(_T("Bei der Annullierung der Datei ist ein Fehler aufgetreten.", Nothing))
						Return False
					End If
				Catch ex As Exception
					Progress.AddError(_TF("Bei der Annullierung der Datei ist ein Fehler aufgetreten. {0}", ex))
					Return False
				End Try
				Return True
			End Using
		End Function
	End Class


	''' <summary>
	''' Silently returns False when no default SMTP server is configured. It reports an error when
	''' the creator has no address, and returns False when the user cancels the prompt. Only the
	''' creator's address is checked, although the prompt offers to notify the contact person as
	''' well.
	''' </summary>
	Public Shared Async Function CheckRequirementsAsync(oDataBlock As clDataBlock, txtMail As String, strAction As String, oFile As clFileTransmission, oProgress As clProgressCallback) As Task(Of Boolean)
		If String.IsNullOrEmpty(Settings.DBProps.GetDefaultSMTPSetting().Server) Then
			Return False
		End If

		Dim strEMailAddress = GetRecipient(oDataBlock, True, txtMail, oFile, oProgress)
		If String.IsNullOrEmpty(strEMailAddress) Then
			oProgress.AddError(_T("Um einen Mail-Versand zu ermöglichen, muss eine gültige Mail-Adresse für den Benutzer hinterlegt werden.", Nothing))
			Return False
		End If

		Dim oActionPart = New clUserInteraction.clPart("sendmail") With {
	.Title = _TF("Datei {0}", strAction),
	.Message = _T("Sollen der Ersteller und die Kontaktperson der Meldung benachrichtigt werden?", Nothing),
	.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption,
	.Options = New List(Of KeyValuePair(Of String, String)) From {
		New KeyValuePair(Of String, String)("1000", _T("E-Mail versenden", Nothing))
	}
}

		If Await oProgress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oActionPart}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}}) = DialogResult.Cancel Then
			Return False
		End If
		Return True
	End Function

End Class
