' Database patch steps for clDBPatches, each a private method that moves the schema, the field map
' or seed data forward. Many steps first check FieldMap, existing rows or SQL objects, so that a
' rerun changes nothing or skips the work. Row inserts build clRowData objects marked
' enPreparedForAdding, usually keyed from clCounter, and pass them in arrays to AddNewData_NoLog
' tagged with the patch name. Field map and schema changes run inside a clAlterTablesTransaction
' closed by Using, plain updates go through ExecLayer, and lookup seeding and user groups are
' handed to AddDefaultLookupListEntries and AddUserGroup.
Imports System.Data.Common

Partial Public Class clDBPatches


	''' <summary>
	''' Creates two lock groups in the HA table and links BE rows to them through new HI rows. BE
	''' rows where field 50804 is true get the first group, and rows where 50812 is true get the
	''' second.
	''' </summary>
	Private Sub Patch_1_24_02450()
		Dim NewData As New List(Of clRowData)

		Dim Gruppe As New clRowIdentifier("Carer_AccountingLock", xtbl.HA.Table)

		' Each round appends the text of i to the key built so far, so suffixes pile up instead of
		' replacing each other until CheckUniqueID accepts the key.
		Dim i = 1
		While Not DataEngine.CheckUniqueID(Gruppe)
			Gruppe.Key &= mdTypes.MakeText(i)
			i += 1
		End While

		Dim n = New clRowData(Gruppe)
		n.Status = clRowData.enRowStatus.enPreparedForAdding
		n.SetFieldData("2G803", "50", False)
		n.SetFieldData("2G800", "Abrechnung gesperrt", False)
		n.SetFieldData("2G801", "Standard Sperre für die Abrechnungssperre bei Vermittlern.", False)
		n.SetFieldData("2G802", 8192, False)

		' The group is stored after the loop has fixed its final key, so the HI rows built below
		' reference the key that was actually written.
		DataEngine.AddNewData_NoLog(New clRowData() {n}, True, "Patch_1.24.02450", Nothing)

		' Patch_1_24_0251 can delete this field, so the check keeps the step from filtering on a
		' column that no longer exists.
		If FieldMap.ContainsKey("50804") Then
			Dim sql = New clSQLQueryNew(xtbl.BE.Table, enSqlFlags.None)
			sql.Where.AddSimplePart("50804", True)
			For Each BE_Row In DataEngine.GetRowDataList(sql.GetSQL, Nothing, True, True)
				' Each HI row gets its own key from the 2F counter. It stores the BE key in 2F650
				' and the group key in 2F62G.
				Dim HI_Row = New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "2F"), xtbl.HI.Table))
				HI_Row.Status = clRowData.enRowStatus.enPreparedForAdding
				HI_Row.SetFieldData("2F650", BE_Row.Key, False)
				HI_Row.SetFieldData("2F62G", Gruppe.Key, False)
				NewData.Add(HI_Row)
			Next
		End If

		' Same steps as above for the second group, with its own uniqueness loop and group row.
		Dim Gruppe2 As New clRowIdentifier("Carer_PaymentLock", xtbl.HA.Table)

		i = 1
		While Not DataEngine.CheckUniqueID(Gruppe2)
			Gruppe2.Key &= mdTypes.MakeText(i)
			i += 1
		End While

		Dim n2 = New clRowData(Gruppe2)
		n2.Status = clRowData.enRowStatus.enPreparedForAdding
		n2.SetFieldData("2G803", "50", False)
		n2.SetFieldData("2G800", "Auszahlung gesperrt", False)
		n2.SetFieldData("2G801", "Standard Sperre für die Auszahlungssperre bei Vermittlern.", False)
		n2.SetFieldData("2G802", 4, False)

		DataEngine.AddNewData_NoLog(New clRowData() {n2}, True, "Patch_1.24.02450", Nothing)

		If FieldMap.ContainsKey("50812") Then
			Dim sql = New clSQLQueryNew(xtbl.BE.Table, enSqlFlags.None)
			sql.Where.AddSimplePart("50812", True)
			For Each BE_Row In DataEngine.GetRowDataList(sql.GetSQL, Nothing, True, True)
				Dim HI_Row = New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "2F"), xtbl.HI.Table))
				HI_Row.Status = clRowData.enRowStatus.enPreparedForAdding
				HI_Row.SetFieldData("2F650", BE_Row.Key, False)
				HI_Row.SetFieldData("2F62G", Gruppe2.Key, False)
				NewData.Add(HI_Row)
			Next
		End If

		' HI rows from both loops are written in one call after both groups exist. If neither
		' field exists, the array is empty.
		DataEngine.AddNewData_NoLog(NewData.ToArray, True, "Patch_1.24.02450", Nothing)

	End Sub

	''' <summary>
	''' Retires fields 50812 and 50804. If the BE table has no rows, they are deleted. Otherwise
	''' they are kept and their friendly name gets a prefix, so the stored data stays.
	''' </summary>
	Private Sub Patch_1_24_0251()

		Dim sql = New clSQLQueryNew(xtbl.BE.Table, enSqlFlags.None)
		sql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("50000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))

		Dim count = DataEngine.GetIntFromQuery(sql, False, Nothing)
		If count = 0 Then

			If FieldMap.ContainsKey("50812") Then

				' Each change opens its own data engine, data block and alter-tables transaction,
				' and the nested Using blocks dispose them in reverse order.
				Using DEngine As clDataEngine = mdGlobals.DataEngineFactory("DBPatch_1.24.0251")
					Using db As New clDataBlock(DEngine, New clCache, "DBPatch_1.24.0251")
						Using af As clDataEngine.clAlterTablesTransaction = DEngine.BeginAlterTables()
							af.DeleteFieldMapField("50812")
						End Using
					End Using
				End Using
			End If
			If FieldMap.ContainsKey("50804") Then

				Using DEngine As clDataEngine = mdGlobals.DataEngineFactory("DBPatch_1.24.0251")
					Using db As New clDataBlock(DEngine, New clCache, "DBPatch_1.24.0251")
						Using af As clDataEngine.clAlterTablesTransaction = DEngine.BeginAlterTables()
							af.DeleteFieldMapField("50804")
						End Using
					End Using
				End Using
			End If

		Else
			If FieldMap.ContainsKey("50812") Then

				If Not FieldMap("50812").FriendlyName.StartsWith("(Nicht mehr in Verwendung)") Then 'bei fehlversuchen mehrfaches anlegen verhindern
					Using DEngine As clDataEngine = mdGlobals.DataEngineFactory("DBPatch_1.24.0251")
						Using db As New clDataBlock(DEngine, New clCache, "DBPatch_1.24.0251")
							Using af As clDataEngine.clAlterTablesTransaction = DEngine.BeginAlterTables()
								' A field named X becomes "(Nicht mehr in Verwendung) X"; the
								' StartsWith test above stops a rerun from adding the prefix
								' twice.
								af.ChangeFieldmapField("50812", $"(Nicht mehr in Verwendung) {FieldMap.Item("50812").FriendlyName}", "", "", "", -1, "", "", "", Nothing, True, Nothing, Nothing)
							End Using
						End Using
					End Using
				End If
			End If

			If FieldMap.ContainsKey("50804") Then

				If Not FieldMap.Item("50804").FriendlyName.StartsWith("(Nicht mehr in Verwendung)") Then 'bei fehlversuchen mehrfaches anlegen verhindern
					Using DEngine As clDataEngine = mdGlobals.DataEngineFactory("DBPatch_1.24.0251")
						Using db As New clDataBlock(DEngine, New clCache, "DBPatch_1.24.0251")
							Using af As clDataEngine.clAlterTablesTransaction = DEngine.BeginAlterTables()
								af.ChangeFieldmapField("50804", $"(Nicht mehr in Verwendung) {FieldMap.Item("50804").FriendlyName}", "", "", "", -1, "", "", "", Nothing, True, Nothing, Nothing)
							End Using
						End Using
					End Using
				End If
			End If
		End If
	End Sub

	Private Sub Patch_1_25_0222_02()
		' Both field changes share one alter-tables transaction opened on the shared DataEngine,
		' not on a separate engine from the factory.
		Using af As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables()
			If FieldMap.ContainsKey("21852") Then
				af.ChangeFieldmapField(af, "21852", "", "", "", "", 10, "", "")
			End If

			If FieldMap.ContainsKey("21853") Then
				af.ChangeFieldmapField(af, "21853", "", "", "", "", 10, "", "")
			End If
		End Using
	End Sub

	Private Sub Patch_1_25_0224()
		AddDefaultLookupListEntries("TableNames")
	End Sub

	Private Sub Patch_1_25_0225()
		AddDefaultLookupListEntries("CreditType")
	End Sub


	Private Sub Patch_1_25_0234_02()

		' The stored scripts run only on SQL Server; on any other database layer this patch does
		' nothing.
		If mdGlobals.DBLayer.SQLServer Then
			DataEngine.ExecuteStoredSQL("FormatNumberSQLEx", False)
			DataEngine.ExecuteStoredSQL("FormatNumberEx", True)
			DataEngine.ExecuteStoredSQL("FormatNumberGerman", True)
		End If
	End Sub

	Private Sub Patch_1_25_0257()
		AddUserGroup("SysNotification-SyncUploadLocalFileNotFound-Users", "Systembenachrichtigungsgruppe für nicht gefunden Dateien beim Sync", "1.25.0257")
	End Sub

	Private Sub Patch_1_25_0258()
		AddDefaultLookupListEntries("ContentSystemType")
	End Sub

	Private Sub Patch_1_25_0259()
		AddDefaultLookupListEntries("MeldungsEmpfaenger")
	End Sub

	Private Sub Patch_1_25_0261()
		' The COUNT(*) result is read as a Boolean, so any existing job with this script module
		' skips creation and a rerun adds no second job.
		If Not DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Config_BJ_BatchJobs WHERE BJ_ScriptModule = 'Aktualisierung_von_Tickets'", False, Nothing) Then
			Dim newTrigger As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "9D"), xtbl.BJ.Table))
			newTrigger.Status = clRowData.enRowStatus.enPreparedForAdding
			newTrigger.SetFieldData("9D800", "Aktualisierung_von_Tickets", False)
			newTrigger.SetFieldData("9D803", New Date(1900, 1, 1, 4, 0, 0), False)
			newTrigger.SetFieldData("9D809", 0, False)

			DataEngine.AddNewData_NoLog(New clRowData() {newTrigger}, True, "Patch 1.25.0261", Nothing)

		End If

	End Sub

	Private Sub Patch_1_25_0266()
		AddDefaultLookupListEntries("CMS_Keys_product")
	End Sub

	Private Sub Patch_1_25_0271()
		AddDefaultLookupListEntries("Locale")
	End Sub

	Private Sub Patch_1_25_0271_02()
		' The field is deleted only when its real column name is WL_Format, so a different field
		' with this number is left alone.
		If mdGlobals.FieldMap.ContainsKey("45817") Then
			If mdGlobals.FieldMap.Item("45817").RealFieldName = "WL_Format" Then
				Using af As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables()
					af.DeleteFieldMapField("45817")
				End Using
			End If
		End If
	End Sub

	Private Sub Patch_1_25_0271_03()
		' Queries SQL Server's sys.columns for an IA_ConstructionYear column with a date or time
		' type. The column is converted to int only when such a column is found and the IA table
		' has no rows, because dropping and re-adding the column discards its values.
		If mdGlobals.FieldMap.ContainsKey("L0814") AndAlso DataEngine.GetIntFromQuery("SELECT count(*) 
												FROM sys.columns c
												JOIN sys.tables t on t.object_id = c.object_id
												WHERE c.name = 'IA_ConstructionYear'
													AND type_name(user_type_id) in ('date', 'datetimeoffset', 'datetime2', 'smalldatetime', 'datetime', 'time')", False, Nothing) > 0 Then
			Dim sql = New clSQLQueryNew(xtbl.IA.Table, enSqlFlags.None)
			sql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("L0000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
			Dim count = DataEngine.GetIntFromQuery(sql, False, Nothing)
			If count = 0 Then
				ExecLayer.Execute("ALTER TABLE Immo_IA_ImmoAsset DROP COLUMN IA_ConstructionYear", True, -1, True)
				ExecLayer.Execute("ALTER TABLE Immo_IA_ImmoAsset ADD IA_ConstructionYear [int]  NULL ", True, -1, True)
				' The field map entry is changed only when it does not already report enInt, so a
				' rerun after a partial run does not repeat the change.
				If mdGlobals.FieldMap("L0814").FieldType <> mdFieldmap.enFieldType.enInt Then

					Using af As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables()

						af.ChangeFieldmapField("L0814", "", "", "", "", 2, "", "", "", Nothing, True, Nothing, Nothing)
					End Using
				End If

			Else
				mdTools.ShowHint(_T("", Nothing))
			End If
		End If
	End Sub

	Private Sub Patch_1_25_0273()
		Dim NewData As New List(Of clRowData)
		' Selects each owner in Fonds_SS_SollStates that has no row with SS_ID 8 yet. The Nothing
		' check below covers a query that returns no array.
		Dim Owners As Object(,) = DataEngine.GetListFromQuery("SELECT DISTINCT SS_Owner FROM Fonds_SS_SollStates WHERE SS_Owner NOT IN (SELECT DISTINCT SS_Owner FROM Fonds_SS_SollStates WHERE SS_ID = 8)", False, False, Nothing, True, -1)
		If Owners IsNot Nothing Then
			' For Each over a two-dimensional array visits every cell; with one selected column,
			' that is one owner per result row.
			For Each SID As Object In Owners
				' The identifier pairs ID 8 with the owner under table code 67, so each new row
				' fills the gap the query found for that owner.
				Dim hezRow = New clRowData(New clRowIdentifier(8, SID, "67"))
				hezRow.Status = clRowData.enRowStatus.enPreparedForAdding
				hezRow.SetFieldData("67001", "abgelehnt", False)
				hezRow.SetFieldData("67900", True, False)

				NewData.Add(hezRow)
			Next
		End If
		' Nothing is written when every owner already has its ID 8 row.
		If NewData.Count > 0 Then
			DataEngine.AddNewData_NoLog(NewData.ToArray(), True, "Patch_1.25.0273", Nothing)
		End If
	End Sub

	Private Sub Patch_1_25_0275()
		AddDefaultLookupListEntries("SigningTargets")
	End Sub

	Private Sub Patch_1_25_0276()
		' The table is renamed only when the old name exists and the new one does not, so a rerun
		' or an already renamed database is skipped.
		If DataEngine.CheckSQLObjectExists("Agentur_UL_UserLogins") AndAlso Not (DataEngine.CheckSQLObjectExists("Agentur_UL_UserLoginLog")) Then
			mdGlobals.DBLayer.RenameDbTable("Agentur_UL_UserLogins", "Agentur_UL_UserLoginLog")

			' The field map rows and the in-memory TableMap entry 44 are then pointed at the new
			' name, so later work in the same run uses the renamed table.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_TableName = 'Agentur_UL_UserLoginLog', FL_Changed = 1 WHERE FL_TableName = 'Agentur_UL_UserLogins'", True, -1, True)

			mdGlobals.TableMap("44").SQLTableName = "Agentur_UL_UserLoginLog"
		End If
	End Sub

	Private Sub Patch_1_26_0268_02()
		AddDefaultLookupListEntries("MeldungsEmpfaenger")
		AddDefaultLookupListEntries("AIFMDSubAssetType")
		AddDefaultLookupListEntries("AIFMDSubAssetTurnover")
	End Sub

	Private Sub Patch_1_26_0274()
		If FieldMap.ContainsKey("Q4001") Then
			' Changes field Q4001 only while its type is still enInt, so the patch runs once.
			If FieldMap.Item("Q4001").FieldType = mdFieldmap.enFieldType.enInt Then
				Using af = DataEngine.BeginAlterTables()
					af.ChangeFieldmapField(af, "Q4001", "", "", "", "", 1, "", "")
				End Using
			End If
		End If
	End Sub

	Private Sub Patch_1_26_0279()
		AddDefaultLookupListEntries("DMSTyp", {"Beschluss", "Wirtschaftsabschluss"})
	End Sub

	Private Sub Patch_1_26_0280()
		If FieldMap.ContainsKey("Q3815") Then
			' The new value is bound as a parameter and the old value ESMA is written inline. Rows
			' that already hold ESMA_DE are not matched again.
			ExecLayer.ExecuteWithParameters("UPDATE AIFM_MK_MeldungsKopf SET MK_Empfaenger = @ESMA_DE, MK_Changed = 1 WHERE MK_Empfaenger = 'ESMA'",
												New DbParameter() {mdGlobals.DBLayer.NewParameter("ESMA_DE", "ESMA_DE")}, True, 0)
		End If
	End Sub

	Private Sub Patch_1_26_0281()

		If FieldMap.ContainsKey("7U930") Then
			FieldMap("7U930").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Function DBPatch_1_26_0281_NeedsPatch() As Boolean
		' Returns True while the stored parameters of field 7U930 differ from what
		' GetDefaultParameters gives.
		Return FieldMap("7U930").Parameters <> FieldMap("7U930").GetDefaultParameters
	End Function

	Private Sub Patch_1_26_0283()
		AddDefaultLookupListEntries("LegalForm")
	End Sub

	Private Sub Patch_1_26_0284()
		AddDefaultLookupListEntries("WS_FrontendURL")
	End Sub

	Private Sub Patch_1_26_0287()
		' Both texts go through mdDeEncode.Encode so they compare with the stored encoded form.
		' The match on the old text means only an unchanged description is replaced; the two texts
		' differ only in the word after MatchStrength.
		ExecLayer.ExecuteWithParameters(
			"UPDATE crm_LG_LookupGruppen SET LG_Changed = 1, LG_Desc = @NewDesc WHERE LG_Group = 'WS_WorldCheckOne' AND LG_Desc = @OldDesc",
			New DbParameter() {mdGlobals.DBLayer.NewParameter("NewDesc", mdDeEncode.Encode("MatchStrength beschreibt die Stärke des Matches:" & vbNewLine &
		"WEAK, MEDIUM, STRONG, EXACT" & vbNewLine &
		"RequestTimeout ist die Anzahl der Millisekunden zwischen den Requests beim Massenlauf. Sollte > 300 sein. Default bei 0 ist 333.")),
			mdGlobals.DBLayer.NewParameter("OldDesc", mdDeEncode.Encode("MatchStrength beischreibt die Stärke des Matches:" & vbNewLine &
		"WEAK, MEDIUM, STRONG, EXACT" & vbNewLine &
		"RequestTimeout ist die Anzahl der Millisekunden zwischen den Requests beim Massenlauf. Sollte > 300 sein. Default bei 0 ist 333."))}, True, 0)
	End Sub

	Private Sub Patch_1_26_0288()
		If FieldMap.ContainsKey("7U814") Then
			FieldMap("7U814").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_26_0290_SMTP_SETTINGS()
		' SMTP values move from config_PM_Parameters into the SMTPSettings XML only while that
		' setting is empty, so settings already made are not overwritten.
		If mdTools.IsEmpty(mdGlobals.Settings.DBProps.SMTPSettings.StringValue) Then
			Dim From As String = mdDeEncode.Decode(DataEngine.GetStrFromQuery("SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = N'SMTPFromAddress'", False, Nothing))
			Dim Host As String = mdDeEncode.Decode(DataEngine.GetStrFromQuery("SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = N'SMTPServer'", False, Nothing))
			Dim User As String = mdDeEncode.Decode(DataEngine.GetStrFromQuery("SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = N'SMTPUsername'", False, Nothing))
			Dim Password As String = mdDeEncode.Decode(DataEngine.GetStrFromQuery("SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = N'SMTPPassword'", False, Nothing))
			If mdTools.IsNotEmpty(Password) Then
				Try
					' A password with this prefix has the prefix removed and the rest decrypted.
					' If decryption throws, the exception is logged and Password keeps the stored
					' prefixed text, which is then written below.
					If Password.StartsWith("°$:") Then Password = clCryptoAPI.DecryptSavedPasswordAes(Password.Substring("°$:".Length))
				Catch ex As Exception
					mdLogger.LogException("Patch_1.26.0290_SMTP_SETTINGS", ex)
				End Try
			End If
			' All four values go into the default entry of a new clSMTPSettings, which is
			' serialized to XML and stored in one assignment.
			Dim Settings = New clSettings.clSMTPSettings()
			Settings.GetDefaultSetting.From = From
			Settings.GetDefaultSetting.Server = Host
			Settings.GetDefaultSetting.Username = User
			Settings.GetDefaultSetting.Password = Password

			mdGlobals.Settings.DBProps.SMTPSettings.StringValue = Settings.ToXML()
		End If
	End Sub

	Private Sub Patch_1_26_0292()

		' Seeds Locale lookup entries for the Frontdesk look from the languages used in AD
		' addresses. Any exception is logged and ends the rest of the patch, including entries not
		' yet written.
		If FieldMap.ContainsKey("B0606") Then
			Try
				Using DEngine As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.26.0292")
					Dim locales = New List(Of Tuple(Of String, String))

					Dim sqlAT = New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
					sqlAT.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B0808", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
					sqlAT.Where.AddSimplePart("B0808", "AT")
					sqlAT.Where.AddSimplePart("B0606", "de", mdPublicEnums.enClause_Operator.Clause_Equals)

					' de-AT is added only when at least one AD row has country AT and language de.
					If DEngine.GetBoolFromQuery(sqlAT, False, Nothing) Then
						locales.Add(New Tuple(Of String, String)("de-AT", "Deutsch (Österreich)"))
					End If

					Dim sql = New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
					sql.Fields.Add("B0606")
					' Languages de and empty are excluded, and GroupBy returns each remaining code
					' once.
					sql.Where.AddSimplePart(mdGlobals.FieldMap.Item("B0606"), "de", mdPublicEnums.enClause_Operator.Clause_NotEqual)
					sql.Where.AddSimplePart(mdGlobals.FieldMap.Item("B0606"), "", enClause_Operator.Clause_NotEqual)
					sql.GroupBy.Add("B0606")
					For Each SprachRow In DEngine.GetListNew(sql).Rows
						Dim Sprache = SprachRow.FieldData("B0606", Nothing).ValueString.ToLower
						' The code is lowercased and doubled, so en gives en-EN. The CultureInfo
						' constructor can throw on a name it does not know, which ends the patch
						' in the Catch below.
						Dim LangName As String = $"{Sprache}-{Sprache.ToUpper}"
						Dim culture = New System.Globalization.CultureInfo(LangName)
						If Not locales.Exists(Function(l) l.Item1 = LangName) Then
							locales.Add(New Tuple(Of String, String)(LangName, culture.DisplayName))
						End If
					Next
					If locales.Count > 0 Then
						Dim newData As New List(Of clRowData)
						For Each locale In locales
							' Counts lookup rows with this key, the group Locale and the look
							' Frontdesk; a nonzero count means the entry exists and is skipped.
							Dim existsSQL = New clSQLQueryNew(xtbl.LL.Table, enSqlFlags.None)
							existsSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("73801", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
							existsSQL.Where.AddSimplePart("73801", locale.Item1)
							existsSQL.Where.AddSimplePart("73679", "Locale")
							existsSQL.Where.AddSimplePart("73806", "Frontdesk")

							If Not DEngine.GetBoolFromQuery(existsSQL, False, Nothing) Then
								' The identifier pairs the 73 counter value with the database UID
								' setting under table code 73.
								Dim lcid = New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "73"), mdGlobals.Settings.DBProps.UID.Value, "73")
								Dim dLocale = New clRowData(lcid)
								dLocale.Status = clRowData.enRowStatus.enPreparedForAdding
								dLocale.SetFieldData("73801", locale.Item1, False) 'Key
								dLocale.SetFieldData("73802", locale.Item2, False) 'Caption
								dLocale.SetFieldData("73679", "Locale", False)
								dLocale.SetFieldData("73806", "Frontdesk", False) 'Look
								dLocale.SetFieldData("73804", True, False) 'System
								newData.Add(dLocale)
							End If
						Next
						If newData.Count > 0 Then
							DEngine.AddNewData_NoLog(newData.ToArray, True, "Patch_1.26.0292", Nothing)
						End If

					End If
				End Using
			Catch ex As Exception
				mdLogger.LogException("Patch_1.26.0292", ex)
			End Try
		End If

	End Sub

	Private Sub Patch_1_26_0293()
		If FieldMap.ContainsKey("B0606") Then
			' Fills AD_Locale from AD_Sprache and AD_Land for rows whose locale is empty and whose
			' language is set; for example fr becomes fr-FR. Updated rows no longer match the
			' filter, so a rerun only touches rows that are still empty. The value 10000 is passed
			' to ExecuteBatchedUpdates.
			Me.ExecuteBatchedUpdates("Agentur_AD_Adressen", "AD_Changed = 1, AD_Locale = CASE WHEN AD_Sprache = 'de' AND AD_Land = 'AT' THEN 'de-AT'
																			WHEN AD_Sprache = 'de' AND AD_Land = 'CH' THEN 'de-AT'
																			WHEN AD_Sprache = 'de' THEN 'de-DE'
																			WHEN AD_Sprache = 'en' THEN 'en-US'
																			ELSE AD_Sprache + '-' + Upper(AD_Sprache)
																	END", "IsNull(AD_Locale, '') = '' AND IsNull(AD_Sprache, '') != ''", 10000)
		End If
	End Sub

	Private Sub Patch1_26_0295()
		AddDefaultLookupListEntries("Locale", {"de-DE", "en-US"})
	End Sub


End Class
