' Database upgrade steps that correct data or configuration in place. Most steps first check the
' global table map or field map for a table or field ID and do nothing when it is absent, so
' installations without that module are skipped. Field IDs are turned into physical column names
' through FieldMap(...).RealFieldName while the SQL is built, so statements follow the configured
' schema rather than fixed column names. Updates usually also set the table's _Changed flag to 1.
' Many WHERE clauses match only rows still in the old state (old value, NULL target, or differing
' value), so running a step again leaves already corrected rows alone.
#Region "Imports"

Imports eAgentur.Fields
Imports eAgentur.General
Imports eAgentur.Reporting
Imports eAgentur.Documents

Imports System.Text
Imports eAgentur.Interfaces
#End Region


Partial Public Class clDBPatches

#Region "Patches"

    ''' <summary>
    ''' Replaces the exact value '0004,P1608,P7805' in Q1802 with '60004,P1608,H0823', only for the
    ''' '052_GRUNDSTUECKE_BEBAUT' row of template 'InvV_10391'. The match on the old value means a
    ''' second run finds nothing to change.
    ''' </summary>
    Private Sub Patch_4_0_400_Bug19795()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap("Q1802").RealFieldName & "= '60004,P1608,H0823', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '052_GRUNDSTUECKE_BEBAUT' AND " & FieldMap("Q1802").RealFieldName & " = '0004,P1608,P7805' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391'")
        End If
    End Sub

    ''' <summary>
    ''' Fills Q1808 with '700000200' for the FONDSVERMOEGEN row of template 'InvV_10391'. The IS
    ''' NULL condition keeps any value already entered.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_04()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000200', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '200_FONDSVERMOEGEN' AND " & FieldMap("Q16P5").RealFieldName & " = 'FONDSVERMOEGEN' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the previous step for the '201_UMLAUF' row: Q1808 becomes '700000201' only
    ''' while it is still NULL.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_07()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000201', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '201_UMLAUF' AND " & FieldMap("Q16P5").RealFieldName & " = 'UMLAUF' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Assigns '700000202' to the '202_AUSGABE' row, again only where Q1808 is NULL.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_08()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000202', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '202_AUSGABE' AND " & FieldMap("Q16P5").RealFieldName & " = 'AUSGABE' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Assigns '700000203' to the '203_RUECKNAHME' row when Q1808 is NULL.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_09()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000203', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '203_RUECKNAHME' AND " & FieldMap("Q16P5").RealFieldName & " = 'RUECKNAHME' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Assigns '700000205' to the '205_MITTELZUFLUESSE' row. The number skips 204, matching the
    ''' row's own '205_' prefix.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_10()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000205', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '205_MITTELZUFLUESSE' AND " & FieldMap("Q16P5").RealFieldName & " = 'MITTELZUFLUESSE' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Assigns '700000206' to the row whose Q1800 and Q16P5 both contain the slash in
    ''' 'MITTELABFLUESSE/SONSTIGE'. The comparison is exact, so both parts of the slashed text must
    ''' match.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_11()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000206', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '206_MITTELABFLUESSE/SONSTIGE' AND " & FieldMap("Q16P5").RealFieldName & " = 'MITTELABFLUESSE/SONSTIGE' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Assigns '700000208' to the '208_ERTRAGSAUSSCHUETTUNG' row when Q1808 is NULL.
    ''' </summary>
    Private Sub Patch_4_0_450_Test_2_12()
        If mdGlobals.TableMap.ContainsKey("Q1") Then
            ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & FieldMap.Item("Q1808").RealFieldName & "= '700000208', MA_Changed = 1 WHERE " & FieldMap("Q1800").RealFieldName & " = '208_ERTRAGSAUSSCHUETTUNG' AND " & FieldMap("Q16P5").RealFieldName & " = 'ERTRAGSAUSSCHUETTUNG' AND " & FieldMap("Q16Q2").RealFieldName & " = 'InvV_10391' And " & FieldMap.Item("Q1808").RealFieldName & " IS NULL")
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the code 'KAD' to 'CAD' in field Q0017 of the ML table. Rows already holding 'CAD'
    ''' are not touched or flagged.
    ''' </summary>
    Private Sub Patch_4_10_475_05()
        If mdGlobals.TableMap.ContainsKey("Q0") Then
            ExecLayer.Execute("UPDATE " & xtbl.ML.Table.SQLTableName & " SET " & FieldMap.Item("Q0017").RealFieldName & "= 'CAD', ML_Changed = 1 WHERE " & FieldMap.Item("Q0017").RealFieldName & " = 'KAD'")
        End If
    End Sub

    ''' <summary>
    ''' Same 'KAD' to 'CAD' rewrite for field Q3830 of the MK table, guarded by table Q3.
    ''' </summary>
    Private Sub Patch_4_10_475_06()
        If mdGlobals.TableMap.ContainsKey("Q3") Then
            ExecLayer.Execute("UPDATE " & xtbl.MK.Table.SQLTableName & " SET " & FieldMap.Item("Q3830").RealFieldName & "= 'CAD', MK_Changed = 1 WHERE " & FieldMap.Item("Q3830").RealFieldName & " = 'KAD'")
        End If
    End Sub


    ''' <summary>
    ''' Adds the default entries of the lookup group 'AUSWIFormulare'.
    ''' </summary>
    Private Sub Patch_4_12_0242_13()
        AddDefaultLookupListEntries("AUSWIFormulare")
    End Sub

    ''' <summary>
    ''' Reapplies the field definition defaults for C6808 through ExecLayer. It is skipped when the
    ''' field ID is not configured.
    ''' </summary>
    Private Sub Patch_4_13_0320_02()
        If FieldMap.ContainsKey("C6808") Then
            FieldMap("C6808").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Backfills approval data in the risk assessment table. First RU_Approved takes RU_Ende where
    ''' it is missing. Then RU_ApprovedBy is stamped with the patch name wherever an approval
    ''' exists. Because of this order, rows filled in the first statement also get the stamp. On SQL
    ''' Server, IsNull(x, '') treats NULL and empty strings alike. The Postgres branch tests
    ''' RU_Approved and RU_Ende with IS NULL only. Other database types are left unchanged.
    ''' </summary>
    Private Sub Patch_4_22_0534_02()
        If TableMap.ContainsKey("R8") Then
            If mdGlobals.DBLayer.SQLServer Then
                If mdGlobals.FieldMap.ContainsKey("R8910") Then
                    ExecLayer.Execute("UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1, " & _
                                      " RU_Approved = RU_Ende " & _
                                      "WHERE IsNull(RU_Approved, '') = '' AND IsNull(RU_Ende, '') <> ''")
                End If
                If mdGlobals.FieldMap.ContainsKey("R8911") Then
                    ExecLayer.Execute("UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1, RU_ApprovedBy = 'Patch 4.22.0534_02' " & _
                                      "WHERE IsNull(RU_ApprovedBy, '') = '' AND IsNull(RU_Approved, '') <> ''")
                End If
            ElseIf mdGlobals.DBLayer.Postgres Then
                If mdGlobals.FieldMap.ContainsKey("R8910") Then
                    ExecLayer.Execute("UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1, " & _
                                      " RU_Approved = RU_Ende " & _
                                      "WHERE RU_Approved IS Null AND RU_Ende IS NOT Null")
                End If
                If mdGlobals.FieldMap.ContainsKey("R8911") Then
                    ExecLayer.Execute("UPDATE AIFM_RU_RisikoBewertung SET RU_Changed = 1, RU_ApprovedBy = 'Patch 4.22.0534_02' " & _
                                      "WHERE IsNull(RU_ApprovedBy, '') = '' AND RU_Approved IS NOT Null")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Seeds the S4 risk matrix, but only when the query on the RC table returns no rows. Existing
    ''' matrix data is therefore never overwritten or extended.
    ''' </summary>
    Private Sub Patch_4_22_0534_03()
        Dim QryR As clSQLQueryNew
        Dim QryN As clSQLQueryNew

        If TableMap.ContainsKey("S4") Then

            QryR = New clSQLQueryNew(xtbl.RC.Table, enSqlFlags.None)
            Dim dtRC As List(Of clRowData) = DataEngine.GetRowDataList(QryR.GetSQL())
            If dtRC.Count <= 0 Then
                QryN = New clSQLQueryNew(xtbl.RN.Table, enSqlFlags.None)
                ' Each RN row can hold a count in each of these four fields. Every count expands
                ' into one matrix cell per level from the count down to 1.
                Dim UselessFields As New List(Of String) From {"R3801", "R3802", "R3803", "R3804"}
                Dim RiskImpact As New Dictionary(Of Integer, Integer)
                For Each Row As clRowData In DataEngine.GetRowDataList(QryN.GetSQL())
                    For Each UselessField As String In UselessFields
                        If Not mdTools.IsEmpty(Row.FieldData(UselessField).ValueString) Then
                            ' The key joins the row's R3000 value and the level as text, then
                            ' turns it back into an integer. For example, R3000 = 3 and a count of
                            ' 2 gives keys 32 and 31. The cell value comes from the digits of the
                            ' field's physical column name, with non-digits replaced by spaces
                            ' before MakeInt. The first field or row to claim a key wins; later
                            ' duplicates are ignored.
                            For Idx As Integer = Row.FieldData(UselessField).ValueInteger To 1 Step -1
                                If Not RiskImpact.ContainsKey(mdTypes.MakeInt(Row.FieldData("R3000").ValueInteger & Idx)) Then RiskImpact.Add(mdTypes.MakeInt(Row.FieldData("R3000").ValueInteger & Idx), mdTypes.MakeInt(System.Text.RegularExpressions.Regex.Replace(mdGlobals.FieldMap(UselessField).RealFieldName, "[^\d]", " ")))
                            Next
                        End If
                    Next
                Next
                ' Fills every cell of the 5 x 5 grid that is still missing with the default 5. The
                ' key is I & R, so I = 2 and R = 4 gives 24.
                For R As Integer = 1 To 5 Step 1
                    For I As Integer = 1 To 5 Step 1
                        If Not RiskImpact.ContainsKey(mdTypes.MakeInt(I & R)) Then
                            RiskImpact.Add(mdTypes.MakeInt(I & R), 5)
                        End If
                    Next
                Next
                Dim rows As New List(Of clRowData)
                For Each ri As KeyValuePair(Of Integer, Integer) In RiskImpact
                    ' Each dictionary entry becomes a new S4 row with a counter-issued ID and the
                    ' database UID. The key is split by character position: '24' gives S46R3 = '2'
                    ' and S46R4 = '4'. This relies on both parts being single digits, as in the 5
                    ' x 5 grid.
                    Dim RI_row As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "S4"), mdGlobals.Settings.DBProps.UID.Value, "S4"))
                    RI_row.Status = clRowData.enRowStatus.enPreparedForAdding
                    RI_row.SetFieldData("S46R3", ri.Key.ToString.Substring(0, 1), False)
                    RI_row.SetFieldData("S46R4", ri.Key.ToString.Substring(1, 1), False)
                    RI_row.SetFieldData("S4800", ri.Value, False)
                    rows.Add(RI_row)
                Next
                ' Inserts all prepared rows in one call without logging, tagged with the patch
                ' number.
                DataEngine.AddNewData_NoLog(rows.ToArray(), True, "4.22.0534_03", Nothing)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Replaces caption text in RN_Name with the matching key from the 'RiskImpact' lookup list.
    ''' When no caption matches, it falls back to RN_ID. Only rows where IsNumeric(RN_Name) = 0 are
    ''' changed, so names already converted stay as they are. The Postgres statement casts the key
    ''' to INTEGER so COALESCE can combine it with RN_ID, then casts the result back to TEXT.
    ''' </summary>
    Private Sub Patch_4_22_0534_04()
        If TableMap.ContainsKey("R3") Then
            If mdGlobals.DBLayer.SQLServer Then
                ExecLayer.Execute("UPDATE AIFM_RN_RisikoStufen " &
                                  "SET RN_Name = COALESCE((SELECT LL_Key FROM crm_LL_LookupListen WHERE LL_Group = 'RiskImpact' AND LL_Caption = RN_Name), RN_ID), RN_Changed = 1, RN_Modified = CURRENT_TIMESTAMP, RN_ModifiedBy = 'Patch_4.22.0534_04' " &
                                  "WHERE IsNumeric(RN_Name) = 0")
            ElseIf mdGlobals.DBLayer.Postgres Then
                ExecLayer.Execute("UPDATE AIFM_RN_RisikoStufen " &
                                  "SET RN_Name = COALESCE((SELECT LL_Key::INTEGER FROM crm_LL_LookupListen WHERE LL_Group = 'RiskImpact' AND LL_Caption = RN_Name), RN_ID)::TEXT, RN_Changed = 1, RN_Modified = CURRENT_TIMESTAMP, RN_ModifiedBy = 'Patch_4.22.0534_04' " &
                                  "WHERE IsNumeric(RN_Name) = 0")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers four Q38xx fields for anonymisation.
    ''' </summary>
    Private Sub Patch_4_22_0534_05()
        AddFieldToAnonymise("Q3806")
        AddFieldToAnonymise("Q3807")
        AddFieldToAnonymise("Q3808")
        AddFieldToAnonymise("Q3812")
    End Sub

    ''' <summary>
    ''' Deletes the field map entries S4801 and S4802 when they point to the same physical column as
    ''' S46R3 and S46R4, which the matrix seeding above writes. Only the stored configuration row is
    ''' deleted here.
    ''' </summary>
    Private Sub Patch_4_22_0534_06()
        If TableMap.ContainsKey("S4") Then
            If FieldMap.ContainsKey("S4801") AndAlso FieldMap("S4801").RealFieldName = FieldMap("S46R3").RealFieldName Then
                ExecLayer.Execute("DELETE FROM Config_FL_Fieldmap where FL_FieldID = 'S4801'")
            End If
            If FieldMap.ContainsKey("S4802") AndAlso FieldMap("S4802").RealFieldName = FieldMap("S46R4").RealFieldName Then
                ExecLayer.Execute("DELETE FROM Config_FL_Fieldmap where FL_FieldID = 'S4802'")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the default entries of the lookup group 'AWZELWarencodes'.
    ''' </summary>
    Private Sub Patch_4_23_0535_10()
        AddDefaultLookupListEntries("AWZELWarencodes")

    End Sub

    ''' <summary>
    ''' Creates four time-series template groups in the RG table under fixed keys. Fields 97801 and
    ''' 97800 are set once, on the first row. Each later group is produced with CloneForAddNew and a
    ''' new key, and only its caption 97001 is set again.
    ''' </summary>
    Private Sub Patch_4_23_0537_01()
        Dim TimeseriesGroupData As New clRowData(New clRowIdentifier("Zeitreihen_Risikomanagement", xtbl.RG.Table))
        TimeseriesGroupData.Status = clRowData.enRowStatus.enPreparedForAdding
        TimeseriesGroupData.SetFieldData("97801", "dalmeRia_Vorlagen", False)
        TimeseriesGroupData.SetFieldData("97800", False, False)
        ' CheckUniqueID prevents a group that already exists from being added a second time. The
        ' caption is set only when a row is actually added.
        If DataEngine.CheckUniqueID(TimeseriesGroupData) Then
            TimeseriesGroupData.SetFieldData("97001", "Zeitreihen-Vorlagen Risikomanagement", False)
            DataEngine.AddNewData_NoLog({TimeseriesGroupData}, True, "Patch_4.23.0537_01", Nothing)
        End If

        ' The clone is made whether or not the previous group was added, so every group is checked
        ' on its own.
        TimeseriesGroupData = TimeseriesGroupData.CloneForAddNew("Zeitreihen_Meldewesen")
        If DataEngine.CheckUniqueID(TimeseriesGroupData) Then
            TimeseriesGroupData.SetFieldData("97001", "Zeitreihen-Vorlagen Meldewesen", False)
            DataEngine.AddNewData_NoLog({TimeseriesGroupData}, True, "Patch_4.23.0537_01", Nothing)
        End If

        TimeseriesGroupData = TimeseriesGroupData.CloneForAddNew("Zeitreihen_Portfolio")
        If DataEngine.CheckUniqueID(TimeseriesGroupData) Then
            TimeseriesGroupData.SetFieldData("97001", "Zeitreihen-Vorlagen Portfolio", False)
            DataEngine.AddNewData_NoLog({TimeseriesGroupData}, True, "Patch_4.23.0537_01", Nothing)
        End If

        TimeseriesGroupData = TimeseriesGroupData.CloneForAddNew("Zeitreihen_Controlling")
        If DataEngine.CheckUniqueID(TimeseriesGroupData) Then
            TimeseriesGroupData.SetFieldData("97001", "Zeitreihen-Vorlagen Controlling", False)
            DataEngine.AddNewData_NoLog({TimeseriesGroupData}, True, "Patch_4.23.0537_01", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Adds the default entries of the lookup group 'MandatorStructureType'.
    ''' </summary>
    Private Sub Patch_4_25_0543_01()
        AddDefaultLookupListEntries("MandatorStructureType")
    End Sub

    ''' <summary>
    ''' Writes the default element 'Mietkonditionsarten' through its own data engine and data block,
    ''' which the Using blocks dispose. Any exception is reported through ShowError and not
    ''' rethrown, so a failure here does not stop the caller.
    ''' </summary>
    Private Sub Patch_4_25_0550_01()
        Try
            If TableMap.ContainsKey("L3") Then
                Using DE As clDataEngine = mdGlobals.DataEngineFactory("Patch_4.25.0550_01")
                    Using DB As New clDataBlock(DE, New clCache, "Patch_4.25.0550_01")
                        clDefaultEntries.SaveFullElement(DB, "Mietkonditionsarten")
                    End Using
                End Using
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, mdGlobals._TF("Die Standardeinträge für die Tabelle {0} ({1}) konnten nicht hinzugefügt werden", xtbl.IY.Table.SQLTableName, "L3"), True)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the default entries of the lookup group 'LeaseIndex'.
    ''' </summary>
    Private Sub Patch_4_26_0554_07()
        AddDefaultLookupListEntries("LeaseIndex")
    End Sub

    ''' <summary>
    ''' Reapplies the field definition defaults for R7503.
    ''' </summary>
    Private Sub Patch_4_26_0555_01()
        If FieldMap.ContainsKey("R7503") Then
            FieldMap("R7503").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Copies TX_MeldungID into each data group. The join matches groups and data on both group ID
    ''' and owner. The step runs only when both related fields are configured.
    ''' </summary>
    Private Sub Patch_4_26_0557_01()
        If FieldMap.ContainsKey("Q86Q0") AndAlso FieldMap.ContainsKey("Q76Q0") Then
            ExecLayer.Execute("UPDATE AIFM_DG_TaxDeclarationDataGroup SET DG_MeldungID = TX_MeldungID, DG_Changed = 1 FROM " &
                              "AIFM_DG_TaxDeclarationDataGroup INNER JOIN AIFM_TX_TaxDeclarationData ON TX_GroupID = DG_ID AND TX_Owner = DG_Owner",
                              True)
        End If
    End Sub

    ''' <summary>
    ''' Adds the default entries of the lookup group 'PostenDatenQuelle'.
    ''' </summary>
    Private Sub Patch_4_26_0557_02()
        AddDefaultLookupListEntries("PostenDatenQuelle")
    End Sub

    ''' <summary>
    ''' Aligns IY_AdjustmentDefault and IY_Category of the existing L3 rows with the shipped
    ''' 'Mietkonditionsarten' defaults. Single quotes are doubled so the values are valid SQL
    ''' literals. The WHERE clause changes, and flags, only rows where one of the two values
    ''' differs.
    ''' </summary>
    Private Sub Patch_4_26_0559_04()
        If mdGlobals.TableMap.ContainsKey("L3") Then
            For Each DefaultElement As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb, False)
                If DefaultElement.Description = "Mietkonditionsarten" Then
                    For Each Row As clRowData In DefaultElement.Rows
                        If Row.TableID = "L3" Then
                            ExecLayer.Execute("UPDATE Asset_IY_LeaseRateType SET IY_Changed = 1, IY_AdjustmentDefault = '" & Row.FieldData("L3802").ValueString.Replace("'", "''") & "', IY_Category = '" & Row.FieldData("L3803").ValueString.Replace("'", "''") & "' WHERE IY_ID = '" & Row.Key.Replace("'", "''") & "' AND (IY_AdjustmentDefault <> '" & Row.FieldData("L3802").ValueString.Replace("'", "''") & "' OR IY_Category <> '" & Row.FieldData("L3803").ValueString.Replace("'", "''") & "')", True)
                        End If
                    Next
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Registers seven Q60xx fields for anonymisation.
    ''' </summary>
    Private Sub Patch_4_26_0560_06()

        AddFieldToAnonymise("Q6002")
        AddFieldToAnonymise("Q6004")
        AddFieldToAnonymise("Q6005")
        AddFieldToAnonymise("Q6008")
        AddFieldToAnonymise("Q6011")
        AddFieldToAnonymise("Q6013")
        AddFieldToAnonymise("Q6014")
    End Sub

    ''' <summary>
    ''' The column name is stored as 'MD_AddressID' first, then the field defaults are reapplied.
    ''' Keeping this order means the refresh runs after the rename.
    ''' </summary>
    Private Sub Patch_4_26_0561_01()
        If FieldMap.ContainsKey("Q46B0") Then
            ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'MD_AddressID' WHERE FL_FieldID = 'Q46B0'")
        End If
        If FieldMap.ContainsKey("Q46B0") Then
            FieldMap("Q46B0").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Renames the column behind 7Q809 from 'FI_Version' to 'FI_Obsolete', but only while it still
    ''' has the old name. The field defaults are then reapplied.
    ''' </summary>
    Private Sub Patch_4_26_0562_04()
        If FieldMap.ContainsKey("7Q809") Then
            ExecLayer.Execute("UPDATE Config_FL_Fieldmap Set FL_FieldName = 'FI_Obsolete' WHERE FL_FieldID = '7Q809' AND FL_FieldName = 'FI_Version'")
        End If
        If FieldMap.ContainsKey("7Q809") Then
            FieldMap("7Q809").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Moves ticket attachment events (EI_Klasse 5 from source '9T') into new 7Q rows and then
    ''' deletes the originals. The COUNT(*) query only decides whether there is anything to move.
    ''' </summary>
    Private Sub Patch_1_00_0009()
        If mdGlobals.TableMap.ContainsKey("7A") AndAlso DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM crm_EI_EreignisseInteressenten WHERE EI_Klasse = 5 AND EI_SourceTable = '9T'", False) Then
            Dim rows =
                (From dr In DataEngine.GetDataTableFromQuery("SELECT * FROM crm_EI_EreignisseInteressenten WHERE EI_Klasse = 5 AND EI_SourceTable = '9T'", True).Rows Select New clRowData(CType(dr, DataRow))).ToArray()

            For Each row In rows
                ' Every copy gets a fresh counter value for its key and for 7Q813. It is labelled
                ' 'Ticketanhang', and 7Q900 is set to True.
                Dim RI_row As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7Q"), mdGlobals.Settings.DBProps.UID.Value, "7Q"))
                RI_row.Status = clRowData.enRowStatus.enPreparedForAdding
                RI_row.SetFieldData("7Q813", clCounter.GetInstance.CounterValue(DataEngine, "7Q813"))
                RI_row.SetFieldData("7Q800", row.FieldData("7A005"))
                RI_row.SetFieldData("7Q801", row.FieldData("7A007"))
                RI_row.SetFieldData("7Q806", "Ticketanhang")
                RI_row.SetFieldData("7Q810", row.FieldData("7A806"))
                RI_row.SetFieldData("7Q811", row.FieldData("7A807"))
                RI_row.SetFieldData("7Q812", row.FieldData("7A808"))
                RI_row.SetFieldData("7Q900", True)
                RI_row.SetFieldData("7Q903", row.FieldData("7A903"))
                RI_row.SetFieldData("7Q904", row.FieldData("7A904"))
                RI_row.SetFieldData("7Q907", row.FieldData("7A907"))
                RI_row.SetFieldData("7Q908", row.FieldData("7A908"))
                RI_row.SetFieldData("7Q999", row.FieldData("7A999"))
                ' Rows are inserted one at a time. If an insert throws, the deletion below is
                ' never reached, so the source rows remain.
                DataEngine.AddNewData_NoLog({RI_row}, True, "1.01.0009", Nothing)
            Next

            ' Deletes all source rows in one call, after every copy has been inserted.
            DataEngine.DeleteData_Patch(rows, "Patch 1.01.0009")
        End If
    End Sub

    ''' <summary>
    ''' Adds or changes the columns of four shared fields in one alter-tables transaction. The Using
    ''' block disposes the transaction when it ends.
    ''' </summary>
    Private Sub Patch_1_02_0025_2()
        Using Transaction As clDataEngine.clAlterTablesTransaction = DataEngine.BeginAlterTables
            Transaction.AddOrChangeField(mdGlobals.FieldMap("00900"))
            Transaction.AddOrChangeField(mdGlobals.FieldMap("00901"))
            Transaction.AddOrChangeField(mdGlobals.FieldMap("00907"))
            Transaction.AddOrChangeField(mdGlobals.FieldMap("00908"))
        End Using
    End Sub

    ''' <summary>
    ''' Reapplies the field definition defaults for B2805 when it is configured.
    ''' </summary>
    Private Sub Patch_1_03_0034()
        If FieldMap.ContainsKey("B2805") Then
            FieldMap("B2805").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the field definition defaults for B0839 and B0859, each only if present.
    ''' </summary>
    Private Sub Patch_1_06_0040_01()
        If FieldMap.ContainsKey("B0839") Then
            FieldMap("B0839").UpdateWithDefaults(ExecLayer)
        End If
        If FieldMap.ContainsKey("B0859") Then
            FieldMap("B0859").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

#End Region


End Class
