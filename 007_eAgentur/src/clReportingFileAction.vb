' Wraps the lifecycle steps of a reporting file record (create variants, approve, submit,
' invalidate) behind one object that picks the matching interaction task and runs it. The
' constructor resolves the reporting type, maps the action to a nested or external
' clInteractionTask, and optionally injects a data block; Run then delegates to that task. The
' approve, submit and invalidate tasks each check the row's table, ask the user for confirmation,
' and call clFileTransmission. Approve and submit then go through the shared mail helpers, which
' check SMTP and recipients, ask again, and notify the creator and a contact address.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports eAgentur.Meldewesen
Imports iTextSharp.text.pdf
Imports mimevel


Public Class clReportingFileAction
	''' <summary>
	''' The constructor builds no interaction for enNothing or enStore, so ReportingInteraction
	''' stays Nothing for those values.
	''' </summary>
	Public Enum enReportingFileAction
		enNothing = 0
		enCreate = 1
		enApprove = 2
		enSubmit = 3
		enStore = 4
		enInvalidate = 5
		enCreateCancelationFile = 6
		enCreateCorrectionFile = 7
		enCreateDeletionFile = 8
		enCreateChangeFile = 9
	End Enum

	''' <summary>
	''' Approves a file transmission row after a four-eyes check and a confirmation, then offers a
	''' notification mail; the three Increment calls match ProgressMax of 3.
	''' </summary>
	<TableID("C6")>
	Private Class clApproveFileInteraction : Inherits clInteractionTask
		Public Property ReportingType As String

		Public Sub New(ByVal oProgress As clProgressCallback, ByVal oRI As clRowIdentifier, ByVal strRepType As String)
			MyBase.New(oProgress, oRI)
			Me.ReportingType = strRepType
		End Sub

		Protected Overrides Function ProgressMax() As Integer
			Return 3
		End Function

		''' <summary>
		''' Returns False on a wrong table, a four-eyes conflict, user cancellation, a False from
		''' Approve or an exception; True only after Approve succeeded.
		''' </summary>
		Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
			If RowIdentifer.TableID = "C6" Then
				Dim oFile As New clFileTransmission(DataBlock, RowIdentifer)
				Progress.Increment(1)

				' When the four-eyes setting is on, the creator may not approve their own file;
				' for example, creator "U1" with current user "U1" stops here with an error.
				If (Settings.DBProps.SecondSetOfEyesReporting.Value = True AndAlso oFile.CreatedBy = User.UserID) Then
					Progress.AddError(_T("Das Vier-Augen-Prinzip ist aktiv, daher muss die Datei von einem anderen Benutzer freigegeben werden"))
					Return False
				End If

				Progress.Increment(1)

				Dim part = New clUserInteraction.clPart("approve")
				part.Title = _T("Datei freigeben")
				part.Message = _TF("Soll die Datei {0} freigegeben werden?", mdTools.FixPath(oFile.DocumentPath))
				part.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
				part.Options = {
					New KeyValuePair(Of String, String)(_T("Datei freigeben"), _T("Datei freigeben")),
					New KeyValuePair(Of String, String)(_T("Abbruch"), _T("Abbruch"))
				}.ToList()

				' Either closing the dialog with Cancel or picking the "Abbruch" option aborts;
				' Terminate ends the progress display without reporting an error.
				If Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}}) = Windows.Forms.DialogResult.Cancel OrElse part.Result = _T("Abbruch") Then
					SuccessTitle = _T("Freigabe abgebrochen")
					Progress.Terminate()
					Return False
				End If

				Progress.Increment(1)
				Try
					If oFile.Approve() Then
						part = New clUserInteraction.clPart("success")
						part.Title = _T("Datei freigeben")
						part.Message = _TF("Die Datei {0} wurde erfolgreich freigegeben", mdTools.FixPath(oFile.DocumentPath))
						part.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
						Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})

						' The mail outcome only sets the success title; the approval is already
						' done, so a declined or failed mail still returns True.
						If (clReportingFileAction.SendSubmissionMail(DataBlock, "freigegeben", oFile, Progress)) Then
							SuccessTitle = _T("Eine Benachrichtigung, dass die Datei freigegeben wurde, wurde per Mail versandt.")
						End If

					Else
						Progress.AddError(_TF("Bei der Freigabe der Datei {0} ist ein Fehler aufgetreten.", mdTools.FixPath(oFile.DocumentPath)))
						Return False
					End If

				Catch ex As Exception
					Progress.AddError(_TF("Bei der Freigabe der Datei {0} ist ein Fehler aufgetreten. {1}", mdTools.FixPath(oFile.DocumentPath), ex))
					Return False
				End Try

				Return True
			Else
				Progress.AddError(_T("clApproveFileInteraction benötigt einen DU-Datensatz"))
				Return False
			End If
		End Function
	End Class

	''' <summary>
	''' Submits a file transmission row. It uploads electronically when the recipient code in Q3815
	''' starts with "CRS"; for any other code it marks the row as submitted and opens the file's
	''' folder for manual handling.
	''' </summary>
	<TableID("C6")>
	Private Class clSubmitFileInteraction : Inherits clInteractionTask
		Public Property ReportingType As String

		Public Sub New(ByVal oProgress As clProgressCallback, ByVal oRI As clRowIdentifier, ByVal strRepType As String)
			MyBase.New(oProgress, oRI)
			Me.ReportingType = strRepType
		End Sub

		Protected Overrides Function ProgressMax() As Integer
			Return 3
		End Function

		Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
			If RowIdentifer.TableID = "C6" Then
				' Q3815 holds the recipient code; it is used both for the dialog text, through the
				' lookup list, and for choosing the submission route below.
				Dim strMeldungsEmpfaenger As String = DataBlock.GetFieldData("Q3815").ToString()
				Progress.Increment(1)

				Dim part As New clUserInteraction.clPart("submit") With {
					.Title = _T("Meldung hochladen"),
					.Message = _TF("Soll die Meldung zum {0} hochgeladen werden?", LookupList.GetDescription("MeldungsEmpfaenger", strMeldungsEmpfaenger)),
					.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption,
					.Options = {
					New KeyValuePair(Of String, String)(_T("Datei hochladen"), _T("Datei hochladen")),
					New KeyValuePair(Of String, String)(_T("Abbruch"), _T("Abbruch"))
				}.ToList()
				}

				If Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}}) = Windows.Forms.DialogResult.Cancel OrElse part.Result = _T("Abbruch") Then
					SuccessTitle = _T("Upload abgebrochen")
					Progress.Terminate()
					Return False
				End If

				Progress.Increment(1)

				Dim oFile As New clFileTransmission(DataBlock, RowIdentifer)
				' Only codes whose first three characters are "CRS" take the electronic upload
				' path; for example "CRS..." uploads, while any other prefix takes the manual
				' branch.
				If strMeldungsEmpfaenger.Substring(0, 3) = "CRS" Then
					' The Using block disposes the progress callback when it exits, including on
					' the early Return statements inside it.
					Using oProgressDialog As clProgressCallback = Progress
						Try
							Dim strError As String = ""
							' The document path is normalised with FixPath before the existence
							' check, so the same form is used for checking, messages and opening.
							If Not mdTools.FileExist(mdTools.FixPath(oFile.DocumentPath)) Then
								Progress.AddError(_T("Die Datei konnte nicht gefunden werden. Bitte überprüfen Sie, ob die Datei noch vorhanden ist."))
								Return False
							End If

							' Submit fills strError by reference, and that text goes into the
							' error message when the upload reports failure.
							If oFile.Submit(strError) = True Then
								part = New clUserInteraction.clPart("success")
								part.Title = _T("Datei hochladen")
								part.Message = _TF("Die Meldung {0} wurde erfolgreich übertragen", mdTools.FixPath(oFile.DocumentPath))
								part.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
								Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})

								' If the mail step returns False, the title changes to "Hochladen
								' abgebrochen", but the upload has already happened and the method
								' still returns True.
								If (clReportingFileAction.SendSubmissionMail(DataBlock, "hochgeladen", oFile, Progress)) Then
									SuccessTitle = _T("Eine Benachrichtigung, dass die Meldung hochgeladen wurde, wurde per Mail versandt.")
								Else
									SuccessTitle = _T("Hochladen abgebrochen")
								End If

							Else
								Progress.AddError(_TF("Bei der Übertragung der Datei {0} ist ein Fehler aufgetreten: {1}", mdTools.FixPath(oFile.DocumentPath), strError))
								Return False
							End If

							' ELMA events are created only after a successful upload. DAC6 needs
							' none, while FSAK, CRS and FATCA do; any other type throws, and the
							' Catch below reports that as a failure.
							Select Case oFile.Type
								Case clFileTransmission.enTransmissionType.enELMADAC6
								Case clFileTransmission.enTransmissionType.enELMAFSAK,
									clFileTransmission.enTransmissionType.enELMACRS,
									clFileTransmission.enTransmissionType.enELMAFATCA
									oFile.CreateElmaEvents(oFile.Type)
								Case Else
									Throw New Exception("Unknown Elma ReportingType " & GetDescription(oFile.Type))
							End Select

						Catch ex As Exception
							Progress.AddError(_TF("Bei der Übertragung der Meldung ist ein Fehler aufgetreten. Bitte Zugangsdaten und Zertifikat überprüfen. {1}", mdTools.FixPath(oFile.DocumentPath), ex))
							Return False
						End Try
					End Using
				Else
					' In the manual route, Submitted is stamped with the current time and saved to
					' the data block first; then the folder containing the file is opened with the
					' shell and the mail is offered with the action "eingereicht".
					oFile.Submitted = Now
					oFile.Save(Me.DataBlock)
					Dim oFN As New clFileName(mdTools.FixPath(oFile.DocumentPath))
					mdTools.ShellExecute("OPEN", oFN.Path, Nothing)
					clReportingFileAction.SendSubmissionMail(DataBlock, _T("eingereicht"), oFile, Progress)
				End If
				Return True
			Else
				Progress.AddError(_T("clSubmitFileInteraction benötigt einen DU-Datensatz"))
				Return False
			End If
		End Function
	End Class

	''' <summary>
	''' Invalidates a transmission row after a confirmation; if CanInvalidate is false it returns
	''' False without adding an error or showing a dialog.
	''' </summary>
	<TableID("C6")>
	Private Class clInvalidateFileInteraction : Inherits clInteractionTask
		Public Property ReportingType As String

		Public Sub New(ByVal oProgress As clProgressCallback, ByVal oRI As clRowIdentifier, ByVal strRepType As String)
			MyBase.New(oProgress, oRI)
			Me.ReportingType = strRepType
		End Sub

		Protected Overrides Function ProgressMax() As Integer
			Return 3
		End Function

		Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
			If RowIdentifer.TableID = "C6" Then
				Dim oFile As New clFileTransmission(DataBlock, RowIdentifer)
				If Not oFile.CanInvalidate Then Return False

				Progress.Increment(1)

				Dim part = New clUserInteraction.clPart("invalidate") With {
					.Title = _T("Meldung annullieren"),
					.Message = _T("Soll die Meldung annulliert werden?"),
					.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
				}
				part.Options = {
					New KeyValuePair(Of String, String)(_T("Datei annullieren"), _T("Datei annullieren")),
					New KeyValuePair(Of String, String)(_T("Abbruch"), _T("Abbruch"))
					}.ToList()

				If Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}}) = Windows.Forms.DialogResult.Cancel OrElse part.Result = _T("Abbruch") Then
					SuccessTitle = _T("Annullierung abgebrochen")
					Progress.Terminate()
					Return False
				End If

				Progress.Increment(1)
				' As in submit, the Using disposes the shared progress callback once the
				' invalidation block is left.
				Using oProgressDialog As clProgressCallback = Progress
					Try
						If oFile.Invalidate Then
							part = New clUserInteraction.clPart("success")
							part.Title = _T("Meldung annullieren")
							part.Message = _T("Die Meldung wurde erfolgreich annulliert")
							part.PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly
							Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
						Else
							Progress.AddError(_T("Bei der Annullierung der Datei ist ein Fehler aufgetreten."))
							Return False
						End If

					Catch ex As Exception
						Progress.AddError(_TF("Bei der Annullierung der Datei ist ein Fehler aufgetreten. {0}", ex))
						Return False
					End Try
				End Using

				Return True
			Else
				Progress.AddError(_T("clSubmitFileInteraction benötigt einen DU-Datensatz"))
				Return False
			End If
		End Function
	End Class

	''' <summary>
	''' Holds the task chosen in the constructor; Run only forwards to it.
	''' </summary>
	Public Property ReportingInteraction As clInteractionTask

	Public Property ActionType As enReportingFileAction = enReportingFileAction.enNothing
	''' <summary>
	''' Resolves the reporting type when none is passed: it reads from oDataBlock when given,
	''' otherwise from the row identifier against the main form's data block. The create variants
	''' all share clReportingCreateReportInteraction and differ only in the submission type computed
	''' from ActionType and bTest.
	''' </summary>
	Public Sub New(ByVal oProgress As clProgressCallback,
				   ByVal oRI As clRowIdentifier,
				 ByVal ActionType As enReportingFileAction,
				 Optional ByVal oDataBlock As clDataBlock = Nothing,
				 Optional ByVal ReportingType As String = Nothing,
				 Optional ByVal bTest As Boolean = False)


		Me.ActionType = ActionType

		If IsEmpty(ReportingType) Then
			If oDataBlock Is Nothing Then
				ReportingType = GetReportingType(Nothing, oRI)
			Else
				ReportingType = GetReportingType(oDataBlock, Nothing)
			End If
		End If

		Select Case ActionType
			Case enReportingFileAction.enCreate,
				 enReportingFileAction.enCreateCancelationFile,
				 enReportingFileAction.enCreateCorrectionFile,
				 enReportingFileAction.enCreateDeletionFile,
				 enReportingFileAction.enCreateChangeFile
				ReportingInteraction = New clReportingCreateReportInteraction(oProgress, oRI, GetSubmissionType(bTest), Nothing)
			Case enReportingFileAction.enApprove
				ReportingInteraction = New clApproveFileInteraction(oProgress, oRI, ReportingType)
			Case enReportingFileAction.enSubmit
				ReportingInteraction = New clSubmitFileInteraction(oProgress, oRI, ReportingType)
			Case enReportingFileAction.enInvalidate
				ReportingInteraction = New clInvalidateFileInteraction(oProgress, oRI, ReportingType)
		End Select
		' A supplied data block replaces the one on the created task, so the task works on the
		' caller's data instead of loading its own.
		If oDataBlock IsNot Nothing Then
			Me.ReportingInteraction.DataBlock = oDataBlock
		End If

	End Sub
	Public Sub Run()
		Me.ReportingInteraction.Run()
	End Sub

	''' <summary>
	''' Maps ActionType to a submission type and adds 1000 for test runs. For example,
	''' enCreateCorrectionFile with bTest gives the value of enPatchReport plus 1000, while actions
	''' that are not create variants return 0 with no offset.
	''' </summary>
	Private Function GetSubmissionType(Optional ByVal bTest As Boolean = False) As mdReporting.enSubmissionType
		Dim intSubmissionType As Integer = 0

		Select Case Me.ActionType
			Case enReportingFileAction.enCreate : IIf(bTest, intSubmissionType = mdReporting.enSubmissionType.enNewReport, intSubmissionType = mdReporting.enSubmissionType.enTestNewReport)
			Case enReportingFileAction.enCreateCorrectionFile : intSubmissionType = mdReporting.enSubmissionType.enPatchReport
			Case enReportingFileAction.enCreateChangeFile : intSubmissionType = mdReporting.enSubmissionType.enPatchCorrectReport
			Case enReportingFileAction.enCreateCancelationFile : intSubmissionType = mdReporting.enSubmissionType.enStornoReport
			Case enReportingFileAction.enCreateDeletionFile : intSubmissionType = mdReporting.enSubmissionType.enDeleteReport
			Case Else : Return CType(0, mdReporting.enSubmissionType)
		End Select

		If bTest Then
			intSubmissionType += 1000
		End If

		Return CType(intSubmissionType, mdReporting.enSubmissionType)
	End Function
	''' <summary>
	''' With no data block given, this falls back to the running main form's data block. If that
	''' block holds a row of the xtbl.MK table, Q3815 comes from it; otherwise a row identifier of
	''' table "Q3" is queried for Q3815; any other case yields Nothing.
	''' </summary>
	Private Function GetReportingType(Optional ByVal oDataBlock As clDataBlock = Nothing, Optional ByVal oRI As clRowIdentifier = Nothing) As String
		If oDataBlock Is Nothing Then oDataBlock = GetRunningMainForm.DataBlock
		If oDataBlock.Rows.ContainsKey(xtbl.MK.Table) Then
			Return oDataBlock("Q3815").ValueString
		ElseIf oRI.TableID = "Q3" Then
			Dim oRowdata As New clRowData
			Return oDataBlock.QueryRow(oRI, False).FieldData("Q3815", Nothing).ValueString
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Sends up to two notifications after CheckRequirementsAsync passes: one to the creator's
	''' address and one to the contact address in field Q3808. It blocks on the async check through
	''' Result and returns True even when an individual SendMail fails, because SendMail reports its
	''' own errors.
	''' </summary>
	Public Shared Function SendSubmissionMail(ByVal oDataBlock As clDataBlock, ByVal strAction As String, ByVal oFile As clFileTransmission, ByVal oProgress As clProgressCallback) As Boolean
		If clReportingFileAction.CheckRequirementsAsync(oDataBlock, "Q3808", strAction, oFile, oProgress).Result = False Then Return False

		Dim strRecipient As String = GetRecipient(oDataBlock, True, "Q3808", oFile, oProgress)
		If String.IsNullOrEmpty(strRecipient) = False Then
			SendMail(oDataBlock, strRecipient, strAction, oProgress)
		End If

		' The contact address is skipped when it equals the creator's address, so the same mailbox
		' is not mailed twice.
		Dim strRecipient2 As String = GetRecipient(oDataBlock, False, "Q3808", oFile, oProgress)
		If strRecipient <> strRecipient2 AndAlso String.IsNullOrEmpty(strRecipient2) = False Then
			SendMail(oDataBlock, strRecipient2, strAction, oProgress)
		End If

		Return True
	End Function

	''' <summary>
	''' With bRecipientIsCreator False, the address is read from the data block field named by
	''' txtMail; otherwise it is looked up in the user table for the file's creator.
	''' </summary>
	Public Shared Function GetRecipient(ByVal oDataBlock As clDataBlock, ByVal bRecipientIsCreator As Boolean, ByVal txtMail As String, ByVal oFile As clFileTransmission, ByVal oProgress As clProgressCallback) As String
		If Not bRecipientIsCreator Then
			Return MakeText(oDataBlock(txtMail).ValueString)
		Else
			' Single quotes in the creator id are doubled before it is placed in the SQL literal.
			' A user row matches when its US_Group is a prefix of the creator id, so creator "ABC"
			' matches groups "AB" and "ABC".
			Return MakeText(oDataBlock.GetDataEngine.GetValueFromQuery("Select US_EMail From Config_US_Users Where '" & MakeText(oFile.CreatedBy).Replace("'", "''") & "' LIKE US_Group + '%'", False, Nothing, False))
		End If
	End Function

	''' <summary>
	''' The subject is built from Q3815, Q3800, Q3000 and the action word, and the body is empty.
	''' Any exception is turned into a progress error and a False result instead of being rethrown.
	''' </summary>
	Public Shared Function SendMail(ByVal oDataBlock As clDataBlock, ByVal strRecipient As String, ByVal strAction As String, ByVal oProgress As clProgressCallback) As Boolean
		Try
			mdEMail.SendMail(mdEMail.CreateMail(strRecipient, Nothing, _TF("dalmeRia - {0} Die Meldung {1} - {2} wurde {3}.", oDataBlock("Q3815").ValueString, oDataBlock("Q3800").ValueString, oDataBlock("Q3000").ValueString, strAction), ""), Nothing, Nothing)
			Return True
		Catch ex As Exception
			oProgress.AddError(_TF("Beim Senden der Freigabebestätigung ist ein Fehler aufgetreten: {0}", ex.Message))
			Return False
		End Try
	End Function

	''' <summary>
	''' Checks run in order: an SMTP server must be configured (otherwise False with no message),
	''' the creator must have an address (otherwise False with an error), and then the user must
	''' confirm the notification.
	''' </summary>
	Public Shared Async Function CheckRequirementsAsync(ByVal oDataBlock As clDataBlock, ByVal txtMail As String, ByVal strAction As String, ByVal oFile As clFileTransmission, ByVal oProgress As clProgressCallback) As Task(Of Boolean)
		If String.IsNullOrEmpty(Settings.DBProps.GetDefaultSMTPSetting.Server) Then
			Return False
		End If

		If String.IsNullOrEmpty(clReportingFileAction.GetRecipient(oDataBlock, True, txtMail, oFile, oProgress)) Then
			oProgress.AddError(_T("Um einen Mail-Versand zu ermöglichen, muss eine gültige Mail-Adresse für den Benutzer hinterlegt werden."))
			Return False
		End If

		Dim part As clUserInteraction.clPart = New clUserInteraction.clPart("sendmail")
		part.Title = _TF("Datei {0}", strAction)
		part.Message = _T("Sollen der Ersteller und die Kontaktperson der Meldung benachrichtigt werden?")
		part.PartType = clUserInteraction.clPart.enInteractionPartType.SelectOption
		part.Options = {
		New KeyValuePair(Of String, String)(_T("E-Mail versenden"), _T("E-Mail versenden")),
		New KeyValuePair(Of String, String)(_T("Abbruch"), _T("Abbruch"))
	}.ToList()

		' A dialog result of Cancel returns False, which makes SendSubmissionMail skip every mail.
		If Await oProgress.ShowUserActionAsync(New clUserInteraction With {.Parts = {part}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}}) = Windows.Forms.DialogResult.Cancel Then
			Return False
		End If

		Return True
	End Function
End Class
