' Database patch steps that each bring stored data or configuration up to date. They seed lookup
' groups through AddDefaultLookupListEntries, run SQL updates through ExecLayer, refresh or
' reformat field definitions held in FieldMap, and copy rows into new tables through DataEngine.
' All steps share the class's ExecLayer, FieldMap, TableMap and DataEngine, and none takes
' parameters. The AWZEL steps rename one reporting type and its recipient key across headers,
' lookup lists, stored forms, parameters, plans, follow-ups and layouts. Inside several steps the
' statement order matters, because later statements match on an ID that an earlier statement has
' just changed.
Imports eAgentur.Net
Imports eAgentur.Net.Tools

Partial Public Class clDBPatches

#Region "Members"
#End Region

    ''' <summary>
    ''' For every default element of the sales owner type, each Q2 row fills an empty MT_Description
    ''' with that row's Q2804 value. The row key is matched against MT_ID. Quotes in both values are
    ''' doubled so that they stay inside the SQL literal, so a value of O'Neil is sent as O''Neil.
    ''' </summary>
    Private Sub Patch_4_12_0630_10()
        For Each oItem As clDefaultEntries.clDefaultElement In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb, False)
            For Each oRow As clRowData In oItem.Rows
                ' Only Q2 rows are used, because their keys are compared with MT_ID in the message
                ' type table.
                If oRow.TableID = "Q2" Then
                    ' IsNull(MT_Description,'') = '' treats NULL and empty text alike, so both are
                    ' filled. A description that already has text is left as it is, so running the
                    ' step again overwrites nothing.
                    ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen SET MT_Description = '" & Replace(oRow.FieldData("Q2804", Nothing).ValueString, "'", "''") & "', MT_Changed = 1 " _
                              & "WHERE MT_ID = '" & Replace(oRow.Key, "'", "''") & "' " _
                              & "AND IsNull(MT_Description,'') = ''", True, -1, True)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Seeds default entries for twenty AIFMD lookup groups, one call per group.
    ''' </summary>
    Private Sub Patch_4_12_0705_02()
        Me.AddDefaultLookupListEntries("AIFMDAssetType")
        Me.AddDefaultLookupListEntries("AIFMDSubAssetType")
        Me.AddDefaultLookupListEntries("AIFMDFundStrategy")
        Me.AddDefaultLookupListEntries("AIFMDContentType")
        Me.AddDefaultLookupListEntries("AIFMDAifContentType")
        Me.AddDefaultLookupListEntries("AIFMDPeriodType")
        Me.AddDefaultLookupListEntries("AIFMDReportCode")
        Me.AddDefaultLookupListEntries("AIFMDMarktTyp")
        Me.AddDefaultLookupListEntries("AIFMDAifType")
        Me.AddDefaultLookupListEntries("AIFMDPositionSizeType")
        Me.AddDefaultLookupListEntries("AIFMDRedempPeriod")
        Me.AddDefaultLookupListEntries("AIFMDInstrumentCode")
        Me.AddDefaultLookupListEntries("AIFMDDerivativeType")
        Me.AddDefaultLookupListEntries("AIFMDPutCall")
        Me.AddDefaultLookupListEntries("AIFMDPositionType")
        Me.AddDefaultLookupListEntries("AIFMDMacroAssetType")
        Me.AddDefaultLookupListEntries("AIFMDTransactionType")
        Me.AddDefaultLookupListEntries("AIFMDInvestorGroupType")
        Me.AddDefaultLookupListEntries("AIFMDWaehrungen3Stellen")
        Me.AddDefaultLookupListEntries("AIFMDSubAssetTurnover")
    End Sub

    Private Sub Patch_4_13_0103_00()
        Me.AddDefaultLookupListEntries("ZBSBelegarten")
    End Sub

    Private Sub Patch_4_13_0103_04()
        Me.AddDefaultLookupListEntries("MeldungsEmpfaenger")
    End Sub

    Private Sub Patch_4_13_0103_05()
        ' Sets the name and the recipient of the CRS message type and sets MT_Changed to 1. The N
        ' prefix makes the literals Unicode.
        ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen" _
                      + " SET MT_Name" _
                      + " = N'BZSt - Common Reporting Standard'" _
                      + " , MT_Empfaenger" _
                      + " = N'BZSt', MT_Changed" _
                      + " = 1 WHERE MT_ID" _
                      + " = N'CRS'", True, -1, True)
    End Sub

    Private Sub Patch_4_13_0118_01()
        Me.AddDefaultLookupListEntries("PostenDatenQuelle")
    End Sub

    Private Sub Patch_4_13_0203_07()
        Me.AddDefaultLookupListEntries("MandatorTypes")
        Me.AddDefaultLookupListEntries("AgreementStatus")
        Me.AddDefaultLookupListEntries("AgreementTypes")
        Me.AddDefaultLookupListEntries("TimeseriesType")
    End Sub

    Private Sub Patch_4_13_0322_02()
        ' Each of the three fields is refreshed from its defaults only when FieldMap holds it. A
        ' field that is missing is skipped without notice.
        If Me.FieldMap.ContainsKey("I2811") = True Then
            Me.FieldMap("I2811").UpdateWithDefaults(ExecLayer)
        End If

        If Me.FieldMap.ContainsKey("I3809") = True Then
            Me.FieldMap("I3809").UpdateWithDefaults(ExecLayer)
        End If

        If Me.FieldMap.ContainsKey("I0801") = True Then
            Me.FieldMap("I0801").UpdateWithDefaults(ExecLayer)
        End If

    End Sub

    Private Sub Patch_4_13_0402_00()
        Me.AddDefaultLookupListEntries("PostenDatenQuelle")
    End Sub

    Private Sub Patch_4_13_0412_02()
        ' The update runs only while FieldMap holds P6803, and it changes PG_Sort rather than that
        ' field.
        If Me.FieldMap.ContainsKey("P6803") = True Then
            '02 -> 002, 18 -> 018
            Me.ExecLayer.Execute("UPDATE AIFM_PG_PostenKennzahlen" _
                                + " SET PG_Sort = " _
                                + "RIGHT('000' + PG_Sort,3)" _
                                + " WHERE LEN(PG_Sort) <= 2", True, -1, True)
        End If

    End Sub

    Private Sub Patch_4_13_0525_02()
        Me.AddDefaultLookupListEntries("TimeseriesReason")
    End Sub

    Private Sub Patch_4_13_1108_04()
        Me.AddDefaultLookupListEntries("ZBSKennzeichen")
    End Sub

    ''' <summary>
    ''' Every risk gets the category reached through risk base and then risk category, with the
    ''' owner matched at each join. The LEFT JOIN means that a risk without a matching base or
    ''' category gets NULL, replacing any earlier value.
    ''' </summary>
    Private Sub Patch_4_13_1126_01()
        'Alle Risikokategorien in der Riskotabelle füllen
        Me.ExecLayer.Execute("UPDATE AIFM_RI_Risiko" & vbCrLf &
                             "SET RI_RisikoKategorieID = Risiko.RISIKOKATEGORIE" & vbCrLf &
                             "FROM AIFM_RI_Risiko" & vbCrLf &
                             "Left Join(" & vbCrLf &
                             vbTab & "SELECT  RISIKOKATEGORIE = RK_ID , ID = RI_ID, Owner = RI_Owner" & vbCrLf &
                             vbTab & "FROM AIFM_RI_Risiko " & vbCrLf &
                             vbTab & "INNER JOIN AIFM_RB_RisikoBasis ON RB_ID = RI_BasisRisikoID AND RB_Owner = RI_Owner" & vbCrLf &
                             vbTab & "INNER JOIN AIFM_RK_RisikoKategorien ON RK_ID = RB_KategorieID AND RK_Owner = RB_Owner" & vbCrLf &
                             ") AS Risiko ON AIFM_RI_Risiko.RI_ID = Risiko.ID AND AIFM_RI_Risiko.RI_Owner = Risiko.Owner", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0211_00()
        ' Seeds the default entries of the FatcaFiFilerCategory lookup group.
        Me.AddDefaultLookupListEntries("FatcaFiFilerCategory")
    End Sub

    Private Sub Patch_4_14_0211_03()
        Me.AddDefaultLookupListEntries("FatcaSponsorFilerCategory")
    End Sub

    Private Sub Patch_4_14_0211_06()
        Me.AddDefaultLookupListEntries("FatcaAcctHolderType")
    End Sub

    Private Sub Patch_4_14_0211_10()
        Me.AddDefaultLookupListEntries("MeldungsEmpfaenger")
    End Sub

    Private Sub Patch_4_14_0213_12()
        ' Moves every report header from recipient 'BZSt' to 'BZSt_CRS'. Patch_4_14_0213_13 and
        ' Patch_4_14_0512_00 rename the same key in the message types and in the lookup list.
        Me.ExecLayer.Execute("UPDATE AIFM_MK_MeldungsKopf" +
                             " SET MK_Empfaenger = 'BZSt_CRS', MK_Changed = 1 " +
                             "WHERE MK_Empfaenger = 'BZSt'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0213_13()
        ' Gives the CRS message type the new recipient key 'BZSt_CRS', matching the headers
        ' changed by Patch_4_14_0213_12.
        Me.ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen" +
                             " SET MT_Empfaenger = 'BZSt_CRS', MT_Changed = 1 " +
                             "WHERE MT_ID = 'CRS'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0311_00()
        Me.AddDefaultLookupListEntries("MandatorCategories")
    End Sub

    Private Sub Patch_4_14_0311_01()
        ' Resets LG_Flags to 0 for six lookup groups, among them the four seeded in
        ' Patch_4_13_0203_07 and MandatorCategories.
        Me.ExecLayer.Execute("UPDATE crm_LG_LookupGruppen" +
                             " SET LG_Flags = 0, LG_Changed = 1 " +
                             "WHERE LG_Group IN  ('MandatorTypes','" +
                                                 "MandatorCategories','" +
                                                 "AgreementStatus','" +
                                                 "AgreementTypes','" +
                                                 "TimeseriesType','" +
                                                 "TimeseriesReason')", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0316_02()
        ' Nothing happens unless TableMap holds R1.
        If Me.TableMap.ContainsKey("R1") = True Then
            ' The seven field definitions are removed only while AIFM_RA_RisikoAuswirkungen has no
            ' rows, so data in those fields is never dropped.
            If MakeInt(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM AIFM_RA_RisikoAuswirkungen", Nothing, -1, True)) = 0 Then
                ' The Using block disposes the transaction when the block ends, also on an
                ' exception. What disposal does with the queued deletes is decided by
                ' clAlterTablesTransaction.
                Using Transaction As clDataEngine.clAlterTablesTransaction = Me.DataEngine.BeginAlterTables()
                    Transaction.DeleteFieldMapField("R16R7")
                    Transaction.DeleteFieldMapField("R16P1")
                    Transaction.DeleteFieldMapField("R17P1")
                    Transaction.DeleteFieldMapField("R1800")
                    Transaction.DeleteFieldMapField("R1801")
                    Transaction.DeleteFieldMapField("R1802")
                    Transaction.DeleteFieldMapField("R1803")
                End Using
            Else
                ' When the table has rows, an information dialog is shown instead and all seven
                ' fields are kept.
                ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
            End If

        End If
    End Sub

    Private Sub Patch_4_14_0317_00()
        ' Renames the key F208_F209 to F208-F209 in the AIFMDGroupAIF lookup list and in both
        ' report detail tables.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen" +
                             " SET LL_Key = 'F208-F209', LL_Caption = 'F208-F209', LL_Changed = 1 " +
                             "WHERE LL_Key = 'F208_F209' " +
                             "AND LL_Group = 'AIFMDGroupAIF'", True, -1, True)

        Me.ExecLayer.Execute("UPDATE AIFM_MI_MeldungsKopfDetails" +
                             " SET MI_Group = 'F208-F209', MI_Changed = 1 " +
                             "WHERE MI_Group = 'F208_F209'", True, -1, True)

        Me.ExecLayer.Execute("UPDATE AIFM_MD_MeldungsDetails" +
                             " SET MD_Group = 'F208-F209', MD_Changed = 1 " +
                             "WHERE MD_Group = 'F208_F209'", True, -1, True)

        ' Defaults for AIFMDGroupAIF are seeded only after the three renames have run.
        Me.AddDefaultLookupListEntries("AIFMDGroupAIF")
    End Sub

    Private Sub Patch_4_14_0319_00()
        Me.AddDefaultLookupListEntries("MeldungsEmpfaenger")
    End Sub

    Private Sub Patch_4_14_0408_01()
        If FieldMap.ContainsKey("Q0182") Then
            Me.FieldMap("Q0182").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub Patch_4_14_0509_02()
        If FieldMap.ContainsKey("Q4001") Then
            ' N0 is the .NET numeric format with group separators and no decimals. Update then
            ' writes the changed definition through ExecLayer.
            Me.FieldMap("Q4001").FieldFormat = "N0"
            Me.FieldMap("Q4001").Update(ExecLayer)
        End If
    End Sub

    Private Sub Patch_4_14_0509_03()
        If FieldMap.ContainsKey("Q4072") Then
            ' N2 keeps two decimals, so 1234.5 is shown as 1,234.50 under an English culture.
            Me.FieldMap("Q4072").FieldFormat = "N2"
            Me.FieldMap("Q4072").Update(ExecLayer)
        End If
    End Sub

    Private Sub Patch_4_14_0512_00()
        ' The key becomes 'BZSt_CRS' while the caption stays 'BZSt', matching the recipient key
        ' used by the headers and the CRS type.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen" +
                             " SET LL_Key = 'BZSt_CRS', LL_Caption = 'BZSt', LL_Changed = 1 " +
                             "WHERE LL_Key = 'BZSt' " +
                             "AND LL_Group = 'MeldungsEmpfaenger'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0512_01()
        Me.ExecLayer.Execute("UPDATE AIFM_MK_MeldungsKopf" +
                             " SET MK_Empfaenger = 'ESMA_DE', MK_Changed = 1 " +
                             "WHERE MK_Empfaenger = 'ESMA'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0512_01_NEW()
        ' With no WHERE clause, every timeseries structure row gets the UID from the database
        ' properties as its owner. Quotes in the UID are doubled.
        Me.ExecLayer.Execute("UPDATE AIFM_TU_TimeseriesStructure SET TU_Owner = '" & Replace(Settings.DBProps.UID.Value, "'", "''") & "', TU_Changed = 1", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0512_02()
        ' Copies each RA row into a new S3 row with the same owner and maps eight fields across.
        ' Every exception is passed to SilentlyIgnoreException, so the step never stops the
        ' caller.
        Try
            If mdGlobals.TableMap.ContainsKey("R1") = True Then
                Dim lstNewAuswirkungen As New List(Of clRowData)
                Dim oFindRiskAuswirkungen As clSQLQueryNew = New clSQLQueryNew(xtbl.RA.Table, enSqlFlags.None)

                For Each oRowRA As clRowData In Me.DataEngine.GetRowDataList(oFindRiskAuswirkungen.GetSQL(), Nothing, True, True)
                    ' Each copy draws a fresh ID from the S3000 counter.
                    Dim oNewRowAusw As New clRowData(New clRowIdentifier(clCounter.GetInstance.CounterValue(Me.DataEngine, "S3000"), oRowRA.Owner, "S3"))
                    oNewRowAusw.Status = clRowData.enRowStatus.enPreparedForAdding

                    ' The copies are only collected here. An exception inside the loop leaves the
                    ' whole list unsaved, because the insert runs only after the loop.
                    oNewRowAusw.SetFieldData("S3698", oRowRA.FieldData("R1698", Nothing), False)
                    oNewRowAusw.SetFieldData("S36I2", oRowRA.FieldData("R16I2", Nothing), False)
                    oNewRowAusw.SetFieldData("S3800", oRowRA.FieldData("R1804", Nothing), False)
                    oNewRowAusw.SetFieldData("S3801", oRowRA.FieldData("R1805", Nothing), False)
                    oNewRowAusw.SetFieldData("S3802", oRowRA.FieldData("R1806", Nothing), False)
                    oNewRowAusw.SetFieldData("S3803", oRowRA.FieldData("R1807", Nothing), False)
                    oNewRowAusw.SetFieldData("S3804", oRowRA.FieldData("R1808", Nothing), False)
                    oNewRowAusw.SetFieldData("S3805", oRowRA.FieldData("R1809", Nothing), False)

                    lstNewAuswirkungen.Add(oNewRowAusw)

                Next

                ' All copies are inserted in a single call. With no RA rows, an empty array is
                ' passed.
                Me.DataEngine.AddNewData_NoLog(lstNewAuswirkungen.ToArray, True, "Patch 4.12.0512_01", Nothing)
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private Sub Patch_4_14_0703_00()
        Me.AddDefaultLookupListEntries("LimitType")
    End Sub

    Private Sub Patch_4_14_0713_01()
        Me.AddDefaultLookupListEntries("LimitVarianceMethod")
    End Sub

    Private Sub Patch_4_14_0809_01()
        ' Moves headers from recipient 'BBk_ZBS' to 'BBk_AWZEL' through ExecuteBatchedUpdates,
        ' which is given the SET text, the WHERE text and 10000.
        Me.ExecuteBatchedUpdates("AIFM_MK_MeldungsKopf",
                                 "MK_Changed=1, MK_Empfaenger = 'BBk_AWZEL'",
                                 "MK_Empfaenger = 'BBk_ZBS'", 10000)
    End Sub

    Private Sub Patch_4_14_0809_02()
        ' Renames only the key of the MeldungsEmpfaenger entry. The caption and LL_Changed are
        ' left untouched.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen" & vbCrLf &
                             "SET LL_Key = 'BBk_AWZEL'" & vbCrLf &
                             "WHERE LL_Group = 'MeldungsEmpfaenger' AND LL_Key = 'BBk_ZBS'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0809_03()
        ' Each stored form is first renamed, together with the class name in its XML, in one
        ' statement. The statements after it match on the new CF_ID, so they must follow the
        ' rename or they find no row. In the SQL, doubled single quotes stand for one quote, so
        ' the search text is LL_Group = 'ZBSBelegarten'.
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_ID = 'MeldungAWZEL_Werte', " &
                             "CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_Werte','Public Class MeldungAWZEL_Werte')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungZBS_Werte'", True, -1, True)

        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'lookup,ZBSKennzeichen', 'lookup,AWZELKennzeichen')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungAWZEL_Werte'", True, -1, True)

        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'LL_Group = ''ZBSBelegarten''', 'LL_Group = ''AWZELBelegarten''')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungAWZEL_Werte'", True, -1, True)

        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_ID = 'MeldungAWZEL_PlanAufbau', " &
                             "CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_PlanAufbau','Public Class MeldungAWZEL_PlanAufbau')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungZBS_PlanAufbau'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'MeldungZBS_Werte', 'MeldungAWZEL_Werte')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungAWZEL_PlanAufbau'", True, -1, True)
        ' In this form XML the group name sits inside XML-escaped quotes, so the search text uses
        ' &quot; rather than a plain quote.
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, '&quot;ZBSBelegarten&quot;', '&quot;AWZELBelegarten&quot;')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungAWZEL_PlanAufbau'", True, -1, True)

        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_ID = 'MeldungAWZEL_PlanAllgemein', " &
                             "CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_PlanAllgemein','Public Class MeldungAWZEL_PlanAllgemein')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungZBS_PlanAllgemein'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_ID = 'MeldungAWZEL_Kopfdaten', " &
                             "CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_Kopfdaten','Public Class MeldungAWZEL_Kopfdaten')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungZBS_Kopfdaten'", True, -1, True)
        ' The doubled double quotes in the VB string become single double quotes in the SQL. The
        ' XML text searched for is therefore the VB line that builds the archive path ending in
        ' \Inbox\BBk_ZBS\.
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'Dim oArchiveFilePath As String = FixPath(vb.Settings.DBProps.ExportPath.Value) & ""\Inbox\BBk_ZBS\""','Dim oArchiveFilePath As String = FixPath(vb.Settings.DBProps.ExportPath.Value) & ""\Inbox\"" & clReporting.BBk_AWZEL & "" \ ""')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungAWZEL_Kopfdaten'", True, -1, True)

        ' Same rename-then-edit pattern for the Bestandteile form: its ID changes here and the
        ' next statement edits the XML under the new ID.
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_ID = 'MeldungAWZEL_Bestandteile', " &
                             "CF_XML = REPLACE(CF_XML, 'Public Class MeldungZBS_Bestandteile','Public Class MeldungAWZEL_Bestandteile')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungZBS_Bestandteile'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'P06Q2,ZBS', 'P06Q2,AWZEL')" & vbCrLf &
                             "WHERE CF_ID = 'MeldungAWZEL_Bestandteile'", True, -1, True)

    End Sub

    Private Sub Patch_4_14_0809_04()
        ' Renames the main report layout form from Main_MeldungenBbkZBS to Main_MeldungenBbkAWZEL.
        ' Each of the later replacements matches that new ID, so they have to run after this
        ' statement.
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_ID = 'Main_MeldungenBbkAWZEL', " &
                             "CF_XML = REPLACE(CF_XML, 'TabMeldungAWZEL','TabMeldungZBS')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkZBS'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'Q3815,BBk_ZBS','Q3815,BBk_AWZEL')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'TabMeldungZBS','TabMeldungAWZEL')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'MeldungZBS_','MeldungAWZEL_')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'TabMeldungZBSVDefinition','TabMeldungAWZELDefinition')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'Q2000,ZBS','Q2000,AWZEL')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'ribTabMainMeldungZBSDefinition','ribTabMainMeldungAWZELDefinition')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
        Me.ExecLayer.Execute("UPDATE Config_CF_CustomForms" & vbCrLf &
                             "SET CF_Changed = 1, " &
                             "CF_XML = REPLACE(CF_XML, 'ribTabMainMeldungZBS','ribTabMainMeldungAWZEL')" & vbCrLf &
                             "WHERE CF_ID = 'Main_MeldungenBbkAWZEL'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0809_05()
        ' Copies the value of the BbkZBSAccountConfiguration parameter into
        ' BbkAWZELAccountConfiguration. If no ZBS row exists, the subquery yields NULL and the
        ' AWZEL value becomes NULL. If the AWZEL key is missing, nothing changes.
        Me.ExecLayer.Execute("UPDATE config_PM_Parameters" & vbCrLf &
                             "SET PM_Changed = 1, " &
                             "PM_Value = (SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'BbkZBSAccountConfiguration')" & vbCrLf &
                             "WHERE PM_Key = 'BbkAWZELAccountConfiguration'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0809_06()
        ' Renames the message type ID from 'ZBS' to 'AWZEL' and sets its recipient to 'BBk_AWZEL'.
        ' Plans, follow-ups and report layouts still point at 'ZBS' until Patch_4_14_0809_07 to
        ' _09 run.
        Me.ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen " & vbCrLf &
                             "SET MT_Changed = 1, " &
                             "MT_ID = 'AWZEL', " &
                             "MT_Empfaenger = 'BBk_AWZEL'" & vbCrLf &
                             "WHERE MT_ID = 'ZBS'", True, -1, True)
    End Sub

    ''' <summary>
    ''' Negates MakeBool of the count of AWZEL message types. If MakeBool maps a zero count to
    ''' False, the result is True only while no AWZEL type exists, which is the state before
    ''' Patch_4_14_0809_06 has run.
    ''' </summary>
    Private Function NeedToDoAWZELPatch() As Boolean
        Return Not MakeBool(Me.ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM AIFM_MT_MeldungsTypen WHERE MT_ID = 'AWZEL'", Nothing, -1, True))
    End Function

    Private Sub Patch_4_14_0809_07()
        Me.ExecLayer.Execute("UPDATE AIFM_PL_Planungen " & vbCrLf &
                             "SET PL_Changed = 1, " &
                             "PL_MeldungsTyp = 'AWZEL'" & vbCrLf &
                             "WHERE PL_MeldungsTyp = 'ZBS'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0809_08()
        ' Only follow-ups aimed at table Q2 are moved, since Q2 row keys are message type IDs, as
        ' the MT_ID match in Patch_4_12_0630_10 shows.
        Me.ExecLayer.Execute("UPDATE crm_WV_Wiedervorlage " & vbCrLf &
                             "SET WV_Changed = 1, " &
                             "WV_TargetID = 'AWZEL'" & vbCrLf &
                             "WHERE WV_TargetID = 'ZBS' " &
                             "AND WV_TargetTable = 'Q2'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0809_09()
        Me.ExecLayer.Execute("UPDATE AIFM_MA_MeldungsAufbau " & vbCrLf &
                             "SET MA_Changed = 1, " &
                             "MA_Typ = 'AWZEL'" & vbCrLf &
                             "WHERE MA_Typ = 'ZBS'", True, -1, True)
    End Sub

    Private Sub Patch_4_14_0809_10()
        ' For each AZ row, creates an H0 asset named after its P7800 value and points the matching
        ' PP rows at that asset. Every exception is passed to SilentlyIgnoreException.
        Try
            If mdGlobals.TableMap.ContainsKey("P7") Then
                Dim oSQLAZ As New clSQLQueryNew(xtbl.AZ.Table, enSqlFlags.None)
                Dim lstNewAsset As New List(Of clRowData)

                For Each oRowIA As clRowData In Me.DataEngine.GetRowDataList(oSQLAZ.GetSQL(), Nothing, True, True)
                    ' The asset ID is the P7800 text after BeautifyName. It serves as key and
                    ' owner alike in the identifier checked below.
                    Dim strAssetID As String = BeautifyName(oRowIA.FieldData("P7800", Nothing).ValueString, True)
                    Dim sqlCheck As New clRowIdentifier(strAssetID, strAssetID, "H0")

                    ' When the ID is not unique, no asset is created and a log entry names the
                    ' value. The PP update below still runs for that row.
                    If Me.DataEngine.CheckUniqueID(sqlCheck) Then
                        Dim oNewRowAZ As New clRowData(sqlCheck)
                        oNewRowAZ.Status = clRowData.enRowStatus.enPreparedForAdding
                        oNewRowAZ.SetFieldData("H0801", oRowIA.FieldData("P7800", Nothing).ValueString, False)
                        oNewRowAZ.SetFieldData("H0824", oRowIA.FieldData("P7804", Nothing).ValueString, False)
                        oNewRowAZ.SetFieldData("H0823", oRowIA.FieldData("P7805", Nothing).ValueString, False)
                        oNewRowAZ.SetFieldData("H0822", oRowIA.FieldData("P7809", Nothing).ValueString, False)
                        lstNewAsset.Add(oNewRowAZ)
                    Else
                        LogInfo("clDBPatches.InfoAssetUmstellung", "Patch-Info", "Asset " & oRowIA.FieldData("P7800", Nothing).ValueString & " konnte nicht automatisch umgestellt werden.")
                    End If

                    ' The real column names come from FieldMap entries P16H0 and P16P7. Quotes in
                    ' the asset ID and in the source key are doubled.
                    Dim strDoPatchQuery As String = "UPDATE " & xtbl.PP.Table.SQLTableName _
                        & " SET " & Me.FieldMap("P16H0").RealFieldName & " = '" & Replace(strAssetID, "'", "''") & "' , PP_Changed = 1 " _
                        & "WHERE " & Me.FieldMap("P16P7").RealFieldName & " = '" & Replace(oRowIA.Key, "'", "''") & "'"

                    ' Each PP update is carried out at once, so it stays even if the closing
                    ' insert fails or an exception ends the loop early.
                    Me.ExecLayer.Execute(strDoPatchQuery, True, -1, True)

                Next

                ' All new assets are inserted together after every PP row has been repointed.
                DataEngine.AddNewData_NoLog(lstNewAsset.ToArray, True, "Patch_4.12.0516", Nothing)
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

End Class
