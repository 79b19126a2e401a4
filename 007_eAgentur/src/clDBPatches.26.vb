' Patch routines that each migrate one part of the database: they add default lookup entries,
' rename rows, columns and rights, move parameter values, delete outdated entries and create
' reporting file records. All of them work through the class's shared DataEngine, ExecLayer,
' FieldMap and TableMap. Several routines first check TableMap or FieldMap and skip their work
' when the table or field is not mapped. Many UPDATE statements also filter on the old value or
' use NOT EXISTS, so running a routine again finds nothing left to change.
Imports System.Data.Common

Partial Public Class clDBPatches

    ''' <summary>
    ''' For each DU definition row, finds a bank partner row and, if the definition's C6801 value is
    ''' set and not exactly 9 characters long, creates a new 7Q row for that file and points the
    ''' definition's C6801 column at the new row's 7Q813 value.
    ''' </summary>
    Private Sub coi()
        Dim definitionQuery As New clSQLQueryNew(xtbl.DU.Table, enSqlFlags.None)
        For Each definitionRowData As clRowData In DataEngine.GetRowDataList(definitionQuery.GetSQL)
            ' knownItems and parameters are rebuilt on every pass, so each definition gets its own
            ' UPDATE with at most one new 7Q row.
            Dim knownItems As New List(Of clRowData)
            Dim parameters As New List(Of DbParameter)
            parameters.Add(DBLayer.NewParameter("ID", definitionRowData.Key))
            parameters.Add(DBLayer.NewParameter("Owner", definitionRowData.Owner))
            ' The SET clause is added only when a 7Q row is created, and the statement runs only
            ' when knownItems is not empty, so an UPDATE with an empty SET is never sent.
            Dim sql As String = "UPDATE Config_DU_DateiUebertragung SET "

            'get bank rowdata
            Dim queryPartners As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
            queryPartners.From.AddTable(xtbl.ML.Table, JOIN_TYPE.INNER_JOIN)
            ' First lookup: a PL row joined with ML whose Q0000 equals the definition's C66Q0
            ' value.
            queryPartners.Where.AddSimplePart("Q0000", definitionRowData.FieldData("C66Q0").ValueString)
            Dim BankRowData As clRowData
            BankRowData = DataEngine.GetRowDataFromQuery(queryPartners.GetSQL, Nothing)
            ' Fallback when the first lookup finds nothing: match Q3000 against C66Q3, with MK
            ' joined in as well; if this also fails, the definition is skipped.
            If BankRowData Is Nothing Then
                Dim definitionQueryMl As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
                definitionQueryMl.From.AddTable(xtbl.ML.Table, JOIN_TYPE.INNER_JOIN)
                definitionQueryMl.From.AddTable(xtbl.MK.Table, JOIN_TYPE.INNER_JOIN)
                definitionQueryMl.Where.AddSimplePart("Q3000", definitionRowData.FieldData("C66Q3").ValueString)
                BankRowData = DataEngine.GetRowDataFromQuery(definitionQueryMl.GetSQL, Nothing)
            End If
            If BankRowData IsNot Nothing Then
                Dim bank As String = BankRowData.FieldData("P06Q2").ValueString
                ' Keeps only the text before the first underscore, e.g. "ABC_01" becomes "ABC"; a
                ' value without an underscore is used whole.
                If bank.Contains("_"c) Then bank = bank.Substring(0, bank.IndexOf("_"c))
                If Not definitionRowData.FieldData("C6801").Empty Then
                    If definitionRowData.FieldData("C6801").ValueString.Length <> 9 Then
                        Dim reportingFileName As String = definitionRowData.FieldData("C6801").ValueString
                        Dim rowdata As clRowData
                        ' The counter is read here for the row identifier and read again for
                        ' 7Q813; the definition is later linked to whatever ends up in 7Q813.
                        Dim rowIdentifier As New clRowIdentifier(clCounter.GetInstance.CounterValue(DataEngine, "7Q"), Settings.DBProps.UID.Value, "7Q")
                        rowdata = New clRowData(rowIdentifier)
                        rowdata.Status = clRowData.enRowStatus.enPreparedForAdding
                        rowdata.SetFieldData("7Q813", clCounter.GetInstance.CounterValue(DataEngine, "7Q"), False)
                        ' clFileName splits the stored value into name and extension, while 7Q801
                        ' keeps the full original value.
                        rowdata.SetFieldData("7Q800", New clFileName(reportingFileName).FileName, False)
                        rowdata.SetFieldData("7Q802", New clFileName(reportingFileName).Extension, False)
                        rowdata.SetFieldData("7Q801", reportingFileName, False)
                        ' 7Q811, 7Q810 and 7Q812 carry the definition's key, table ID and owner,
                        ' which link the new row back to its definition.
                        rowdata.SetFieldData("7Q811", definitionRowData.Key, False)
                        rowdata.SetFieldData("7Q810", definitionRowData.TableID, False)
                        rowdata.SetFieldData("7Q812", definitionRowData.Owner, False)
                        rowdata.SetFieldData("7Q806", "Reporting_" & bank, False)
                        rowdata.SetFieldData("7Q899", True, False)

                        knownItems.Add(rowdata)

                        ' The parameter is read back from the row, so the definition's column and
                        ' the new row's 7Q813 hold the same value.
                        parameters.Add(DBLayer.NewParameter("ReportingFile", rowdata.FieldData("7Q813").ValueString))
                        sql &= mdGlobals.FieldMap.Item("C6801").RealFieldName & " = @ReportingFile "
                    End If
                End If
                If knownItems.Count > 0 Then
                    sql &= "WHERE DU_ID = @ID AND DU_Owner = @Owner"
                    ' The UPDATE runs before the insert, so an exception from it stops this
                    ' definition before any 7Q row is added.
                    Me.ExecLayer.ExecuteWithParameters(sql, parameters.ToArray)
                    Me.DataEngine.AddNewData_NoLog(knownItems.ToArray, False, "Patch_1.30.0505", Nothing)
                End If
            End If
        Next
        ' Runs once, after every definition has been processed.
        Me.AddDefaultLookupListEntries("DMSTyp")
    End Sub

    Private Sub coj()
        ' Renames the key only where caption and sort still match the stated values, so rows that
        ' users have changed are left alone.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Key = 'postponed', LL_Caption = 'strategisch zurückgestellt' WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'strategicallyPostponed' AND LL_Caption = 'strategisch zurückgestellt' AND LL_Sort = 4")
        Me.AddDefaultLookupListEntries("AgreementStatusClasses", "rfqCostEstimation")
    End Sub

    Private Sub cok()
        Me.AddDefaultLookupListEntries("RisikoMassnahmenArt", "CapEx", "OpEx", "ExtraordinaryEffect")
    End Sub

    Private Sub con()
        Me.AddDefaultLookupListEntries("ExternalPurposeCode")
    End Sub

    Private Sub coo()
        Me.AddDefaultLookupListEntries("DMSTyp")
    End Sub

    Private Sub cop()
        ' Change old report types
        Try
            ' The whole step is skipped when table Q1 is not mapped.
            If mdGlobals.TableMap.ContainsKey("Q1") Then
                ' Clears Q1801 and marks the row changed, but only on MA rows whose Q1800, Q16P5
                ' and Q16Q2 all match this old report type; the next statement does the same for
                ' the second type.
                ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & Me.FieldMap.Item("Q1801").RealFieldName & " = '', MA_Changed = 1 WHERE " & Me.FieldMap.Item("Q1800").RealFieldName & " = '011_ART_INHABER_GESCHL' AND " & Me.FieldMap.Item("Q16P5").RealFieldName & " = 'ART_INHABER_GESCHL' AND " & Me.FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10390' ")
                ExecLayer.Execute("UPDATE " & xtbl.MA.Table.SQLTableName & " SET " & Me.FieldMap.Item("Q1801").RealFieldName & " = '', MA_Changed = 1 WHERE " & Me.FieldMap.Item("Q1800").RealFieldName & " = '010_ART_INHABER_OFFEN' AND " & Me.FieldMap.Item("Q16P5").RealFieldName & " = 'ART_INHABER_OFFEN' AND " & Me.FieldMap.Item("Q16Q2").RealFieldName & " = 'InvV_10390' ")
                ' We have to update this in the DB
                Using DE As clDataEngine = DataEngineFactory("Patch_1.31.0518")
                    ' The default element is saved through a separately created data engine and
                    ' data block, both released by the Using blocks.
                    Using DB As New clDataBlock(DE, New clCache, "Patch_1.31.0518")
                        clDefaultEntries.SaveFullElement(DB, "Meldewesen")
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Any exception is caught and passed to ShowError instead of being rethrown.
            ShowError(ex, _TF("Die Standardeinträge für die Tabellen {0} ({1}) und {2} ({3}) konnten nicht hinzugefügt werden", xtbl.MA.Table.SQLTableName, "Q1", xtbl.PY.Table.SQLTableName, "P5"), True)
        End Try
    End Sub

    Private Sub coq()
        ' Acts only while H0810 still maps to the misspelled physical name, so the rename happens
        ' at most once.
        If Me.FieldMap.ContainsKey("H0810") Then
            If Me.FieldMap.Item("H0810").RealFieldName = "MO_MinHolingPeriod" Then
                ' SQL Server uses the DBLayer helper. Postgres runs a DO block that renames only
                ' when the old column exists and the new one does not.
                If DBLayer.SQLServer Then
                    DBLayer.RenameDbColumn("Agentur_MO_Mandator", "MO_MinHolingPeriod", "MO_MinHoldingPeriod")
                ElseIf DBLayer.Postgres Then
                    ExecLayer.Execute("DO $$
BEGIN
If EXISTS(SELECT *
FROM information_schema.columns
WHERE table_name ILIKE 'Agentur_MO_Mandator' and column_name ILIKE 'MO_MinHolingPeriod')
AND NOT EXISTS(SELECT *
FROM information_schema.columns
WHERE table_name ILIKE 'Agentur_MO_Mandator' and column_name ILIKE 'MO_MinHoldingPeriod')
THEN
ALTER TABLE public.Agentur_MO_Mandator RENAME COLUMN MO_MinHolingPeriod TO MO_MinHoldingPeriod;
END IF;
END $$;")
                End If
                ' After the column rename, the field map entry for H0810 is pointed at the new
                ' physical name inside an alter-tables transaction that the Using block disposes.
                Using act As clDataEngine.clAlterTablesTransaction = Me.DataEngine.BeginAlterTables
                    act.ChangeFieldmapField("H0810", "Mindesthaltedauer", "MO_MinHoldingPeriod")
                End Using
            End If
        End If
    End Sub

    Private Sub cor()
        Me.AddDefaultLookupListEntries("ReceiptType")
    End Sub

    Private Sub cos()
        ' Each Invv lookup group gets its default entries, one call per group, in this order.
        Me.AddDefaultLookupListEntries("InvvArtRuecknahme")
        Me.AddDefaultLookupListEntries("InvvGeogrFokus")
        Me.AddDefaultLookupListEntries("InvvRentenFokus")
        Me.AddDefaultLookupListEntries("InvvImmoFokus")
        Me.AddDefaultLookupListEntries("InvvESGTyp")
        Me.AddDefaultLookupListEntries("InvvVermPos")
        Me.AddDefaultLookupListEntries("InvvKrypto")
        Me.AddDefaultLookupListEntries("InvvRentenFokus")
    End Sub

    Private Sub cot()
        ' Deletes the DORACriticality list entries first and then their group row in
        ' crm_LL_LookupGruppen, before adding the DORABoolean defaults.
        Me.DataEngine.DeleteData_Patch(Me.DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'DORACriticality'").ToArray,
            "Patch 1.31.0523")
        Me.DataEngine.DeleteData_Patch(Me.DataEngine.GetRowDataList("SELECT * FROM crm_LG_LookupGruppen WHERE LG_Group = 'DORACriticality'").ToArray,
            "Patch 1.31.0523")
        Me.AddDefaultLookupListEntries("DORABoolean")
    End Sub

    Private Sub cou()
        Me.AddDefaultLookupListEntries("Vellezo_KYC_Provider")
    End Sub

    Private Sub cov()
        ' -- Replace Portfolio Forms and Reports with Shareholder -- 
        ' Change name of Time series from Portfoliomanagement
        If TableMap.ContainsKey("73") Then
            ' Each block below runs only when its table key (73, 91 or 97) is mapped, so the
            ' blocks can apply independently of one another.
            ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Caption = 'Beteiligungsmanagement', LL_Changed = 1 WHERE LL_Group = 'TimeseriesType' AND LL_Key = '2'")
        End If

        ' Change forms Portfoliomanagement -> Beteiligungsmanagement
        If TableMap.ContainsKey("91") Then
            ' NOT EXISTS renames a form only when no form already has the target ID, so no second
            ' row with the same CF_ID is created and a repeat run changes nothing.
            ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_ID = 'Main_Shareholder', CF_Changed = 1 WHERE CF_ID = 'Main_Portfolio' AND NOT EXISTS (SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'Main_Shareholder')")
            ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_ID = 'Main_Mandator_DynamicData_Shareholder', CF_Changed = 1 WHERE CF_ID = 'Main_Mandator_DynamicData_Portfolio' AND NOT EXISTS (SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'Main_Mandator_DynamicData_Shareholder')")
            ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_ID = 'Main_Mandator_GeneralData_Shareholder', CF_Changed = 1 WHERE CF_ID = 'Main_Mandator_GeneralData_Portfolio' AND NOT EXISTS (SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'Main_Mandator_GeneralData_Shareholder')")
            ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_ID = 'Mandator_DynamicData_Shareholder', CF_Changed = 1 WHERE CF_ID = 'Mandator_DynamicData_Portfolio' AND NOT EXISTS (SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'Mandator_DynamicData_Shareholder')")
            ExecLayer.Execute("UPDATE Config_CF_CustomForms SET CF_ID = 'Mandator_GeneralData_Shareholder', CF_Changed = 1 WHERE CF_ID = 'Mandator_GeneralData_Portfolio' AND NOT EXISTS (SELECT * FROM Config_CF_CustomForms WHERE CF_ID = 'Mandator_GeneralData_Shareholder')")
        End If

        ' Beteiligungsmanagement 
        If TableMap.ContainsKey("97") Then  ' Tabelle Berichte
            ' ReportGroups
            ExecLayer.Execute("UPDATE Config_RG_ReportGroups SET RG_Group = 'Zeitreihen_Beteiligungsmanagement', RG_Desc = 'Zeitreihen-Vorlagen Beteiligungsmanagement', RG_Changed = 1 WHERE RG_Group = 'Zeitreihen_Portfoliomanagement' AND NOT EXISTS (SELECT * FROM Config_RG_ReportGroups WHERE RG_Group = 'Zeitreihen_Beteiligungsmanagement')")
            ' Groups
            ExecLayer.Execute("UPDATE Config_RG_ReportGroups SET RG_Group = 'Beteiligungsmanagement', RG_Desc = 'Gruppe Beteiligungsmanagement', RG_Changed = 1 WHERE RG_Group = 'Portfoliomanagement' AND NOT EXISTS (SELECT * FROM Config_RG_ReportGroups WHERE RG_Group = 'Beteiligungsmanagement')")
        End If

        ' Rights for Menus
        Dim newDict As New Dictionary(Of String, String())
        ' Each key is an existing right name and its array lists the new names derived from it;
        ' the result of CloneRightsIfNotExists is inserted in one AddNewData_NoLog call.
        newDict.Add("fnStartDalmeRiaPortfoliomanagement", {"fnStartDalmeRiaBeteiligungsmanagement"})
        newDict.Add("mnuPortfolio", {"mnuShareholder"})
        newDict.Add("mnuPortfolioActions", {"mnuShareholderActions"})
        newDict.Add("mnuPortfolioActionsDataFeed", {"mnuShareholderActionsDataFeed"})
        newDict.Add("mnuPortfolioActionsReports", {"mnuShareholderActionsReports"})
        newDict.Add("mnuPortfolioActionsProcess", {"mnuShareholderActionsProcess"})
        newDict.Add("mnuPortfolioActionsEdit", {"mnuShareholderActionsEdit"})

        Me.DataEngine.AddNewData_NoLog(Me.CloneRightsIfNotExists(newDict), True, "Patch_1.31.0525", Nothing)
    End Sub

    Private Sub cow()
        ' The entry with key 15 is hidden rather than deleted, so existing references to it stay
        ' valid.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Hidden = 1, LL_Changed = 1 WHERE LL_Group = 'GeprueftDurch' AND LL_Key = '15'")
    End Sub

    ''' <summary>
    ''' Removes the duplicate 'mixed use' row, fills in a category only where none is set yet, then
    ''' closes the gap that the deleted row left in the sort order.
    ''' </summary>
    Private Sub cox()
        ' Delete duplicate Entry
        Me.DataEngine.DeleteData_Patch(Me.DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'mixed use' and LL_Caption = 'Wohnen/Gewerbe' AND LL_Sort = 7").ToArray,
            "Patch 1.31.0517")

        ' Set Category for the others
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Category = 'Gewerbe', LL_Changed = 1 WHERE LL_Group = 'Immo_AssetSubType' And IsNull(LL_Category, '') = '' AND LL_Key IN ( 'retail', 'hotel', 'office', 'logistics', 'industrial', 'business', 'medical', 'gastronomy' )")
        ' Like the other category updates, this touches only rows whose category is NULL or empty,
        ' so categories already assigned are kept.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Category = 'Sonstiges', LL_Changed = 1 WHERE LL_Group = 'Immo_AssetSubType' And IsNull(LL_Category, '') = '' AND LL_Key IN ( 'property', 'social', 'ATM', 'storage', 'special purpose', 'garden', 'other' )")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Category = 'Wohnen', LL_Changed = 1 WHERE LL_Group = 'Immo_AssetSubType' And IsNull(LL_Category, '') = '' AND LL_Key IN ( 'residential', 'student', 'senior' )")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Category = 'Parken', LL_Changed = 1 WHERE LL_Group = 'Immo_AssetSubType' And IsNull(LL_Category, '') = '' AND LL_Key IN ( 'parking' )")

        ' Change Sort of Data to fit better into sections (Category)
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 7, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'industrial' AND LL_Sort = 8")
        ' Every sort update also requires the old sort value, so each key moves down by exactly
        ' one, and a repeat run finds no match. Example: industrial moves from 8 to 7, the slot
        ' freed by the deleted row, then social moves from 9 to 8.
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 8, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'social' AND LL_Sort = 9")

        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 9, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'student' AND LL_Sort = 10")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 10, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'senior' AND LL_Sort = 11")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 11, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'ATM' AND LL_Sort = 12")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 12, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'parking' AND LL_Sort = 13")

        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 13, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'storage' AND LL_Sort = 14")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 14, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'special purpose' AND LL_Sort = 15")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 15, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'business' AND LL_Sort = 16")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 16, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'medical' AND LL_Sort = 17")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 17, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'garden'  AND LL_Sort = 18")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 18, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'gastronomy' AND LL_Sort = 19")
        Me.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 19, LL_Changed = 1  WHERE LL_Group = 'Immo_AssetSubType' AND LL_Key = 'other'  AND LL_Sort = 20")
    End Sub

    Private Sub coy()
        Me.AddDefaultLookupListEntries("AIFMDContentChangeAIFM")
    End Sub

    Private Sub coz()
        Me.AddDefaultLookupListEntries("WS_BankCredentials", "verificationOfPayee")
    End Sub

    Private Sub cpa()
        Me.AddDefaultLookupListEntries("DMSTyp")
        Me.AddDefaultLookupListEntries("EreignisTyp")
    End Sub

    Private Sub cpb()
        Me.AddDefaultLookupListEntries("AccountingTargetTypes")
        Me.AddDefaultLookupListEntries("DTACreditTemplates")
        Me.AddDefaultLookupListEntries("DTADebitTemplates")
    End Sub

    Private Sub cpc()
        ' Maps each old parameter key to the new key that should take over its value.
        Dim numToString As New Dictionary(Of String, String) _
            From {
                {"StyleHeaderSystemPrimaryColor", "LiveSystemPrimaryColor"},
                {"StyleHeaderSystemSuccessColor", "LiveSystemSuccessColor"},
                {"StyleHeaderSystemErrorColor", "LiveSystemErrorColor"},
                {"StyleHeaderSystemWarningColor", "LiveSystemWarningColor"},
                {"StyleHeaderSystemInfoColor", "LiveSystemInfoColor"}
                }

        ' Drop old parameters, keep values
        For Each item As KeyValuePair(Of String, String) In numToString
            ' Copies the old key's PM_Value into the row of the new key through a scalar subquery.
            ' If no row with the old key exists, the subquery yields NULL and the new key's value
            ' becomes NULL.
            ExecLayer.Execute($"UPDATE config_PM_Parameters SET PM_Changed = 1, PM_Value = (SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = '{item.Key}') WHERE PM_Key = '{item.Value}'")
        Next

        ' Delete old parameters
        Dim queryDelete As New clSQLQueryNew(xtbl.PM.Table, enSqlFlags.None)
        ' Deletes the rows whose 93000 value is one of the old keys; this must come after the copy
        ' loop, or there would be no values left to copy.
        queryDelete.Where.Parts.Add(New clSQLQueryNew.clConditionIn(mdGlobals.FieldMap.Item("93000"), numToString.Keys.ToList()))
        Me.DataEngine.DeleteData_Patch(Me.DataEngine.GetRowDataList(queryDelete.GetSQL).ToArray,
            "Patch 1.31.0533")
    End Sub

    Private Sub cpd()
        ' Runs only when field 90005 is mapped.
        If Me.FieldMap.ContainsKey("90005") Then
            '-- Add new class to reports
            Using DE As clDataEngine = DataEngineFactory("ConfigPatch_1.31.0534")
                Using DB As New clDataBlock(DE, New clCache, "Patch_1.31.0534")

                    Dim reportFieldTypes() As String = {
                        "AWZEL_Meldung",            ' Zinsrichtlinie
                        "AUSWI_Meldung",            ' AuslandsInvStG
                        "AWS_Meldung",              ' außensteuergesetz
                        "InvV_Meldung",             ' InvStG
                        "DAC6_Meldung",
                        "FSAK_Meldung",
                        "CRS_Meldung",              ' Common report standard = Meldungen im Automatischen Informationsaustauschgesetz
                        "FATCA_Meldung"
                        }

                    ' Selects RE rows whose 90001 value is one of the report types listed above.
                    Dim condition As New clSQLQueryNew.clConditionIn("90001", reportFieldTypes)
                    Dim query As New clSQLQueryNew(xtbl.RE.Table, enSqlFlags.None)
                    query.Where.Parts.Add(condition)

                    Dim bulk As New clRowObjectsBulk
                    For Each rowdata As clRowData In query.GetRowDataList(DB)
                        ' Each matching row gets the ReportingMainReport category and is handed to
                        ' the bulk object. After the loop, the bulk is saved once through DB.
                        rowdata.SetFieldData("90005", enReportCategory.enRC_ReportingMainReport, False)
                        rowdata.SaveBulk(bulk)
                    Next
                    bulk.Save(DB)
                End Using
            End Using
        End If
    End Sub

    Private Sub cpe()
        ' -- Drop unused fields --
        For Each field As String In {"K2817", "K2819"}
            ' Only fields still in the field map are changed, and each change gets its own
            ' alter-tables transaction.
            If Me.FieldMap.ContainsKey(field) Then
                Using act As clDataEngine.clAlterTablesTransaction = Me.DataEngine.BeginAlterTables
                    act.ChangeFieldmapField(field, "", "", "", "", 6)
                End Using
            End If
        Next
    End Sub

End Class
