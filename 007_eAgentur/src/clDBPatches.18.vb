' Numbered database upgrade steps for the clDBPatches partial class, each reshaping one part of
' the schema, the fieldmap metadata, stored configuration or seeded lookup-list data. Most steps
' first check the shared FieldMap (or TableMap) cache and do nothing when the field or table is
' absent, so an installation without that field skips the step. Writes go through ExecLayer,
' DBLayer or DataEngine. Several steps change both the Config_FL_Fieldmap row and the cached
' FieldMap entry, so later code in the same run sees the new value. Type changes go through an
' alter-tables transaction held in a Using block, so it is disposed even when a change throws.
Imports garveLin.mdFieldmap
Imports System.Data.Common

Partial Public Class clDBPatches

	''' <summary>
	''' Recalculates the stored hash in field 91914 for every CF row that already has one. Each
	''' row's configuration is passed through ChangeOwnerInConfigurationRow, serialized to config
	''' XML, converted to UTF-8 bytes and hashed with clGitlabApi.CalcBlobHash.
	''' </summary>
	Private Sub Patch_1_19_120()

		Dim sql As clSQLQueryNew = New clSQLQueryNew(xtbl.CF.Table, enSqlFlags.None)
		' Limits the query to rows whose 91914 value is not empty, so rows that never had a hash
		' are not given one.
		sql.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("91914"))

		Dim rows As List(Of clRowData) = New List(Of clRowData)
		' Changed rows are collected in a list and written only after the reader has been
		' disposed, so no update runs while the reader is still open.
		Using reader As DbDataReader = DataEngine.GetDataReaderFromQuery(sql, True, Nothing, True, True, -1)
			Dim row As clRowData = Nothing
			While reader.Read()
				row = New clRowData(reader)
				' CRLF is turned into LF before hashing, so the hash does not depend on line
				' endings. For example, "a" & vbCrLf & "b" and "a" & vbLf & "b" produce the same
				' bytes and the same hash.
				Dim hash As String = clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(mdConfigurationManagement.ChangeOwnerInConfigurationRow(row, "configuration").ToConfigXML().Replace(vbCrLf, vbLf)))
				' Only rows whose stored hash differs are queued. Running the step again after the
				' hashes match writes nothing.
				If hash <> row.FieldData("91914", Nothing).ValueString Then
					row.SetFieldData("91914", hash, False)
					rows.Add(row)
				End If
			End While
		End Using

		For Each row As clRowData In rows
			' The update matches both CF_ID (row.Key) and CF_Owner = Settings.UID, so rows with
			' another owner are left as they are. It also sets CF_Changed and stamps the patch
			' name and the current time.
			ExecLayer.ExecuteWithParameters("UPDATE Config_CF_CustomForms SET CF_ConfigHash = @ConfigHash, CF_Changed = 1, CF_ModifiedBy = 'Patch_1.19.0120', CF_Modified = @Modified WHERE CF_ID = @ID AND CF_Owner = @Owner",
											{DBLayer.NewParameter("ConfigHash", row.FieldData("91914", Nothing).ValueString), DBLayer.NewParameter("Modified", DateTime.Now), DBLayer.NewParameter("ID", row.Key), DBLayer.NewParameter("Owner", Settings.UID)},
											True, 0)
		Next

	End Sub

	''' <summary>
	''' changes the field H0817 from int to string.
	''' </summary>
	Private Sub Patch_1_19_121()
		' Checks both that H0817 exists and that it is still enInt, so the step is skipped once
		' the type has changed. The fieldmap row is updated first, then the physical column is
		' altered to NVARCHAR(250), and last the cached entry is set to enString, so the cache
		' only changes after both database statements have run.
		If FieldMap.ContainsKey("H0817") AndAlso FieldMap.Item("H0817").FieldType = enFieldType.enInt Then
			' update fieldmap fieldtype
			ExecLayer.ExecuteWithParameters("UPDATE Config_FL_Fieldmap SET FL_FieldType = 1, FL_Changed = 1, FL_ModifiedBy = 'Patch_1.19.0121', FL_Modified = @Modified WHERE FL_FieldID = 'H0817'",
											{DBLayer.NewParameter("Modified", DateTime.Now)},
											True, 0)

			' update database
			ExecLayer.Execute("ALTER TABLE " & xtbl.MO.Table.SQLTableName & " ALTER COLUMN " & FieldMap.Item("H0817").RealFieldName & " NVARCHAR(250)", True, -1, True)
			' change fieldmap
			FieldMap.Item("H0817").FieldType = enFieldType.enString
		End If

	End Sub

	Private Sub Patch_1_19_122()
		' ContainsKey guards the Item lookup, so installations without 9S802 skip this step.
		If FieldMap.ContainsKey("9S802") Then
			FieldMap.Item("9S802").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_19_123()
		' Seeds the lookup group named here. The same helper is used by the later steps that take
		' only a group name.
		AddDefaultLookupListEntries("CasePriorityProcessPriorityMapping")
	End Sub

	Private Sub Patch_1_19_124()
		If FieldMap.ContainsKey("7R930") Then
			FieldMap.Item("7R930").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_19_125()
		AddDefaultLookupListEntries("mimevelOnlineAPIUserParameter")
	End Sub

	Private Sub Patch_1_19_126()
		AddDefaultLookupListEntries("MeldungsEmpfaenger")
	End Sub

	''' <summary>
	''' Makes the same UpdateWithDefaults call on 7R930 as Patch_1_19_124.
	''' </summary>
	Private Sub Patch_1_19_127()
		If FieldMap.ContainsKey("7R930") Then
			FieldMap.Item("7R930").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	''' <summary>
	''' Patch_1_19_135 repeats this call for WS_OpenData.
	''' </summary>
	Private Sub Patch_1_19_128()
		AddDefaultLookupListEntries("WS_OpenData")
	End Sub

	Private Sub Patch_1_19_129()
		AddDefaultLookupListEntries("StatusVorgang")
	End Sub

	Private Sub Patch_1_19_130()
		If FieldMap.ContainsKey("Q4032") Then
			FieldMap.Item("Q4032").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_19_131()
		AddDefaultLookupListEntries("EigenschaftGruppe")
	End Sub

	Private Sub Patch_1_19_132()
		If FieldMap.ContainsKey("Q4056") Then
			FieldMap.Item("Q4056").UpdateWithDefaults(ExecLayer)
		End If

	End Sub

	Private Sub Patch_1_19_133()
		' Each of the six fields is changed to enFloat inside one alter-tables transaction, and
		' only when it exists. The remaining arguments are passed as empty strings.
		Using job As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
			If FieldMap.ContainsKey("Q0016") Then _
				job.ChangeFieldmapField(job, "Q0016", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q0021") Then _
				job.ChangeFieldmapField(job, "Q0021", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q3828") Then _
				job.ChangeFieldmapField(job, "Q3828", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q3829") Then _
				job.ChangeFieldmapField(job, "Q3829", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q5004") Then _
				job.ChangeFieldmapField(job, "Q5004", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q5007") Then _
				job.ChangeFieldmapField(job, "Q5007", "", "", "", "", enFieldType.enFloat, "", "")
		End Using
	End Sub

	Private Sub Patch_1_19_134()
		' Prüfen ob das alte Fieldmap Feld "Typ" vorhanden ist
		' Statt das Feld umzubenennen wird der Anzeigename einfach geändert
		If FieldMap.ContainsKey("46000") Then
			' The WHERE clause also requires FL_FriendlyName = 'Typ', so a name that was already
			' changed is kept. The cache is then reloaded from the table rather than set to 'ID',
			' so it matches whatever the row now holds.
			ExecLayer.Execute(
			 "UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'ID', FL_Changed = 1 WHERE FL_FieldID = '46000' AND FL_FriendlyName='Typ'", True, -1, True)
			' Update Config values
			mdGlobals.FieldMap.Item("46000").FriendlyName = DataEngine.GetStrFromQuery(
				"SELECT FL_FriendlyName FROM Config_FL_Fieldmap WHERE FL_FieldID='46000'", False, Nothing)
		End If

	End Sub

	Private Sub Patch_1_19_135()
		AddDefaultLookupListEntries("WS_OpenData")
	End Sub

	Private Sub Patch_1_19_136()
		If FieldMap.ContainsKey("L0814") Then
			FieldMap.Item("L0814").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_19_137()
		AddDefaultLookupListEntries("KontoZweck")
	End Sub

	Private Sub Patch_1_19_138()
		AddDefaultLookupListEntries("KontoArt")
	End Sub

	''' <summary>
	''' Ändern der Felder auf Dezimal
	''' </summary>
	Private Sub Patch_1_19_141()
		' Same pattern as Patch_1_19_133, applied to twelve more fields that are switched to
		' enFloat.
		Using job As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
			If FieldMap.ContainsKey("Q4032") Then _
				job.ChangeFieldmapField(job, "Q4032", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4038") Then _
				job.ChangeFieldmapField(job, "Q4038", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4048") Then _
				job.ChangeFieldmapField(job, "Q4048", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4056") Then _
				job.ChangeFieldmapField(job, "Q4056", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4058") Then _
				job.ChangeFieldmapField(job, "Q4058", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4059") Then _
				job.ChangeFieldmapField(job, "Q4059", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4060") Then _
				job.ChangeFieldmapField(job, "Q4060", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4062") Then _
				job.ChangeFieldmapField(job, "Q4062", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4063") Then _
				job.ChangeFieldmapField(job, "Q4063", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4065") Then _
				job.ChangeFieldmapField(job, "Q4065", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4066") Then _
				job.ChangeFieldmapField(job, "Q4066", "", "", "", "", enFieldType.enFloat, "", "")
			If FieldMap.ContainsKey("Q4106") Then _
				job.ChangeFieldmapField(job, "Q4106", "", "", "", "", enFieldType.enFloat, "", "")
		End Using
	End Sub

	Private Sub Patch_1_19_142()
		If FieldMap.ContainsKey("Q4034") Then
			' The format is set on the cached entry before Update persists it, so this order must
			' be kept. "N0" is the .NET number format with no decimals. For example, 1234.4 is
			' shown as "1,234" under en-US.
			FieldMap.Item("Q4034").FieldFormat = "N0"
			FieldMap.Item("Q4034").Update(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4043") Then
			FieldMap.Item("Q4043").FieldFormat = "N0"
			FieldMap.Item("Q4043").Update(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4053") Then
			FieldMap.Item("Q4053").FieldFormat = "N0"
			FieldMap.Item("Q4053").Update(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4084") Then
			FieldMap.Item("Q4084").FieldFormat = "N0"
			FieldMap.Item("Q4084").Update(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4090") Then
			FieldMap.Item("Q4090").FieldFormat = "N0"
			FieldMap.Item("Q4090").Update(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4096") Then
			FieldMap.Item("Q4096").FieldFormat = "N0"
			FieldMap.Item("Q4096").Update(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4107") Then
			FieldMap.Item("Q4107").FieldFormat = "N0"
			FieldMap.Item("Q4107").Update(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_19_143()
		If FieldMap.ContainsKey("I0501") Then
			FieldMap.Item("I0501").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_19_144()
		Using job As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
			' Runs when Q4018 exists and changes Q4032 to enFloat with format "N2". For example,
			' 3.14159 is shown as "3.14".
			If FieldMap.ContainsKey("Q4018") Then _
				job.ChangeFieldmapField(job, "Q4032", "", "", "", "", enFieldType.enFloat, "N2", "")
		End Using
	End Sub

	Private Sub Patch_1_19_145()
		If FieldMap.ContainsKey("Q4081") Then
			FieldMap.Item("Q4081").UpdateWithDefaults(ExecLayer)
		End If
		If FieldMap.ContainsKey("Q4195") Then
			FieldMap.Item("Q4195").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_20_148()
		AddDefaultLookupListEntries("DAC6Nexus")
	End Sub

	''' <summary>
	''' Neue Lookliste für DAC6 Role
	''' </summary>
	Private Sub Patch_1_20_149()
		AddDefaultLookupListEntries("DAC6Role")
	End Sub

	Private Sub Patch_1_20_150()
		AddDefaultLookupListEntries("DAC6Type")
	End Sub

	Private Sub Patch_1_20_151()
		AddDefaultLookupListEntries("DAC6DisclosureReason")
	End Sub

	Private Sub Patch_1_20_152()
		AddDefaultLookupListEntries("DAC6Hallmarks")
	End Sub

	Private Sub Patch_1_20_153()
		' Each of the six field IDs is passed to AddFieldToAnonymise one at a time.
		Dim ids As String() = {
			"6G801", "6G803", "6G804", "6G805", "6G806", "6G807"
		}
		For Each fid As String In ids
			AddFieldToAnonymise(fid)
		Next
	End Sub

	Private Sub Patch_1_21_159()
		AddDefaultLookupListEntries("Config_Mandators")
	End Sub

	''' <summary>
	''' Add global Lookup list records for the current user as Mandator
	''' </summary>
	Private Sub Patch_1_21_160()
		' Builds a new lookup-list row keyed by the next counter value for "73" in the LL table,
		' and marks it enPreparedForAdding.
		Dim row As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "73"), xtbl.LL.Table))
		row.Status = clRowData.enRowStatus.enPreparedForAdding
		' Puts the row in group Config_Mandators, uses Settings.UID for both 73801 and 73802, and
		' sets 73803 to "001".
		row.SetFieldData("73679", "Config_Mandators", False)
		row.SetFieldData("73801", Settings.UID, False)
		row.SetFieldData("73802", Settings.UID, False)
		row.SetFieldData("73803", "001", False)
		' The boolean argument is True only when the COUNT finds no Config_Mandators row whose
		' LL_Key is the current UID. Single quotes in the UID are doubled, so abc'd becomes abc''d
		' inside the literal.
		DataEngine.AddNewData_NoLog({row}, MakeInt(DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM crm_LL_LookupListen WHERE LL_Group = 'Config_Mandators' AND LL_Key = '" & Replace(Settings.UID, "'", "''") & "'", False, Nothing)) = 0, "Patch_1.21.0160", Nothing)
	End Sub

	Private Sub Patch_1_22_168()
		AddDefaultLookupListEntries("PaymentMethod")
	End Sub

	Private Sub Patch_1_22_169()
		AddDefaultLookupListEntries("WS_Unzer")
	End Sub

	Private Sub Patch_1_22_170()
		' On SQL Server the helper renames the column. On Postgres the DO block renames it only
		' when the old column exists and the new one does not, and ILIKE makes the table and
		' column match case-insensitive. On any other DBMS nothing is renamed.
		If DBLayer.SQLServer() Then
			DBLayer.RenameDbColumn("AIFM_ML_Meldungen", "ML_InlaenderAbhaengig", "ML_GroupDependency")
		ElseIf DBLayer.Postgres() Then
			'dieser block ist notwendig, da dbms.renamecolumn nur für die erste column mit dem namen geht. wenn beide spalten existieren, dann geht es nicht.
			ExecLayer.Execute("DO $$
											BEGIN
											  IF EXISTS(SELECT *
												FROM information_schema.columns
												WHERE table_name ILIKE 'AIFM_ML_Meldungen' and column_name ILIKE 'ML_InlaenderAbhaengig')
												AND NOT EXISTS(SELECT *
												FROM information_schema.columns
												WHERE table_name ILIKE 'AIFM_ML_Meldungen' and column_name ILIKE 'ML_GroupDependency')
											  THEN
												  IF NOT EXISTS(SELECT *
													FROM information_schema.columns
													WHERE table_name ILIKE 'AIFM_ML_Meldungen' and column_name ILIKE 'ML_GroupDependency')
												  THEN
													  ALTER TABLE public.AIFM_ML_Meldungen RENAME COLUMN ML_InlaenderAbhaengig TO ML_GroupDependency;
												  END IF;
											  END IF;
											END $$;
											", True, -1, True)

		End If
	End Sub

	Private Sub Patch_1_22_171()
		If FieldMap.ContainsKey("Q0183") Then
			' Points the fieldmap entry for Q0183 at ML_GroupDependency, the column name produced
			' by Patch_1_22_170, and gives it a new friendly name. Only the table row changes; the
			' cached FieldMap entry is not touched.
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'ML_GroupDependency', FL_FriendlyName = 'Vom Konzern abhängig', FL_Changed = 1 WHERE FL_FieldID = 'Q0183'", True, -1, True)
		End If
	End Sub

	Private Sub Patch_1_22_172()
		If mdGlobals.FieldMap.ContainsKey("65809") Then
			Using job As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
				' Uses the longer ChangeFieldmapField overload to set 65809 to enString.
				job.ChangeFieldmapField("65809", "", "", "", "", enFieldType.enString, "", "", "", Nothing, True, Nothing, Nothing)
			End Using
		End If

	End Sub

	Private Sub Patch_1_22_173()
		If mdGlobals.FieldMap.ContainsKey("R7503") Then
			FieldMap.Item("R7503").UpdateWithDefaults(ExecLayer)
		End If
		If mdGlobals.FieldMap.ContainsKey("R7509") Then
			FieldMap.Item("R7509").UpdateWithDefaults(ExecLayer)
		End If
		If mdGlobals.FieldMap.ContainsKey("R7508") Then
			FieldMap.Item("R7508").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_1_22_174()
		If mdGlobals.FieldMap.ContainsKey("65809") Then
			Using job As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
				' Passes -1 as the type and "Lookup,PaymentMethod" in the ninth argument. This
				' ties 65809 to the PaymentMethod group seeded by Patch_1_22_168.
				job.ChangeFieldmapField("65809", "", "", "", "", -1, "", "", "Lookup,PaymentMethod", Nothing, True, Nothing, Nothing)
			End Using
		End If
	End Sub

	Private Sub Patch_1_22_175()
		' Runs only while table S3 still maps to AIFMD_TH_Thresholds. The FL_TableName of every
		' fieldmap row for S3 is rewritten first, then the physical table is renamed.
		If mdGlobals.TableMap.ContainsKey("S3") AndAlso mdGlobals.TableMap("S3").SQLTableName = "AIFMD_TH_Thresholds" Then
			ExecLayer.Execute(String.Format("UPDATE Config_FL_Fieldmap SET FL_TableName = 'AIFM_TH_Thresholds' WHERE FL_TableID = '{0}'", "S3"), True, -1, True)
			DBLayer.RenameDbTable("AIFMD_TH_Thresholds", "AIFM_TH_Thresholds")
		End If
	End Sub

	Private Sub Patch_1_22_176()
		AddDefaultLookupListEntries("WS_Wallet")
	End Sub

	Private Sub Patch_1_22_177()
		AddDefaultLookupListEntries("WS_Tangany")
	End Sub

	Private Sub Patch_1_22_178()
		' Passes a one-entry array, MimevelOnlineAutoGenerated, along with the group name.
		AddDefaultLookupListEntries("EigenschaftGruppe", {"MimevelOnlineAutoGenerated"})
	End Sub

	Private Sub Patch_1_22_179()
		AddDefaultLookupListEntries("YesNo")
	End Sub


	Private Sub Patch_1_22_180()
		AddDefaultLookupListEntries("Vellezo_ExperienceFinancialInstruments")
	End Sub

	Private Sub Patch_1_22_181()
		AddDefaultLookupListEntries("Vellezo_ExperienceCryptoTransactionShare")
	End Sub

	Private Sub Patch_1_22_182()
		AddDefaultLookupListEntries("Vellezo_ExperienceProfession")
	End Sub

	Private Sub Patch_1_22_183()
		AddDefaultLookupListEntries("Vellezo_ExperienceTransactionSize")
	End Sub

	Private Sub Patch_1_22_184()
		AddDefaultLookupListEntries("ProductConfigTypes")
	End Sub

	Private Sub Patch_1_22_185()
		AddDefaultLookupListEntries("ProductConfigGroups")
	End Sub

	Private Sub Patch_1_23_186()
		' Each of the three fields is refreshed only when it exists, using single-line If
		' statements.
		If mdGlobals.FieldMap.ContainsKey("2C800") Then mdGlobals.FieldMap.Item("2C800").UpdateWithDefaults(ExecLayer)
		If mdGlobals.FieldMap.ContainsKey("2C802") Then mdGlobals.FieldMap.Item("2C802").UpdateWithDefaults(ExecLayer)
		If mdGlobals.FieldMap.ContainsKey("2C801") Then mdGlobals.FieldMap.Item("2C801").UpdateWithDefaults(ExecLayer)
	End Sub

	Private Sub Patch_1_23_187()
		If mdGlobals.FieldMap.ContainsKey("2C000") Then
			Using job As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
				' Changes 2C000 to enTimeStamp through the long overload, inside its own
				' alter-tables transaction.
				job.ChangeFieldmapField("2C000", "", "", "", "", enFieldType.enTimeStamp, "", "", "", Nothing, True, Nothing, Nothing)
			End Using
		End If
	End Sub

	Private Sub Patch_1_23_189()
		' Refreshes H1803 with UpdateWithDefaults when the field exists.
		If mdGlobals.FieldMap.ContainsKey("H1803") Then
			mdGlobals.FieldMap.Item("H1803").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

End Class
