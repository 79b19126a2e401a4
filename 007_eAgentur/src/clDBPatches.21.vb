' Database upgrade steps for one patch series, each a private Sub of the partial class clDBPatches
' working through the shared DataEngine, ExecLayer and the loaded mdGlobals.FieldMap and TableMap.
' Most steps first check a field map entry, a column, a table or an existing row, so running a
' step again changes nothing more. Several steps also update the loaded FieldMap or TableMap
' entries, so code later in the same run sees new names without reloading. The language steps form
' a chain. Add_1_26_0295 creates Locale lookup entries, Add_1_26_0297 fills US_Locale,
' Add_1_26_0301 reports objects that still reference the language fields, and Add_1_26_0302 drops
' field 98606. The first two must run before Add_1_26_0302, because once 98606 leaves the field
' map they do nothing.
Imports System.Globalization
Imports System.Text

Partial Public Class clDBPatches

	''' <summary>
	''' Collects the distinct user language codes other than de and en, and adds one Backoffice
	''' "Locale" lookup row per resulting culture that does not exist yet. The key is the culture
	''' name and the text is its display name, e.g. "FR" becomes key "fr-FR".
	''' </summary>
	Private Sub Add_1_26_0295()

		'Languages den User zuweisen
		If FieldMap.ContainsKey("98606") Then
			Try

				' A separate engine for this step, disposed by End Using even when an exception
				' leaves the block.
				Using PatchEngine As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.26.0295")
					Dim Cultures As New List(Of Tuple(Of String, String))

					'Die genutzten Sprachen aus eAgentur zusammensuchen
					Dim SQL As New clSQLQueryNew(xtbl.US.Table)
					SQL.Fields.Add("98606")
					' The IN operator combined with the NOT modifier leaves out de and en, which
					' already have their own locales; the next condition drops empty values.
					SQL.Where.AddSimplePart(mdGlobals.FieldMap("98606"), {"de", "en"}, (enClause_Operator.Clause_IN Or enClause_Operator.Modifier_NOT))
					SQL.Where.AddSimplePart(mdGlobals.FieldMap("98606"), "", enClause_Operator.Clause_NotEqual)
					SQL.GroupBy.Add("98606")
					For Each CultureNeeded As clRowData In PatchEngine.GetListNew(SQL).Rows
						Dim CurCulture As String
						' A stored value "FR" becomes "fr", then "fr-FR" on the next line; a
						' culture name with only a language part cannot be built here.
						CurCulture = CultureNeeded.FieldData("98606").ValueString.ToLower
						CurCulture += "-" + CurCulture.ToUpper
						' If the CultureInfo constructor throws for a built name, the Catch below
						' logs it and no lookup rows are added for any language.
						Dim item As New CultureInfo(CurCulture)
						' The grouping can return values that differ only in case, e.g. "FR" and
						' "fr", which both map to "fr-FR"; this check keeps one tuple per culture
						' name.
						If Not Cultures.Exists(Function(x) String.Equals(x.Item1, CurCulture)) Then Cultures.Add(New Tuple(Of String, String)(CurCulture, item.DisplayName))
					Next

					If Cultures.Count > 0 Then

						'Neue Lang-Einträge zusammenbauen
						Dim NewLangRows As New List(Of clRowData)
						For Each NewLang As Tuple(Of String, String) In Cultures

							'Prüfen ob dieser Begriff schon vorhanden ist
							Dim CheckSql As New clSQLQueryNew(xtbl.LL.Table)
							' Counts lookup rows with the same key, type Locale and area
							' Backoffice; a new row is built only when the query yields False.
							CheckSql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("73801", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
							CheckSql.Where.AddSimplePart("73801", NewLang.Item1)
							CheckSql.Where.AddSimplePart("73679", "Locale")
							CheckSql.Where.AddSimplePart("73806", "Backoffice")

							If Not PatchEngine.GetBoolFromQuery(CheckSql, False) Then
								' The new key comes from counter "73", and the database UID is
								' used as the owner.
								Dim newRowID As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "73"), Settings.DBProps.UID.Value, "73")
								Dim newRowData As New clRowData(newRowID)
								newRowData.Status = clRowData.enRowStatus.enPreparedForAdding
								newRowData.SetFieldData("73801", NewLang.Item1, False)
								newRowData.SetFieldData("73802", NewLang.Item2, False)
								newRowData.SetFieldData("73679", "Locale", False)
								newRowData.SetFieldData("73806", "Backoffice", False)
								newRowData.SetFieldData("73804", True, False)
								NewLangRows.Add(newRowData)
							End If
						Next

						If NewLangRows.Count > 0 Then
							' All new rows are written in one call, and nothing is written when
							' every culture already exists.
							PatchEngine.AddNewData_NoLog(NewLangRows.ToArray, True, "Patch_1.26.0295")
						End If

					End If
				End Using
			Catch ex As Exception
				' The failure is logged rather than rethrown, so the remaining patches still run.
				LogException("Patch_1.26.0295", ex)
			End Try
		End If
	End Sub

	Private Sub Add_1_26_0297()

		If FieldMap.ContainsKey("98606") Then
			' Maps de to de-DE, en to en-US and any other code x to x-X, e.g. "fr" to "fr-FR",
			' matching the keys from Add_1_26_0295. Only users with a language and no locale are
			' touched, and US_Changed = 1 flags each changed row.
			ExecLayer.Execute("UPDATE Config_US_Users SET US_Locale = CASE US_Language WHEN 'de' THEN 'de-DE' WHEN 'en' THEN 'en-US' ELSE US_Language + '-' + Upper(US_Language) END, US_Changed = 1 WHERE IsNull(US_Language, '') != '' AND IsNull(US_Locale, '') = ''", True)
		End If
	End Sub

	Private Sub Add_1_26_0298()

		'Feld t98815 löschen
		If mdGlobals.FieldMap.ContainsKey("98815") Then
			' The field map entry is removed inside an alter-tables transaction that ends at End
			' Using; the physical column is dropped separately below.
			Using at As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables()
				at.DeleteFieldMapField("98815")
			End Using
		End If

		If CheckFieldExist(xtbl.US.Table.SQLTableName, "US_Format") Then
			ExecLayer.Execute("ALTER TABLE Config_US_Users DROP COLUMN US_Format", True)
		End If
	End Sub

	Private Sub Add_1_26_0300()

		'PW_ItemID massiv vergrößern
		If Not DBLayer.Postgres AndAlso Not DBLayer.WebPostgres Then
			' On SQL Server, reads the current length of the column behind field 94000 from
			' information_schema. The query filters only by schema dbo and column name, so TOP 1
			' takes a single result.
			Dim sql As String = "SELECT TOP 1 CHARACTER_MAXIMUM_LENGTH FROM information_schema.COLUMNS WHERE table_schema='dbo' AND COLUMN_NAME = '" & FieldMap("94000").RealFieldName & "'"
			Dim Maxlength As Integer = 259
			Dim CurrentMaxLenth As Integer = DataEngine.GetIntFromQuery(sql)

			' The column is widened only when it is shorter than 259 characters; an equal or
			' longer column skips both key steps.
			If CurrentMaxLenth < Maxlength Then

				'Der Pk muss gedroppt werden, sonst gibt es Fehlermeldungen bei aktiven SSTables
				Try
					DataEngine.DeletePrimaryKey(xtbl.DL.Table.SQLTableName)
					ExecLayer.Execute("ALTER TABLE " & xtbl.DL.Table.SQLTableName & " ALTER COLUMN " & FieldMap("94000").RealFieldName & " NVARCHAR(" & Maxlength & ") NOT NULL", True)
				Catch EX As Exception
					' The error is shown and execution continues, so the primary key is still
					' recreated below.
					ShowError(EX, _T("...eine Fehlermeldung gab es trotzdem nicht - aber trotzdem eintragen."))
				End Try

				'Neuen PK hinzufügen (ID + Owner)
				Try
					' The new primary key spans the columns of fields 94000 and 94999, the ID and
					' owner columns.
					DataEngine.AddPrimaryKey(xtbl.DL.Table.SQLTableName, {FieldMap("94000").RealFieldName, FieldMap("94999").RealFieldName})
				Catch EX As Exception
					ShowError(EX, _T("...eine Fehlermeldung gab es trotzdem nicht - aber trotzdem eintragen."))
				End Try

			End If
		End If

	End Sub

	''' <summary>
	''' Only reports and changes nothing. It lists Abrechnungstypen, InternalCode parameters, custom
	''' forms and reports whose code, XML or query mentions a language field, each prefixed by its
	''' table ID such as "62/" or "90/".
	''' </summary>
	Private Sub Add_1_26_0301()

		'Listen der betroffenen Objekte anzeigen
		Dim sb As New Text.StringBuilder
		' The SQL of this condition on field 91500 is appended to the custom-forms branch of the
		' union.
		Dim Condition As New clSQLQueryNew.clCondition("91500", True)
		For Each dr As DataRow In DataEngine.GetDataTableFromQuery(
					"SELECT '62/' + AT_Typname
												FROM Fonds_AT_Abrechnungstypen
												WHERE AT_Prozedur LIKE '%US_Language%' OR AT_Prozedur LIKE '%AD_Sprache%' OR AT_Prozedur LIKE '%WL_Language%' OR AT_Prozedur LIKE '%98606%' OR AT_Prozedur LIKE '%B0606%' OR AT_Prozedur LIKE '%45606%'

												UNION ALL

												SELECT '93/' + PM_Key
												FROM config_PM_Parameters
												WHERE PM_Key = 'InternalCode' AND (PM_Value LIKE '%US_Language%' OR PM_Value LIKE '%AD_Sprache%' OR PM_Value LIKE '%WL_Language%' OR PM_Value LIKE '%98606%' OR PM_Value LIKE '%B0606%' OR PM_Value LIKE '%45606%')

												UNION ALL

												SELECT '91/' + CF_ID
												FROM Config_CF_CustomForms
												WHERE CF_XML LIKE '%US_Language%' OR CF_XML LIKE '%AD_Sprache%' OR CF_XML LIKE '%WL_Language%' OR CF_XML LIKE '%98606%' OR CF_XML LIKE '%B0606%' OR CF_XML LIKE '%45606%' AND
												" & Condition.GetSQL & "
												UNION ALL

												SELECT '90/' + RE_ID
												FROM Config_RE_Reports
												WHERE RE_Query LIKE '%US_Language%'
													OR RE_Query LIKE '%AD_Sprache%'
													OR RE_Query LIKE '%WL_Language%'
													OR RE_Query LIKE '%t98t06id%'
													OR RE_Query LIKE '%tb0t06id%'
													OR RE_Query LIKE '%t45t06id%'
													OR RE_Query LIKE '%98606%'
													OR RE_Query LIKE '%B0606%'
													OR RE_Query LIKE '%45606%'").Rows
			sb.AppendLine(MakeText(dr(0)))
		Next

		' The info dialog appears only when at least one entry matched.
		If sb.Length > 0 Then
			ShowInfo(CType(Nothing, clFormWrapper), _T(""), _T(""), _TF("Folgende Einträge sind betroffen: " & vbCrLf & "{0}", sb))
		End If
	End Sub

	Private Sub Add_1_26_0302()

		' Removes field 98606 first from the field map, then as a physical column if it is still
		' present.
		If mdGlobals.FieldMap.ContainsKey("98606") Then			'Ehemals US_Language
			'Feld t98606 löschen
			Using at As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables()
				at.DeleteFieldMapField("98606")
			End Using
			If CheckFieldExist(xtbl.US.Table.SQLTableName, "US_Language") Then
				ExecLayer.Execute("ALTER TABLE Config_US_Users DROP COLUMN US_Language", True)
			End If
		End If
	End Sub

	Private Sub Add_1_26_0303()

		'Immo I3807 + I3808, Textfelder in Informationsfelder konvertieren
		If FieldMap.ContainsKey("I3807") Then
			' Marks the Immo text fields as Informational in the stored field map; each update
			' runs only if its field is mapped.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_Parameters = 'Informational', FL_Changed = 1 WHERE FL_FieldID = 'I3807'", True)
		End If
		If FieldMap.ContainsKey("I3808") Then
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_Parameters = 'Informational', FL_Changed = 1 WHERE FL_FieldID = 'I3808'", True)
		End If
	End Sub

	Private Sub Add_1_26_0305()

		If DBLayer.SQLServer Then
			' SQL Server only; IF EXISTS keeps a repeated run from failing.
			ExecLayer.Execute("DROP TRIGGER IF EXISTS dbo.Trigger_Insert_t60", True)
		End If
	End Sub

	''' <summary>
	''' Adds the value PepCheck to the EreignisTyp lookup and, when events are not central, an EU
	''' row with the key PepCheck.
	''' </summary>
	Private Sub Add_1_26_0304()

		'Ereignistyp anlegen
		AddDefaultLookupListEntries("EreignisTyp", {"PepCheck"})

		'Bei dezentralen Ereignissen einfügen
		If Not Settings.DBProps.UseCentralEvents.Value Then
			Dim NewRowID As New clRowIdentifier("PepCheck", xtbl.EU.Table)
			' CheckUniqueID prevents a second insert when the step runs again; the new row carries
			' only its key.
			If DataEngine.CheckUniqueID(NewRowID) Then
				Dim NewRowData As New clRowData(NewRowID)
				NewRowData.Status = clRowData.enRowStatus.enPreparedForAdding
				DataEngine.AddNewData_NoLog({NewRowData}, True, "Patch_1.26.0304")
			End If
		End If
	End Sub

	Private Sub Add_1_26_0306()

		'Neue Lookup-Liste anlegen
		AddDefaultLookupListEntries("SourceOfFunds")
	End Sub

	Private Sub Add_1_26_0307_UpdateField()

		'Lookup anlegen
		If mdGlobals.FieldMap.ContainsKey("20841") Then
			' Refreshes field 20841 from its defaults in the database; Add_1_26_0307 then fills
			' that field's lookup list from the stored data.
			mdGlobals.FieldMap("20841").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	''' <summary>
	''' Turns the distinct, sorted non-empty values of field 20841 in VT into SourceOfFunds lookup
	''' rows whose key and text are both the value.
	''' </summary>
	Private Sub Add_1_26_0307()

		' Sort numbers start at 100 and rise only for rows actually created. For sorted values
		' "A", "B", "C" where only "B" exists, "A" gets 100 and "C" gets 101.
		Dim startSort As Integer = 100

		'Lässt sich so nicht aus FieldMap bilden, folgende Einträge müssen also angelegt werden
		Dim SearchSQL As New clSQLQueryNew(xtbl.VT.Table)
		SearchSQL.Fields.Add("20841")
		SearchSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("20841"))
		SearchSQL.Distinct = True
		SearchSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("20841"))

		Dim Values As Object(,) = DataEngine.GetListFromQuery(SearchSQL)
		Dim NewRows As New List(Of clRowData)
		If Values IsNot Nothing Then
			' For Each walks every element of the two-dimensional result; with one selected field,
			' each element is one value.
			For Each Value In Values

				Dim checkSQL As New clSQLQueryNew(xtbl.LL.Table)
				checkSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("73801", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
				checkSQL.Where.AddSimplePart("73801", Value)
				checkSQL.Where.AddSimplePart("73679", "SourceOfFunds")
				If DataEngine.GetBoolFromQuery(checkSQL) = False Then
					Dim newID As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "73"), Settings.DBProps.UID.Value, "73")
					Dim newRow As New clRowData(newID)
					newRow.Status = clRowData.enRowStatus.enPreparedForAdding
					newRow.SetFieldData("73801", Value, False)
					newRow.SetFieldData("73802", Value, False)
					newRow.SetFieldData("73679", "SourceOfFunds", False)
					newRow.SetFieldData("73804", True, False)
					newRow.SetFieldData("73803", startSort, False)
					NewRows.Add(newRow)

					startSort += 1
				End If
			Next
		End If

		'neue Datensätze hinzufügen
		If NewRows.Count > 0 Then
			DataEngine.AddNewData_NoLog(NewRows.ToArray, True, "Patch_1.26.0307")
		End If

	End Sub

	Private Sub Add_1_26_0308()

		If mdGlobals.FieldMap.ContainsKey("9G806") Then
			mdGlobals.FieldMap("9G806").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Add_1_26_0309()

		Dim exists As Boolean = False
		If mdGlobals.DBLayer.SQLServer Then
			' The column check is done per database type; on any other type exists stays False and
			' no rows change.
			exists = DataEngine.GetBoolFromQuery("SELECT 1 FROM sys.columns  WHERE Object_ID = Object_ID(N'dbo.AIFM_RM_RisikoMassnahmen') AND Name = N'RM_UmsetzungPlan'")
		ElseIf mdGlobals.DBLayer.Postgres Then
			exists = DataEngine.GetBoolFromQuery("SELECT * FROM information_schema.columns WHERE table_name ILIKE 'AIFM_RM_RisikoMassnahmen' and column_name ILIKE 'RM_UmsetzungPlan'")
		End If
		If mdGlobals.FieldMap.ContainsKey("S0804") Then
			If exists Then
				' Clears RM_UmsetzungPlan in every row and flags each row as changed.
				ExecLayer.Execute("UPDATE AIFM_RM_RisikoMassnahmen SET RM_UmsetzungPlan = NULL, RM_Changed = 1", True)
			End If
		End If
	End Sub

	Private Sub Add_1_26_0310()

		If mdGlobals.FieldMap.ContainsKey("S0804") Then
			' The stored field map row and the loaded FieldMap entry both get the new column name,
			' so later steps use RM_ValidFrom without a reload.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Gültig von', FL_FieldName = 'RM_ValidFrom', FL_Changed = 1 WHERE FL_FieldID = 'S0804'", True)
			mdGlobals.FieldMap("S0804").RealFieldName = "RM_ValidFrom"
		End If
	End Sub

	Private Sub Add_1_26_0311()

		If mdGlobals.FieldMap.ContainsKey("S0805") Then
			' Same rename as in Add_1_26_0310, applied to field S0805 and RM_ValidUntil.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Gültig bis', FL_FieldName = 'RM_ValidUntil', FL_Changed = 1 WHERE FL_FieldID = 'S0805'", True)
			mdGlobals.FieldMap("S0805").RealFieldName = "RM_ValidUntil"
		End If
	End Sub

	Private Sub Add_1_26_0329()

		AddDefaultLookupListEntries("Laenderzugehoerigkeit")
	End Sub

	Private Sub Add_1_26_0330()

		If mdGlobals.FieldMap.ContainsKey("H0500") Then
			mdGlobals.FieldMap("H0500").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	''' <summary>
	''' Rewrites the element text of rights entries whose 99800 value starts with "DataHide" and
	''' whose 99802 value is "§". For example, "DataHideXY" yields table ID "XY", and entries naming
	''' an unmapped table are skipped.
	''' </summary>
	Private Sub Add_1_26_0321()

		Dim SQL As New clSQLQueryNew(xtbl.RS.Table)
		SQL.Where.AddSimplePart("99800", "DataHide", enClause_Operator.Clause_StartsWith)
		SQL.Where.AddSimplePart("99802", "§")
		For Each entry As clRowData In DataEngine.GetRowDataList(SQL.GetSQL, Nothing)
			Dim tableID As String = entry.FieldData("99800").ValueString.Replace("DataHide", "")
			If mdGlobals.TableMap.ContainsKey(tableID) Then
				Dim newEntry As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(entry.FieldData("99800").ValueString.Replace("DataHide", ""))
				Dim params As New List(Of Common.DbParameter)
				' ID, owner and text are passed as parameters rather than spliced into the SQL, so
				' quotes in friendly names reach the database as text.
				params.Add(DBLayer.NewParameter("ID", entry.Key))
				params.Add(DBLayer.NewParameter("Owner", entry.Owner))
				params.Add(DBLayer.NewParameter("Element", "*§Daten/nur bestimmte " & mdGlobals.TableMap(newEntry.TableID).FriendlyName & "(" & newEntry.TableID & ") erlauben/verbieten (Filterbedingung nötig)"))
				ExecLayer.ExecuteWithParameters("Update " & xtbl.RS.Table.SQLTableName & " SET RS_Element = @Element, RS_Changed = 1 WHERE RS_ID = @ID AND RS_Owner = @Owner", params)
			End If
		Next

	End Sub

	Private Sub Add_1_26_0331()

		If mdGlobals.FieldMap.ContainsKey("6V808") Then
			mdGlobals.FieldMap("6V808").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Add_1_26_0332()

		If mdGlobals.FieldMap.ContainsKey("7Q821") Then
			mdGlobals.FieldMap("7Q821").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Add_1_26_0333()

		'Neue Lookup-Liste anlegen 
		AddDefaultLookupListEntries("DMSTyp", {"Grundbuch"})
	End Sub

	Private Sub Add_1_26_0334()

		'Neue Lookup-Liste anlegen 
		AddDefaultLookupListEntries("WS_Transparenzregister")
	End Sub

	''' <summary>
	''' Renames six tables from the Immo_ prefix to the Asset_ prefix; each row of the array holds
	''' the table ID, the old name and the new name.
	''' </summary>
	Private Sub Add_1_26_0361()

		'Tabellen umbenennen 
		Dim Tables As String(,) = {
			{"L0", "Immo_IA_ImmoAsset", "Asset_IA_ImmoAsset"},
			{"L1", "Immo_IV_Lease", "Asset_IV_Lease"},
			{"L2", "Immo_IE_LeaseRate", "Asset_IE_LeaseRate"},
			{"L3", "Immo_IY_LeaseRateType", "Asset_IY_LeaseRateType"},
			{"L4", "Immo_IC_Credit", "Asset_IC_Credit"},
			{"L5", "Immo_IG_CreditRate", "Asset_IG_CreditRate"}
		}

		For c As Integer = 0 To Tables.GetUpperBound(0)
			Dim oldTableID As String = Tables(c, 0)
			Dim oldName As String = Tables(c, 1)
			Dim newName As String = Tables(c, 2)

			' A table is renamed only when the old name exists and the new one does not, so a
			' repeated run neither fails nor overwrites an existing table.
			If DataEngine.CheckSQLObjectExists(oldName) AndAlso Not DataEngine.CheckSQLObjectExists(newName) Then

				'Tabelle umbenennen
				If DBLayer.SQLServer Then
					' sp_rename takes the schema-qualified old name and the bare new name.
					ExecLayer.Execute(String.Format("EXEC sp_rename 'dbo.{0}', '{1}'", oldName, newName), True)
				ElseIf DBLayer.Postgres Then
					ExecLayer.Execute(String.Format("ALTER TABLE {0} RENAME TO {1}", oldName, newName), True)
				End If

				'Fieldmap und Tablemap bereinigen
				ExecLayer.Execute(String.Format("UPDATE Config_FL_Fieldmap SET FL_TableName = '{1}', FL_Changed = 1 WHERE FL_TableName = '{0}'", oldName, newName), True)
				' Points the loaded TableMap entry for this table ID at the new name, to match the
				' field map rows updated just above.
				mdGlobals.TableMap(oldTableID).SQLTableName = newName
			End If
		Next

	End Sub

	''' <summary>
	''' Adds H1808 to the comma-separated MandatorStructureDisplayFields setting, once only. It goes
	''' directly after H1805 when H1805 is present, otherwise at the end. The Contains checks test
	''' substrings of the whole setting.
	''' </summary>
	Private Sub Add_1_26_0372()

		If FieldMap.ContainsKey("H1808") Then
			If mdGlobals.Settings.DBProps.MandatorStructureDisplayFields.Value.Contains("H1808") = False Then
				If FieldMap.ContainsKey("H1805") AndAlso mdGlobals.Settings.DBProps.MandatorStructureDisplayFields.Value.Contains("H1805") = True Then
					'IBAN soll nach insolvenzverfahren angezeigt werden
					Dim strSplit As String() = mdGlobals.Settings.DBProps.MandatorStructureDisplayFields.Value.Split({"H1805"}, StringSplitOptions.None)
					' For "A,H1805,B", splitting on "H1805" gives "A," and ",B", which rebuild to
					' "A,H1805,H1808,B".
					mdGlobals.Settings.DBProps.MandatorStructureDisplayFields.Value = strSplit(0) & "H1805" & "," & "H1808" & strSplit(1)
				Else
					mdGlobals.Settings.DBProps.MandatorStructureDisplayFields.Value += "," & "H1808"
				End If
			End If
		End If
	End Sub

	Private Sub Add_1_26_0377()

		'Neuer Lookup-Wert "RateAdditionalUnit" anlegen
		AddDefaultLookupListEntries("RateAdditionalUnit")
	End Sub

	Private Sub Add_1_26_0378()

		'Neuer Lookup-Wert "ValutaType" anlegen
		AddDefaultLookupListEntries("ValutaType")
	End Sub

	Private Sub Add_1_26_0379()

		'Neuer Lookup-Wert "PaymentPlanOverviewFlags" anlegen
		AddDefaultLookupListEntries("PaymentPlanOverviewFlags")
	End Sub

	Private Sub Add_1_26_0383()

		If FieldMap.ContainsKey("G2803") Then
			FieldMap("G2803").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Add_1_26_0384()

		'Prozess-ID in Verkaufsvorbereitung, Verwertung, BWA setzen
		If mdGlobals.FieldMap.ContainsKey("A0811") Then
			' Each tuple pairs a TF field with a process type. Every distinct process ID found in
			' that field gets the type written to the PZ column of field A0811.
			For Each tab As Tuple(Of String, clProcess.enProcessType) In {
					New Tuple(Of String, clProcess.enProcessType)("29829", clProcess.enProcessType.enExperience),		'BWA
					New Tuple(Of String, clProcess.enProcessType)("29827", clProcess.enProcessType.enSell),
					New Tuple(Of String, clProcess.enProcessType)("296A0", clProcess.enProcessType.enSubscription)
					}

				Dim SQL = New clSQLQueryNew(xtbl.TF.Table)
				SQL.Fields.Add(tab.Item1)
				SQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(tab.Item1))
				SQL.Distinct = True
				For Each tf In DataEngine.GetListNew(SQL).Rows
					Dim params As New List(Of Common.DbParameter)
					params.Add(DBLayer.NewParameter("ID", tf.FieldData(tab.Item1).ValueString))
					' The enum's integer value is placed in the SQL text, while the process ID is
					' passed as a parameter.
					ExecLayer.ExecuteWithParameters("UPDATE " & xtbl.PZ.Table.SQLTableName & " SET " & FieldMap("A0811").RealFieldName & " = " & MakeInt(tab.Item2) & ", PZ_Changed = 1 WHERE PZ_ID = @ID", params)
				Next

			Next
		End If
	End Sub

	Private Sub Add_1_26_0387()

		' Registers each of the fourteen fields 98801 to 98814 with AddIgnoreFieldForCloning.
		AddIgnoreFieldForCloning("98801")
		AddIgnoreFieldForCloning("98802")
		AddIgnoreFieldForCloning("98803")
		AddIgnoreFieldForCloning("98804")
		AddIgnoreFieldForCloning("98805")
		AddIgnoreFieldForCloning("98806")
		AddIgnoreFieldForCloning("98807")
		AddIgnoreFieldForCloning("98808")
		AddIgnoreFieldForCloning("98809")
		AddIgnoreFieldForCloning("98810")
		AddIgnoreFieldForCloning("98811")
		AddIgnoreFieldForCloning("98812")
		AddIgnoreFieldForCloning("98813")
		AddIgnoreFieldForCloning("98814")
	End Sub

End Class
