' Runs one print job's report stage: LoadAndRunReportWithErrorInfo resolves an optional select
' report through OnSelectReport, settles the output specifier and distribution-lock handling,
' determines the sender from the recipient's table, and builds moLetterRecipientsList from SQL
' address lookups. It then loads and runs the report under a dummy printer scope, and on success
' calls AfterLoadAndRunReport to translate and placeholder-fill subjects and body and to set the
' archive subject. The methods share state through ReportData, Report, Output, AddressUsage,
' mstrArchiveSubjectPrefix and the recipient list. Failures come back as a clReportRunResult with
' ErrorMessage, or are thrown as MimevelException when ThrowExceptions is set.
Imports System.Data.Common
Imports System.Text
Imports mimevel.common.Exceptions

Partial Public Class clPrintJob
	Inherits clManagedClassWithIdentifier

#Region " Nachbereitung Bericht "

	''' <summary>
	''' Returns Nothing when the report is not a select report, or when a variant was chosen by
	''' replacing ReportData; the caller then carries on with the current ReportData. Otherwise the
	''' result carries a message, a replacement main report or the optional-for-attachments flag,
	''' and the caller checks them in that order.
	''' </summary>
	Private Function OnSelectReport() As clSelectReportResult
		If ReportData.ReportType = mdReport.enReportType.enRT_SelectReport Then
			Dim oSelectReportReport As clSelectReportReport = New clSelectReportReport(
				Me.DataBlock, ReportData.Row, Me, Nothing, False,
				ReportData.ParameterCache)
			' An empty result set stops the job with a message instead of running any variant
			' selection.
			If oSelectReportReport.DataEmpty Then
				Trace("PrintReport", "Skip Report '" & ReportData.Name & "' due to empty result set", "")
				Return New clSelectReportResult() _
				With {
					.Message = _TF("Der Bericht '{0}' liefert keine Daten und wird daher nicht gedruckt!", ReportData.Name)
				}
			Else
				' A non-null report here replaces the main report; only when none comes back does
				' the variant lookup by language run.
				Dim oSelectReport As mdReport.IReport = oSelectReportReport.LoadAndRunReport()
				If oSelectReport IsNot Nothing Then
					'' Anderer Bericht wird als Hauptbericht erzeugt
					Return New clSelectReportResult() With {.SelectedReport = oSelectReport}
				Else
					' Locale is coalesced to DefaultLanguage, so a job without a locale selects by
					' the default language.
					Dim oSelectResult As clSelectReportReport.clSelectResult = oSelectReportReport.SelectReportData(Coalesce(Locale, DefaultLanguage))
					If oSelectResult.ReportData IsNot Nothing Then
						TraceInfo(String.Format("Variantenbericht hat den Bericht '{0}' ausgewählt", oSelectResult.ReportData.Key))
						' Replacing ReportData makes all later steps (output, archive, recipients,
						' loading) use the chosen variant; the method then falls through to Return
						' Nothing.
						ReportData = oSelectResult.ReportData
					ElseIf oSelectResult.IsOptionalForAttachments Then
						Trace("PrintReport", String.Format("Select Report '{0}' didn't find a result report to print", ReportData.Name), "")
						Return New clSelectReportResult() With {.IsOptionalForAttachments = True}
					Else
						' Neither a variant nor the optional flag was found, so a result with a _T
						' message is returned.
						Return New clSelectReportResult() With {
							.Message = _T("", Nothing)
						}
					End If

				End If
			End If
		End If

		Return Nothing
	End Function
	''' <summary>
	''' Asks the user whether a distribution lock on recipientAddress may be overridden. In
	''' console-only mode no dialog is shown and the answer is always False. A dialog result of 2000
	''' grants the override, and 1000 or any other value denies it.
	''' </summary>
	Public Function RequestAllowDistributionLockOverride(recipientAddress As clAddress) _
	As Boolean
		If Not ConsoleOnly Then
			Select Case ShowInfo(Nothing, _T("", Nothing), _TF("Der Empfänger {0} mit der Address-ID {1} hat eine Versandsperre", recipientAddress.Suchname, recipientAddress.Identifier.Key),
								Nothing, "Empfänger = " & Recipient.FullID & vbCrLf & "Empfänger AdressID = " & recipientAddress.Identifier.FullID, New String() {_T("", Nothing), _T("", Nothing)},
								garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Warning, False, -1, -1)

				Case 1000
					Return False
				Case 2000
					Return True
			End Select
		End If
		Return False
	End Function
	''' <summary>
	''' Translates strTextToTranslate through colToSearch keyed by language. Each later successful
	''' lookup overwrites the earlier one, so the priority is Locale, then recipient Language, then
	''' DefaultLanguage, as the region numbers state. If no key matches, the input text is returned
	''' unchanged. Example: entries {"de":"Rechnung","en":"Invoice"}, DefaultLanguage "de", Language
	''' "en", Locale coalescing to "de": step 3 gives Rechnung, step 2 gives Invoice, step 1 gives
	''' Rechnung again.
	''' </summary>
	Private Function GetTranslationText(colToSearch As Dictionary(Of String, String), strTextToTranslate As String) As String
		Dim defaultTranslation As String = MakeText(strTextToTranslate)
		#Region "3. = DefaultLanguage"
		If (colToSearch.TryGetValue(DefaultLanguage, defaultTranslation)) Then
			strTextToTranslate = defaultTranslation
		End If
		#End Region

		#Region "2. = Sprache der Empfängeradresse"
		If (colToSearch.TryGetValue(Coalesce(Language, DefaultLanguage), defaultTranslation)) Then
			strTextToTranslate = defaultTranslation
		End If
		#End Region

		#Region "1. = Locale"
		If (colToSearch.TryGetValue(Coalesce(Locale, DefaultLanguage), defaultTranslation)) Then
			strTextToTranslate = defaultTranslation
		End If
		#End Region
		Return strTextToTranslate
	End Function
	''' <summary>
	''' Post-processing after a successful run. Translation comes before placeholder filling so that
	''' placeholders inside the translated texts are filled too.
	''' </summary>
	Private Sub AfterLoadAndRunReport()


		' Fills the mColi18n dictionaries that the three translations below read from.
		Initi18nData()

		ReportData.ArchiveSubject = GetTranslationText(mColi18nArchivSubject, ReportData.ArchiveSubject)
		ReportData.EmailSubject = GetTranslationText(mColi18nArchivEmailSubject, ReportData.EmailSubject)
		ReportData.EmailBody = GetTranslationText(mColi18nArchivEMailBody, ReportData.EmailBody)


		''' Email Subject/Body placeholder must be re-filled
		Try
			' Placeholders are only filled for reports implementing IEmailReport. Name, pretty
			' file name and archive subject are always filled, while email subject, body and
			' attachment IDs are filled only when non-empty.
			If TypeOf Report Is mdReport.IEmailReport Then
			Dim rep As mdReport.IEmailReport = CType(Report, mdReport.IEmailReport)
			ReportData.Name = rep.FillPlaceholders(ReportData.Name)
			ReportData.ArchivePrettyFileName = rep.FillPlaceholders(ReportData.ArchivePrettyFileName)
			ReportData.ArchiveSubject = rep.FillPlaceholders(ReportData.ArchiveSubject)
			If Not String.IsNullOrEmpty(ReportData.EmailSubject) Then
				ReportData.EmailSubject = rep.FillPlaceholders(ReportData.EmailSubject)
			End If
			If Not String.IsNullOrEmpty(ReportData.EmailBody) Then
				ReportData.EmailBody = rep.FillPlaceholders(ReportData.EmailBody)
			End If
			If Not String.IsNullOrEmpty(ReportData.AttachmentReportIDs) Then
				ReportData.AttachmentReportIDs = rep.FillPlaceholders(ReportData.AttachmentReportIDs)
			End If

		End If
		Catch ex As Exception
			' Errors are logged and not rethrown, so a failing FillPlaceholders leaves the
			' remaining fields unfilled but the job still finishes.
			LogException("RunReport Exception in IEmailReport FillPlaceholders", ex)
		End Try

		Dim strArchiveBetreffFromReportData As String = ReportData.ArchiveSubject

		' A non-empty report archive subject replaces Archive.Subject, with the prefix in front.
		' Otherwise only the prefix is put in front of the existing subject. Example: prefix
		' "Nicht versandt: ", empty report subject, Archive.Subject "Brief" gives "Nicht versandt:
		' Brief".
		If Archive IsNot Nothing AndAlso IsNotEmpty(strArchiveBetreffFromReportData) Then
			Archive.Subject = mstrArchiveSubjectPrefix & strArchiveBetreffFromReportData
		Else
			If Archive IsNot Nothing AndAlso IsNotEmpty(mstrArchiveSubjectPrefix) Then
				Archive.Subject = mstrArchiveSubjectPrefix & Archive.Subject
			End If
		End If
	End Sub

	''' <summary>
	''' Main entry for producing the report of this job. Every exit (returns and exceptions) passes
	''' through the hourglass Using, so the hourglass is released on all paths. Success is an empty
	''' clReportRunResult and Status ends as enFinished.
	''' </summary>
	Friend Function LoadAndRunReportWithErrorInfo(
			oMassActionResultsContainer As IReportPrepareMassActionRun,
			ThrowExceptions As Boolean, oParameterCache As mdReport.ReportParameterCache
) As clReportRunResult

		Using _oSetHourglass As IDisposable = SetHourglass(Nothing)
			Try
				'Reprint aus Massenaktion
				If IsNotEmpty(MassActionRunID) AndAlso Output = WunschversandExport Then
					Dim oData As clRowData.clFieldData = RecipientAddress.GetFieldData("B0888", Nothing)
					' When the address field has no value, the database default shipping type is
					' compared instead; a value of 4 sets AllowDistributionLockOverride for this
					' reprint.
					If If(oData.ValueIntegerNullable, Settings.DBProps.DefaultDesiredShippingType) = 4 Then ' NurArchivieren
						Trace("PrintReport", "Print Report:AllowDistributionLockOverride = True, because RecipientAddress " & RecipientAddress.Identifier.Key & " AD_VersandArt is set to NurArchivieren", "")
						AllowDistributionLockOverride = True
					End If
				End If

				' The optional flag is checked before the message, so an optional attachment
				' report is never reported as an error.
				Dim oSelectReportResult As clSelectReportResult = Me.OnSelectReport()
				If oSelectReportResult IsNot Nothing Then
					If (oSelectReportResult.IsOptionalForAttachments) Then
						Return New clReportRunResult() With {.IsOptionalAttachment = True}
					ElseIf IsNotEmpty(oSelectReportResult.Message) Then
						Return New clReportRunResult() With {.ErrorMessage = oSelectReportResult.Message}
					Else
						If oSelectReportResult.SelectedReport IsNot Nothing Then
							Report = oSelectReportResult.SelectedReport
						End If
					End If
				End If

				' Output is defaulted before FixOutputSpecifier, so the fixed specifier is always
				' derived from a non-empty value.
				If String.IsNullOrEmpty(Output) Then
					Output = GetDefaultOutputSpecifier(Output)
					Trace("PrintReport", "Print Report Output was empty-> using '" & Output & "' from GetDefaultOutputSpecifier instead", "")
				End If

				Output = FixOutputSpecifier(Output)

				Trace("PrintReport", "Print Report '" & ReportData.Name & "' to '" & Output & "'", "")

				Dim oEmpfaengerID As clRowIdentifier = Me.Recipient

				#Region "Empfänger Adressverwendungsprüfung und zusätzliche oder ggf. alleinige ID-Ermittelung für den Archivdatensatz"

				' Collect reroutes the output to Aufbewahren and sets the prefix that
				' AfterLoadAndRunReport puts in front of the archive subject. Error always skips
				' in a mass action run, and in interactive runs skips unless the user grants the
				' override.
				If Versandsperre Then
					Select Case Settings.DBProps.DistributionLockAction
						Case enDistributionLockAction.Collect
							Output = Aufbewahren
							mstrArchiveSubjectPrefix = "Nicht versandt: "

						Case enDistributionLockAction.Error
							If IsNotEmpty(MassActionRunID) OrElse Not RequestAllowDistributionLockOverride(RecipientAddress) Then
								Trace("PrintReport", "Print Report: skipped, because RecipientAddress " & RecipientAddress.Identifier.Key & " AD_VersandSperre is set to True", "")
								' Marking the report data empty before returning keeps the skipped
								' report from being treated as having data.
								ReportData.SetDataEmpty()
								Return New clReportRunResult() With {.ErrorMessage = _TF("Es ist eine Versandsperre in der Adresse des Empfängers {0}(Addressdatensatz {1}) festgelegt. Der Bericht wird nicht gedruckt.",
									RecipientPerson.Key, RecipientAddress.Key)}
							End If

					End Select
				End If

				' Sender resolution depends on the recipient's table. Each branch also loads
				' related rows into DataBlock with GetRow, so the field reads further below (for
				' example 20000, 20999, 80999) can find them.
				If oEmpfaengerID IsNot Nothing AndAlso oEmpfaengerID.TableID.IsAnyOf("20", "80", "7D") Then
					Dim strMandant As String = Nothing
					#Region "Sender erst einmal empfängerabhängig determinieren"
					If oEmpfaengerID.TableID = "20" Then
						' For table 20, strMandant comes from field 20999 and is used as the owner
						' of the BN row; the same key is then loaded from KU under its default
						' owner.
						strMandant = DataBlock("20999").ValueStringNullable
						Dim strZV As String = DataBlock("20610").ValueStringNullable
						DataBlock.GetRow(New clRowIdentifier(strZV, strMandant, xtbl.BN.Table), False, False)
						DataBlock.GetRow(New clRowIdentifier(strZV, xtbl.KU.Table.DefaultOwner(), xtbl.KU.Table), False, False)
					ElseIf oEmpfaengerID.TableID = "80" Then
						strMandant = DataBlock("80999").ValueStringNullable
						Dim strKU As String = DataBlock("80000").ValueStringNullable
						DataBlock.GetRow(New clRowIdentifier(strKU, xtbl.KU.Table.DefaultOwner(), xtbl.KU.Table), False, False)
					ElseIf oEmpfaengerID.TableID = "7D" Then
						Dim oRID_KU As clRowIdentifier = Nothing

						' Reads the first event row joined to the participant given by field
						' 7D000. The join column name comes from the field map entry 7D67C, and
						' the first column supplies strMandant.
						Using oReader As IDataReader = DataBlock.ExecLayer.ExecuteDataReader("SELECT Top 1 VA_Produkt, VE_MgNr, VE_InteressentenID, VE_BeNr, VE_AddressID FROM crm_VA_Veranstaltungen " &
								"INNER JOIN crm_VE_VeranstaltungsTeilnehmer ON VA_ID = " & DataBlock.FieldMap.Item("7D67C").RealFieldName & " AND VA_Owner = VE_Owner " &
								"WHERE VE_ID = @VE_ID",
								New DbParameter() {DBLayer.NewParameter("@VE_ID", DataBlock("7D000").ValueString)},
								Nothing, True, True, -1, CommandBehavior.SequentialAccess)
							If oReader.Read() Then
								strMandant = MakeText(oReader.GetValue(0))
								Dim strKU As String = MakeText(oReader.GetValue(1))
								Dim strID As String = MakeText(oReader.GetValue(2))
								Dim strBE As String = MakeText(oReader.GetValue(3))
								Dim strAD As String = MakeText(oReader.GetValue(4))
								' The first non-empty ID wins, in the order KU, ID, BE, AD, so a
								' participant with both a KU and an AD number loads only the KU
								' row.
								If Not String.IsNullOrEmpty(strKU) Then
									oRID_KU = New clRowIdentifier(strKU, xtbl.KU.Table.DefaultOwner(), xtbl.KU.Table)
								ElseIf Not String.IsNullOrEmpty(strID) Then
									oRID_KU = New clRowIdentifier(strID, xtbl.ID.Table.DefaultOwner(), xtbl.ID.Table)
								ElseIf Not String.IsNullOrEmpty(strBE) Then
									oRID_KU = New clRowIdentifier(strBE, xtbl.BE.Table.DefaultOwner(), xtbl.BE.Table)
								ElseIf Not String.IsNullOrEmpty(strAD) Then
									oRID_KU = New clRowIdentifier(strAD, xtbl.AD.Table.DefaultOwner(), xtbl.AD.Table)
								End If
							End If
						End Using
						If oRID_KU IsNot Nothing Then
							DataBlock.GetRow(oRID_KU, False, False)
						End If
					End If

					#End Region

					' Without a strMandant no PR row is loaded and the sender stays unset, so the
					' UID fallback below applies.
					If Not String.IsNullOrEmpty(strMandant) Then
						DataBlock.GetRow(New clRowIdentifier(strMandant, strMandant, eAgentur.xtbl.PR.Table), False, False)
					End If
					If IsNotEmpty(strMandant) Then
						Me.Sender = New clRowIdentifier(strMandant, strMandant, "21")
					End If

				End If
				' Also covers recipients outside tables 20, 80 and 7D and a Sender left unset by
				' the branches above; a Sender set before this method is kept.
				If Me.Sender Is Nothing Then
					Me.Sender = New clRowIdentifier(Settings.DBProps.UID.Value, Settings.DBProps.UID.Value, "24")
				End If

				If LetterReason Is Nothing Then
					LetterReason = ReportData.LetterReason
				End If

				' An explicit AddressUsage takes precedence over the report's Adressverwendung.
				' The original value is kept separately because AddressUsage may be reset to 0
				' below, while the lock check of the Original entry still needs the original bit.
				OriginalRecipientAddressUsage = If(AddressUsage, ReportData.Adressverwendung)
				AddressUsage = OriginalRecipientAddressUsage


				If RecipientAddress IsNot Nothing Then ' RecipientID muss im Report gefüllt werden
					Dim strVertragnr As String = MakeText(DataBlock.GetFieldData("20000"))
					' With a contract number the product comes from field 20999, otherwise from
					' 80999 or, if that is empty, 21999.
					Dim strProdukt As String = If(IsNotEmpty(strVertragnr), MakeText(DataBlock.GetFieldData("20999")), Coalesce(MakeText(DataBlock.GetFieldData("80999")), MakeText(DataBlock.GetFieldData("21999"))))


					Dim parMap As mdFieldmap.TableMap.Entry = Nothing
					' Only parameters longer than two characters are mapped, using their first two
					' characters as table ID. Example: "7D12345" looks up "7D"; "7D" alone is not
					' looked up, so both product and contract number are cleared below.
					If MakeText(ReportData.Parameter).Length > 2 Then
						mdGlobals.TableMap.TryGetValue(ReportData.Parameter.Trim().Substring(0, 2), parMap)
					End If
					'' Reports are different !!!
					'' Some Produkt based reports are translating their parameter to contractID something like newsletter reports
					'' Some layouting reports are sending just the recipientID !! And must be handled like contract based.
					If parMap IsNot Nothing AndAlso parMap.TableID = "7D" Then
						' A 7D parameter keeps the product but drops the contract number. An
						' unknown table, or one not owned by a product, drops both, so the address
						' lookups below run without product or contract filters.
						strVertragnr = Nothing
						'' 7D direkt
					ElseIf parMap Is Nothing OrElse parMap.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt Then
						strProdukt = Nothing
						strVertragnr = Nothing
					End If


					' Asks the database function for an address with the given usage, product and
					' contract, excluding the recipient address itself; only the first row is used
					' as LetterRecipientAddress.
					Using oReader As IDataReader = DataBlock.ExecLayer.ExecuteDataReader("SELECT * FROM Agentur_AD_Adressen " &
							  "WHERE AD_ID = dbo.GetAdressIdWithDistributionLocked(@ID, @Verwendung, -1, @Produkt, @VertragsNr, 1) " &
							  "AND AD_ID != @ID",
									  New DbParameter() {DBLayer.NewParameter("@ID", RecipientAddress.Identifier.Key),
											DBLayer.NewParameter("@Verwendung", AddressUsage),
											DBLayer.NewParameter("@Produkt", If(strProdukt, DBNull.Value)),
											DBLayer.NewParameter("@VertragsNr", If(strVertragnr, DBNull.Value))},
									  Nothing, True, True, -1, CommandBehavior.SequentialAccess)
						If oReader.Read() Then
							LetterRecipientAddress = New clAddress(DataBlock, New clRowData(oReader))
						End If
					End Using

					If LetterRecipientAddress IsNot Nothing Then
						' When B0848 is filled, AddressUsage becomes 0 for the rest of the run. A
						' pre-letter entry is only added when the row status is 0 as well.
						If IsNotEmpty(LetterRecipientAddress.GetFieldData("B0848", Nothing).ValueStringNullable) Then
							AddressUsage = 0 'Postausgang
							If IsNotEmpty(LetterRecipientAddress.GetFieldData("B0848", Nothing).ValueStringNullable) AndAlso LetterRecipientAddress.Row.Status = 0 Then
								moLetterRecipientsList.Add(New clLetterRecipientInfo(LetterRecipientAddress, False,
											enLetterRecipientType.OriginalWithPreletter, _T("", Nothing), LetterRecipientAddress.GetFieldData("B0889", Nothing).ValueBoolean))
							End If
						End If
					End If

					' Without a pre-letter entry, exactly one Original entry is added for the
					' letter address, or for the recipient address when there is none. It is
					' flagged as locked when its Verwendung lacks the original usage bit.
					If moLetterRecipientsList.Find(Function(x) x.RecipientType = enLetterRecipientType.OriginalWithPreletter) Is Nothing Then
						Dim oTargetAddr As clAddress = If(LetterRecipientAddress, RecipientAddress)

						Dim bDistributionLocked As Boolean = Not IsBitSet(oTargetAddr.Verwendung, OriginalRecipientAddressUsage)
						moLetterRecipientsList.Add(New clLetterRecipientInfo(oTargetAddr, bDistributionLocked,
						enLetterRecipientType.Original, _T("", Nothing), oTargetAddr.GetFieldData("B0889", Nothing).ValueBoolean))
					End If

					' Repeats the lock handling for the case of a recipient address; in
					' interactive runs with the Error action the user may be asked again.
					If Versandsperre Then
						Select Case Settings.DBProps.DistributionLockAction
							Case enDistributionLockAction.Collect
								Output = Aufbewahren 'Order to Archive
								mstrArchiveSubjectPrefix = "Nicht versandt: "

							Case enDistributionLockAction.Error
								If IsNotEmpty(MassActionRunID) OrElse Not RequestAllowDistributionLockOverride(RecipientAddress) Then
									Trace("PrintReport", "Print Report: skipped, because RecipientAddress " & RecipientAddress.Identifier.Key & " AD_VersandSperre is set to True", "")
									ReportData.SetDataEmpty()
									Return New clReportRunResult() _
									With {
										.ErrorMessage = _TF("Es ist eine Versandsperre in der Adresse des Empfängers {0}(Addressdatensatz {1}) festgelegt. Der Bericht wird nicht gedruckt.", RecipientPerson.Key, RecipientAddress.Key)
									}
								End If

						End Select
					End If

					' Collects further addresses: the recipient address itself or its children,
					' whose option mask contains bit 1 << Adressverwendung and which have no
					' distribution lock. Example: Adressverwendung 3 tests mask 8.
					If Not RecipientAddress.Identifier.IsEmpty() Then
						Dim strAddressColumns As String = "AD_ID, AD_Owner, AD_ParentID, AD_Typ, AD_Link, AD_Produkt, AD_VertragsNr"
						Dim strSql As String = String.Empty

						strSql = "SELECT " & strAddressColumns & vbCrLf &
							"FROM Agentur_AD_Adressen " & vbCrLf &
							"INNER JOIN Agentur_TA_AdressTypen ON TA_ID = AD_Typ And TA_Owner = AD_Owner " & vbCrLf &
							"WHERE '" & Replace(RecipientAddress.Identifier.Key, "'", "''") & "' IN (AD_ParentID, AD_ID)" &
			" AND (IsNull(AD_VerwendungOption, 0) & " & (1 << ReportData.Adressverwendung) & ") != 0" &
			" AND AD_VersandSperre = 0"

						' Without a letter address the base filter is extended so that general,
						' share-level and contract-level address types must match the product and
						' contract. A contract-level or share-level dispatch address replaces the
						' filter with one matching only its own level; share level with an empty
						' product applies no type filter. Any other letter address type keeps the
						' base filter.
						Dim strAddressTypeJoin As String = "AND ((TA_AdresseFuerBeteiligung = 0 AND TA_AdresseFuerVertrag = 0) OR TA_AdresseAllgemein = 1) "
						If LetterRecipientAddress Is Nothing Then
							strAddressTypeJoin &= " AND " & vbCrLf &
								StrDup(7, vbTab) & "( " & vbCrLf &
								StrDup(8, vbTab) & "   (TA_AdresseFuerVertrag = 0     AND TA_AdresseFuerBeteiligung = 0 AND ISNULL(AD_Produkt,'') = '' AND ISNULL(AD_VertragsNr,'') = '') " & vbCrLf &
								StrDup(8, vbTab) & "OR (TA_AdresseFuerBeteiligung = 1 AND ISNULL(AD_Produkt,'') = N'" & Replace(strProdukt, "'", "''") & "' AND ISNULL(AD_VertragsNr,'') = '')" & vbCrLf &
								StrDup(8, vbTab) & "OR (TA_AdresseFuerVertrag = 1     AND ISNULL(AD_Produkt,'') = N'" & Replace(strProdukt, "'", "''") & "' AND IsNull(AD_VertragsNr, '') = '" & Replace(strVertragnr, "'", "''") & "')" & vbCrLf &
								StrDup(8, vbTab) & "OR (TA_AdresseAllgemein = 1       AND IsNull(AD_Produkt, '') = '' AND IsNull(AD_VertragsNr, '') = '')" & vbCrLf &
								StrDup(7, vbTab) & ")"
						ElseIf LetterRecipientAddress.Typ = clAddress.enAddressType.enDispatchAddressForContractLevel Then
							strAddressTypeJoin = " AND (AD_Produkt IS NOT NULL AND TA_AdresseFuerVertrag = 1 AND " _
								& "AD_Produkt = N'" & Replace(strProdukt, "'", "''") & "'" _
								& " AND IsNull(AD_VertragsNr, '') = '" & Replace(strVertragnr, "'", "''") & "')"
						ElseIf LetterRecipientAddress.Typ = clAddress.enAddressType.enDispatchAddressForShareLevel Then
							strAddressTypeJoin = If(IsNotEmpty(strProdukt), " AND (AD_Produkt IS NOT NULL AND TA_AdresseFuerBeteiligung = 1 AND AD_Produkt = N'" & Replace(strProdukt, "'", "''") & "')",
										""
									)
						End If

						strSql &= vbCrLf & strAddressTypeJoin

						' Deduplicates by B0895, falling back to the address's own key, so two
						' addresses that share a B0895 value yield only one Verteiler entry.
						Dim lstLoadedAddress As New List(Of String)
						For Each oLetterRecipientAddress As clAddress In clDataEngine.GetObjectsByKeyAndOwnerQuery(Of clAddress)(DataBlock, strSql, Nothing, Nothing)
							Dim strAdressID As String = Nothing
							strAdressID = Coalesce(MakeText(oLetterRecipientAddress.GetField("B0895", Nothing)), oLetterRecipientAddress.Identifier.Key)

							If Not lstLoadedAddress.Contains(strAdressID) Then
								lstLoadedAddress.Add(strAdressID)
								moLetterRecipientsList.Add(New clLetterRecipientInfo(oLetterRecipientAddress, True,
											enLetterRecipientType.Verteiler, _T("", Nothing), oLetterRecipientAddress.GetFieldData("B0889", Nothing).ValueBoolean))
							End If
						Next
					End If
				End If
				#End Region

				#Region "Info-Log über m-Adressen"

				Dim iLockedAddressCount As Integer = 0
				Dim s As New StringBuilder()
				' Errors while formatting are appended to the log text instead of aborting the
				' job.
				Try
					For Each oAddress As clLetterRecipientInfo In moLetterRecipientsList
						If oAddress.DistributionLocked Then iLockedAddressCount += 1
						s.AppendFormat("{4}    {0} AD_ID={1} Wasserzeichen={2} {3}", oAddress.RecipientType, oAddress.RecipientAddress.Identifier.Key, oAddress.CCWatermark, oAddress.DistributionLocked, vbCrLf)
					Next
				Catch ex As Exception
					s.Append(ex.Message)
				End Try
				TraceInfo("clPrintJob moLetterRecipientsList Count=" & moLetterRecipientsList.Count & " locked = " & iLockedAddressCount & s.ToString())
				#End Region

				' A parameter cache from the caller replaces the one in ReportData before the data
				' check and loading.
				If oParameterCache IsNot Nothing Then ReportData.ParameterCache = oParameterCache

				' The empty check uses the current AddressUsage, which may already be 0 because of
				' a pre-letter address.
				If ReportData.DataEmpty(AddressUsage) Then
					Trace("PrintReport", "Skip Report '" & ReportData.Name & "' due to empty result set", "")
					Return New clReportRunResult() With {.ErrorMessage = _TF("Der Bericht '{0}' liefert keine Daten und wird daher nicht gedruckt!", ReportData.Name)}
				End If

				If IsFlagSet(ReportData.ArchiveFlags, clReportData.enReportArchiveFlags.NeverArchive) Then ' Reports Archive DiasableReportArchiving
					ArchiveReport = False
				End If

				#Region "SetupArchiveAndDocumentNumber"

				' The archive and document number are set up before loading, so the Archive that
				' AfterLoadAndRunReport changes exists by then.
				SetupArchiveAndDocumentNumber(Nothing)

				#End Region

				' RecipientAddress and RecipientID are filled before report RUN.
				' (e.g. Anschrift Section can use it or make additional readings)
				Using oRestoreFormerPrinter = clDefaultPrinterManager.BeginDummyPrinter()

					' The report is loaded from the current ReportData, which may be the variant
					' chosen by OnSelectReport.
					Report = ReportData.LoadReport(Me, Nothing, oParameterCache)
					If oMassActionResultsContainer IsNot Nothing AndAlso TypeOf Report Is IReportPrepareMassActionRun Then
						DirectCast(Report, IReportPrepareMassActionRun).InitSingleInstance(oMassActionResultsContainer)
					End If

					' The status is set to loaded before the null check, so a failed load still
					' leaves enLoaded.
					Status = enPrintJobStatus.enLoaded

					If Report Is Nothing Then
						Trace("PrintReport", "Report '" & ReportData.Name & "' failed", "")
						If ThrowExceptions Then
							Throw New MimevelException("clPrintReport.LoadAndRunReport Der Bericht '" & ReportData.Name & "' konnte nicht geladen werden.")
						Else
							Return New clReportRunResult() With {.ErrorMessage = _TF("Der Bericht '{0}' konnte nicht erzeugt werden!", ReportData.Name)}
						End If
					End If

					' A printer override from Output is pushed into an ActiveReport only for
					' printer-prefixed outputs, never for EBriefVersandDruck outputs.
					If TypeOf (Report) Is clActiveReport Then
						If Me.Output.StartsWith(EBriefVersandDruck) Then
							' skip

						Else
							' Drucker-Override
							If Output.StartsWith(PrinterPrefix) Then
								Dim orpt As clActiveReport = Report

								orpt.Output = Output
							End If
						End If
					End If
					If String.IsNullOrEmpty(Me.ReportStationaryID) Then
						ReportStationaryID = ReportData.StationaryID
					End If
					' A found stationary report replaces ReportStationaryID with its key;
					' otherwise the ID stays as it is.
					Dim oRID_Stationary As clRowIdentifier = mdReport.GetStationaryReportIdFromReportID(DataBlock, ReportStationaryID)
					If oRID_Stationary IsNot Nothing Then ReportStationaryID = oRID_Stationary.Key Else oRID_Stationary = Nothing

					Dim bSuccess As Boolean = Report.RunReport()
					' PageCount is taken from the export metadata even when the run failed.
					PageCount = Report.DocumentExportMetaInformation.PageCount

					If Not bSuccess Then
						Trace("PrintReport", "Skip Report '" & ReportData.Name & "' something went wrong during run", "")
						Return New clReportRunResult() With {.ErrorMessage = _TF("Der Bericht '{0}' wurde nicht gedruckt!", ReportData.Name)}
					End If
				End Using

				' Runs only after a successful run and after the dummy printer scope has been
				' disposed.
				AfterLoadAndRunReport()

				Status = enPrintJobStatus.enFinished
				Return New clReportRunResult()
			Catch ex As Exception
				' With ThrowExceptions the exception is wrapped and rethrown. Otherwise it is
				' shown and returned as a message that includes the full exception text, with
				' "<unbekannt>" as the name when ReportData is Nothing.
				If ThrowExceptions Then
					Throw New MimevelException("clPrintReport.LoadAndRunReport Berichtserstellung fehlgeschlagen", ex)
				End If
				ShowError(ex, Nothing, True)
				Return New clReportRunResult() With {.ErrorMessage = _TF("Der Bericht '{0}' hat einen Fehler erzeugt!", If(ReportData Is Nothing, "<unbekannt>", ReportData.Name)) & vbCrLf & ex.ToString()}
			End Try
		End Using
	End Function

#End Region

End Class
