' Builds and runs recurring maintenance SQL, either for every table in TableMap or only for the
' table ID passed in. The method first collects statements in alTmp by each table's owner type.
' Depending on the table, these statements fill empty owner columns, keep owner and key fields in
' step, back-fill participation numbers from contracts in batches, seed default rows, and drop
' three obsolete fieldmap entries. It then executes the list in order. Statements marked
' noncritical may fail without stopping the run, and unmarked statements are repeated while they
' still report affected rows. Startup progress is updated along the way. Finally it shows any
' table columns returned by the fieldmap column check.
Partial Public Class clDBPatches

	Private Sub ExecuteRecurringPatches(strLimit2TableID As String, bIsNewDatabase As Boolean)
		' Products are loaded only for a full run or when the requested table is product-owned;
		' otherwise the array stays Nothing and the product case below does nothing.
		Dim astrProducts As String() = If(strLimit2TableID = "" OrElse TableMap(strLimit2TableID).OwnerType = enOwnerType.enOwnerProdukt, DataEngine.GetProducts(), Nothing)
		' Accounting mandators are loaded for a full run or when the requested table is system- or
		' mandant-owned; only the mandant case reads them.
		Dim astrMandators As String() = If(strLimit2TableID = "" OrElse TableMap(strLimit2TableID).OwnerType = enOwnerType.enOwnerSystem OrElse TableMap(strLimit2TableID).OwnerType = enOwnerType.enOwnerMandant, DataEngine.GetAccountingMandators(), Nothing)
		' Stays True only for a full run on a database whose UID is not "test"; table 26 below is
		' patched only when this flag is True.
		Dim bAddOnlyIfNotExists As Boolean = Settings.DBProps.UID.Value <> "test" AndAlso strLimit2TableID = ""
		Dim alTmp As New List(Of String)
		' The debug flag can suppress only a full run; a call limited to one table always
		' proceeds.
		If Not mdTools.IsEmpty(strLimit2TableID) OrElse Not mdTools.IsDebugFlagTrue("SKIP_EXECUTE_RECURRING_PATCHES") Then
			For Each oTable In TableMap.Values
				Dim strTableID As String = oTable.TableID
				' Wenn das "Central Events" Addon lizensiert ist, dann werden nur die zentralen 
				' Tabellen gepatched. Wird das Addon deaktiviert bleiben somit die jeweiligen Mandanten-Tabellen leer (besser so)
				If Not oTable.TableID.IsAnyOf(TableMap.EventTables) OrElse Not Settings.DBProps.UseCentralEvents.Value Then
					' With an empty limit every table matches; otherwise only the table whose ID
					' equals the limit is patched.
					If strLimit2TableID = "" OrElse strLimit2TableID = strTableID Then
						Select Case oTable.OwnerType
							Case enOwnerType.enOwnerVertrieb
								Dim sqlX As New clSQLQuery(DataEngine)
								sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
								' Sets the table's 999 field to the current owner wherever it is
								' empty.
								sqlX.AddSimpleWhereClause(strTableID & "999", "")
								sqlX.AddFieldAndValue(strTableID & "999", DataEngine.GetCurrentOwner(strTableID))

								' New ab IXBEREN-1332
								alTmp.Add("/*noncritical*/ " & sqlX.SQL)
								' Gives custom forms without a type one derived from their ID. The
								' first matching WHEN wins, so 'Config_Main' gets 1 rather than 3,
								' 'Web_Start' gets 4 and an ID matching no pattern gets 2. In LIKE
								' the underscore matches any single character.
								alTmp.Add("/*noncritical*/ UPDATE Config_CF_CustomForms SET CF_Changed=1,
										CF_Type = (CASE WHEN CF_ID = N'Config_Main' THEN 1
													WHEN CF_ID Like N'Config_%' THEN 3
													WHEN CF_ID Like N'Web_%' THEN 4
													WHEN CF_ID Like N'XForm_%' THEN 5
													WHEN CF_ID Like N'Main_%' THEN 1
													WHEN CF_ID Like N'%_Main' THEN 1
													ELSE 2 END)
												WHERE CF_Type Is NULL")

								' Seeds the process defaults only for table A0, with the case
								' management licence and the process ID setting at that exact
								' value, and only when no Agentur_PZ_Prozesse row with that ID
								' exists yet.
								If strTableID = "A0" AndAlso LicenseCheckPositive(enLicenseTask.StartIxbeRenCaseManagement) AndAlso Settings.DBProps.CaseManagementProcessID.StringValue.Equals("V00000003") Then
									If MakeInt(DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM Agentur_PZ_Prozesse WHERE PZ_ID = 'V00000003'", False)) = 0 Then
										' Only the default element with this description is
										' inserted; each of its rows gets the owner field set to
										' its table's default owner.
										For Each oDefault As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
											If oDefault.Description = "Vorgangsbearbeitung (Prozess)" Then
												For Each oRow As clRowData In oDefault.Rows
													sqlX = New clSQLQuery(DataEngine)
													sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT
													sqlX.AddFieldsAndValues(oRow.ToFieldDataArray())
													sqlX.AddFieldAndValue(oRow.Table.OwnerField, oRow.Table.DefaultOwner())
													alTmp.Add("/*noncritical*/ " & sqlX.SQL)
												Next
											End If
										Next
									End If
								End If
							Case enOwnerType.enOwnerSystem
								Dim sqlX As New clSQLQuery(DataEngine)
								sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
								sqlX.AddSimpleWhereClause(strTableID & "999", "")
								' System-owned tables receive the fixed owner "System" in every
								' empty 999 field.
								sqlX.AddFieldAndValue(strTableID & "999", "System")
								alTmp.Add("/*noncritical*/" & sqlX.SQL)
								If strTableID = "24" Then
									' For table 24, every distinct code from companies, accounting
									' firms and product names that has no Agentur_MN_Mandanten row
									' yet is inserted with owner 'System'. UNION ALL duplicates
									' are removed by the DISTINCT.
									alTmp.Add("/*noncritical*/ INSERT INTO Agentur_MN_Mandanten (MN_ID, MN_Changed, MN_Owner)
															SELECT DISTINCT accountingmandators.AccountingMandator, 1, 'System'
															FROM (
															SELECT GS_Kuerzel AS AccountingMandator FROM Agentur_GS_Gesellschaften
															UNION ALL
															SELECT AF_FirmaID AS AccountingMandator FROM Agentur_AF_Abrechnungsfirmen
															UNION ALL 
															SELECT PR_Produktname AS AccountingMandator FROM Agentur_PR_Produkte
															) accountingmandators
															WHERE (SELECT COUNT(MN_ID) FROM Agentur_MN_Mandanten WHERE MN_ID = accountingmandators.AccountingMandator) = 0")
								End If
							Case enOwnerType.enOwnerMandant
								If astrMandators IsNot Nothing Then
									For Each strMandator As String In astrMandators
										' Quotes are doubled because the mandator is placed inside
										' SQL literals by String.Format; a Nothing entry becomes
										' an empty string.
										Dim strMandatorSQL As String = If(strMandator, "").Replace("'", "''")
										Select Case strTableID
											Case "60"
												' The batch update is queued only when this mandator
												' still has bookings with a contract number but no
												' participation number. Each run fills at most
												' 100000 rows.
												If DataEngine.GetBoolFromQuery(String.Format("SELECT COUNT(*) FROM Fonds_BD_Buchungsdaten WHERE BD_Owner = '{0}' AND  IsNull(BD_BetNr, '') = '' AND IsNull(BD_VertragsNr, '') != '' ", strMandatorSQL), True) Then
												alTmp.Add(String.Format("/*noncritical*/ /*BIG*/ UPDATE TOP (100000) Fonds_BD_Buchungsdaten 
SET BD_BetNr = VT_MgNr, BD_Changed = 1
FROM Fonds_BD_Buchungsdaten 
INNER JOIN Agentur_VT_Vertraege ON VT_Owner = BD_Owner and VT_VertragsNr = BD_VertragsNr
WHERE IsNull(BD_BetNr, '') = '' AND BD_Owner = '{0}' AND IsNull(VT_MgNr, '') != ''", strMandatorSQL))
												End If
											Case "68"
												' IXBEREN-1143
												Dim strFieldIDVTNRField As String = "68720"
												If strFieldIDVTNRField <> "" Then
													Dim sqlX As New clSQLQuery(DataEngine)
													sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
													' The first update assigns the mandator as owner
													' where field 68720 holds it and the owner is empty.
													' The second fills an empty 68720 from the owner.
													' For example, a row with 68720 = 'M1' and no owner
													' ends with owner 'M1', and a row owned by 'M1' with
													' an empty 68720 gets 'M1'.
													sqlX.AddSimpleWhereClause(strFieldIDVTNRField, strMandator)
													sqlX.AddSimpleWhereClause(strTableID & "999", "")
													sqlX.AddFieldAndValue(strTableID & "999", strMandator)
													alTmp.Add("/*noncritical*/ " & sqlX.SQL)

													sqlX = New clSQLQuery(DataEngine)
													sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
													sqlX.AddSimpleWhereClause(strTableID & "999", strMandator)
													sqlX.AddSimpleWhereClause(strFieldIDVTNRField, "")
													sqlX.AddFieldAndValue(strFieldIDVTNRField, strMandator)
													alTmp.Add("/*noncritical*/ " & sqlX.SQL)
												End If
											Case "65"
												' Unlike table 60, this existence check has no owner
												' filter. The queued statement has no noncritical
												' marker, so its errors are not caught and it is
												' rerun while it still changes rows.
												If DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Fonds_SB_Sollbuchungen WHERE IsNull(SB_BetNr, '') = '' AND IsNull(SB_VertragsNr, '') != '' ", False) Then
													alTmp.Add(String.Format("/*BIG*/ UPDATE TOP (100000) Fonds_SB_Sollbuchungen 
SET SB_BetNr = (SELECT VT_MgNr FROM Agentur_VT_Vertraege WHERE VT_VertragsNr = SB_VertragsNr AND VT_Owner = SB_Owner), SB_Changed = 1
WHERE SB_VertragsNr IN (SELECT VT_VertragsNr FROM Agentur_VT_Vertraege WHERE VT_Owner = '{0}') AND IsNull(SB_BetNr, '') = '' AND SB_Owner = '{0}'", strMandatorSQL))
												End If
										End Select
									Next
								End If
							Case enOwnerType.enOwnerProdukt
								If astrProducts IsNot Nothing Then
									For Each strProduct As String In astrProducts
										Dim strProductSQL As String = If(strProduct, "").Replace("'", "''")
										Select Case strTableID
											Case "20"
												Dim sqlX As New clSQLQuery(DataEngine)
												sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
												' Fills an empty or NULL owner 20999 from 20003 for
												' this product, then fills an empty or NULL 20003
												' from the owner. This mirrors the two-way sync used
												' for tables 68 and 92.
												sqlX.AddSimpleWhereClause("20003", strProduct)
												sqlX.AddSimpleWhereClause("20999", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualOrNull, WHERE_CLAUSE_LOGIC.LOGIC_AND)
												sqlX.AddFieldAndValue("20999", strProduct)
												alTmp.Add("/*noncritical*/ " & sqlX.SQL)

												sqlX = New clSQLQuery(DataEngine)
												sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
												sqlX.AddSimpleWhereClause("20999", strProduct)
												sqlX.AddSimpleWhereClause("20003", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualOrNull, WHERE_CLAUSE_LOGIC.LOGIC_AND)
												sqlX.AddFieldAndValue("20003", strProduct)
												alTmp.Add("/*noncritical*/ " & sqlX.SQL)
											Case "8B"
												Dim sqlX As New clSQLQuery(DataEngine)
												Dim sqlGrpA As New clSQLQuery(DataEngine)
												' sqlGrpA yields the grouped 8C999 values of table
												' 8C under the 8C000 condition. Its SQL is embedded
												' as a subquery, so an empty 8B owner is set to the
												' product only through that comparison.
												sqlGrpA.AddField("8C999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
												sqlGrpA.AddSimpleWhereClause("8C000", "8B68C", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)

												sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
												sqlX.AddSimpleWhereClause("8B999", "")
												sqlX.AddComplexWhereClause(sqlGrpA.SQL, strProduct, "8C999", enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND)
												sqlX.AddFieldAndValue("8B999", strProduct)
												alTmp.Add("/*noncritical*/ " & sqlX.SQL)
											Case "21"
												' Runs only when field 21664 is in the fieldmap;
												' empty or NULL values of that field for this
												' product become "EUR".
												If FieldMap.ContainsKey("21664") Then
													Dim sqlX As New clSQLQuery(DataEngine)
													sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
													sqlX.AddSimpleWhereClause("21664", "", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_EqualOrNull, WHERE_CLAUSE_LOGIC.LOGIC_AND)
													sqlX.AddSimpleWhereClause("21999", strProduct)
													sqlX.AddFieldAndValue("21664", "EUR")
													alTmp.Add("/*noncritical*/ " & sqlX.SQL)
												End If
											Case "92" '2017-03-14 Vorgang
												' Same owner/key sync as table 68, with field 92001
												' as the key and the product as the value.
												Dim strFieldIDVTNRField As String = "92001"
												If strFieldIDVTNRField <> "" Then
													Dim sqlX As New clSQLQuery(DataEngine)
													sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
													sqlX.AddSimpleWhereClause(strFieldIDVTNRField, strProduct)
													sqlX.AddSimpleWhereClause(strTableID & "999", "")
													sqlX.AddFieldAndValue(strTableID & "999", strProduct)
													alTmp.Add("/*noncritical*/ " & sqlX.SQL)

													sqlX = New clSQLQuery(DataEngine)
													sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
													sqlX.AddSimpleWhereClause(strTableID & "999", strProduct)
													sqlX.AddSimpleWhereClause(strFieldIDVTNRField, "")
													sqlX.AddFieldAndValue(strFieldIDVTNRField, strProduct)
													alTmp.Add("/*noncritical*/ " & sqlX.SQL)
												End If
											Case "8A"
												' Follows the table 65 pattern for unit bookings,
												' but is marked noncritical, so it runs once per
												' call and failures are only logged and shown.
												If DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Fonds_AB_AnteilsBuchungen WHERE IsNull(AB_BetNr, '') = '' AND IsNull(AB_VertragsNr, '') != '' ", False) Then
													alTmp.Add(String.Format("/*noncritical*/ /*BIG*/ UPDATE TOP (100000) Fonds_AB_AnteilsBuchungen 
SET AB_BetNr = (SELECT VT_MgNr FROM Agentur_VT_Vertraege WHERE VT_VertragsNr = AB_VertragsNr AND VT_Owner = AB_Owner), AB_Changed = 1
WHERE AB_VertragsNr IN (SELECT VT_VertragsNr FROM Agentur_VT_Vertraege WHERE VT_Owner = '{0}') AND IsNull(AB_BetNr, '') = '' AND AB_Owner = '{0}'", strProductSQL))
												End If
											Case "28" ' Vertragsdokumente
												If DataEngine.GetBoolFromQuery(String.Format("SELECT COUNT(*) FROM Fonds_VD_VertragsDokumente WHERE IsNull(VD_BetNr, '') = '' AND IsNull(VD_VertragsNr, '') != ''  AND VD_Owner = '{0}'", strProductSQL), False) Then
													alTmp.Add(String.Format("/*noncritical*/ /*BIG*/ UPDATE TOP (100000) Fonds_VD_VertragsDokumente 
SET VD_BetNr = (SELECT VT_MgNr FROM Agentur_VT_Vertraege WHERE VT_VertragsNr = VD_VertragsNr AND VT_Owner = VD_Owner), VD_Changed = 1
WHERE VD_VertragsNr IN (SELECT VT_VertragsNr FROM Agentur_VT_Vertraege WHERE VT_Owner = '{0}') AND IsNull(VD_BetNr, '') = '' AND VD_Owner = '{0}'", strProductSQL))
												End If
											Case "26" ' "ZAHLUNGSSTATUS"
												' On a test database or a single-table run, table 26
												' is skipped for every product.
												If Not bAddOnlyIfNotExists Then
													Continue For
												End If
												Dim sqlX As New clSQLQuery(DataEngine)
												' Counts this product's status rows that have either
												' flag 26801 or 26800 set; if any exist, the
												' product's statuses are left alone.
												sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
												sqlX.AddField("26000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")
												sqlX.AddSimpleWhereClause("26999", strProduct)
												sqlX.AddSimpleWhereClause("26801", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
												sqlX.AddSimpleWhereClause("26800", True, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)
												If DataEngine.GetBoolFromQuery(sqlX) Then
													Continue For
												End If
												' For each default row of table 26, a missing status
												' key is inserted. An existing key is updated only
												' when one of its two flags differs from the
												' default.
												For Each oDefault As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerProdukt, False)
													For Each oRow As clRowData In oDefault.Rows
														If oRow.TableID = "26" Then
															sqlX = New clSQLQuery(DataEngine)
															sqlX.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
															sqlX.AddField("26000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")
															sqlX.AddSimpleWhereClause("26999", strProduct)
															sqlX.AddSimpleWhereClause("26000", oRow.Key)
															If Not DataEngine.GetBoolFromQuery(sqlX) Then
																alTmp.Add(String.Format("INSERT INTO Agentur_ZS_Zahlstatus (ZS_Status, ZS_Owner, ZS_Einzahlung, ZS_Auszahlung, ZS_Changed) VALUES ('{0}', '{1}', {2}, {3}, 1)", oRow.Key, strProductSQL, oRow.FieldData("26801").ValueInteger, oRow.FieldData("26800").ValueInteger))
															Else
																alTmp.Add(String.Format("UPDATE Agentur_ZS_Zahlstatus SET ZS_Changed = 1, ZS_Einzahlung = {2}, ZS_Auszahlung = {3} WHERE ZS_Owner = '{1}' AND ZS_Status = '{0}' AND (ZS_Einzahlung != {2} OR ZS_Auszahlung != {3})", oRow.Key, strProductSQL, If(oRow.FieldData("26801").ValueBoolean, 1, 0), If(oRow.FieldData("26800").ValueBoolean, 1, 0)))
															End If
														End If
													Next
												Next
											Case "80"
												' Creates one participation row per distinct
												' contract number and owner of this product that has
												' none yet, using the database UID for the
												' BN_t80t10owner column. The NOT EXISTS makes a
												' repeated run insert nothing.
												alTmp.Add(String.Format("INSERT INTO Fonds_BN_Beteiligungen (BN_BetNr, BN_t80t10owner, BN_Changed, BN_ReplicationDate, BN_Owner) 
SELECT VT_MgNr, '{0}', 1, NULL, VT_Owner 
FROM Agentur_VT_Vertraege 
WHERE VT_MgNr != '' AND VT_MgNr IS NOT NULL AND VT_Owner = '{1}' 
GROUP BY VT_MgNr, VT_Owner 
HAVING NOT EXISTS (SELECT BN_BetNr, BN_Owner FROM Fonds_BN_Beteiligungen WHERE BN_BetNr = VT_MgNr AND BN_Owner = VT_Owner)", Settings.DBProps.UID.Value, strProductSQL))
											Case "G0" ' Werte-Ermittlung
												' First fills an empty WE_Anlass from a calculation
												' of the same transaction and owner, limited to
												' values that have a calculation with a non-empty
												' Anlass. A second batch then back-fills
												' participation numbers from contracts.
												If DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Fonds_WE_Werte WHERE IsNull(WE_Anlass, '') = ''", False) Then
													alTmp.Add(String.Format("/*noncritical*/ /*BIG*/ UPDATE TOP (100000) Fonds_WE_Werte 
SET WE_Changed = -1, 
    WE_Anlass = (SELECT TOP 1 BR_Anlass FROM Fonds_BR_Berechnungen WHERE BR_Owner = WE_Owner AND BR_Transaction = WE_Transaction) 
FROM Fonds_WE_Werte 
WHERE IsNull(WE_Anlass, '') = '' AND WE_Owner = '{0}' AND WE_ID IN (
    SELECT WE_ID FROM Fonds_WE_Werte  
        INNER JOIN Fonds_TR_Transactions ON TR_Transaction = WE_Transaction AND TR_Owner = WE_Owner 
        INNER JOIN Fonds_BR_Berechnungen ON BR_Transaction = TR_Transaction AND BR_Owner = TR_Owner 
        WHERE IsNull(BR_Anlass, '') != '' AND WE_Owner = '{0}')", strProductSQL))
												End If
												If DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Fonds_WE_Werte WHERE IsNull(WE_BetNr, '') = '' AND IsNull(WE_VertragsNr, '') != '' ", False) Then
													alTmp.Add(String.Format("/*BIG*/ UPDATE TOP (100000) Fonds_WE_Werte 
SET WE_BetNr = (SELECT VT_MgNr FROM Agentur_VT_Vertraege WHERE VT_VertragsNr = WE_VertragsNr AND VT_Owner = WE_Owner), WE_Changed = 1
WHERE WE_VertragsNr != '' AND IsNull(WE_BetNr, '') = '' AND WE_Owner = '{0}' AND (SELECT VT_MgNr FROM Agentur_VT_Vertraege WHERE VT_VertragsNr = WE_VertragsNr AND VT_Owner = WE_Owner) IS NOT NULL", strProductSQL))
												End If
										End Select
									Next
								End If
						End Select
					End If
				End If
			Next

			' IXBEREN-1403
			For Each oFM In New Dictionary(Of String, String) From {{"H2905", "DF_Modified"}, {"H2906", "DF_ModifiedBy"}, {"23664", "AF_Currency"}}
				' Each of these three field IDs is deleted from Config_FL_Fieldmap and from the
				' in-memory FieldMap only when its real field name matches the given column name.
				If FieldMap.ContainsKey(oFM.Key) AndAlso FieldMap(oFM.Key).RealFieldName = oFM.Value Then
					alTmp.Add("DELETE FROM Config_FL_Fieldmap where FL_FieldID = '" & oFM.Key & "' AND FL_FieldName = '" & oFM.Value & "'")
					FieldMap.Remove(oFM.Key)
				End If
			Next


			' Sets the progress step so that about 20 increments happen over the run. For example,
			' 200 statements give a step of 10, so progress advances at n = 0, 10, …, 190.
			Dim nCount As Integer = alTmp.Count \ 20
			For n As Integer = 0 To alTmp.Count - 1
				Dim nCountBIG As Integer = 0
				Dim nDone As Integer = 0
				Do
					' Noncritical statements run once; an exception is logged and shown with the
					' statement text and is not rethrown, so later statements still run.
					If alTmp(n).StartsWith("/*noncritical*/") Then
						Try
							ExecLayer.Execute(alTmp(n), True)
						Catch ex As Exception
							LogException("clDBPatches.ExecuteRecurringPatches: sql= " & alTmp(n), ex)
							ShowError(Nothing, _TF("Hinweis: Testdb (CheckOwnerColumns Schritt 1) konnte aufgrund des folgenden Fehlers nicht durchgeführt werden:" & vbNewLine & "{0}", ex.Message), vbNewLine & ex.ToString() & vbNewLine & _TF("SQL: {0}", alTmp(n)))
						End Try
					Else
						' Unmarked statements let exceptions propagate. The rows reported in nDone
						' decide whether the do-loop runs the same statement again, so a TOP
						' (100000) batch repeats until it changes nothing.
						ExecLayer.Execute(alTmp(n), True, , , nDone)
						If alTmp(n).Left(50).Contains("/*BIG*/") Then
							' nCountBIG counts repetitions of one batch statement and is reset for
							' each entry; once it exceeds 5000 the loop stops even if rows were
							' still changed.
							Inc(nCountBIG)
							' The message shows the share of statements done plus the batch round,
							' for example "(45%/3)" for statement 9 of 20 in its third round.
							StartupProgress.SubMessage = String.Format("({0:N0}%{1})", n / alTmp.Count * 100, If(nDone = 0, "", "/" & nCountBIG.ToString("N0")))
						End If
					End If
				Loop While nDone <> 0 AndAlso nCountBIG <= 5000

				' Progress increments and percentage messages are shown only for full runs.
				If strLimit2TableID = "" AndAlso n Mod nCount = 0 Then
					StartupProgress.IncrementQuick()
					StartupProgress.SubMessage = String.Format("({0:N0}%)", n / alTmp.Count * 100)
				End If

			Next

			Dim sbFields As New Text.StringBuilder
			' Each row returned by the column check query is listed as table and column. An info
			' dialog appears only when at least one row was found.
			For Each dr As DataRow In ExecLayer.ExecuteDataTable(DBLayer.SQL_CHECK_COLUMNS_FOR_FIELDMAP_ENTRIES).Rows
				sbFields.AppendFormat("{0}: {1} - {2}: {3}" & vbNewLine, _T("Tabelle"), MakeText(dr("table_name")), _T("Spalte"), MakeText(dr("column_name")))
			Next
			If sbFields.Length > 0 Then
				ShowInfo(CType(Nothing, clFormWrapper), _T("Überprüfung der Datenbankspalten"), _TF("Bei der Überprüfung der Datenbank wurde festgestellt, dass in einigen Tabellen Spalten vorhanden sind die nicht in der Fieldmap hinterlegt sind. Bitte wenden Sie sich an den mimevel Support, dass diese Spalten entweder gelöscht oder in die Fieldmap aufgenommen werden."), _T("Betroffene Tabellen und Spalten: " & vbNewLine & sbFields.ToString()))
			End If
		End If
	End Sub

End Class
