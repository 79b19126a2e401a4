' Database patch routines that update data and field definitions, using the TableMap, FieldMap,
' ExecLayer and DataEngine members shared by the rest of the class. PatchAnytime_ methods change
' rows through raw SQL, saved row objects or default lookup and hint entries, and
' SavePatchAnytime_ methods change field metadata such as decimal digits or enum parameters
' through DataEngine.BeginAlterTables. PatchCondition_ functions only return a Boolean computed
' from FieldMap. Most routines first check that their table or field is mapped and do nothing
' otherwise. Many UPDATE statements filter on the old value, so running them a second time matches
' no rows.
Imports System.Data.Common
Imports eAgentur.xtbl

Partial Public Class clDBPatches

#Region "Variables"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Rewrites stored file paths to the %ExportPath% placeholder in two passes. The first pass
    ''' covers file records linked from the data transfer configuration and also moves the physical
    ''' file. The second pass covers report header rows and only updates the stored reference.
    ''' </summary>
    Private Sub PatchAnytime_1_31_0537()
        ' All three table IDs must be mapped; if any one is missing, the whole patch is skipped
        ' without logging anything.
        If TableMap.ContainsKey("C6") AndAlso
           TableMap.ContainsKey("7Q") AndAlso
           TableMap.ContainsKey("Q3") Then
            ' Selects file rows joined through FI_Sequence = DU_DocumentPath where a message ID or
            ' a header ID is set. In LIKE, % is the SQL wildcard, so rows already containing
            ' ExportPath or ArchivePathS3 anywhere in FI_File are excluded, and a rerun leaves
            ' converted rows alone.
            Dim iSQLMK As String =
                "SELECT FI_ID, FI_File, FI_Owner" & vbCrLf &
                "FROM Config_DU_DateiUebertragung" & vbCrLf &
                "INNER JOIN crm_FI_Files ON FI_Sequence = DU_DocumentPath" & vbCrLf &
                "WHERE (IsNull(DU_MeldungsID, '') <> '' OR IsNull(DU_MeldungsKopfID, '') <> '') AND FI_File NOT LIKE '%ExportPath%' AND FI_File NOT LIKE '%ArchivePathS3%'"
            ' Selects report header rows with a non-empty MK_Datei, using the same exclusions as
            ' the first query.
            Dim iSQLMaMe As String = "SELECT MK_ID, MK_Datei, MK_Owner" & vbCrLf &
                                     "FROM AIFM_MK_MeldungsKopf" & vbCrLf &
                                     "WHERE MK_Datei NOT LIKE '%ExportPath%' AND MK_Datei NOT LIKE '%ArchivePathS3%' AND IsNull(MK_Datei, '') <> ''"

            Using cDBE As clDataEngine = DataEngineFactory("ConfigPatch_1.31.0537")
                ' The data block gets a fresh clCache and is the target that every Save call below
                ' writes through.
                Using iDBE As New clDataBlock(cDBE, New clCache(), "Patch_1.31.0537")
                    For Each iRowDataStorageFile As clRowData In cDBE.GetRowDataList(iSQLMK, Nothing)
                        Try
                            ' Field 7Q801 holds the stored path. It is read and later written back
                            ' through the same field ID.
                            Dim iFile As clRowData.clFieldData = iRowDataStorageFile.FieldData("7Q801")
                            Dim iOldFile As String = iFile.ValueString
                            Dim iNewFile As String = iOldFile
                            ' Only files that currently exist in archive storage are considered. A
                            ' row whose file is missing keeps its path unchanged.
                            If clArchiveStorage.Exists(iOldFile) Then
                                ' Three cases are tried in order, and only the first match
                                ' applies. Case one replaces a literal %ArchivePath% placeholder
                                ' directly. Cases two and three replace the form that FixPath
                                ' produces for the placeholder. For example, if
                                ' FixPath("%ArchivePath%") gives "D:\Arch\", then
                                ' "D:\Arch\x\a.pdf" becomes "%ExportPath%\x\a.pdf".
                                If iOldFile.Contains("%ArchivePath%") Then
                                    iNewFile = iOldFile.Replace("%ArchivePath%", "%ExportPath%")
                                ElseIf iOldFile.Contains(FixPath("%ArchivePath%")) Then
                                    ' The backslash is re-appended only when the replaced text
                                    ' ended with one, so the separator between the placeholder and
                                    ' the rest of the path is kept.
                                    iNewFile = iOldFile.Replace(FixPath("%ArchivePath%"), "%ExportPath%" & If(FixPath("%ArchivePath%").EndsWith("\"), "\", ""))
                                ElseIf iOldFile.Contains(FixPath("%ExportPath%")) Then
                                    ' A path already containing the resolved export path is
                                    ' converted back to placeholder form. The file location stays
                                    ' the same in that case, which is why the Exists check on the
                                    ' new path matters.
                                    iNewFile = iOldFile.Replace(FixPath("%ExportPath%"), "%ExportPath%" & If(FixPath("%ExportPath%").EndsWith("\"), "\", ""))
                                End If

                                ' The file is moved only when the path actually changed and
                                ' nothing exists yet at the target. An existing file at the target
                                ' is never overwritten, and that row is left untouched.
                                If iOldFile <> iNewFile AndAlso
                                    Not clArchiveStorage.Exists(iNewFile) Then
                                    ' On a local filesystem, the target directory is created first
                                    ' when it is missing. For other storage kinds no directory is
                                    ' created here.
                                    If clArchiveStorage.IsLocalFilesystem(iNewFile) AndAlso Not clArchiveStorage.DirExists(clArchiveStoragePath.GetDirectoryName(FixPath(iNewFile))) Then
                                        System.IO.Directory.CreateDirectory(clArchiveStoragePath.GetDirectoryName(FixPath(iNewFile)))
                                    End If
                                    ' Both paths go through FixPath for the physical move. The
                                    ' database keeps the placeholder form written in the next
                                    ' step.
                                    clArchiveStorage.Move(FixPath(iOldFile), FixPath(iNewFile))
                                    ' The record is updated only after the file is confirmed at
                                    ' its new location. Otherwise the error is logged and the row
                                    ' keeps its old path.
                                    If clArchiveStorage.Exists(iNewFile) Then
                                        iRowDataStorageFile.SetFieldData("7Q801", iNewFile)
                                        iRowDataStorageFile.Save(iDBE)
                                    Else
                                        LogError("Patch 1.31.0537", _TF("Die Datei {0} konnte nicht in {1} umbenannt werden", iOldFile, iNewFile))
                                    End If
                                End If
                            End If
                        Catch ex As mimevel.common.Exceptions.MimevelException
                            ' Every MimevelException is caught here. Since nothing is rethrown, a
                            ' row whose exception comes from another target site also falls
                            ' through to the next row. Exceptions of other types are not caught
                            ' and end the patch.
                            If ex.TargetSite.Name = "ParseStorageFileName" Then
                                Continue For
                            End If
                        End Try
                    Next
                    ' Unlike the first pass, this loop has no Exists check on the old path, no
                    ' move and no exception handling. The reference is changed only when a file is
                    ' already present at the rewritten path.
                    For Each iRowDataStorageFile As clRowData In cDBE.GetRowDataList(iSQLMaMe, Nothing)
                        Dim iFile As clRowData.clFieldData = iRowDataStorageFile.FieldData("Q3804")
                        Dim iOldFile As String = iFile.ValueString
                        Dim iNewFile As String = iOldFile
                        If iOldFile.Contains("%ArchivePath%") Then
                            iNewFile = iOldFile.Replace("%ArchivePath%", "%ExportPath%")
                        ElseIf iOldFile.Contains(FixPath("%ArchivePath%")) Then
                            iNewFile = iOldFile.Replace(FixPath("%ArchivePath%"), "%ExportPath%" & If(FixPath("%ArchivePath%").EndsWith("\"), "\", ""))
                        ElseIf iOldFile.Contains(FixPath("%ExportPath%")) Then
                            iNewFile = iOldFile.Replace(FixPath("%ExportPath%"), "%ExportPath%" & If(FixPath("%ExportPath%").EndsWith("\"), "\", ""))
                        End If

                        If iOldFile <> iNewFile AndAlso
                            clArchiveStorage.Exists(iNewFile) Then
                            iRowDataStorageFile.SetFieldData("Q3804", iNewFile)
                            iRowDataStorageFile.Save(iDBE)
                        End If
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds a dictionary that maps the key "TabProduduktEreignisse" to a one-element name array.
    ''' CloneRightsIfNotExists turns it into data, which AddNewData_NoLog inserts under the patch
    ''' name.
    ''' </summary>
    Private Sub PatchAnytime_1_31_0538()
        '//Neue Tabellenrechte hinzufügen
        Dim iNewTableRightsDict As New Dictionary(Of String, String())

        iNewTableRightsDict.Add("TabProduduktEreignisse", New String() {"TabProduktEreignisse"})
        DataEngine.AddNewData_NoLog(CloneRightsIfNotExists(iNewTableRightsDict), True, "Patch_1.31.0538")
    End Sub

    Private Sub PatchAnytime_1_32_0633()
        ' Each UPDATE below overwrites field Q1802 with a fixed comma-separated list of field IDs
        ' for one group of Q16P5 values, limited to rows whose Q16Q2 equals the description of
        ' InvV_10391. MA_Changed = 1 is set on every affected row. Physical column names come from
        ' FieldMap, so the SQL follows the mapped names.
        If TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute(
                "UPDATE " & MA.Table.SQLTableName & " SET " & FieldMap("Q1802").RealFieldName & "= '" & _
                    "60004,60811,60364,P1608,P1814,P1815,P1817,P1839" & _
                    "', MA_Changed = 1 WHERE " &
                    FieldMap("Q16P5").RealFieldName & " IN (" &
                    "'DARL_IMMO_GES', 'SCHULDSCHEINDARLEHEN', 'UNVERBR_DARL_FORD', 'FORD_WP_LEIH_GESCH', 'SONST_FORDERUNGEN'" &
                    ") AND " & FieldMap("Q16Q2").RealFieldName & " = '" & Q1.enReportCaseSpecification.InvV_10391.Description & "'")
            ' Same pattern as the first UPDATE, applied to the non-financial asset types.
            ExecLayer.Execute(
                "UPDATE " & MA.Table.SQLTableName & " SET " & FieldMap("Q1802").RealFieldName & "= '" & _
                    "60004,P1608,P16H0" & _
                    "', MA_Changed = 1 WHERE " &
                    FieldMap("Q16P5").RealFieldName & " IN (" &
                    "'GRUNDSTUECKE_UNBEBAUT','SCHIFFE','CONTAINER','LUFTFAHRZEUGE','ENERGIE_ANLAGEN','SONSTIGE_NF_VERM'" &
                    ") AND " & FieldMap("Q16Q2").RealFieldName & " = '" & Q1.enReportCaseSpecification.InvV_10391.Description & "'")
            ' Built-up land gets its own statement because its list adds H0823 to the list used
            ' for the previous group.
            ExecLayer.Execute(
                "UPDATE " & MA.Table.SQLTableName & " SET " & FieldMap("Q1802").RealFieldName & "= '" & _
                    "60004,P1608,H0823,P16H0" & _
                    "', MA_Changed = 1 WHERE " &
                    FieldMap("Q16P5").RealFieldName & " = 'GRUNDSTUECKE_BEBAUT' AND " & FieldMap("Q16Q2").RealFieldName & " = '" & Q1.enReportCaseSpecification.InvV_10391.Description & "'")
            ' Same pattern, applied to the participation types.
            ExecLayer.Execute(
                "UPDATE " & MA.Table.SQLTableName & " SET " & FieldMap("Q1802").RealFieldName & "= '" & _
                    "60004,60811,60364,P1608,P16H0" & _
                    "', MA_Changed = 1 WHERE " &
                    FieldMap("Q16P5").RealFieldName & " IN (" &
                    "'BETEILIGUNG_IMMOGESELLSCHAFT','BETEILIGUNG_OEPP','BETEILIGUNG_SONST'" &
                    ") AND " & FieldMap("Q16Q2").RealFieldName & " = '" & Q1.enReportCaseSpecification.InvV_10391.Description & "'")
            ' This list for 'WERTPAPIERE/OHNE_ISIN' has the longest set of field IDs in this
            ' method. PatchAnytime_1_36_0909 later writes the same list plus P16H0 to rows with
            ' MA_Datamodel = 'wpOhneISIN'.
            ExecLayer.Execute(
                "UPDATE " & MA.Table.SQLTableName & " SET " & FieldMap("Q1802").RealFieldName & "= '" & _
                    "60004,60364,P1826,P1824,P1825,8A802,8A803,P1608,P1814,P1821,P1822,P1823,P1830,P1840" & _
                    "', MA_Changed = 1 WHERE " &
                    FieldMap("Q16P5").RealFieldName & " IN (" &
                    "'WERTPAPIERE/OHNE_ISIN'" &
                    ") AND " & FieldMap("Q16Q2").RealFieldName & " = '" & Q1.enReportCaseSpecification.InvV_10391.Description & "'")
        End If
    End Sub

    '//decimal places für bestimmte Felder aktualisieren
    Private Sub SavePatchAnytime_1_34_0703()
        ' Field 11000 is set to 7 decimal digits, but only if it is mapped.
        If FieldMap.ContainsKey("11000") Then
            With DataEngine.BeginAlterTables()
                .ChangeFieldmapField("11000", nDecimalDigits:=7)
            End With
        End If
    End Sub

    '//decimal places für bestimmte Felder aktualisieren
    Private Sub SavePatchAnytime_1_34_0707()
        ' R0803 and R7803 are indexed directly without a ContainsKey check. Each field runs
        ' UpdateWithDefaults before its decimal digits are changed to 2.
        FieldMap("R0803").UpdateWithDefaults(ExecLayer)
        FieldMap("R7803").UpdateWithDefaults(ExecLayer)
        With DataEngine.BeginAlterTables()
            .ChangeFieldmapField("R0803", nDecimalDigits:=2)
            .ChangeFieldmapField("R7803", nDecimalDigits:=2)
        End With
    End Sub

    ''' <summary>
    ''' AndAlso short-circuits, so the FieldMap indexer is only reached when R0803 is mapped. The
    ''' result is True only when the field exists and its Parameters are empty.
    ''' </summary>
    Private Function PatchCondition_1_35_0749() As Boolean
        '//Patch Condition
        Return FieldMap.ContainsKey("R0803") AndAlso
                IsEmpty(FieldMap("R0803").Parameters)
    End Function

    Private Sub PatchAnytime_1_35_0753()
        AddDefaultLookupListEntries("WS_FrontendURL")
    End Sub

    Private Sub PatchAnytime_1_36_0841()
        '//Neue Lookuplist-Eigenschaft "Sperrgrund" für den Sperrgrund in der Kontentabelle
        With DataEngine.BeginAlterTables()
            If FieldMap.ContainsKey("B2808") Then
                ' The parameter string has the form "Lookup,<list name>". Each of the two fields
                ' is switched to the same lookup list independently, if it is mapped.
                .ChangeFieldmapField(FieldMap("B2808").FieldID, enumParameters:="Lookup," & clLookupManager.cns_LL_KontoSperrgrund)
            End If
            If FieldMap.ContainsKey("19801") Then
                .ChangeFieldmapField(FieldMap("19801").FieldID, enumParameters:="Lookup," & clLookupManager.cns_LL_KontoSperrgrund)
            End If
        End With
    End Sub

    Private Sub PatchAnytime_1_36_0845()
        AddDefaultLookupListEntries("Immo_EnergyEfficiency")
    End Sub

    Private Sub PatchAnytime_1_36_0853()
        AddDefaultLookupListEntries("IntegrityCheckResultStatus")
    End Sub

    Private Sub PatchAnytime_1_36_0856()
        AddDefaultLookupListEntries("ReceiptPartyType")
    End Sub

    Private Sub PatchAnytime_1_36_0857()
        AddDefaultLookupListEntries("ReceiptPaymentType")
    End Sub

    Private Sub PatchAnytime_1_36_0859()
        If TableMap.ContainsKey(LL.TableID) Then
            ' Rows are matched on field 73801 only, but both 73801 and 73802 are overwritten. The
            ' value with "ä" becomes the "ae" spelling.
            ExecLayer.Execute("UPDATE " & LL.Table.SQLTableName & " SET " & FieldMap("73801").RealFieldName & "= '" & _
                    "Europa (Europaeischer Wirtschaftsraum (EWR))" & "', " & FieldMap("73802").RealFieldName & " = '" & _
                    "Europa (Europaeischer Wirtschaftsraum (EWR))" & _
                    "' WHERE " & FieldMap("73801").RealFieldName & " = 'Europa (Europäischer Wirtschaftsraum (EWR))' ")
            ' Rows whose 73801 value is 'Mutli-Strategie' get 'Multi-Strategie' in both fields.
            ' After the first run the WHERE clause matches nothing.
            ExecLayer.Execute("UPDATE " & LL.Table.SQLTableName & " SET " & FieldMap("73801").RealFieldName & "= '" & _
                    "Multi-Strategie" & "', " & FieldMap("73802").RealFieldName & " = '" & _
                    "Multi-Strategie" & _
                    "' WHERE " & FieldMap("73801").RealFieldName & " = 'Mutli-Strategie' ")
        End If
    End Sub

    '//decimal places für bestimmte Felder aktualisieren
    Private Sub SavePatchAnytime_1_36_0863()
        ' S3807 is updated with defaults before its decimal digits are set to 2, without a mapping
        ' check. PatchCondition_1_36_0864 tests the same field.
        FieldMap("S3807").UpdateWithDefaults(ExecLayer)
        With DataEngine.BeginAlterTables()
            .ChangeFieldmapField("S3807", nDecimalDigits:=2)
        End With
    End Sub

    ''' <summary>
    ''' The result is True only when S3807 is mapped and has empty Parameters. The indexer is not
    ''' reached when the field is missing.
    ''' </summary>
    Private Function PatchCondition_1_36_0864() As Boolean
        '//Patch Condition
        Return FieldMap.ContainsKey("S3807") AndAlso
                IsEmpty(FieldMap("S3807").Parameters)
    End Function

    Private Sub PatchAnytime_1_36_0867()
        '//First ensure there are no two rows with the same value for LL_Sort by setting all to a high value that is going to be changed in the following updates.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '10' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'residential' AND LL_Sort = '5' ")
        ' Every statement matches both the key and the old sort value. For example, residential
        ' moves from 5 to 10, and then only the row with key 'senior' and sort 10 moves to 11, so
        ' residential is not touched again. A second run changes nothing.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '11' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'senior' AND LL_Sort = '10' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '12' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'student' AND LL_Sort = '9' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '20' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'business' AND LL_Sort = '15' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '21' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'gastronomy' AND LL_Sort = '18' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '22' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'hotel' AND LL_Sort = '2' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '23' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'industrial' AND LL_Sort = '7' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '24' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'logistics' AND LL_Sort = '6' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '25' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'medical' AND LL_Sort = '16' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '26' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'office' AND LL_Sort = '3' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '27' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'retail' AND LL_Sort = '1' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '30' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'parking' AND LL_Sort = '12' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '40' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'other' AND LL_Sort = '19' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '41' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'ATM' AND LL_Sort = '11' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '42' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'garden' AND LL_Sort = '17' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '43' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'property' AND LL_Sort = '4' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '44' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'social' AND LL_Sort = '8' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '45' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'special purpose' AND LL_Sort = '14' ")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = '46' WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'storage' AND LL_Sort = '13' ")
    End Sub

    Private Sub PatchAnytime_1_36_0871()
        ' The entry is hidden rather than deleted, and only when the group, key '3' and caption
        ' 'Video' all match.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Hidden = 1, LL_Changed = 1 WHERE LL_Group = 'ContentSystemType' AND LL_Key = '3' AND LL_Caption = 'Video'")
    End Sub

    Private Sub PatchAnytime_1_36_0873()
        If mdGlobals.TableMap.ContainsKey("73") Then
            ' Removes the literal HTML entity prefix "&gt;" from the caption. This only runs when
            ' table 73 is mapped.
            ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = 'kein Rentenfokus' WHERE LL_Caption = '&gt;kein Rentenfokus' ")
        End If
        If mdGlobals.TableMap.ContainsKey("P5") Then
            ' Each type name gets a numeric prefix. Renamed rows no longer match their WHERE
            ' clause, so a rerun changes nothing.
            ExecLayer.Execute("UPDATE AIFM_PY_PlanPostenTypen SET PY_Name = '212_KRYPTOWERT' WHERE PY_Name = 'KRYPTOWERT' ")
            ExecLayer.Execute("UPDATE AIFM_PY_PlanPostenTypen SET PY_Name = '213_TRANSAKTIONEN_VOLUMEN' WHERE PY_Name = 'TRANSAKTIONEN_VOLUMEN' ")
            ExecLayer.Execute("UPDATE AIFM_PY_PlanPostenTypen SET PY_Name = '209_EINNAHMEN_VERMOEGEN' WHERE PY_Name = 'EINNAHMEN_VERMOEGEN' ")
            ExecLayer.Execute("UPDATE AIFM_PY_PlanPostenTypen SET PY_Name = '211_GEBUEHREN' WHERE PY_Name = 'GEBUEHREN' ")
            ExecLayer.Execute("UPDATE AIFM_PY_PlanPostenTypen SET PY_Name = '210_ERLOESE_VERMPOS' WHERE PY_Name = 'ERLOESE_VERMPOS' ")
        End If
    End Sub

    Private Sub PatchAnytime_1_36_0877()
        With DataEngine.BeginAlterTables()
            If FieldMap.ContainsKey("L0827") Then
                ' All five L08xx fields get the enum parameter "Grundbuch". Each field is checked
                ' separately, so a missing field skips only its own change.
                .ChangeFieldmapField("L0827", enumParameters:="Grundbuch")
            End If
            If FieldMap.ContainsKey("L0828") Then
                .ChangeFieldmapField("L0828", enumParameters:="Grundbuch")
            End If
            If FieldMap.ContainsKey("L0829") Then
                .ChangeFieldmapField("L0829", enumParameters:="Grundbuch")
            End If
            If FieldMap.ContainsKey("L0830") Then
                .ChangeFieldmapField("L0830", enumParameters:="Grundbuch")
            End If
            If FieldMap.ContainsKey("L0831") Then
                .ChangeFieldmapField("L0831", enumParameters:="Grundbuch")
            End If
        End With
    End Sub

    Private Sub PatchAnytime_1_36_0882()
        AddDefaultLookupListEntries("PortalType")
        AddDefaultLookupListEntries("WS_FrontendURL")
        ' This call passes a one-element name array as the second argument, unlike the
        ' single-argument calls above it.
        AddDefaultLookupListEntries("WebserverSettingsLookupLists", {"FrontendURL"})
    End Sub

    Private Sub PatchAnytime_1_36_0883()
        AddDefaultLookupListEntries("WS_NExt")
    End Sub

    Private Sub PatchAnytime_1_36_0893()
        AddDefaultHintEntry("Carer_AccountingLock")
        AddDefaultHintEntry("Carer_PaymentLock")
    End Sub

    Private Sub PatchAnytime_1_36_0907()
        If FieldMap.ContainsKey("9L802") Then
            With DataEngine.BeginAlterTables()
                ' The parameter string has the form "Enum,<full type name>". It is taken from
                ' GetType at run time, so it always matches the current full name of
                ' enIntegrityCheckRun.
                .ChangeFieldmapField(FieldMap("9L802").FieldID, enumParameters:="Enum," & GetType(mdPublicEnums.enIntegrityCheckRun).FullName)
            End With
        End If
    End Sub

    Private Sub PatchAnytime_1_36_0909()
        ' The mandatory field list for the wpOhneISIN data model is overwritten on every matching
        ' row, with no check of the old value.
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            '//Pflichtfelder aktualisieren
            ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau SET MA_Pflichtfelder = '" & _
                       "60004,60364,P1826,P1824,P1825,8A802,8A803,P1608,P1814,P1821,P1822,P1823,P1830,P1840,P16H0" & _
                       "' WHERE MA_Datamodel = 'wpOhneISIN' ") 'Update all datasets

            '//IstKto und Sortierung bei Adhoc-Meldungen
            If DBLayer.SQLServer Then
                ' MA_IstKto is filled only when the navigation counter starts at 700000000. Only
                ' rows whose value is null or zero are changed, so existing numbers are kept.
                If Settings.DBProps.CounterStartNavType.Value = 700000000 Then
                    ' SQL Server branch: uses ISNULL, and the '[0-9][0-9][0-9]' character class
                    ' limits the update to keywords that start with three digits.
                    ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau SET MA_IstKto = '700000' + SubString(MA_Keyword, 1, 3) WHERE MA_Typ IN ('" & _
                                      "InvV_10390', '" & _
                                      "InvV_10391') AND LEFT(MA_Keyword, 3) LIKE '[0-9][0-9][0-9]' AND IsNull(MA_IstKto, 0) = 0")
                End If
                ' MA_Sort is derived from the three leading digits of MA_Keyword, independent of
                ' the counter setting. Only empty or zero sort values are filled.
                ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau SET MA_Sort = '1' + SubString(MA_Keyword, 1, 3) WHERE MA_Typ IN ('" & _
                                  "InvV_10390', '" & _
                                  "InvV_10391') AND LEFT(MA_Keyword, 3) LIKE '[0-9][0-9][0-9]' AND IsNull(MA_Sort, 0) = 0")
            Else
                If Settings.DBProps.CounterStartNavType.Value = 700000000 Then
                    ' Branch for other databases: the three-character prefix is cast with
                    ' ::integer and COALESCE replaces ISNULL.
                    ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau SET MA_IstKto = 700000 + SubString(MA_Keyword, 1, 3)::integer WHERE MA_Typ IN ('" & _
                                      "InvV_10390', '" & _
                                      "InvV_10391') AND LEFT(MA_Keyword, 3) LIKE '[0-9][0-9][0-9]' AND COALESCE(MA_IstKto, 0) = 0;")
                End If
                ' Same sort derivation for the other database branch, using an integer cast and
                ' COALESCE.
                ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau SET MA_Sort = 1 + SubString(MA_Keyword, 1, 3)::integer WHERE MA_Typ IN ('" & _
                                  "InvV_10390', '" & _
                                  "InvV_10391') AND LEFT(MA_Keyword, 3) LIKE '[0-9][0-9][0-9]' AND coalesce(MA_Sort, 0) = 0")
            End If
        End If
    End Sub

    Private Sub PatchAnytime_1_36_0913()
        '//Lookuplist für die Felder Transaktionsanzahl_GJ (15806) & Transaktionswert_GJ (15807) —> Lookuplist: TransAnz, TransWert -> ändern
        'Feld 15806
        If FieldMap.ContainsKey("15806") Then
            ' Each field opens its own BeginAlterTables block and is only changed when mapped.
            ' Field 15806 gets the TransAnz lookup list.
            With DataEngine.BeginAlterTables()
                .ChangeFieldmapField(FieldMap("15806").FieldID, enumParameters:="Lookup," & clLookupManager.cns_LL_TransAnz)
            End With
        End If

        'Feld 15807
        If FieldMap.ContainsKey("15807") Then
            ' Field 15807 gets the TransWert lookup list, using the same "Lookup,<list name>"
            ' parameter form.
            With DataEngine.BeginAlterTables()
                .ChangeFieldmapField(FieldMap("15807").FieldID, enumParameters:="Lookup," & clLookupManager.cns_LL_TransWert)
            End With
        End If
    End Sub
#End Region
End Class
