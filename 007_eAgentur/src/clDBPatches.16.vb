' Upgrade steps for the database, one private Sub per patch, each moving the schema, the fieldmap
' configuration, the parameter rows or the lookup lists to a later state. Most patches look up a
' field ID in the in-memory FieldMap dictionary and, only if it is present, call
' UpdateWithDefaults on that entry with ExecLayer. Others run SQL through ExecLayer, rename
' objects through DBLayer, or change fields inside a DataEngine.BeginAlterTables transaction held
' by a Using block. Several patches change both the database and the shared in-memory state
' (FieldMap, xtbl) so the two stay in step. Nearly every step is guarded by a key check or an
' exact-value WHERE clause, so a database that lacks the field or has already been changed is left
' as it is.
Option Strict On
Option Explicit On
Option Infer Off

Partial Public Class clDBPatches

  ''' <summary>
  ''' Moves data from column EE_SoucreID to EE_SourceID on crm_EE_Events. If both columns exist, the
  ''' data is copied and the source is dropped. If only the source exists, it is renamed. If only
  ''' the target exists, or neither does, nothing happens.
  ''' </summary>
  Private Sub _Patch_1_01_0247()
    Dim TargetColumnExists As Boolean
    Dim SourceColumnExists As Boolean

    ' The query returns a row only when the named column exists on dbo.crm_EE_Events, and MakeBool
    ' turns the scalar result into the flag.
    TargetColumnExists = MakeBool(ExecLayer.ExecuteScalar("SELECT 1 AS EXIST FROM sys.columns  WHERE Object_ID = Object_ID(N'dbo.crm_EE_Events') AND Name = N'EE_SourceID'"))
    SourceColumnExists = MakeBool(ExecLayer.ExecuteScalar("SELECT 1 AS EXIST FROM sys.columns  WHERE Object_ID = Object_ID(N'dbo.crm_EE_Events') AND Name = N'EE_SoucreID'"))

    ' The copy runs before the drop in the same batch. Reversing them would lose the source data.
    ' The UPDATE has no WHERE clause, so every row's EE_SourceID is overwritten with the source
    ' value, including rows where it already held data.
    If TargetColumnExists AndAlso SourceColumnExists Then
      ' copy the data from source to target
      ExecLayer.Execute("UPDATE crm_EE_Events SET EE_SourceID = EE_SoucreID;
ALTER TABLE crm_EE_Events DROP COLUMN EE_SoucreID;")

    ElseIf SourceColumnExists AndAlso Not TargetColumnExists Then
      ' A rename keeps the data in place, so no copy is needed when the target column does not
      ' exist yet.
      DBLayer.RenameDbColumn("crm_EE_Events", "EE_SoucreID", "EE_SourceID")
    End If
  End Sub

  ''' <summary>
  ''' Points the persisted fieldmap row for 7K802 at EE_SourceID first, then runs UpdateWithDefaults
  ''' on the in-memory entry. Both steps are skipped when the ID is not in FieldMap.
  ''' </summary>
  Private Sub _Patch_1_01_0250()
    If FieldMap.ContainsKey("7K802") Then
      ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'EE_SourceID' WHERE FL_FieldID = '7K802'")
      FieldMap("7K802").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Each UpdateWithDefaults patch follows the same pattern. A field ID missing from FieldMap is
  ''' skipped silently, so the patch does nothing on a database without that field.
  ''' </summary>
  Private Sub _Patch_1_01_0257()
    If FieldMap.ContainsKey("I2812") Then
      FieldMap("I2812").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Deletes field Q4801 through an alter-tables transaction, then removes it from FieldMap so
  ''' later lookups in the same run no longer find it. The Using block disposes the transaction even
  ''' if the deletion throws.
  ''' </summary>
  Private Sub _Patch_1_01_0268()
    If FieldMap.ContainsKey("Q4801") Then
      Using TX As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
        TX.DeleteFieldMapField("Q4801")
        FieldMap.Remove("Q4801")
      End Using
    End If

  End Sub

  ''' <summary>
  ''' The two IDs are handled independently, so either one can be absent without affecting the
  ''' other.
  ''' </summary>
  Private Sub _Patch_1_01_0285()
    If FieldMap.ContainsKey("9G800") Then
      FieldMap("9G800").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("9G801") Then
      FieldMap("9G801").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  Private Sub _Patch_1_01_0284()
    If FieldMap.ContainsKey("98803") Then
      FieldMap("98803").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("98804") Then
      FieldMap("98804").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' 7R801 is also updated by _Patch_1_01_0093, so a database that gets both patches has defaults
  ''' applied to it twice.
  ''' </summary>
  Private Sub _Patch_1_01_0293_Fields()
    If FieldMap.ContainsKey("7R806") Then
      FieldMap("7R806").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("7R801") Then
      FieldMap("7R801").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Nine separate guarded calls. An ID missing from FieldMap does not stop the IDs after it from
  ''' being updated.
  ''' </summary>
  Private Sub _Patch_1_01_0322()
    If FieldMap.ContainsKey("Q4158") Then
      FieldMap("Q4158").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4159") Then
      FieldMap("Q4159").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4168") Then
      FieldMap("Q4168").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4170") Then
      FieldMap("Q4170").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4175") Then
      FieldMap("Q4175").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4177") Then
      FieldMap("Q4177").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4178") Then
      FieldMap("Q4178").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4179") Then
      FieldMap("Q4179").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4180") Then
      FieldMap("Q4180").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Removes the parameter row with key AutoCompleteComplexSearch. It reads the row from the table
  ''' named by xtbl.PM, then passes it as a one-element array to DeleteData_Patch together with the
  ''' patch label.
  ''' </summary>
  Private Sub _Patch_1_01_0023()
    Dim DR As clRowData = DataEngine.GetRowDataFromQuery($"SELECT * FROM {xtbl.PM.Table.SQLTableName} WHERE PM_Key = 'AutoCompleteComplexSearch'")
    ' GetRowDataFromQuery can return Nothing when no row matches, and in that case nothing is
    ' deleted.
    If DR IsNot Nothing Then
      DataEngine.DeleteData_Patch({DR}, "Patch 1.01.0023")
    End If
  End Sub

  ''' <summary>
  ''' Counts the rows that _Patch_1_01_0023 would delete and returns the count as a Boolean. A count
  ''' of 0 means the row is already gone.
  ''' </summary>
  Private Function _Patch_1_01_0023_Check() As Boolean
    Return MakeBool(ExecLayer.ExecuteScalar($"SELECT Count(*) FROM {xtbl.PM.Table.SQLTableName} WHERE PM_Key = 'AutoCompleteComplexSearch'"))
  End Function

  Private Sub _Patch_1_01_0037()
    If FieldMap.ContainsKey("6V803") Then
      FieldMap("6V803").UpdateWithDefaults(ExecLayer)
    End If
  End Sub
  Private Sub _Patch_1_01_0042()
    If FieldMap.ContainsKey("H0818") Then
      FieldMap("H0818").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Unlike the other AddDefaultLookupListEntries calls in this file, this one passes a key array,
  ''' {"K"}, along with the group name TicketTyp.
  ''' </summary>
  Private Sub _Patch_1_01_0045()
    AddDefaultLookupListEntries("TicketTyp", {"K"})
  End Sub

  Private Sub _Patch_1_01_0058()
    If FieldMap.ContainsKey("7D505") Then
      FieldMap("7D505").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Deletes 7L500 only when its RealFieldName is exactly ER_Identifier and its FriendlyName is
  ''' exactly Bezeichner. String.Equals compares case-sensitively, so a field that was renamed or
  ''' relabelled is kept.
  ''' </summary>
  Private Sub _Patch_1_01_0060()
    If FieldMap.ContainsKey("7L500") Then
      If FieldMap("7L500").RealFieldName.Equals("ER_Identifier") AndAlso FieldMap("7L500").FriendlyName.Equals("Bezeichner") Then
        Using TX As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
          TX.DeleteFieldMapField("7L500")
          ' Inside the same transaction, the config row is deleted by SQL, matched on both the ID
          ' and the field name.
          ExecLayer.ExecuteScalar("DELETE FROM Config_FL_Fieldmap where FL_FieldID = '7L500' AND FL_FieldName = 'ER_Identifier'")
        End Using
      End If
    End If
  End Sub

  ''' <summary>
  ''' Removes the config rows for H2905 and H2906 by SQL alone, without an alter-tables transaction,
  ''' and drops each entry from FieldMap. The dictionary entry is removed even when the DELETE
  ''' matches no row because FL_FieldName differs.
  ''' </summary>
  Private Sub _Patch_1_01_0069()
    If FieldMap.ContainsKey("H2905") Then
      ExecLayer.ExecuteScalar("DELETE FROM Config_FL_Fieldmap where FL_FieldID = 'H2905' AND FL_FieldName = 'DF_Modified'")
      FieldMap.Remove("H2905")
    End If
    If FieldMap.ContainsKey("H2906") Then
      ExecLayer.ExecuteScalar("DELETE FROM Config_FL_Fieldmap where FL_FieldID = 'H2906' AND FL_FieldName = 'DF_ModifiedBy'")
      FieldMap.Remove("H2906")
    End If
  End Sub

  Private Sub _Patch_1_01_0074()
    If FieldMap.ContainsKey("65806") Then
      FieldMap("65806").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("6I836") Then
      FieldMap("6I836").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("6M802") Then
      FieldMap("6M802").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Wraps every DataRow returned for key DotNetOnly in a clRowData and deletes them all in one
  ''' DeleteData_Patch call. Unlike _Patch_1_01_0023, this handles any number of matching rows, and
  ''' zero rows give an empty array.
  ''' </summary>
  Private Sub _Patch_1_01_0032()
    Dim DeleteDRs As clRowData() = (From dr In DataEngine.GetDataTableFromQuery("SELECT * FROM config_PM_Parameters WHERE PM_Key = 'DotNetOnly'", True).Rows
                                    Select New clRowData(CType(dr, DataRow))).ToArray()

    DataEngine.DeleteData_Patch(DeleteDRs, "Patch 1.01.0032")
  End Sub


  ''' <summary>
  ''' Twelve field IDs are updated in the order listed, each one guarded on its own.
  ''' </summary>
  Private Sub _Patch_1_01_0098()
    If FieldMap.ContainsKey("P16P7") Then
      FieldMap("P16P7").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1814") Then
      FieldMap("P1814").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1815") Then
      FieldMap("P1815").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1816") Then
      FieldMap("P1816").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1817") Then
      FieldMap("P1817").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1830") Then
      FieldMap("P1830").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1831") Then
      FieldMap("P1831").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1832") Then
      FieldMap("P1832").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1833") Then
      FieldMap("P1833").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1834") Then
      FieldMap("P1834").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1835") Then
      FieldMap("P1835").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P1836") Then
      FieldMap("P1836").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Applies defaults to 21847 under the name shown here. It has no body in common with
  ''' _Patch_1_01_0037, which updates 6V803.
  ''' </summary>
  Private Sub _Patch_1_01_0037_Old_v1_01_005()
    If FieldMap.ContainsKey("21847") Then
      FieldMap("21847").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' The same field as in _Patch_1_01_0293_Fields, so applying defaults again is expected to leave
  ''' it in the default state.
  ''' </summary>
  Private Sub _Patch_1_01_0093()
    If FieldMap.ContainsKey("7R801") Then
      FieldMap("7R801").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  Private Sub _Patch_1_01_0122()
    If FieldMap.ContainsKey("C6804") Then
      FieldMap("C6804").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("C6806") Then
      FieldMap("C6806").UpdateWithDefaults(ExecLayer)
    End If
  End Sub
  ''' <summary>
  ''' These lookup-list patches each name one or more groups and pass them to
  ''' AddDefaultLookupListEntries.
  ''' </summary>
  Private Sub _Patch_1_01_0121()
    AddDefaultLookupListEntries("CasePriority")
  End Sub
  ''' <summary>
  ''' Two groups are added in the order listed, each in its own call.
  ''' </summary>
  Private Sub _Patch_1_01_0132()
    AddDefaultLookupListEntries("WebserverSettingsLookupLists")
    AddDefaultLookupListEntries("WCO_MatchStrength")
  End Sub
  Private Sub _Patch_1_01_0133()
    AddDefaultLookupListEntries("CaseRelation")
  End Sub

  ''' <summary>
  ''' This patch and _Patch_1_01_0330 both update Q0076 and Q0099.
  ''' </summary>
  Private Sub _Patch_1_01_0134()
    If FieldMap.ContainsKey("Q0010") Then
      FieldMap("Q0010").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0015") Then
      FieldMap("Q0015").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0016") Then
      FieldMap("Q0016").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0029") Then
      FieldMap("Q0029").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0037") Then
      FieldMap("Q0037").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0038") Then
      FieldMap("Q0038").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0039") Then
      FieldMap("Q0039").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0040") Then
      FieldMap("Q0040").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0041") Then
      FieldMap("Q0041").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0042") Then
      FieldMap("Q0042").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0043") Then
      FieldMap("Q0043").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0046") Then
      FieldMap("Q0046").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0047") Then
      FieldMap("Q0047").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0058") Then
      FieldMap("Q0058").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0059") Then
      FieldMap("Q0059").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0060") Then
      FieldMap("Q0060").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0099") Then
      FieldMap("Q0099").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0076") Then
      FieldMap("Q0076").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4013") Then
      FieldMap("Q4013").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4019") Then
      FieldMap("Q4019").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4021") Then
      FieldMap("Q4021").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4026") Then
      FieldMap("Q4026").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4033") Then
      FieldMap("Q4033").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4047") Then
      FieldMap("Q4047").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4057") Then
      FieldMap("Q4057").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4061") Then
      FieldMap("Q4061").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4065") Then
      FieldMap("Q4065").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4066") Then
      FieldMap("Q4066").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4071") Then
      FieldMap("Q4071").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4082") Then
      FieldMap("Q4082").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4081") Then
      FieldMap("Q4081").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4106") Then
      FieldMap("Q4106").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4108") Then
      FieldMap("Q4108").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q5006") Then
      FieldMap("Q5006").UpdateWithDefaults(ExecLayer)
    End If
  End Sub
  ''' <summary>
  ''' _Patch_1_01_0252 passes the same group, MeldungsEmpfaenger.
  ''' </summary>
  Private Sub _Patch_1_01_0135()
    AddDefaultLookupListEntries("MeldungsEmpfaenger")
  End Sub

  ''' <summary>
  ''' Strips a trailing tab from the label of Q3500. For example, the stored "Dateien erzeugt"
  ''' followed by vbTab becomes "Dateien erzeugt".
  ''' </summary>
  Private Sub _Patch_1_01_0150()
    If FieldMap.ContainsKey("Q3500") Then
      ' The UPDATE matches only the exact tab-suffixed label, so any other caption set for Q3500
      ' is left alone.
      ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_FriendlyName='Dateien erzeugt' WHERE FL_FieldID = 'Q3500' AND FL_FriendlyName = 'Dateien erzeugt" & vbTab & "'")
    End If
    If FieldMap.ContainsKey("Q3500") Then
      ' The in-memory entry gets the same exact-match check, so it is changed only when its label
      ' still carries the tab.
      If FieldMap("Q3500").FriendlyName = "Dateien erzeugt" & vbTab Then
        FieldMap("Q3500").FriendlyName = "Dateien erzeugt"
      End If
    End If
    If FieldMap.ContainsKey("I0501") Then
      FieldMap("I0501").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("P0501") Then
      FieldMap("P0501").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' For each of the eight listed IDs found in FieldMap, ChangeFieldmapField is called with 10 and
  ''' True, with empty strings and Nothing for the other arguments.
  ''' </summary>
  Private Sub _Patch_1_01_0185()
    Dim Fields As String() = {"R5901", "R6901", "R7901", "R8901", "R9901", "S0901", "S1901", "T0901"}
    For Each Field As String In Fields
      If FieldMap.ContainsKey(Field) Then
        ' Each field gets its own transaction, which is disposed before the next field starts. IDs
        ' missing from FieldMap open no transaction.
        Using TX As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
          TX.ChangeFieldmapField(Field, "", "", "", "", 10, "", "", "", Nothing, True, Nothing, Nothing)
        End Using

      End If
    Next
  End Sub
  Private Sub _Patch_1_01_0252()
    AddDefaultLookupListEntries("MeldungsEmpfaenger")
  End Sub

  ''' <summary>
  ''' Renames the table first, then repoints every fieldmap row that names the old table, then
  ''' corrects the in-memory table descriptor. This keeps the database, the config rows and xtbl.CM
  ''' in agreement.
  ''' </summary>
  Private Sub _Patch_1_01_0256()
    DBLayer.RenameDbTable("crm_CM_Complaint", "crm_CM_Complaints")
    DataEngine.ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_TableName = 'crm_CM_Complaints' WHERE FL_TableName = 'crm_CM_Complaint'")
    ' The descriptor changes only if it still holds the old name, so a descriptor that already has
    ' the new name is left unchanged.
    If xtbl.CM.Table.SQLTableName = "crm_CM_Complaint" Then xtbl.CM.Table.SQLTableName = "crm_CM_Complaints"
  End Sub

  Private Sub _Patch_1_01_0270()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  Private Sub _Patch_1_01_0280()
    If FieldMap.ContainsKey("Q0018") Then
      FieldMap("Q0018").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q3832") Then
      FieldMap("Q3832").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4030") Then
      FieldMap("Q4030").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4033") Then
      FieldMap("Q4033").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4089") Then
      FieldMap("Q4089").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q4095") Then
      FieldMap("Q4095").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  Private Sub _Patch_1_01_0287()
    AddDefaultLookupListEntries("WS_Newsletter")
  End Sub

  Private Sub _Patch_1_01_0291()
    AddDefaultLookupListEntries("TransferParameter")
  End Sub

  ''' <summary>
  ''' The same group as _Patch_1_01_0270.
  ''' </summary>
  Private Sub _Patch_1_01_0293()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  ''' <summary>
  ''' The same group that _Patch_1_01_0132 adds first.
  ''' </summary>
  Private Sub _Patch_1_01_0296()
    AddDefaultLookupListEntries("WebserverSettingsLookupLists")
  End Sub

  ''' <summary>
  ''' Renumbers the captions in lookup group AIFMDReportCode so that the leading digit matches
  ''' LL_Key, and marks each changed row with LL_Changed = 1. For example, key '6' with the caption
  ''' starting "3 Non-EU ... annual obligation" becomes "6 Non-EU ... annual obligation".
  ''' </summary>
  Private Sub _Patch_1_01_0325()
    ' Each statement matches on key, group and the exact old caption. A row whose caption was
    ' edited or has already been renumbered is not touched. Because every statement targets a
    ' different key, their order does not change the result.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '6 Non-EU AIFM under Private Placement Regime with annual obligation', LL_Changed = 1 WHERE LL_Key = '6' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '3 Non-EU AIFM under Private Placement Regime with annual obligation'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '7 Non-EU AIFM under Private Placement Regime with only unleveraged AIFs investing in non-listed companies and issuers in order to acquire control', LL_Changed = 1 WHERE LL_Key = '7' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '4 Non-EU AIFM under Private Placement Regime with only unleveraged AIFs investing in non-listed companies and issuers in order to acquire control'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '8 Non-EU AIFM under Private Placement Regime with half yearly obligation', LL_Changed = 1 WHERE LL_Key = '8' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '5 Non-EU AIFM under Private Placement Regime with half yearly obligation'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '5 Authorised AIFM with quarterly obligation', LL_Changed = 1 WHERE LL_Key = '5' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '6 Authorised AIFM with quarterly obligation'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '9 Non-EU AIFM under Private Placement Regime with quarterly obligation', LL_Changed = 1 WHERE LL_Key = '9' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '7 Non-EU AIFM under Private Placement Regime with quarterly obligation'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '3 Authorised AIFM with only unleveraged AIFs investing in non-listed companies and issuers in order to acquire control', LL_Changed = 1 WHERE LL_Key = '3' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '8 Authorised AIFM with only unleveraged AIFs investing in non-listed companies and issuers in order to acquire control'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = '4 Authorised AIFM with half yearly obligation', LL_Changed = 1 WHERE LL_Key = '4' AND LL_Group = 'AIFMDReportCode' AND LL_Caption = '9 Authorised AIFM with half yearly obligation'")
  End Sub

  ''' <summary>
  ''' Twenty-one IDs, each guarded on its own. Q0076 and Q0099 also appear in _Patch_1_01_0134.
  ''' </summary>
  Private Sub _Patch_1_01_0330()
    If FieldMap.ContainsKey("Q0062") Then
      FieldMap("Q0062").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0063") Then
      FieldMap("Q0063").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0064") Then
      FieldMap("Q0064").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0065") Then
      FieldMap("Q0065").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0066") Then
      FieldMap("Q0066").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0067") Then
      FieldMap("Q0067").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0068") Then
      FieldMap("Q0068").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0070") Then
      FieldMap("Q0070").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0071") Then
      FieldMap("Q0071").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0072") Then
      FieldMap("Q0072").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0073") Then
      FieldMap("Q0073").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0074") Then
      FieldMap("Q0074").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0075") Then
      FieldMap("Q0075").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0076") Then
      FieldMap("Q0076").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0093") Then
      FieldMap("Q0093").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0094") Then
      FieldMap("Q0094").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0095") Then
      FieldMap("Q0095").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0096") Then
      FieldMap("Q0096").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0097") Then
      FieldMap("Q0097").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0098") Then
      FieldMap("Q0098").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("Q0099") Then
      FieldMap("Q0099").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  ''' <summary>
  ''' Adds the default entries for lookup group ExchangeRateSource.
  ''' </summary>
  Private Sub _Patch_1_01_0334()
    AddDefaultLookupListEntries("ExchangeRateSource")
  End Sub

End Class
