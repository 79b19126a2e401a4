' Database upgrade steps, each a private Sub named for a version, that adjust field map entries,
' lookup lists and column definitions through the shared DataEngine, ExecLayer and FieldMap
' members. Most steps first check that a field or table ID exists, and some also check that its
' current name or caption still matches, before changing anything, so a database where the
' condition does not hold is left untouched. Changes go either through raw SQL via
' ExecLayer.Execute or through helpers: UpdateWithDefaults on a field map entry,
' AddDefaultLookupListEntries, or bulk row objects saved through a data block. Errors are logged
' and rolled back, shown to the user, or left to propagate where a step has no Try block.
Partial Public Class clDBPatches

    ''' <summary>
    ''' For each of the six IDs that exists as a string field, the field map entry is set to string
    ''' type and, when no stored value is 10 or more characters long, the column is narrowed to
    ''' nvarchar(9) NOT NULL. Each ID has its own transaction and Try block, so a failure on one ID
    ''' is logged and rolled back while the loop goes on to the next.
    ''' </summary>
    Private Sub Patch_1_32_0560()
       Dim aArray() As String = New String() {"V0000", "V1000", "V2000", "V3000", "V4000", "V5000"}
       For Each sFieldID As String In aArray
          Dim Entry As mdFieldmap.FieldMap.Entry

          Try
             ' AndAlso short-circuits, so a missing ID is skipped without reading its entry.
             If mdGlobals.FieldMap.ContainsKey(sFieldID) AndAlso mdGlobals.FieldMap(sFieldID).FieldType = mdFieldmap.enFieldType.enString Then
                Using Trans As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables()
                   'fieldmap änderungen persistieren
                   DataEngine.ExecLayer.BeginTrans()

                   'nicht vorhandenes Feld wird neu erzeugt
                   Trans.ChangeFieldmapField(sFieldID, , , , , mdFieldmap.enFieldType.enString, , , , , True)

                   'Feld bereits vorhanden, anwenden der Änderungen
                   'This changes only affect the fieldmap. Since we don't really change the database, the current database state is asumed to be correct.

                   Entry = mdGlobals.FieldMap(sFieldID)
                   ' wholeLine turns False once the longest stored value has 10 or more
                   ' characters; with a longest value of 12 the column keeps its size, because
                   ' nvarchar(9) would not hold that value.
                   Dim wholeLine As Boolean = True
                   If DataEngine.GetIntFromQuery("SELECT MAX(Len(" & Entry.RealFieldName & ")) FROM " & Entry.Table.SQLTableName, False) >= 10 Then wholeLine = False

                   ' SQL Server refuses ALTER COLUMN while indexes, constraints, statistics or the
                   ' primary key depend on the column, so these are dropped first. The primary key
                   ' is then rebuilt from this column plus the table's owner field.
                   If wholeLine = True Then
                      'Hole alle Indizes, die auf das Feld verweisen
                      Dim IndexList As Generic.Dictionary(Of String, ArrayList) = DataEngine.GetIndizesFromTable(Entry.Table.TableID, Entry.FieldID, , True)
                      'Habe ich tatsächlich irgendwelche Indizes gefunden?
                      For Each i As Generic.KeyValuePair(Of String, ArrayList) In IndexList
                         'Ja, also lösche die Indizes bevor das Feld gelöscht wird.
                         DataEngine._DropIndex(Trans, Entry.Table.TableID, i.Key)
                      Next

                      'Hole alle Constraints, die auf das Feld verweisen
                      Dim ConstraintNameList As Generic.List(Of String) = DataEngine.GetConstraintsFromField(Entry.FieldID)
                      'Habe ich tatsächlich irgendwelche Constraints gefunden
                      For Each ConstraintName As String In ConstraintNameList
                         'Ja, also lösche die Constraints bevor das Feld gelöscht wird.
                         DataEngine._DropConstraint(Trans, Entry.Table.SQLTableName, ConstraintName)
                      Next

                      'Hole alle Statistics, die auf das Feld verweisen
                      Dim StatisticsNameList As Generic.List(Of String) = DataEngine.GetStatisticsWithReferenceToField(Entry.Table.TableID, Entry.FieldID)
                      'Habe ich tatsächlich irgendwelche Statistics gefunden
                      For Each strStatisticsName As String In StatisticsNameList
                         'Ja, also lösche die Statistics bevor das Feld gelöscht wird.
                         DataEngine._DropStatistics(Trans, Entry.Table.SQLTableName, strStatisticsName)
                      Next

                      'Primary Key temporär löschen -> Fehler: ALTER TABLE failed because one or more objects access this column
                      DataEngine.DeletePrimaryKey(Entry.Table.SQLTableName)

                      'Feld selber verändern, da SQL keine Änderung zulässt -> Fehler: ALTER TABLE ALTER COLUMN cannot be used to modify properties
                      DataEngine.ExecLayer.Execute("ALTER TABLE " & Entry.Table.SQLTableName & " ALTER COLUMN " & Entry.RealFieldName & " [nvarchar] (9) NOT NULL", , , True)

                      'Primary Key neu erzeugen
                      DataEngine.AddPrimaryKey(Entry.Table.SQLTableName, {Entry.RealFieldName, Entry.Table.OwnerField.RealFieldName})
                   End If
                End Using
                ' Runs after the Using block has disposed Trans; when wholeLine is False only the
                ' field map change is committed.
                DataEngine.ExecLayer.CommitTrans()
             End If
          Catch ex As Exception
             mdLogger.LogException("Patch_1.32.0560", ex)
             ' Rolls back only if a transaction is open, so an exception before BeginTrans has
             ' nothing to undo.
             DataEngine.ExecLayer.RollbackTransIfTransRunning()
          End Try
       Next
    End Sub
    ''' <summary>
    ''' Rewrites key and caption of one lookup entry in group InvVVermPos, and sets LL_Changed, but
    ''' only when table ID 73 is in the table map.
    ''' </summary>
    Private Sub Patch_1_32_0561()
       Try
          If mdGlobals.TableMap.ContainsKey("73") Then
             ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'Beteiligungen an Immobiliengesellschaften', LL_Caption = 'Beteiligungen an Immobiliengesellschaften', LL_Changed = 1 WHERE LL_Group = '" & "InvVVermPos' AND LL_Key = 'Beteiligungen an Immobiliengeschaeften'", , , True)
          End If
       Catch ex As Exception
          ' The error is shown to the user and not rethrown, so the caller carries on.
          mdTools.ShowError(ex, _TF("Der Eintrag 'Beteiligungen an Immobiliengesellschaften' in der Lookupliste 'InvVVermPos' konnte nicht angepasst werden."))
       End Try
    End Sub
    ''' <summary>
    ''' Resets Q0016 to its defaults only while its friendly name is still the exact text checked,
    ''' so an entry with another name is not overwritten.
    ''' </summary>
    Private Sub Patch_1_32_0562()
       If FieldMap.ContainsKey("Q0016") Then
          If FieldMap("Q0016").FriendlyName = "Total AUM BC" Then
             FieldMap("Q0016").UpdateWithDefaults(ExecLayer)
          End If
       End If
    End Sub
    ''' <summary>
    ''' Adds each distinct value of field 6N800 that is not yet a key in lookup group
    ''' DepreciationTypes as a new entry. It uses its own DataEngine and data block, which the Using
    ''' blocks dispose.
    ''' </summary>
    Private Sub Patch_1_32_0564()
       Using DataEngine As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.32.0564")
          Using abl As New clDataBlock(DataEngine, New clCache(), "Patch_1.32.0564")
             Try

                Dim sGroup As String = "DepreciationTypes"
                ' Defaults are added before existingList is read, so they count as existing and
                ' are not added a second time.
                Call AddDefaultLookupListEntries(sGroup)

                Dim sql As New clSQLQueryNew(xtbl.LL.Table)
                sql.Fields.Add("73802")
                sql.Where.AddSimplePart("73679", sGroup)
                ' Keys (field 73802) of all lookup rows whose group field 73679 equals sGroup.
                Dim existingList = sql.GetRows(abl).Select(Function(row) row.FieldData("73802").ValueString).ToList()

                Dim sqlAn As New clSQLQueryNew(xtbl.AN.Table)
                sqlAn.Fields.Add("6N800")
                ' Distinct removes duplicate raw values in SQL before they are read.
                sqlAn.Distinct = True
                Dim anList As New List(Of String)
                For Each row As DataRow In abl.DataEngine.GetDataTableFromQuery(sqlAn.GetSQL).Rows
                   anList.Add(MakeText(row(mdGlobals.FieldMap("6N800").RealFieldName)))
                Next

                Dim roLL As New clRowObjectsBulk
                anList.ForEach(Sub(MakeDep)
                                  If Not existingList.Contains(MakeDep) Then
                                     ' AddNew starts a row that the next two FieldValue
                                     ' assignments fill with group and key.
                                     roLL.AddNew(xtbl.LL.Table)
                                     roLL.FieldValue(xtbl.LL.Group) = sGroup
                                     roLL.FieldValue(xtbl.LL.Key) = MakeDep
                                  End If
                               End Sub)
                ' Save runs even when no row was added.
                roLL.Save(abl)

             Catch ex As Exception
                mdTools.ShowError(ex, _T(""))
             End Try
          End Using
       End Using
    End Sub
    ''' <summary>
    ''' Same guard as for Q0016: Q0181 is reset only while its friendly name is still the exact text
    ''' checked.
    ''' </summary>
    Private Sub Patch_1_32_0565()
       If FieldMap.ContainsKey("Q0181") Then
          If FieldMap("Q0181").FriendlyName = "Bilanzsumme über 3 Mio." Then
             FieldMap("Q0181").UpdateWithDefaults(ExecLayer)
          End If
       End If
    End Sub
    Private Sub Patch_1_33_0257()
       If mdGlobals.FieldMap.ContainsKey("S7806") = True Then
          ' The friendly name is changed only when S7806 still maps to column RT_DecisionReason;
          ' the WHERE clause repeats both conditions.
          If FieldMap("S7806").RealFieldName.Equals("RT_DecisionReason") Then
             ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Begründung für Entscheidung', FL_Changed = 1 WHERE FL_FieldID = 'S7806' AND FL_FieldName = 'RT_DecisionReason'", , , True)
          End If
       End If

       ' Ensures defaults for RisikoMassnahmenArt, including the keys InitialMeasure and
       ' SubsequentMeasure.
       Call AddDefaultLookupListEntries("RisikoMassnahmenArt", {"InitialMeasure", "SubsequentMeasure"})
       Call AddDefaultLookupListEntries("RiskactionTag")

       If FieldMap.ContainsKey("S0502") Then
          ' Stores a SQL CASE expression as the S0502 parameter; inside the quoted literal, single
          ' quotes are doubled. For measures whose type has category immo, the status comes from
          ' their tenders, tested in this order: completed, overdue, execution, awarded,
          ' tendering, else planning. All other measures get in progress, done or open from
          ' RM_BeginExecution and RM_EndExecution. Example: two accepted tenders, one with an
          ' acceptance date and one with an end date already past and no acceptance date, give
          ' counts 2 against 1, so completed fails and overdue matches.
          ExecLayer.Execute(
                  "UPDATE Config_FL_Fieldmap SET FL_Parameters = '(CASE " &
                  "WHEN (SELECT TOP 1 LL_Category FROM crm_LL_LookupListen WHERE LL_Key = RM_Art AND LL_Group = ''RisikoMassnahmenArt'') = ''immo'' THEN " &
                  "(CASE " &
                  "/* Abgeschlossen */ " &
                  "WHEN " &
                  "(SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') > 0 AND " &
                  "(SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') = " &
                  "(SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'' AND RT_AcceptanceDate IS NOT NULL) THEN ''completed'' " &
                  "/* Verzug */ " &
                  "WHEN " &
                  "(SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'' AND RT_AcceptanceDate IS NULL AND RT_DateExecutionEnd <= GetDate()) >= 1 THEN ''overdue'' " &
                  "/* Ausführung */ " &
                  "WHEN " &
                  "(SELECT MIN(RT_DateExecutionStart) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') <= GetDate() THEN ''execution'' " &
                  "/* Vergabe */ " &
                  "WHEN " &
                  "(SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status = ''accepted'') >= 1 THEN ''awarded'' " &
                  "/* Angebotseinholung */ " &
                  "WHEN " &
                  "(SELECT COUNT(RT_ID) FROM AIFM_RT_Tender WHERE RT_RiskactionID = RM_ID AND RT_Owner = RM_Owner AND RT_Status != ''accepted'') >= 1 THEN ''tendering'' " &
                  "/* In Planung */ " &
                  "ELSE ''planning'' " &
                  "END) " &
                  "ELSE " &
                  "(CASE " &
                  "WHEN RM_BeginExecution IS NOT NULL AND RM_EndExecution IS NULL THEN ''in progress'' " &
                  "WHEN RM_BeginExecution IS NOT NULL AND RM_EndExecution IS NOT NULL THEN ''done'' " &
                  "ELSE ''open'' " &
                  "END) " &
                  "END)'" & vbCrLf &
                  "WHERE FL_FieldID = 'S0502'", , , True)
       End If
    End Sub

End Class
