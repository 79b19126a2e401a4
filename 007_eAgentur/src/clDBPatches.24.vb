' Database upgrade steps for clDBPatches, one private method per patch number, each changing
' lookup lists, field-map entries, rights, default rows or internationalization data. Most steps
' run against the class-level DataEngine, ExecLayer and FieldMap, and change the in-memory
' FieldMap alongside the database rows so both stay in step. Many SQL updates also require the old
' key, caption or sort value, so they change nothing once they have been applied or after a user
' has edited the entry. Several steps pass a patch name string that is recorded with the inserted
' or deleted rows.
Imports System.Data.Common
Imports eAgentur.Meldewesen.AT
Imports eAgentur.Meldewesen.DE
Imports eAgentur.Net.BankTools
Imports eAgentur.Net.Tools

Partial Public Class clDBPatches

  ''' <summary>
  ''' Clears the sort order of every KontoZweck entry and sets LL_Changed so the rows are marked as
  ''' modified.
  ''' </summary>
  Private Sub Patch_1_29_0410()
    DataEngine.ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = NULL, LL_Changed = 1 WHERE LL_Group = 'KontoZweck'")
  End Sub

  ''' <summary>
  ''' Each dictionary key maps to one or more other menu or tab keys. The dictionary is handed to
  ''' CloneRightsIfNotExists, and the rows it returns are inserted without logging. Keys must be
  ''' distinct because Dictionary.Add throws ArgumentException on a duplicate.
  ''' </summary>
  Private Sub Patch_1_29_0411()
    Dim Categories As New Dictionary(Of String, String())
    Categories.Add("TabVertragProvision", {"TabVertragProvisionen"})
    Categories.Add("mnuSystem", {"mnuInterface", "mnuConfig"})
    Categories.Add("mnuSystemCustomize", {"mnuSystemUserConfig"})
    Categories.Add("mnuTags", {"mnuSystemCustomize"})
    Categories.Add("mnuAPIs", {"mnuOpenData"})
    Categories.Add("mnuReportEdit", {"mnuConfigGroupFunctions"})
    Categories.Add("mnuExtrasCustomizeProcess", {"mnuConfigGroupFunctions"})
    Categories.Add("mnuExtrasCustomizeLookupLists", {"mnuInterface", "mnuConfig"})
    Categories.Add("mnuExtrasCustomizeUsers", {"mnuSystemUserConfig"})
    Categories.Add("mnuExtrasCommonData", {"mnuConfigGroupCommonData"})

    DataEngine.AddNewData_NoLog(CloneRightsIfNotExists(Categories), True, "Patch_1.29.0410")
  End Sub

  Private Sub Patch_1_29_0412()
    ' The defaults are applied only when field 90801 exists and has no parameters, so parameters
    ' that are already set stay as they are.
    If FieldMap.ContainsKey("90801") Then
      If mdTools.IsEmpty(FieldMap("90801").Parameters) Then
        FieldMap("90801").UpdateWithDefaults(ExecLayer)
      End If
    End If

  End Sub

  private sub Patch_1_29_0413()
    Try
      ' Runs only when the SX table is mapped. A local DataEngine and DataBlock are created and
      ' disposed around the save.
      If TableMap.ContainsKey(xtbl.SX.Table.TableID) Then
        Using DataEngine = mdGlobals.DataEngineFactory("Patch_1.29.0412")
          Using DataBlock As New clDataBlock(DataEngine, New garveLin.clCache, "Patch_1.29.0412")
            clDefaultEntries.SaveFullElement(DataBlock, xtbl.SX.Table.SQLTableName)
          End Using
        End Using
      End If
    Catch ex As Exception
      mdTools.ShowError(ex, mdGlobals._TF("Die Standardeinträge für die Tabelle {0} ({1}) konnten nicht hinzugefügt werden", xtbl.SX.Table.SQLTableName, xtbl.SX.Table.TableID), True)
    End Try
  End Sub

  Private Sub Patch_1_29_0413_Workflow()
    ' The queries below use SQL Server syntax (NOLOCK, Convert, + string concatenation), so
    ' Postgres databases skip the whole step.
    If mdGlobals.DBLayer.Postgres() OrElse mdGlobals.DBLayer.WebPostgres() Then Exit Sub

    Dim PatchName = "Patch_1.29.0413"
    Dim OldData As New List(Of clRowData)
    Dim NewData As New List(Of clRowData)

    ' Create a new "processstep|XX" for every "processstate|XX" in Internationalizationdata
    Using DataEngine = mdGlobals.DataEngineFactory(PatchName)
      ' Picks processstate entries that have a "/" after the prefix and have no processstep entry
      ' with the same ID and owner. For example, 'processstate|A/B' is selected only if
      ' 'processstep|A/B' is missing for that owner, so a second run finds nothing.
      Dim strQuery = "SELECT * 
							FROM (
								SELECT *
								FROM Agentur_IN_Internationalisierung
								WHERE IN_ID LIKE 'processstate|%/%'
							) data
							WHERE NOT EXISTS (SELECT 1 FROM Agentur_IN_Internationalisierung (NOLOCK) innerIN WHERE innerIN.IN_ID = REPLACE(data.IN_ID, 'processstate|', 'processstep|') AND innerIN.IN_Owner = data.IN_Owner)"
      For Each DR As DataRow In DataEngine.GetDataTableFromQuery(strQuery).Rows
        Dim oInternationalizationProcessState As New clRowData(xtbl.IN.Table, DR)
        ' The clone gets the same key with the prefix swapped. Replace swaps every occurrence in
        ' the key, matching the REPLACE used in the query's NOT EXISTS test.
        Dim oInternationalizationProcessStep = oInternationalizationProcessState.CloneForAddNew(oInternationalizationProcessState.Key.Replace("processstate|", "processstep|"))
        NewData.Add(oInternationalizationProcessStep)
        OldData.Add(oInternationalizationProcessState)
      Next

      ' The new entries are inserted before the old ones are deleted, so an exception during the
      ' insert leaves the old entries untouched.
      If NewData.Count > 0 Then
        DataEngine.AddNewData_NoLog(NewData.ToArray(), True, "Patch_1.29.0413")
      End If
      If OldData.Count > 0 Then
        DataEngine.DeleteData_Patch(OldData.ToArray(), "Patch_1.29.0413")
      End If
    End Using

    ' This second query runs on the class-level DataEngine, because the local one ends with its
    ' Using block. It collects scripts and type-5 custom forms that still contain
    ' Context.PROCESSSTATE. IDs are prefixed with '9H/' or '91/' by their source.
    Dim strChangedControls As New System.Text.StringBuilder()

    For Each DR As DataRow In DataEngine.GetDataTableFromQuery("SELECT '9H/' + Convert(VARCHAR(10), WS_ID)
															FROM Config_WS_WebScripts
															WHERE WS_Script LIKE '%Context.PROCESSSTATE%'

															UNION ALL

															SELECT '91/' + CF_ID
															FROM Config_CF_CustomForms
															WHERE CF_Type = 5 AND CF_XML LIKE '%Context.PROCESSSTATE%'").Rows
      strChangedControls.AppendLine(mdTypes.MakeText(DR(0)))
    Next

    ' The info message appears only when at least one script or form matched. Nothing in this
    ' method changes those scripts or forms.
    If strChangedControls.Length > 0 Then
      mdTools.ShowInfo(CType(Nothing, clFormWrapper), "", "", _TF("Folgende Einträge sind betroffen: {0}{1}", vbNewLine, strChangedControls))
    End If
  End Sub

  Private Sub Patch_1_29_0414()
    Dim Categories As New Dictionary(Of String, String())
    ' Same pattern as the earlier rights patch, with a single key mapping to one other key.
    Categories.Add("mnuFileNewData", {"mnuNewQuickRecord"})

    DataEngine.AddNewData_NoLog(CloneRightsIfNotExists(Categories), True, "Patch_1.29.0414")
  End Sub

  Private Sub Patch_1_29_0419()
    AddDefaultLookupListEntries("MandatorTypes")
    AddDefaultLookupListEntries("TimeseriesType")
  End Sub

  Private Sub Patch_1_29_0420()
    AddDefaultLookupListEntries("AgreementStatusClasses")
  End Sub

  Private Sub Patch_1_29_0421()
    AddDefaultLookupListEntries("DamagePriority")
  End Sub

  Private Sub Patch_1_29_0422()
    AddDefaultLookupListEntries("LeaseIndexType")
  End Sub

  Private Sub Patch_1_29_0423()
    ' Unlike the other calls, this one passes a one-element array containing "15" along with the
    ' group name.
    AddDefaultLookupListEntries("KontoZweck", {"15"})
  End Sub

  Private Sub Patch_1_29_0425()
    ' CheckUniqueID must report the ID as free before a row is built. The row is marked
    ' enPreparedForAdding, given its 6E800 text and inserted without logging, so an existing row
    ' 17 or 18 is never touched.
    Dim RowID As New clRowIdentifier("17", xtbl.TT.Table)
    If DataEngine.CheckUniqueID(RowID) Then
      Dim oTest As New clRowData(RowID)
      oTest.Status = clRowData.enRowStatus.enPreparedForAdding
      oTest.SetFieldData("6E800", "Anleger Gebühr/Gutschrift", False)
      DataEngine.AddNewData_NoLog({oTest}, True, "Patch_1.29.0420")
    End If

    RowID = New clRowIdentifier("18", xtbl.TT.Table)
    ' A new identifier with the same values is built here in place of RowID, which refers to the
    ' same row 18.
    If DataEngine.CheckUniqueID(New clRowIdentifier("18", xtbl.TT.Table)) Then
      Dim oTest As New clRowData(RowID)
      oTest.Status = clRowData.enRowStatus.enPreparedForAdding
      oTest.SetFieldData("6E800", "Provision", False)
      DataEngine.AddNewData_NoLog({oTest}, True, "Patch_1.29.0420")
    End If
  End Sub

  private sub Patch_1_29_0426()
    AddDefaultLookupListEntries("Immo_AgreementCalculationType")
  End Sub

  Private Sub Patch_1_29_0427()
    ' Each update requires the old key, caption and sort together. Only untouched entries are
    ' renamed and given sorts 10 to 40, and a rerun or a user-edited entry matches nothing. The
    ' renames run before AddDefaultLookupListEntries for the same group.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Key = 'indexedRent_557a', LL_Caption = 'Indexmiete (§ 557a)', LL_Sort = 10 WHERE LL_Group = 'Immo_AdjustmentType' AND LL_Key = 'indexedRent' AND LL_Caption = 'Indexmiete' AND LL_Sort = 1")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Key = 'graduatedRent_557b', LL_Caption = 'Staffelmiete (§ 557b)', LL_Sort = 20 WHERE LL_Group = 'Immo_AdjustmentType' AND LL_Key = 'graduatedRent' AND LL_Caption = 'Staffelmiete' AND LL_Sort = 2")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Key = 'rentalIndex_558c', LL_Caption = 'Mietspiegel (§ 558c)', LL_Sort = 30 WHERE LL_Group = 'Immo_AdjustmentType' AND LL_Key = 'rentalIndex' AND LL_Caption = 'Mietspiegel' AND LL_Sort = 3")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Key = 'comparativeRent_558', LL_Caption = 'Vergleichsmiete (§ 558)', LL_Sort = 40 WHERE LL_Group = 'Immo_AdjustmentType' AND LL_Key = 'comparativeRent' AND LL_Caption = 'Vergleichsmiete' AND LL_Sort = 4")
    AddDefaultLookupListEntries("Immo_AdjustmentType")
  End Sub
  Private Sub Patch_1_29_0429()
    If FieldMap.ContainsKey("S06H0") Then
      ' Copies RI_MandatorID from each measure's linked risk row through a correlated subquery. A
      ' measure whose risk ID matches no row gets NULL.
      DataEngine.ExecLayer.Execute("UPDATE AIFM_RM_RisikoMassnahmen SET RM_MandatorID = (SELECT RI_MandatorID FROM AIFM_RI_Risiko WHERE RI_ID = RM_RisikoID)")
    End If
    If mdGlobals.FieldMap.ContainsKey("S0501") Then
      ' The column is dropped only when exactly one field-map row has this ID with field type 1
      ' and the name RM_Mandator.
      If DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'S0501' AND FL_FieldType = 1 AND FL_FieldName = 'RM_Mandator'") = 1 Then
        Try
          Using AlterTablesTransaction = DataEngine.BeginAlterTables()
            AlterTablesTransaction.DeleteFieldMapField("S0501")
          End Using
        Catch ex As Exception
          mdLogger.LogException("clDBPatches: DROP COLUMN RM_Mandator", "Obsolete Column RM_Mandator couldn't be deleted", ex)
        End Try
      End If
    End If
    If FieldMap.ContainsKey("S16H0") Then
      ' Same copy as for measures: each damage case takes the mandator of its linked risk row, or
      ' NULL when no risk row matches.
      DataEngine.ExecLayer.Execute("UPDATE AIFM_SF_Schadensfaelle SET SF_MandatorID = (SELECT RI_MandatorID FROM AIFM_RI_Risiko WHERE RI_ID = SF_RisikoID)")
    End If
    If mdGlobals.FieldMap.ContainsKey("S1501") Then
      If DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'S1501' AND FL_FieldType = 1 AND FL_FieldName = 'SF_Mandator'") = 1 Then
        Try
          Using AlterTablesTransaction = DataEngine.BeginAlterTables()
            AlterTablesTransaction.DeleteFieldMapField("S1501")
          End Using
        Catch ex As Exception
          mdLogger.LogException("clDBPatches: DROP COLUMN SF_Mandator", "Obsolete Column SF_Mandator couldn't be deleted", ex)
        End Try
      End If

    End If
  End Sub

  private sub Patch_1_29_0431()
    AddDefaultLookupListEntries("AssetOfferStatus")
  End sub

  Private Sub Patch_1_29_0432()
    AddDefaultLookupListEntries("ExternalAssetType")
  End Sub

  private sub Patch_1_29_0438()
    AddDefaultLookupListEntries("SecurityRegisterType")
  End sub

  private sub Patch_1_29_0440()
    AddDefaultLookupListEntries("InvVKennzeichen")
  End sub

  private sub Patch_1_29_0443()
    AddDefaultLookupListEntries("Immo_AssetSpecialUnits")
  End sub

  Private Sub Patch_1_29_0444()
    ' Reorders immo agreement statuses to planned 1, active 2, closed 4 and vacancy 5, and renames
    ' the closed caption to 'Beendet'. The category filter leaves entries in other categories
    ' unchanged.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 2 WHERE LL_Group = 'AgreementStatus' AND LL_Key = 'active' AND LL_Category = 'immo'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 1 WHERE LL_Group = 'AgreementStatus' AND LL_Key = 'planned' AND LL_Category = 'immo'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 4, LL_Caption = 'Beendet' WHERE LL_Group = 'AgreementStatus' AND LL_Key = 'closed' AND LL_Category = 'immo'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 5 WHERE LL_Group = 'AgreementStatus' AND LL_Key = 'vacancy' AND LL_Category = 'immo'")
    AddDefaultLookupListEntries("AgreementStatus")
  End Sub

  Private Sub Patch_1_29_0445()
    ' The sort values are assigned separately within each category: vacancy classes get 1 to 8,
    ' closed classes get 1 to 3.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 1 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'heirsDetermination' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 2 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'eviction' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 3 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'notRentable' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 4 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'strategicallyPostponed' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 5 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'strategicallyPlanned' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 6 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'sale' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 7 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'renovationBudgedRejected' AND LL_Category = 'immo_vacancy'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 8 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'renovation' AND LL_Category = 'immo_vacancy'")

    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 1 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'lessorTermination' AND LL_Category = 'immo_closed'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 2 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'mutualTermination' AND LL_Category = 'immo_closed'")
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 3 WHERE LL_Group = 'AgreementStatusClasses' AND LL_Key = 'tenantTermination' AND LL_Category = 'immo_closed'")

    AddDefaultLookupListEntries("AgreementStatusClasses")
  End Sub

  Private Sub Patch_1_29_0446()
    If FieldMap.ContainsKey("2A664") Then
      ' Unlike the drops in the earlier patch, this deletion is not wrapped in Try, so an
      ' exception here propagates to the caller.
      Using AlterTablesTransaction = DataEngine.BeginAlterTables()
        AlterTablesTransaction.DeleteFieldMapField("2A664")
      End Using
    End If
  End Sub

  Private Sub Patch_1_29_0447()
    ' The defaults are applied only to IDs present in the field map, so a database without these
    ' fields is left alone.
    If FieldMap.ContainsKey("J1815") Then
      FieldMap("J1815").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("J1816") Then
      FieldMap("J1816").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  Private Sub Patch_1_29_0450()
    ' Field 7R817 is passed to AddIgnoreFieldForCloning.
    AddIgnoreFieldForCloning("7R817")
  End Sub

  Private Sub Patch_1_29_0452()
    If FieldMap.ContainsKey("G2807") Then
      FieldMap("G2807").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  Private Sub Patch_1_29_0454()
    ' Each DORA group is handled separately, so the order of these calls only decides the order of
    ' insertion.
    AddDefaultLookupListEntries("DORAServices")
    AddDefaultLookupListEntries("DORAFinancialEntity")
    AddDefaultLookupListEntries("DORAAgreementType")
    AddDefaultLookupListEntries("DORATermination")
    AddDefaultLookupListEntries("DORASensitivity")
    AddDefaultLookupListEntries("DORAReliance")
    AddDefaultLookupListEntries("DORAPersonICT")
    AddDefaultLookupListEntries("DORAActivity")
    AddDefaultLookupListEntries("DORABoolean")
    AddDefaultLookupListEntries("DORADiscontinuance")
    AddDefaultLookupListEntries("DORASubstitutability")
    AddDefaultLookupListEntries("DORASubstitutabilityReason")
    AddDefaultLookupListEntries("DORAReintegration")
    AddDefaultLookupListEntries("DORAEntityStructure")
    AddDefaultLookupListEntries("DORABranch")
    AddDefaultLookupListEntries("DORAFunction")
    AddDefaultLookupListEntries("DORAIdentification")

    AddDefaultLookupListEntries("Authority")

    AddDefaultLookupListEntries("AgreementTypes")
    AddDefaultLookupListEntries("AgreementPartyType")

    ' Moves the KVG mandator type into the 'thirdparty' category. This is the only row this step
    ' changes directly.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Category = 'thirdparty' WHERE LL_Group = 'MandatorTypes' AND LL_Key = 'KVG'")
  End Sub

  Private Sub Patch_1_29_0456()
    AddDefaultLookupListEntries("AgreementStatus")
  End Sub

  Private Sub Patch_1_29_0460()
    AddDefaultLookupListEntries("BackOfficeUserParameter")
  End Sub
  
  Private Sub Patch_1_29_0463()
    If FieldMap.ContainsKey("31501") Then
      ' Each of the five fields takes the name held by the next lower field ID, for example 31502
      ' goes from PS_IBAN to PS_BIC while 31501 goes from PS_BIC to PS_Inhaber. Because each
      ' update also requires the old name, a rerun changes no rows. The in-memory RealFieldName is
      ' still set on every run.
      FieldMap("31501").UpdateWithDefaults(ExecLayer)
      ExecLayer.Execute("Update Config_FL_Fieldmap SET FL_FieldName = 'PS_Inhaber' WHERE FL_FieldName = 'PS_BIC' AND FL_FieldID = '31501'")
      FieldMap("31501").RealFieldName = "PS_Inhaber"
    End If
    If FieldMap.ContainsKey("31502") Then
      FieldMap("31502").UpdateWithDefaults(ExecLayer)
      ExecLayer.Execute("Update Config_FL_Fieldmap SET FL_FieldName = 'PS_BIC' WHERE FL_FieldName = 'PS_IBAN' AND FL_FieldID = '31502'")
      FieldMap("31502").RealFieldName = "PS_BIC"
    End If
    If FieldMap.ContainsKey("31503") Then
      FieldMap("31503").UpdateWithDefaults(ExecLayer)
      ExecLayer.Execute("Update Config_FL_Fieldmap SET FL_FieldName = 'PS_IBAN' WHERE FL_FieldName = 'PS_Bank' AND FL_FieldID = '31503'")
      FieldMap("31503").RealFieldName = "PS_IBAN"
    End If
    If FieldMap.ContainsKey("31504") Then
      FieldMap("31504").UpdateWithDefaults(ExecLayer)
      ExecLayer.Execute("Update Config_FL_Fieldmap SET FL_FieldName = 'PS_Bank' WHERE FL_FieldName = 'PS_BLZ' AND FL_FieldID = '31504'")
      FieldMap("31504").RealFieldName = "PS_Bank"
    End If
    If FieldMap.ContainsKey("31505") Then
      FieldMap("31505").UpdateWithDefaults(ExecLayer)
      ExecLayer.Execute("Update Config_FL_Fieldmap SET FL_FieldName = 'PS_BLZ' WHERE FL_FieldName = 'PS_KontoNr' AND FL_FieldID = '31505'")
      FieldMap("31505").RealFieldName = "PS_BLZ"
    End If
  End Sub

  Private Sub Patch_1_29_0465()
    AddDefaultLookupListEntries("PaymentPlanOverviewFlags")
  End Sub

  Private Sub Patch_1_29_0466()


    Using AlterTable = DataEngine.BeginAlterTables()
      ' Only listed IDs whose cached format is exactly "IBAN" are changed. FL_Format is set to
      ' NULL, the row is stamped as modified, and the cached FieldFormat is cleared so later
      ' iterations and callers see the new value.
      Dim FieldIDs = {"01804", "04807", "19501", "21834", "23810", "2A808", "31502", "61801", "63801", "B2801", "31502"}
      For Each FieldID In FieldIDs
        If FieldMap.ContainsKey(FieldID) Then
          If FieldMap(FieldID).FieldFormat = "IBAN" Then
            ' Passing the values as parameters lets DBNull.Value and DateTime.Now reach the
            ' database unchanged, with no quoting.
            ExecLayer.ExecuteWithParameters("UPDATE Config_FL_FieldMap SET FL_Format = @Format, FL_Changed = 1, FL_Modified = @Modified, FL_ModifiedBy = @ModifiedBy " &
                               "WHERE FL_FieldID = @FieldID", {DBLayer.NewParameter("FieldID", FieldID), DBLayer.NewParameter("Format", DBNull.Value), DBLayer.NewParameter("Modified", DateTime.Now), DBLayer.NewParameter("ModifiedBy", "Patch_1.29.0446")}, True)
            FieldMap(FieldID).FieldFormat = Nothing
          End If
        End If
      Next
    End Using
  End Sub

    Private Sub Patch_1_29_0469()
    AddDefaultLookupListEntries("PurchaseType")
  End Sub

  Private Sub Patch_1_29_0470()
    ' Same conditional defaults refresh as the other field patches, here for a single field.
    If FieldMap.ContainsKey("34501") Then
      FieldMap("34501").UpdateWithDefaults(ExecLayer)
    End If
  End Sub

  Private Sub Patch_1_29_0472()
    ' Each listed field is refreshed on its own, and a missing one is skipped without affecting
    ' the rest.
    If FieldMap.ContainsKey("K1806") Then
      FieldMap("K1806").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("K1807") Then
      FieldMap("K1807").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("K2817") Then
      FieldMap("K2817").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("K2818") Then
      FieldMap("K2818").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("K2819") Then
      FieldMap("K2819").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("L0825") Then
      FieldMap("L0825").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("L0856") Then
      FieldMap("L0856").UpdateWithDefaults(ExecLayer)
    End If
    If FieldMap.ContainsKey("L2815") Then
      FieldMap("L2815").UpdateWithDefaults(ExecLayer)
    End If
    ' Replaces the 'm2' caption with 'm²' only while the entry still has its old caption and sort
    ' 1.
    ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Caption = 'm²' WHERE LL_Group = 'Immo_ValueType' AND LL_Key = 'sqm' AND LL_Caption = 'm2' AND LL_Sort = 1")
  End Sub

End Class
