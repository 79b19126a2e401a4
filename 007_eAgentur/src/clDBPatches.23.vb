' Database patch steps of clDBPatches, all private and parameterless, that bring stored
' configuration up to a newer state. Most steps call shared helpers of the class:
' AddDefaultLookupListEntries for a lookup group, UpdateWithDefaults on a FieldMap entry, or
' CloneRightsIfNotExists fed to DataEngine.AddNewData_NoLog. Others run direct SQL through
' ExecLayer, and a few open their own DataEngine and clDataBlock under a patch tag. The Boolean
' functions only read FieldMap and change nothing. Many steps guard on a FieldMap or TableMap key,
' or match exact old values in their WHERE clauses, so the SQL only touches rows that still hold
' the old state.
Imports eAgentur.Core
Imports eAgentur.Tools
Imports eAgentur.XPlorer

Imports TXTextControl.DocumentServer.DataTransformation

Partial Public Class clDBPatches

    Private Sub cju()
        ' Both groups are passed to the same helper one after the other; neither call depends on
        ' the other's result.
        AddDefaultLookupListEntries("ProjectType")
        AddDefaultLookupListEntries("ProjectStatus")
    End Sub
    Private Sub cjv()
        ' Indexing FieldMap directly throws if "39500" is not loaded; cjw reports whether that key
        ' is present.
        FieldMap("39500").UpdateWithDefaults(ExecLayer)
    End Sub
    Private Function cjw() As Boolean
        ' Only tests presence of the key; it makes no database change.
        Return FieldMap.ContainsKey("39500")
    End Function
    Private Sub cjx()
        ' Same pattern as cjv, but for field "39501", whose presence cjy reports.
        FieldMap("39501").UpdateWithDefaults(ExecLayer)
    End Sub
    Private Function cjy() As Boolean
        Return FieldMap.ContainsKey("39501")
    End Function

    Private Sub cjz()
        ' The whole step is skipped when field "9H806" is not in the field map.
        If (mdGlobals.FieldMap.ContainsKey("9H806")) Then
            ' Only scripts whose code type is still NULL or empty are classified, because COALESCE
            ' turns NULL into ''. The C# update runs first, so a script carrying both "//C#" and
            ' "//java" ends up as C#. The Java and VB.NET updates then skip it because its type is
            ' no longer empty. WS_Changed = 1 marks each touched row.
            ExecLayer.Execute("UPDATE Config_WS_WebScripts SET WS_CodeType = 'C#', WS_Changed = 1 WHERE WS_Script LIKE '%//C#%' AND COALESCE(WS_CodeType, '') = ''")
            ' A script is tagged Java if any one of the three markers appears; LIKE's case
            ' sensitivity follows the database collation.
            ExecLayer.Execute("UPDATE Config_WS_WebScripts SET WS_CodeType = 'Java', WS_Changed = 1 WHERE (WS_Script LIKE '%//java%' OR WS_Script LIKE '%/*J*/%' OR WS_Script LIKE '%/*pure-java*/%') AND COALESCE(WS_CodeType, '') = ''")
            ' The first pattern matches the XML-escaped apostrophe form. The second, written
            ' ''VB.NET inside the SQL literal, is an escaped single quote and matches 'VB.NET in
            ' the script text.
            ExecLayer.Execute("UPDATE Config_WS_WebScripts SET WS_CodeType = 'VB.NET', WS_Changed = 1 WHERE (WS_Script LIKE '%&apos;VB.NET%' OR WS_Script LIKE '%''VB.NET%') AND COALESCE(WS_CodeType, '') = ''")
        End If
    End Sub

    Private Sub cka()
        ' Registers field "35001" through the class helper for translatable fields.
        AddFieldToFieldsForTranslations("35001")
    End Sub
    Private Sub ckb()
        ' The FriendlyName check means defaults are reapplied only while the field still carries
        ' the label "Sperre"; a field with any other label is left untouched.
        If (FieldMap.ContainsKey("B0889") AndAlso FieldMap("B0889").FriendlyName = "Sperre") Then
            FieldMap("B0889").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub ckc()
        ' The guard avoids the KeyNotFoundException that a direct FieldMap("H0500") lookup would
        ' raise when the field is absent.
        If (FieldMap.ContainsKey("H0500")) Then
            FieldMap("H0500").UpdateWithDefaults(ExecLayer)
        End If
    End Sub
    Private Sub ckd()
        AddDefaultLookupListEntries("Immo_LeaseUsageType")
    End Sub

    Private Sub cke()
        AddDefaultLookupListEntries("DMSTyp")
    End Sub

    Private Sub ckf()
        Try
            ' Runs only when table "L3" is mapped, so installations without that table skip the
            ' step silently.
            If TableMap.ContainsKey("L3") Then
                ' A separate DataEngine tagged with the patch name is opened and disposed by
                ' Using, apart from the class-level ExecLayer.
                Using DataEngine = mdGlobals.DataEngineFactory("Patch_1.27.0366")
                    ' Each row is deleted only when both its ID and its expected name match, so a
                    ' rate type that was renamed keeps its row. Row 2 is removed only when
                    ' IY_Category is NULL or empty.
                    DataEngine.ExecLayer.Execute("DELETE FROM Asset_IY_LeaseRateType WHERE (IY_ID = 1 AND IY_Name = 'Kaltmiete') OR (IY_ID = 2 AND IY_Name = 'Nebenkosten' AND IsNull(IY_Category, '') = '') OR (IY_ID = '3' AND IY_Name = 'Sollmiete') OR (IY_ID = '4' AND IY_Name = 'Nettomiete') OR (IY_ID = '5' AND IY_Name = 'Bruttomiete') OR (IY_ID = 6 AND IY_Name = 'IndexKaltmiete')")

                    ' The data block wraps the new engine with a fresh cache and the same patch
                    ' tag, and SaveFullElement writes the "Mietkonditionsarten" default element
                    ' through it after the delete.
                    Using DataBlock As New clDataBlock(DataEngine, New clCache(), "Patch_1.27.0366")
                        clDefaultEntries.SaveFullElement(DataBlock, "Mietkonditionsarten")
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Any failure in the delete or the save is shown to the user with the SQL table name
            ' of xtbl.IY and the key "L3"; the exception does not propagate.
            mdTools.ShowError(ex, _TF("Die Standardeinträge für die Tabelle {0} ({1}) konnten nicht hinzugefügt werden", xtbl.IY.Table.SQLTableName, "L3"), True)
        End Try
    End Sub

    Private Sub ckg()
        ' The four lookup groups are filled independently; a failure in one helper call would stop
        ' the ones after it, since there is no Try here.
        AddDefaultLookupListEntries("Immo_DepositType")
        AddDefaultLookupListEntries("Immo_AdjustmentType")
        AddDefaultLookupListEntries("Immo_ValueType")
        AddDefaultLookupListEntries("Immo_LeaseratetypeCategory")
    End Sub
    Private Sub ckh()
        ' Each key is an existing right name and each value lists the rights it is cloned to.
        ' Dictionary.Add throws ArgumentException on a repeated key, so every key may appear only
        ' once per dictionary.
        Dim RightsClones As New Dictionary(Of String, String())
        RightsClones.Add("mnuHelpRemoteAccess", {"mnuHelpContactInformation"})
        ' One source right fans out to nine targets here; the same list appears in ckz.
        RightsClones.Add("mnuMeldewesen", {"mnuReportingInvV", "mnuReportingAWS", "mnuReportingAUSWI", "mnuReportingAWZEL", "mnuReportingAIFMD", "mnuReportingCRS", "mnuReportingFATCA", "mnuReportingFSAK", "mnuReoprtingDAC6"})
        RightsClones.Add("mnuZugangsdatenBaFin", {"mnuReportingAccessDataAPI"})
        RightsClones.Add("mnuZugangsdatenBzst", {"mnuReportingAccessDataAPI"})
        RightsClones.Add("mnuLoginElster", {"mnuReportingAccessDataAPI"})
        RightsClones.Add("mnuAktionen", {"mnuReportingActions", "mnuRiskActions", "mnuControllingActions", "mnuPortfolioActions"})
        RightsClones.Add("mnuControl", {"mnuReportingCheck"})
        RightsClones.Add("mnuTools", {"mnuReportingTools"})
        RightsClones.Add("mnuCurrencyRateUpdate", {"mnuMandatorManagementToolsCurrencyRateUpdate"})
        RightsClones.Add("mnuRiskCreateReport", {"mnuMandatorManagementToolsCreateReport"})
        RightsClones.Add("mnuRiskApproveReport", {"mnuMandatorManagementToolsApproveReport"})
        RightsClones.Add("mnuRiskUploadReport", {"mnuMandatorManagementToolsUploadReport"})
        RightsClones.Add("mnuExportMandatorStructure", {"mnuMandatorManagementToolsExportMandatorStructure"})
        RightsClones.Add("mnuPortfolioReportStructure", {"mnuMandatorManagementToolsMandatorStructureReport"})
        RightsClones.Add("mnuDataCheck", {"mnuMandatorManagementToolsDataCheck"})
        RightsClones.Add("mnuChangesShow", {"mnuMandatorManagementToolsShowChanges"})
        RightsClones.Add("mnuExtrasWiedervorlageSteuerung", {"mnuMandatorManagementToolsWiedervorlageSteuerung"})
        ' Source and target name are the same right here.
        RightsClones.Add("mnuRisikomanagement", {"mnuRisikomanagement"})
        RightsClones.Add("mnuBearbeitung", {"mnuRiskActionsEdit", "mnuControllingActionsEdit", "mnuPortfolioActionsEdit"})
        RightsClones.Add("mnuZeitreihen", {"mnuDataProcessing", "mnuMandatorManagementConfigurationParameter"})
        RightsClones.Add("mnuTexte", {"mnuMandatorManagementConfigurationParameter"})
        RightsClones.Add("mnuEditLookupTimeseriesReason", {"mnuMandatorManagementConfigurationEditLookupTimeseriesReason"})
        RightsClones.Add("mnuEditLookupAgreementTypes", {"mnuMandatorManagementConfigurationEditLookupAgreementTypes"})
        RightsClones.Add("mnuEditLookupAgreementStatus", {"mnuMandatorManagementConfigurationEditLookupAgreementStatus"})
        RightsClones.Add("mnuEditLookupTexteKategorie", {"mnuMandatorManagementConfigurationEditLookupTexteKategorie"})

        ' CloneRightsIfNotExists builds the data from the map, and AddNewData_NoLog stores it
        ' under the tag "Patch_1.28.0382" with the flag True.
        DataEngine.AddNewData_NoLog(CloneRightsIfNotExists(RightsClones), True, "Patch_1.28.0382")
    End Sub

    Private Sub cki()
        AddDefaultLookupListEntries("AgreementStatus")
    End Sub
    Private Sub ckj()
        ' Adds defaults for two related lookup groups.
        AddDefaultLookupListEntries("AgreementTypes")
        AddDefaultLookupListEntries("AgreementPartyType")
    End Sub
    Private Sub ckk()
        ' The German keys of group Immo_Equipment are renamed to English keys before the defaults
        ' are added below, so the existing rows already carry the new keys at that point. Each
        ' update matches the exact old key, so a second run finds no rows.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'elevator', LL_Changed = 1  WHERE LL_Group = 'Immo_Equipment' AND LL_Key = 'Aufzug'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'climate', LL_Changed = 1  WHERE LL_Group = 'Immo_Equipment' AND LL_Key = 'Klima'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'pool', LL_Changed = 1  WHERE LL_Group = 'Immo_Equipment' AND LL_Key = 'Pool'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'balcony', LL_Changed = 1  WHERE LL_Group = 'Immo_Equipment' AND LL_Key = 'Balkon'")

        ' The equipment condition and type groups are filled before Immo_Equipment itself.
        AddDefaultLookupListEntries("Immo_EquipmentCondition")
        AddDefaultLookupListEntries("Immo_EquipmentType")
        AddDefaultLookupListEntries("Immo_Equipment")
    End Sub
    Private Sub ckl()
        ' Renamed in place so the row keeps its other columns while taking the new key.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'Dienstleistungsvertrag', LL_Changed = 1  WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Dienstvertrag'")

        ' Along with the rename, Finanzierungsvertrag is placed at sort 3.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Key = 'Finanzierungsvertrag', LL_Changed = 1, LL_Sort = 3 WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Darlehensvertrag'")

        ' Werkvertrag moves to sort 7 only if it still sits at sort 3, which frees slot 3 for
        ' Finanzierungsvertrag. A Werkvertrag sorted anywhere else keeps its position.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 7, LL_Changed = 1  WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Werkvertrag' AND LL_Sort = 3")
        ' Werkvertrag and Schenkungsvertrag are hidden by flag, not deleted, so existing
        ' references to their keys remain in the list.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Hidden = 1, LL_Changed = 1  WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Werkvertrag'")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Hidden = 1, LL_Changed = 1  WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Schenkungsvertrag'")

        ' Defaults are added only after the renames, so the renamed rows are already in place when
        ' the helper runs.
        AddDefaultLookupListEntries("AgreementTypes")

        ' When agreement table "J1" is mapped, stored agreement types are moved to the new keys.
        ' Otherwise agreements would still hold Dienstvertrag or Darlehensvertrag, which no longer
        ' exist as lookup keys.
        If (mdGlobals.TableMap.ContainsKey("J1")) Then
            ExecLayer.Execute("UPDATE AIFM_AG_Agreements SET AG_Changed = 1, AG_Agreementtype = 'Dienstleistungsvertrag' WHERE AG_Agreementtype = 'Dienstvertrag'")
            ExecLayer.Execute("UPDATE AIFM_AG_Agreements SET AG_Changed = 1, AG_Agreementtype = 'Finanzierungsvertrag' WHERE AG_Agreementtype = 'Darlehensvertrag'")
        End If
    End Sub
    Private Sub ckm()
        ' The count is checked only when field "H0817" exists. Any mandator whose MO_Type contains
        ' a comma, for example "Investor,Vertragspartner", makes the count above 0 and raises the
        ' message. Nothing is changed in the data.
        If (FieldMap.ContainsKey("H0817") AndAlso mdTypes.MakeInt(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM Agentur_MO_Mandator WHERE MO_Type LIKE '%,%'")) > 0) Then
            mdTools.ShowError(_T(""))
        End If
    End Sub
    Private Sub ckn()
        Dim RightsClones As New Dictionary(Of String, String())
        ' Same source-to-target layout as ckh; these entries are repeated in ckz.
        RightsClones.Add("mnuMeldungUpdateMeldungen", {"mnuReportingConfigReportsUpdateReports"})
        RightsClones.Add("mnuMeldungUpdatePlanungen", {"mnuReportingConfigReportsUpdatePlans"})
        RightsClones.Add("mnuCopyReportingItems", {"mnuReportingConfigReportsCopyItems"})
        RightsClones.Add("mnuCreateReportingItems", {"mnuReportingConfigReportsCreateItems"})
        RightsClones.Add("mnuReportingAccessDataAPI", {"mnuReportingConfigAccessDataAPI"})
        RightsClones.Add("mnuImportTemplatesCoreData", {"mnuReportingConfigDataImportTemplatesCoreData"})
        RightsClones.Add("mnuMeldungImportTemplatesValues", {"mnuReportingConfigDataImportTemplatesValues"})

        ' Rights of the MandatorManagementConfiguration menu entries are cloned to their
        ' counterparts under ...ConfigurationParameter.
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupMandatorTypes", {"mnuMandatorManagementConfigurationParameterEditLookupMandatorTypes"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupTimeseriesReason", {"mnuMandatorManagementConfigurationParameterEditLookupTimeseriesReason"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupAgreementTypes", {"mnuMandatorManagementConfigurationParameterEditLookupAgreementTypes"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupAgreementStatus", {"mnuMandatorManagementConfigurationParameterEditLookupAgreementStatus"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupTexteKategorie", {"mnuMandatorManagementConfigurationParameterEditLookupTexteKategorie"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupMandatorStructureType", {"mnuMandatorManagementConfigurationParameterEditLookupMandatorStructureType"})
        RightsClones.Add("mnuEditMandator", {"mnuMandatorManagementMasterDataEditMandator"})
        RightsClones.Add("mnuMandatorProductSync", {"mnuMandatorManagementMasterDataProductSync"})

        ' Stored under the tag "Patch_1.28.0388".
        DataEngine.AddNewData_NoLog(CloneRightsIfNotExists(RightsClones), True, "Patch_1.28.0388")
    End Sub

    Private Sub cko()
        ' Same FieldMap lookup as in ckp; a missing "6R803" key throws.
        FieldMap("6R803").UpdateWithDefaults(ExecLayer)
    End Sub
    Private Function ckp() As Boolean
        ' Returns True when the Parameters of field "6R803" are empty according to
        ' mdTools.IsEmpty.
        Return mdTools.IsEmpty(FieldMap("6R803").Parameters)
    End Function


    Private Sub ckq()
        ' Adds field "7C67D" to the fields ignored when records are cloned.
        AddIgnoreFieldForCloning("7C67D")

    End Sub

    Private Sub ckr()
        ' Defaults are reapplied only while the field still has the label "Prozess-ID", the same
        ' guard as in ckb.
        If (FieldMap.ContainsKey("A26A1") AndAlso FieldMap("A26A1").FriendlyName = "Prozess-ID") Then
            FieldMap("A26A1").UpdateWithDefaults(ExecLayer)
        End If
    End Sub

    Private Sub cks()
        AddDefaultLookupListEntries("MandatorCategories")
    End Sub
    Private Sub ckt()
        ' The array of three keys is passed to the helper together with the group name.
        AddDefaultLookupListEntries("MandatorTypes", {"Investor", "Vertragspartner", "Verwaltungsgesellschaft"})
    End Sub
    Private Sub cku()
        ' Each row moves up one place only if it still has the expected old sort: Kaufvertrag 5 to
        ' 4, Mietvertrag 6 to 5, Pachtvertrag 7 to 6. This closes the gap left at 7 in the order.
        ' A rerun matches nothing, because the old sort values are gone.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 4, LL_Changed = 1 WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Kaufvertrag' AND LL_Sort = 5")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 5, LL_Changed = 1 WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Mietvertrag' AND LL_Sort = 6")
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Sort = 6, LL_Changed = 1 WHERE LL_Group = 'AgreementTypes' AND LL_Key = 'Pachtvertrag' AND LL_Sort = 7")
    End Sub

    Private Sub ckv()
        ' Moves AgreementStatus entries from category "immoexpert" to "immo"; other groups using
        ' "immoexpert" are not touched.
        ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Category = 'immo', LL_Changed = 1 WHERE LL_Category = 'immoexpert' AND LL_Group = 'AgreementStatus'")
    End Sub

    Private Sub ckw()
        ' Each OR branch pairs a default key with its default sort. An entry whose sort was
        ' changed does not match and survives the delete below.
        Dim Query = "SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'Immo_AssetSubType' AND ((LL_Key = 'industry' AND LL_Sort = 0) OR (LL_Key = 'living' AND LL_Sort = 0) OR (LL_Key = 'office' AND LL_Sort = 0) OR (LL_Key = 'hotel' AND LL_Sort = 0) OR (LL_Key = 'retail' AND LL_Sort = 0) OR (LL_Key = 'sozialinfrastructur' AND LL_Sort = 0) OR (LL_Key = 'logistics' AND LL_Sort = 0) OR (LL_Key = 'EFH' AND LL_Sort = 1) OR (LL_Key = 'DHH' AND LL_Sort = 2) OR (LL_Key = 'Studenten' AND LL_Sort = 3) OR (LL_Key = 'Senioren' AND LL_Sort = 4) OR (LL_Key = 'Kita' AND LL_Sort = 5) OR (LL_Key = 'Gastro' AND LL_Sort = 6) OR (LL_Key = 'Fachmarkt' AND LL_Sort = 7) OR (LL_Key = 'Drogerie' AND LL_Sort = 8) OR (LL_Key = 'Supermarkt' AND LL_Sort = 9) OR (LL_Key = 'Luxushotel' AND LL_Sort = 10) OR (LL_Key = 'Businesshotel' AND LL_Sort = 11) OR (LL_Key = 'Sonstiges' AND LL_Sort = 12))"
        Using DataEngine = mdGlobals.DataEngineFactory("DBPatch_1.28.0398")
            ' GetRowDataFromQuery returns Nothing when no row matches, and the delete is skipped.
            Dim Row = DataEngine.GetRowDataFromQuery(Query)
            If (Not Row Is Nothing) Then
                Using DataBlock As New clDataBlock(DataEngine, New clCache(), "DBPatch_1.28.0398")
                    ' The delete runs through a data block tagged "DBPatch_1.28.0398".
                    Row.Delete(DataBlock)
                End Using
            End If
        End Using

        ' Defaults for Immo_AssetSubType are added after the delete; this runs even when nothing
        ' was deleted.
        AddDefaultLookupListEntries("Immo_AssetSubType")
    End Sub



    Private Sub ckx()
        ' Same approach as ckw for group Immo_AssetType: only entries with their default key and
        ' sort pair are selected, for example Büro at sort 3.
        Dim Query = "SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'Immo_AssetType' AND ((LL_Key = 'Wohnen' AND LL_Sort = '1') OR (LL_Key = 'Misch' AND LL_Sort = 2) OR (LL_Key = 'Büro' AND LL_Sort = 3) OR (LL_Key = 'Handel' AND LL_Sort = 4) OR (LL_Key = 'Gewerbe' AND LL_Sort = 5) OR (LL_Key = 'Hotel' AND LL_Sort = 6) OR (LL_Key = 'Logistik' AND LL_Sort = 7) OR (LL_Key = 'Industrie' AND LL_Sort = 8) OR (LL_Key = 'Sozial' AND LL_Sort = 9) OR (LL_Key = 'Sonstiges' AND LL_Sort = 10))"
        Using DataEngine = mdGlobals.DataEngineFactory("DBPatch_1.28.0399")
            Dim Row = DataEngine.GetRowDataFromQuery(Query)
            If (Not Row Is Nothing) Then
                Using DataBlock As New clDataBlock(DataEngine, New clCache(), "DBPatch_1.28.0399")
                    Row.Delete(DataBlock)
                End Using
            End If
        End Using
        ' Runs after the engine from the Using block is disposed, whether or not a row was
        ' deleted.
        AddDefaultLookupListEntries("Immo_AssetType")

    End Sub


    Private Sub cky()
        ' Adds the AgreementStatus defaults again, as cki does.
        AddDefaultLookupListEntries("AgreementStatus")

    End Sub

    Private Sub ckz()
        ' Combines the entries of ckh and ckn in one map. Every key appears only once, which
        ' Dictionary.Add requires.
        Dim RightsClones As New Dictionary(Of String, String())
        RightsClones.Add("mnuHelpRemoteAccess", {"mnuHelpContactInformation"})
        ' In this list the last target is spelled mnuReportingDAC6.
        RightsClones.Add("mnuMeldewesen", {"mnuReportingInvV", "mnuReportingAWS", "mnuReportingAUSWI", "mnuReportingAWZEL", "mnuReportingAIFMD", "mnuReportingCRS", "mnuReportingFATCA", "mnuReportingFSAK", "mnuReportingDAC6"})
        RightsClones.Add("mnuZugangsdatenBaFin", {"mnuReportingAccessDataAPI"})
        RightsClones.Add("mnuZugangsdatenBzst", {"mnuReportingAccessDataAPI"})
        RightsClones.Add("mnuLoginElster", {"mnuReportingAccessDataAPI"})
        RightsClones.Add("mnuAktionen", {"mnuReportingActions", "mnuRiskActions", "mnuControllingActions", "mnuPortfolioActions"})
        RightsClones.Add("mnuControl", {"mnuReportingCheck"})
        RightsClones.Add("mnuTools", {"mnuReportingTools"})
        RightsClones.Add("mnuMeldungUpdateMeldungen", {"mnuReportingConfigReportsUpdateReports"})
        RightsClones.Add("mnuMeldungUpdatePlanungen", {"mnuReportingConfigReportsUpdatePlans"})
        RightsClones.Add("mnuCopyReportingItems", {"mnuReportingConfigReportsCopyItems"})
        RightsClones.Add("mnuCreateReportingItems", {"mnuReportingConfigReportsCreateItems"})
        ' mnuReportingAccessDataAPI is a target of three earlier keys and also a source here; the
        ' map itself holds no order between these entries.
        RightsClones.Add("mnuReportingAccessDataAPI", {"mnuReportingConfigAccessDataAPI"})
        RightsClones.Add("mnuImportTemplatesCoreData", {"mnuReportingConfigDataImportTemplatesCoreData"})
        RightsClones.Add("mnuMeldungImportTemplatesValues", {"mnuReportingConfigDataImportTemplatesValues"})

        RightsClones.Add("mnuCurrencyRateUpdate", {"mnuMandatorManagementToolsCurrencyRateUpdate"})
        RightsClones.Add("mnuRiskCreateReport", {"mnuMandatorManagementToolsCreateReport"})
        RightsClones.Add("mnuRiskApproveReport", {"mnuMandatorManagementToolsApproveReport"})
        RightsClones.Add("mnuRiskUploadReport", {"mnuMandatorManagementToolsUploadReport"})
        RightsClones.Add("mnuExportMandatorStructure", {"mnuMandatorManagementToolsExportMandatorStructure"})
        RightsClones.Add("mnuPortfolioReportStructure", {"mnuMandatorManagementToolsMandatorStructureReport"})
        RightsClones.Add("mnuDataCheck", {"mnuMandatorManagementToolsDataCheck"})
        RightsClones.Add("mnuChangesShow", {"mnuMandatorManagementToolsShowChanges"})
        RightsClones.Add("mnuExtrasWiedervorlageSteuerung", {"mnuMandatorManagementToolsWiedervorlageSteuerung"})
        RightsClones.Add("mnuRisikomanagement", {"mnuRisikomanagement"})
        RightsClones.Add("mnuBearbeitung", {"mnuRiskActionsEdit", "mnuControllingActionsEdit", "mnuPortfolioActionsEdit"})
        RightsClones.Add("mnuZeitreihen", {"mnuDataProcessing", "mnuMandatorManagementConfigurationParameter"})
        RightsClones.Add("mnuTexte", {"mnuMandatorManagementConfigurationParameter"})
        RightsClones.Add("mnuEditLookupTimeseriesReason", {"mnuMandatorManagementConfigurationEditLookupTimeseriesReason"})
        RightsClones.Add("mnuEditLookupAgreementTypes", {"mnuMandatorManagementConfigurationEditLookupAgreementTypes"})
        RightsClones.Add("mnuEditLookupAgreementStatus", {"mnuMandatorManagementConfigurationEditLookupAgreementStatus"})
        RightsClones.Add("mnuEditLookupTexteKategorie", {"mnuMandatorManagementConfigurationEditLookupTexteKategorie"})

        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupMandatorTypes", {"mnuMandatorManagementConfigurationParameterEditLookupMandatorTypes"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupTimeseriesReason", {"mnuMandatorManagementConfigurationParameterEditLookupTimeseriesReason"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupAgreementTypes", {"mnuMandatorManagementConfigurationParameterEditLookupAgreementTypes"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupAgreementStatus", {"mnuMandatorManagementConfigurationParameterEditLookupAgreementStatus"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupTexteKategorie", {"mnuMandatorManagementConfigurationParameterEditLookupTexteKategorie"})
        RightsClones.Add("mnuMandatorManagementConfigurationEditLookupMandatorStructureType", {"mnuMandatorManagementConfigurationParameterEditLookupMandatorStructureType"})
        RightsClones.Add("mnuEditMandator", {"mnuMandatorManagementMasterDataEditMandator"})
        RightsClones.Add("mnuMandatorProductSync", {"mnuMandatorManagementMasterDataProductSync"})

        ' Stored under the tag "Patch_1.28.0395".
        DataEngine.AddNewData_NoLog(CloneRightsIfNotExists(RightsClones), True, "Patch_1.28.0395")
    End Sub

    Private Sub cla()
        ' Adds the WS_OpenData defaults.
        AddDefaultLookupListEntries("WS_OpenData")

    End Sub

    Private Sub clb()
        ' Same step as ckc: defaults for "H0500" are reapplied when the field is present.
        If (FieldMap.ContainsKey("H0500")) Then
            FieldMap("H0500").UpdateWithDefaults(ExecLayer)
        End If

    End Sub

    Private Sub clc()
        ' The column is dropped only if field "L0857" is mapped and exactly one Config_FL_Fieldmap
        ' row still has field type 8 and the name IA_Vacancy. A field ID that was reused with
        ' another type or name is kept.
        If (mdGlobals.FieldMap.ContainsKey("L0857") AndAlso DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L0857' AND FL_FieldType = 8 AND FL_FieldName = 'IA_Vacancy'") = 1) Then
            Try
                ' Each deletion runs in its own alter-tables transaction, which Using disposes
                ' afterwards.
                Using Transaction = DataEngine.BeginAlterTables
                    Transaction.DeleteFieldMapField("L0857")
                End Using
            Catch ex As Exception
                ' A failure is logged and not shown. It does not stop the second column check
                ' below.
                mdLogger.LogException("clDBPatches: DROP COLUMN IA_Vacancy", "Obsolete Column IA_Vacancy couldn't be deleted", ex)
            End Try
        End If
        ' Same check for "L0858" with field type 5 and the name IA_VacancyDate; it runs whether or
        ' not the first drop succeeded.
        If (mdGlobals.FieldMap.ContainsKey("L0858") AndAlso DataEngine.GetIntFromQuery("SELECT COUNT(FL_FieldID) FROM dbo.Config_FL_Fieldmap WHERE FL_FieldID = 'L0858' AND FL_FieldType = 5 AND FL_FieldName = 'IA_VacancyDate'") = 1) Then
            Try
                Using Transaction = DataEngine.BeginAlterTables
                    Transaction.DeleteFieldMapField("L0858")
                End Using
            Catch ex As Exception
                mdLogger.LogException("clDBPatches: DROP COLUMN IA_VacancyDate", "Obsolete Column IA_VacancyDate couldn't be deleted", ex)
            End Try
        End If

    End Sub
    Private Sub cld()
        ' Adds the Immo_AssetSubType defaults again after ckw.
        AddDefaultLookupListEntries("Immo_AssetSubType")

    End Sub

End Class
