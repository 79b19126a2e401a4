' Pre-release patches for the data model, each applied by one private method. Most patches run SQL
' through ExecLayer, change the database schema through DBLayer or DataEngine, or seed lookup
' entries via AddDefaultLookupListEntries. When a table or column is renamed, the matching
' Config_FL_Fieldmap rows and the cached TableMap or FieldMap entry are also updated, so
' configuration and database agree. Some patches have a paired PreReleasePatchCondition function
' that returns a Boolean gate. Most patches catch their own exceptions and log them or show them
' rather than rethrowing.
Imports System.Data.Common
Imports System.Text

Partial Public Class clDBPatches
	Inherits Object

	'Hier kommen Patches rein, die vor Veröffentlichung der neuen Version eingespielt werden müssen.
	'es handelt sich hierbei um Änderungen an dem Datenmodell, die eine Migration von Daten erfordern.

	Private Sub PreReleasePatch_1_1_73__10_Renamed()
		' The rename only runs when the table is registered and still has a different SQL name, so
		' running the patch a second time changes nothing.
		Dim sNewTableName = "Agentur_CU_Currency"
		If TableMap.ContainsKey(xtbl.CU.TableID) AndAlso TableMap.Item(xtbl.CU.TableID).SQLTableName <> sNewTableName Then
			Try
				' The physical rename comes first. If it throws, both Fieldmap updates and the
				' cache update are skipped, so the configuration keeps pointing at the old, still
				' existing name.
				mdGlobals.DBLayer.RenameDbTable(TableMap.Item(xtbl.CU.TableID).SQLTableName, sNewTableName)

				' Every field-map row that belongs to this table ID is pointed at the new SQL
				' table name.
				Dim sSql = $"UPDATE Config_FL_Fieldmap SET FL_TableName = '{sNewTableName}' WHERE FL_TableID = '{xtbl.CU.TableID}'"
				ExecLayer.Execute(sSql, True, -1, True)

				sSql = "UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Owner' WHERE FL_FieldID = '64999'"
				ExecLayer.Execute(sSql, True, -1, True)

				' The cached table name is changed last, only after the rename and both SQL
				' updates have succeeded.
				TableMap.Item(xtbl.CU.TableID).SQLTableName = sNewTableName
			Catch ex As Exception
				mdLogger.LogException($"clDBPatches.WKUmstellung", ex)
			End Try
		End If
	End Sub
	''' <summary>
	''' Negates the Boolean result of a count over Datafeed rows whose DF_Source matches
	''' 'ProductWK|'. The same test gates 1_1_66 and, combined with a table check, 1_1_67.
	''' </summary>
	Private Function PreReleasePatchCondition_1_1_65() As Boolean
		Return Not DataEngine.GetBoolFromQuery($"SELECT COUNT(*) FROM Agentur_DF_Datafeed WHERE DF_Source LIKE 'ProductWK|'", False, Nothing)
	End Function
	Private Sub PreReleasePatch_1_1_65()
		Try
			Const sPatchName = "Patch_1.01.0065"
			' No fields or conditions are added, so every row of the table is loaded.
			Dim q As New clSQLQueryNew(xtbl.CU.Table, enSqlFlags.None)
			Dim cus = DataEngine.GetRowDataList(q.GetSQL(), Nothing, True, True)
			' Records each Key already handled. The value is the re-added row, or Nothing when
			' CheckUniqueID rejected it. Example: two loaded rows with the same key are handled as
			' follows: the first is processed and the second is skipped at the ContainsKey test.
			Dim twosomeFound As New Dictionary(Of String, clRowData)
			For Each cu In cus
				If twosomeFound.ContainsKey(cu.Key) Then
					Continue For
				End If

				' The default owner is set before the uniqueness check and before the row is
				' re-added, so both work on the row with its new owner.
				cu.Owner = xtbl.CU.Table.DefaultOwner()
				If DataEngine.CheckUniqueID(cu.Identifier) Then
					' The status, a MinValue replication date and the Changed flag make
					' AddNewData_NoLog take the row as a new, unreplicated record under the patch
					' name.
					cu.Status = clRowData.enRowStatus.enPreparedForAdding
					cu.ReplicationDate = Date.MinValue
					cu.Changed = True
					DataEngine.AddNewData_NoLog(New clRowData() {cu}, True, sPatchName, Nothing)
					twosomeFound.Add(cu.Key, cu)
				Else
					twosomeFound.Add(cu.Key, Nothing)
				End If
			Next
		Catch ex As Exception
			mdLogger.LogException($"clDBPatches.WKUmstellung", ex)
		End Try
	End Sub
	Private Function PreReleasePatchCondition_1_1_66() As Boolean
		Return Not DataEngine.GetBoolFromQuery($"SELECT COUNT(*) FROM Agentur_DF_Datafeed WHERE DF_Source LIKE 'ProductWK|'", False, Nothing)
	End Function
	Private Sub PreReleasePatch_1_1_66()
		Const sWkSourceField = "ExchangeRateSource"
		Dim sPatchName = "Patch_1.01.0066"
		' Selects the distinct owner values of xtbl.WK.Table. Each value drives one iteration of
		' the migration loop below.
		Dim q As New clSQLQueryNew(xtbl.WK.Table, enSqlFlags.None)
		q.Fields.Add(xtbl.WK.Owner)
		q.Distinct = True

		'########################################################################################
		Dim nInsertSort = 49
		Dim qll As New clSQLQueryNew(xtbl.LL.Table, enSqlFlags.None)
		qll.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.LL.Sort, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, ""))
		qll.Where.AddSimplePart(xtbl.LL.Group, sWkSourceField)
		' The sort for new lookup entries starts after the highest existing Sort in the group, but
		' never below 50. Example: a maximum of 12 gives Max(49,12)+1 = 50; a maximum of 60 gives
		' 61.
		nInsertSort = Math.Max(nInsertSort, DataEngine.GetIntFromQuery(qll, False, Nothing)) + 1
		'########################################################################################

		' Fehler in Liste werfen (Wechselkursimport wurde mehrfach für den selben Kurs ausgeführt)
		Dim lstSkipped As New List(Of String)
		Dim newExchangeRates As New List(Of clRowData)
		Dim owners = DataEngine.GetListFromQuery(q.GetSQL(), False, False, Nothing, True, -1)
		Try
			If owners IsNot Nothing Then
				For Each owner In owners
					Dim prQuery As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
					' Each owner value is used both as the ID and as the owner of the row
					' identifier that looks up the product row.
					prQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(owner, owner, xtbl.PR.TableID)))
					Dim pr = DataEngine.GetRowDataFromQuery(prQuery, Nothing)
					' The source key is one per product. Example: owner "ABC" gives
					' "ProductWK|ABC", which is used as the lookup Key and as DF_Source.
					Dim sWkSource = $"ProductWK|{pr.Owner}"

					' Wechselkursquelle in Lookup anlegen
					Dim qProductWK As New clSQLQueryNew(xtbl.LL.Table, enSqlFlags.None)
					qProductWK.Where.AddSimplePart(xtbl.LL.Group, sWkSourceField)
					qProductWK.Where.AddSimplePart(xtbl.LL.Key, sWkSource)
					Dim productWK = DataEngine.GetRowDataFromQuery(qProductWK, Nothing)
					' An existing lookup entry for the source is reused. Only a newly created
					' entry advances nInsertSort, so sort values stay consecutive.
					If productWK = Nothing Then
						' The new lookup row takes its ID from the table counter and its owner
						' from the database UID setting.
						productWK = New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, xtbl.LL.TableID), mdGlobals.Settings.DBProps.UID.Value, xtbl.LL.TableID))
						productWK.Status = clRowData.enRowStatus.enPreparedForAdding
						productWK.SetFieldData(xtbl.LL.Group, sWkSourceField, False)
						productWK.SetFieldData(xtbl.LL.Key, sWkSource, False)
						' The caption uses the product's long name and falls back to the owner
						' when that name is empty.
						productWK.SetFieldData(xtbl.LL.Caption, $"Alte Wechselkurse {Coalesce(pr.FieldData(xtbl.PR.NameLang, Nothing).ValueString, pr.Owner)}", False)
						productWK.SetFieldData(xtbl.LL.Sort, nInsertSort, False)

						'########################################################################################
						DataEngine.AddNewData_NoLog(New clRowData() {productWK}, True, sPatchName, Nothing)
						'########################################################################################

						nInsertSort += 1
					End If

					' Wechselkurse bestimmen und in Liste der neuen Wechselkurse anfügen
					If mdGlobals.FieldMap.ContainsKey("21664") Then
						' The product's currency becomes the base unit (DF_Unit) of every rate
						' migrated for this product. The rate migration and the product update
						' both run only when the field-map check above passes.
						Dim sWkQuelleB As String = pr.FieldData(xtbl.PR.Currency, Nothing).ValueString
						Dim wkQuery As New clSQLQueryNew(xtbl.WK.Table, enSqlFlags.None)
						wkQuery.Where.AddSimplePart(xtbl.WK.Owner, pr.Owner)
						' Rates are ordered by currency and then by date, so new rows are created
						' grouped per currency in chronological order.
						wkQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.WK.Currency, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
						wkQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.WK.Date, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
						Dim sWkImportB As String = ""
						Dim wkDatas = DataEngine.GetRowDataList(wkQuery.GetSQL(), Nothing, True, True)
						If wkDatas Is Nothing Then
							' Dann gab es noch keine Wechselkurse -> ok!
						Else
							For Each wk In wkDatas
								' Used only in the skip log. Example: base "EUR" and rate currency
								' "USD" give "EUR_USD".
								sWkImportB = $"{sWkQuelleB}_{wk.FieldData(xtbl.WK.Currency, Nothing).ValueString}"

								' Prüfen ob Wechselkurs bereits importiert wurde
								' Wenn ja, gab es ab jetzt nur mehr den Fall: Fehler beim Import von Wechselkursen => Fehler in Liste sammeln
								Dim dfQuery As New clSQLQueryNew(xtbl.DF.Table, enSqlFlags.None)
								' A rate counts as already imported when a Datafeed row exists
								' with the same source, date, base unit and target unit. Only such
								' matches go to lstSkipped.
								dfQuery.Where.AddSimplePart(xtbl.DF.Source, sWkSource)
								dfQuery.Where.AddSimplePart(xtbl.DF.Date, wk.FieldData(xtbl.WK.Date, Nothing).ValueDate)
								dfQuery.Where.AddSimplePart(xtbl.DF.Unit, sWkQuelleB)
								dfQuery.Where.AddSimplePart(xtbl.DF.Unit2, wk.FieldData(xtbl.WK.Currency, Nothing).ValueString)
								If DataEngine.GetRowDataFromQuery(dfQuery, Nothing) = Nothing Then
									' Nur neu anlegen, wenn noch nicht vorhanden!
									Dim wkData As New clExchangeRate
									' Each new rate gets a counter key and the Datafeed default
									' owner. FillRowFromProperties must run after all properties
									' and fields are set, because only then is .Row complete.
									wkData.Key = clCounter.GetInstance.CounterValue(DataEngine, xtbl.DF.TableID)
									wkData.Owner = xtbl.DF.Table.DefaultOwner()
									wkData.DateValid = wk.FieldData(xtbl.WK.Date, Nothing).ValueDate
									wkData.Rate = wk.FieldData(xtbl.WK.ExchangeRate, Nothing).ValueDecimal
									wkData.SetField(New clRowData.clFieldData(xtbl.DF.Designation, $"Wechselkurs {sWkQuelleB} {wk.FieldData(xtbl.WK.Currency, Nothing).ValueString} {wk.FieldData(xtbl.WK.Date, Nothing).ValueDate.ToShortDateString()}"))
									wkData.SetField(New clRowData.clFieldData(xtbl.DF.Unit, sWkQuelleB))
									wkData.SetField(New clRowData.clFieldData(xtbl.DF.Unit2, wk.FieldData(xtbl.WK.Currency, Nothing).ValueString))
									wkData.SetField(New clRowData.clFieldData(xtbl.DF.Source, sWkSource))
									wkData.FillRowFromProperties()
									newExchangeRates.Add(wkData.Row)
								Else
									' Example entry: "ProductWK|ABC_EUR_USD_" followed by the rate
									' date.
									lstSkipped.Add($"{sWkSource}_{sWkImportB}_{wk.FieldData(xtbl.WK.Date, Nothing).ValueDate.ToString()}")
								End If
								' New rows are flushed in batches once the list exceeds 1000, so
								' at most 1001 rows are held in memory. The remainder is flushed
								' after the loop.
								If newExchangeRates.Count > 1000 Then
									DataEngine.AddNewData_NoLog(newExchangeRates.ToArray(), True, sPatchName, Nothing)
									newExchangeRates.Clear()
								End If
							Next
						End If

						' Product um Wechselkursquelle ergänzen und als geändeert markieren
						Dim sSql = $"UPDATE Agentur_PR_Produkte SET PR_ExchangeRateSource = '{Replace(sWkSource, "'", "''")}', PR_Changed = 1 WHERE PR_Produktname = '{Replace(pr.Owner, "'", "''")}' AND PR_Owner = '{Replace(pr.Owner, "'", "''")}'"
						' Doubling single quotes keeps the values valid inside the SQL literals.
						' The product is matched by name and owner, both compared with pr.Owner,
						' and is flagged as changed.
						ExecLayer.Execute(sSql, True, -1, True)
					End If
				Next
			End If

			' Final flush of the last partial batch. It also runs when no owners were found.
			DataEngine.AddNewData_NoLog(newExchangeRates.ToArray(), True, sPatchName, Nothing)

			' All skipped duplicates go into a single info log entry, one per line.
			If lstSkipped.Count > 0 Then
				mdLogger.LogInfo($"clDBPatches.WKUmstellung", "Doppelte Wechselkurse", String.Join(vbCrLf, lstSkipped.ToArray()))
			End If
		Catch ex As Exception
			' Failures are logged under the subsystem prefix that the log query below searches
			' for, so they show up in the summary.
			mdLogger.LogException($"clDBPatches.WKUmstellung", "Error_Migration_ExchangeRates", ex)
		End Try

		Dim sTable = New clSQLQueryNew(xtbl.SL.Table, enSqlFlags.None)
		' Reads log rows whose field 9F002 is LIKE 'clDBPatches.WKUmstellung%'. This matches
		' entries written by this class under that name, including the duplicate list above. It
		' does not match the "clDBPatches.InfoWKUmstellung" entry written later.
		sTable.Where.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData("9F002", "clDBPatches.WKUmstellung%"), enClause_Operator.Clause_Like))
		Dim slErrors = DataEngine.GetRowDataList(sTable.GetSQL(), Nothing, True, True)
		' The summary is only built and shown when duplicates were skipped or matching log entries
		' exist.
		If lstSkipped.Count > 0 OrElse slErrors.Count > 0 Then
			' The summary is a fixed checklist of follow-up work, followed by the subsystem and
			' message of each matching log entry.
			Dim TODO = $"Umstellung Wechselkurse:{vbCrLf}{vbCrLf}"

			TODO += $"TODO's"
			TODO += vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += "ProduktOwner Einschränkung am Webserver entfernen" & vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += "Oberflächen überprüfen" & vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += "Skripte überprüfen" & vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += "Berichte und Abfragen überprüfen" & vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += "Währungen im Konfigurationsmanagement bereinigen" & vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += vbCrLf
			TODO += "------------------------------------------------------------------" & vbCrLf
			TODO += "Wechselkursquelle bei den Produkten hinterlegen (Aktuell sind die bisherigen Kurse als Quelle hinterlegt)" & vbCrLf
			TODO += "------------------------------------------------------------------"
			TODO += vbCrLf & vbCrLf

			If slErrors.Count > 0 Then
				TODO += "Fehler (clDBPatches.WKUmstellung):"
				TODO += vbCrLf & vbCrLf

				For Each slError In slErrors
					TODO += vbCrLf & "------------------------------------------------------------------" & vbCrLf
					TODO += slError.FieldData(xtbl.SL.Subsystem, Nothing).ValueString & vbCrLf
					TODO += slError.FieldData(xtbl.SL.Message, Nothing).ValueString & vbCrLf & "------------------------------------------------------------------" & vbCrLf
					TODO += vbCrLf & vbCrLf
				Next
			End If

			' Logged under a name that falls outside the LIKE pattern, so a later run does not
			' pick the summary itself up as an error.
			mdLogger.LogInfo($"clDBPatches.InfoWKUmstellung", "Patch-Info", TODO)
			mdTools.ShowInfo(_T("", Nothing), _T("", Nothing))

			Try
				' Encoding.Unicode produces UTF-16 bytes for the text file.
				Dim bin = Encoding.Unicode.GetBytes(TODO)
				Dim fn = mdTemporaryFiles.GetTemporaryFileName("txt", True, "", "")
				' The file is only written and opened when the temporary file's directory exists.
				' Otherwise the error message is shown together with that path.
				If IO.Directory.Exists(fn.Path) Then
					Global.mimevel.common.mdCommonTools.WriteBinaryFile(fn.BuildUp(), bin)
					mdTools.ShowFile(fn.BuildUp())
				Else
					mdTools.ShowError(_TF("Die Datei mit den Informationen zur Umstellung der Wechselkurse kann nicht geöffnet werden. Bitte kontaktieren Sie den Support.", fn.Path))
				End If
			Catch ex As Exception
				' A failure while writing or opening the file is logged and does not end the
				' patch.
				mdLogger.LogException($"clDBPatches.WKUmstellung", "Fehler beim Erstellen der Zusammenfassenden Todo-Datei", ex)
			End Try
		End If
	End Sub
	Private Function PreReleasePatchCondition_1_1_67() As Boolean
		' Same Datafeed test as 1_1_66, and additionally requires table "6K" to be registered.
		Return Not DataEngine.GetBoolFromQuery($"SELECT COUNT(*) FROM Agentur_DF_Datafeed WHERE DF_Source LIKE 'ProductWK|'", False, Nothing) _
			AndAlso mdGlobals.TableMap.ContainsKey("6K")
	End Function
	Private Sub PreReleasePatch_1_1_67()
		' Reapplies defaults for field H2802, only when that field is in the field map.
		If FieldMap.ContainsKey("H2802") Then
			FieldMap.Item("H2802").UpdateWithDefaults(ExecLayer)
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_68()
		' Renames a rights key in place and flags the row as changed.
		Dim q = "UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAWZEL' WHERE RS_Key = 'fnStartDalmeRiaZBS'"
		ExecLayer.Execute(q, True, -1, True)
	End Sub
	Private Sub PreReleasePatch_1_1_70()
		' The group is renamed before AddDefaultLookupListEntries runs, so the moved entries
		' already sit under the new group name when its defaults are added.
		Dim q = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AWZELKennzeichen' WHERE LL_Group = 'ZBSKennzeichen'"
		ExecLayer.Execute(q, True, -1, True)
		AddDefaultLookupListEntries("AWZELKennzeichen")

		q = $"UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Group = 'AWZELBelegarten' WHERE LL_Group = 'ZBSBelegarten'"
		ExecLayer.Execute(q, True, -1, True)
		AddDefaultLookupListEntries("AWZELBelegarten")

		' Loads the old group definitions and wraps each DataRow in clRowData. They are deleted
		' only after both groups' entries have been moved.
		Dim oldGroups = DataEngine.GetDataTableFromQuery($"SELECT *
From crm_LG_LookupGruppen
Where LG_Group In ('ZBSKennzeichen', 'ZBSBelegarten')", True, Nothing, -1).Rows.Cast(Of Object).Select(Function(dr) New clRowData(CType(dr, DataRow))).ToArray()

		'###############################################################################################################
		DataEngine.DeleteData_Patch(oldGroups, "Patch 1.01.0070")
		'###############################################################################################################
	End Sub
	Private Sub PreReleasePatch_1_1_71()
		AddDefaultLookupListEntries("MeldungsEmpfaenger")
	End Sub
	Private Sub PreReleasePatch_1_1_72()
		' Reads the current maximum length of the column, filtered by schema and column name only.
		' TOP 1 takes the first match.
		Dim q = $"SELECT TOP 1 CHARACTER_MAXIMUM_LENGTH FROM information_schema.COLUMNS WHERE table_schema='dbo' AND COLUMN_NAME = '{FieldMap(xtbl.DL.ID).RealFieldName}'"
		Dim ret = DataEngine.GetIntFromQuery(q, False, Nothing)
		Dim nNewLength = 256
		' Example: a current length of 100 is below 256, so the column is widened. A length of 256
		' or more leaves the table untouched.
		If ret < nNewLength Then
			'Hier gibt es einen Constraint auf diesem Feld, den wir vorher löschen müssen.
			Try
				' An error in dropping the key or altering the column is shown, but the second
				' block still runs and re-adds the key.
				DataEngine.DeletePrimaryKey(xtbl.DL.Table.SQLTableName)
				Dim sSQL = $"ALTER TABLE {xtbl.DL.Table.SQLTableName} ALTER COLUMN {FieldMap(xtbl.DL.ID).RealFieldName} NVARCHAR({CStr(nNewLength)}) NOT NULL"
				ExecLayer.Execute(sSQL, True, -1, True)
			Catch ex As Exception
				mdTools.ShowError(ex, _T("", Nothing), True)
			End Try
			Try
				' The primary key is rebuilt over the ID and Owner columns.
				DataEngine.AddPrimaryKey(xtbl.DL.Table.SQLTableName, New String() {FieldMap(xtbl.DL.ID).RealFieldName, FieldMap(xtbl.DL.Owner).RealFieldName})
			Catch ex As Exception
				mdTools.ShowError(ex, _T("", Nothing), True)
			End Try
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_73__11()
		If FieldMap.ContainsKey("H06B0") Then
			' The WHERE clause on the old name makes the SQL a no-op once it has been renamed. The
			' cached RealFieldName is set regardless.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap set FL_FieldName = 'MO_AddressID' WHERE FL_FieldID = 'H06B0' AND FL_FieldName = 'MO_AdressID'", True, -1, True)
			FieldMap.Item("H06B0").RealFieldName = "MO_AddressID"
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_73__12()
		If FieldMap.ContainsKey("S3805") Then
			' Same pattern as 1_1_73__11, and the friendly name is also updated in both the table
			' and the cache.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap set FL_FieldName = 'TH_Tolerance', FL_Friendlyname = 'Toleranz' WHERE FL_FieldID = 'S3805' AND FL_FieldName = 'TH_Variance'", True, -1, True)
			FieldMap.Item("S3805").RealFieldName = "TH_Tolerance"
			FieldMap.Item("S3805").FriendlyName = "Toleranz"
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_73__13()
		AddDefaultLookupListEntries("ContentSystemType")
	End Sub
	Private Sub PreReleasePatch_1_1_73__14()
		If FieldMap.ContainsKey("9S802") Then
			FieldMap.Item("9S802").UpdateWithDefaults(ExecLayer)
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_74()
		' Seeds the listed keys of the Legitimation group. 1_1_75 adds "AT" to the same group.
		AddDefaultLookupListEntries("Legitimation", "VP", "VR", "RS", "RF", "RA", "SP", "DP", "MP", "MD", "XX")
	End Sub
	Private Sub PreReleasePatch_1_1_75()
		AddDefaultLookupListEntries("Legitimation", "AT")
	End Sub
	Private Sub PreReleasePatch_1_1_76()
		AddDefaultLookupListEntries("WS_IDnow", "applyResultData")
	End Sub
	Private Sub PreReleasePatch_1_1_77()
		AddDefaultLookupListEntries("EreignisTyp")
	End Sub
	Private Sub PreReleasePatch_1_1_78()
		If TableMap.ContainsKey("H0") Then
			' Every row of the mandator table gets the owner 'System' and is flagged as changed.
			ExecLayer.Execute("UPDATE Agentur_MO_Mandator SET MO_Owner = 'System', MO_Changed = 1", True, -1, True)
			' Each triple-join entry gives the table at index 0, the reference field at index 1
			' and the data field at index 3. For each registered table, rows that reference 'H0'
			' get 'System' in the data field and their changed flag set.
			For Each sJoin In FieldMap.Tripplejoins
				Dim sTable = sJoin(0)
				Dim sRefField = sJoin(1)
				Dim sDataField = sJoin(3)
				If TableMap.ContainsKey(sTable) Then
					ExecLayer.Execute($"UPDATE {TableMap.Item(sTable).SQLTableName} SET {FieldMap.Item(sDataField).RealFieldName} = 'System', {TableMap.Item(sTable).ChangedField.RealFieldName} = 1 WHERE {FieldMap.Item(sRefField).RealFieldName} = 'H0'", True, -1, True)
				End If
			Next
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_79()
		AddDefaultLookupListEntries("WS_OpenData")
	End Sub
	Private Sub PreReleasePatch_1_1_80()
		' SQL Server renames through DBLayer. Postgres uses a DO block that renames only if the
		' old column exists and the new one does not. Any other database is left unchanged.
		If mdGlobals.DBLayer.SQLServer() Then
			mdGlobals.DBLayer.RenameDbColumn("Agentur_MO_Mandator", "MO_DonstSynchronize", "MO_DontSynchronize")
		ElseIf mdGlobals.DBLayer.Postgres() Then
			Dim sSql = "DO $$
											BEGIN
											  IF EXISTS(SELECT *
												FROM information_schema.columns
												WHERE table_name ILIKE 'Agentur_MO_Mandator' and column_name ILIKE 'MO_DonstSynchronize')
												AND NOT EXISTS(SELECT *
												FROM information_schema.columns
												WHERE table_name ILIKE 'Agentur_MO_Mandator' and column_name ILIKE 'MO_DontSynchronize')
											  THEN
												  IF NOT EXISTS(SELECT *
													FROM information_schema.columns
													WHERE table_name ILIKE 'Agentur_MO_Mandator' and column_name ILIKE 'MO_DontSynchronize')
												  THEN
													  ALTER TABLE public.Agentur_MO_Mandator RENAME COLUMN MO_DonstSynchronize TO MO_DontSynchronize;
												  END IF;
											  END IF;
											END $$;
											"
			ExecLayer.Execute(sSql, True, -1, True)
		End If
	End Sub
	Private Sub PreReleasePatch_1_1_81()
		If FieldMap.ContainsKey(xtbl.MO.DontSynchronize) Then
			' The Fieldmap row is only updated when the field is present. The cached name on the
			' next line is assigned either way.
			ExecLayer.Execute($"UPDATE Config_FL_Fieldmap Set FL_FieldName = 'MO_DontSynchronize' WHERE FL_FieldID = '{xtbl.MO.DontSynchronize}'", True, -1, True)
		End If
		FieldMap.Item(xtbl.MO.DontSynchronize).RealFieldName = "MO_DontSynchronize"
	End Sub
	Private Sub PreReleasePatch_1_2_00_01()
		AddDefaultLookupListEntries("WS_OpenData")
	End Sub
	Private Sub PreReleasePatch_1_2_00_02()
		AddDefaultLookupListEntries("CMS_Keys_global")
	End Sub
	Private Sub PreReleasePatch_1_2_00_03()
		AddDefaultLookupListEntries("CMS_Keys_product")
	End Sub
	Private Sub PreReleasePatch_1_2_00_04()
		AddDefaultLookupListEntries("CMS_Keys_issuer")
	End Sub

	Private Sub PreReleasePatch_1_2_00_05()
		If mdGlobals.TableMap.ContainsKey("9S") Then
			' Sets CS_FreeKey = 1 on every row and flags each row as changed.
			ExecLayer.Execute($"UPDATE Config_CS_ContentSystem SET CS_Changed = 1, CS_FreeKey = 1", True, -1, True)
		End If
	End Sub
	Private Sub PreReleasePatch_1_2_00_06()
		If mdGlobals.FieldMap.ContainsKey(xtbl.CM.MgNr) Then
			' Every complaint with a non-empty CM_MgNr gets that value as CM_TargetID and '10' as
			' CM_TargetTable. IsNull is SQL Server syntax.
			ExecLayer.Execute($"UPDATE crm_CM_Complaints SET CM_TargetID = CM_MgNr, CM_TargetTable = '10', CM_Changed = 1 WHERE IsNull(CM_MgNr,'') != ''", True, -1, True)
		End If
	End Sub
	Private Sub PreReleasePatch_1_2_00_07()
		If FieldMap.ContainsKey(xtbl.CM.MgNr) Then
			' The count is turned into a Boolean, so the column is deleted only when zero
			' complaints still hold a non-empty CM_MgNr, for example after 1_2_00_06 has copied
			' and cleared them.
			If Not MakeBool(ExecLayer.ExecuteScalar($"SELECT COUNT(*) FROM crm_CM_Complaints WHERE IsNull(CM_MgNr, '') != ''", Nothing, -1, True)) Then
				Try
					' The field is deleted inside the BeginAlterTables scope, which ends when the
					' Using block disposes it. A failure is logged, not rethrown.
					Using tran = DataEngine.BeginAlterTables()
						tran.DeleteFieldMapField(xtbl.CM.MgNr)
					End Using
				Catch ex As Exception
					mdLogger.LogException($"clDBPatches: DROP COLUMN CM_MgNr", "Obsolete Column CM_MgNr couldn't be deleted", ex)
				End Try
			End If
		End If
	End Sub

End Class
