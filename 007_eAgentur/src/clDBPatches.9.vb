' Holds database patch steps, each a parameterless routine that changes configuration or data
' rows. The steps use raw SQL through ExecLayer, batched updates, or DataEngine row objects, or
' they hand off to shared helpers for lookup lists, anonymised fields and field-map defaults. The
' case-management step renames process actions to fixed names such as CASE_APPROVE and
' CASE_CHANGEASSIGNED. The finalize and reopen steps later clone CASE_APPROVE and read
' CASE_CHANGEASSIGNED, so they add nothing unless those names already exist. The two Boolean
' functions return True when no action with the given name exists yet.
Partial Public Class clDBPatches

#Region " Patches "

  Private Sub PatchAIEListeHaeufigeEreignisse()
    ' Item is read without a ContainsKey check, so field "78805" must already be in FieldMap when
    ' this runs.
    FieldMap.Item("78805").UpdateWithDefaults(ExecLayer)
  End Sub

  Private Sub PatchKundeAddressIDInAnlageerfahrungAdressIDEinsetzen()
    ' The update runs only when field "15610" is known to the field map; otherwise the step does
    ' nothing.
    If FieldMap.ContainsKey("15610") Then
      ' The WHERE clause selects rows that have a member number, have an empty address ID, and
      ' have a customer with the same MgNr and Owner whose address ID is not empty. The subquery
      ' in SET therefore never writes an empty value. Rows that are already filled drop out of the
      ' filter, so running the step again touches nothing. The last argument is 10000.
      ExecuteBatchedUpdates("Agentur_AE_Anlageerfahrung",
                            "AE_Changed=1, AE_AddressID = (SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = AE_MgNr And KU_Owner = AE_Owner)",
                            "IsNull(AE_MgNr, '') != '' AND IsNull(AE_AddressID, '') =  '' AND IsNull((SELECT KU_AddressID FROM Agentur_KU_Kunden WHERE KU_MgNr = AE_MgNr AND KU_Owner = AE_Owner),'')!='' ",
                            10000)
    End If
  End Sub

  Private Sub PatchConfigLookupListDataAddBundeslander()
    AddDefaultLookupListEntries("Bundesland")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen1()
    AddDefaultLookupListEntries("AbfragenHauptgruppe")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen2()
    AddDefaultLookupListEntries("WS_PostIdent")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen3()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  Private Sub PatchProzessAktionensortierreihenfolge()
    ' SQL Server evaluates every SET expression against the row before the update, so PA_Sort
    ' receives the old PA_Value before PA_Value becomes NULL. For example, a value of '3' moves to
    ' PA_Sort. The moved rows then fail the non-empty PA_Value filter, so repeating the update
    ' changes no further rows.
    ExecuteBatchedUpdates("Agentur_PA_ProzessAktionen",
      "PA_Changed=1, PA_Sort = PA_Value, PA_Value = NULL",
      "PA_Type = 'immediate' AND IsNull(PA_Value, '') <>  ''",
      10000)
  End Sub

  Private Sub PatchZweiFaktorAuthMethodeToLookupList()
    ' Unlike the other lookup-list steps, this one also passes an explicit entry array containing
    ' "totp".
    AddDefaultLookupListEntries("ZweiFaktorAuthMethode", {"totp"})
  End Sub

  Private Sub PatchLookupListSecupay()
    AddDefaultLookupListEntries("WS_secupay")
  End Sub

  Private Sub PatchKundeBOGewinnenOrdnungsbegriff()
    ' The field codes are given to AddFieldToAnonymise as they are, one call per code.
    AddFieldToAnonymise("B0812")
    AddFieldToAnonymise("B0813")
  End Sub

  Private Sub PatchKundeBOGewinnenOrdnungsbegriff1()
    AddFieldToAnonymise("B0890")
  End Sub

  Private Sub PatchRSKeyUmbenannt()
    ' Each rename matches on the old key only, so rows that were already renamed are left alone.
    ' The setting of RS_Changed = 1 is applied to every row that gets renamed.
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaRisikomanagement' WHERE RS_Key = 'fnStartRisikomanagement'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaMeldewesen' WHERE RS_Key = 'fnStartMeldewesen'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaINVV' WHERE RS_Key = 'fnStartBundesbankINVV'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAWS' WHERE RS_Key = 'fnStartBundesbankAWS'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaZBS' WHERE RS_Key = 'fnStartBundesbankZBS'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaAIFMD' WHERE RS_Key = 'fnStartAIFMD'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaCRS' WHERE RS_Key = 'fnStartCRS'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaPortfoliomanagement' WHERE RS_Key = 'fnStartPortfoliomanagement'", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Key = 'fnStartDalmeRiaLiquiditaetsmanagement' WHERE RS_Key = 'fnStartLiquiditaetsmanagement'", True, -1, True)
    ' The two element updates filter on the new AIFMD key, so they must run after the renames
    ' above. Rows without a username receive the element text, and rows with a username get an
    ' empty element.
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '§Meldewesen AIFMD starten' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') = ''", True, -1, True)
    ExecLayer.Execute("UPDATE Config_RS_Rights SET RS_Changed = 1, RS_Element= '' WHERE RS_Key = 'fnStartDalmeRiaAIFMD' AND IsNull(RS_Username,'') != ''", True, -1, True)
  End Sub

  Private Sub PatchConfigLookupListDataAddWSOpenData()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen4()
    AddDefaultLookupListEntries("WS_sepacyber")
  End Sub

  Private Sub PatchHIRAIFMDFondsstrategie()
    If FieldMap.ContainsKey("21886") Then
      ' The field name is rewritten in Config_FL_Fieldmap only when FieldMap already knows field
      ' "21886".
      ExecLayer.Execute("UPDATE Config_FL_Fieldmap set FL_FieldName = 'PR_AIFMDFondsStrategie' WHERE FL_FieldID = '21886'")
    End If
    FieldMap.Item("21886").UpdateWithDefaults(ExecLayer)
  End Sub

  Private Sub PatchLookupListSecupay1()
    AddDefaultLookupListEntries("WS_secupay")
  End Sub

  Private Sub PatchKundeBOGewinnenKUCommpartneroeffnunstermin()
    FieldMap.Item("G0502").UpdateWithDefaults(ExecLayer)
  End Sub

  Private Sub PatchLookupListKontoart()
    AddDefaultLookupListEntries("KontoArt")
  End Sub

  Private Sub PatchLookupListDMSTyp()
    AddDefaultLookupListEntries("DMSTyp")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen5()
    AddDefaultLookupListEntries("WS_WorldCheckOne")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen6()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen7()
    AddDefaultLookupListEntries("WS_IDnow")
  End Sub

  Private Sub PatchConfigLookupListDataAddGeprueftDurch()
    AddDefaultLookupListEntries("GeprueftDurch")
  End Sub

  Private Sub PatchDropdownEreignisse()
    AddDefaultLookupListEntries("EreignisStatus")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen8()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

  Private Sub PatchKundeBOGewinnenOrdnungsbegriff2()
    AddFieldToAnonymise("B0890")
  End Sub

  Private Sub PatchVorgangsprozessPM()
    ' Nothing happens unless the license check passes and the CaseManagementProcessID parameter
    ' holds a non-empty value.
    If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) Then
      Dim ProcessID As String = MakeText(ExecLayer.ExecuteScalar("SELECT PM_Value FROM config_PM_Parameters WHERE PM_Key = 'CaseManagementProcessID'", Nothing, -1, True))

      If IsNotEmpty(ProcessID) Then
        ' Each single quote is doubled so the ID can be placed inside the quoted literals below;
        ' a'b becomes a''b.
        ProcessID = ProcessID.Replace("'", "''")

        ' Each of the six updates gives a fixed internal name to the actions that carry a
        ' particular display text. It finds those actions by joining them to their state on ZU_ID
        ' and Owner, and by keeping only states of the configured process. Actions whose PA_Value
        ' matches none of the six texts are left unchanged.
        ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_START', PA_Changed = 1" &
                 " WHERE PA_ID IN" &
                 " (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende" &
                 " ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner" &
                 " WHERE ZU_PZID = '" & ProcessID & "' AND PA_Value = 'Bearbeitung starten')", True, -1, True)

        ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_CHANGEASSIGNED', PA_Changed = 1" &
                 " WHERE PA_ID IN" &
                 " (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende" &
                 " ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner" &
                 " WHERE ZU_PZID = '" & ProcessID & "' AND PA_Value = 'Übergeben')", True, -1, True)

        ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_PROCESS', PA_Changed = 1" &
                 " WHERE PA_ID IN" &
                 " (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende" &
                 " ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner" &
                 " WHERE ZU_PZID = '" & ProcessID & "' AND PA_Value = 'Bearb. abgeschlossen')", True, -1, True)

        ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_BACKTOSTART', PA_Changed = 1" &
                 " WHERE PA_ID IN" &
                 " (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende" &
                 " ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner" &
                 " WHERE ZU_PZID = '" & ProcessID & "' AND PA_Value = 'Zurück nach Offen')", True, -1, True)

        ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_APPROVE', PA_Changed = 1" &
                 " WHERE PA_ID IN" &
                 " (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende" &
                 " ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner" &
                 " WHERE ZU_PZID = '" & ProcessID & "' AND PA_Value = 'Prüfung erfolgreich')", True, -1, True)

        ExecLayer.Execute("UPDATE Agentur_PA_ProzessAktionen SET PA_Name = 'CASE_BACKTOWORK', PA_Changed = 1" &
                 " WHERE PA_ID IN" &
                 " (SELECT PA_ID FROM Agentur_PA_ProzessAktionen INNER JOIN Agentur_ZU_ProzessZustaende" &
                 " ON ZU_ID = PA_ZUID AND ZU_Owner = PA_Owner" &
                 " WHERE ZU_PZID = '" & ProcessID & "' AND PA_Value = 'Nacharbeit')", True, -1, True)
      End If
    End If
  End Sub

  Private Sub PatchCaseFinalizeWithoutProove()
    ' CASE_APPROVE is one of the names assigned by PatchVorgangsprozessPM. If no action has that
    ' name, the step adds nothing.
    Dim caseApproveRow As clRowData = DataEngine.GetRowDataFromQuery("SELECT * FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_APPROVE'", Nothing)
    If caseApproveRow IsNot Nothing Then
      ' The new action starts as a copy of the approve row, and only the fields set below are
      ' overwritten.
      Dim finalizeRow As clRowData = caseApproveRow.CloneRowForAddNew(DataEngine)
      finalizeRow.SetFieldData("A2814", "CASE_FINALIZEWITHOUTPROOVE", False)
      finalizeRow.SetFieldData("A2806", "NoVerificationNeeded", False)
      finalizeRow.SetFieldData("A2800", "immediate", False)
      finalizeRow.SetFieldData("A2801", Nothing, False)
      finalizeRow.SetFieldData("A2805", "v2;cn2_2;cn2_0;20;20;[routed]", False)
      ' The row is added through AddNewData_NoLog under the label shown here. This method does not
      ' first check whether a CASE_FINALIZEWITHOUTPROOVE row exists;
      ' PatchCaseFinalizeWithoutProove1 performs that count separately.
      DataEngine.AddNewData_NoLog({finalizeRow}, True, "Patch 3.15.1625_01", Nothing)
    End If
  End Sub

  Private Function PatchCaseFinalizeWithoutProove1() As Boolean
    ' Returns True only when the COUNT(*) is 0, meaning no action named CASE_FINALIZEWITHOUTPROOVE
    ' exists yet.
    Return DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_FINALIZEWITHOUTPROOVE'", False, Nothing) = 0
  End Function

  Private Sub PatchConfigLookupListDataAddTableNames()
    AddDefaultLookupListEntries("TableNames")
  End Sub

  Private Sub PatchConfigUSIntroducingSupportUserGroup()
    Dim UserGroupName As String = "mimevel-Support-Mitarbeiter"
    ' The group row is created only when the count of user rows with this group name reads as
    ' False, that is, when none exist.
    If Not DataEngine.GetBoolFromQuery("SELECT COUNT(*) FROM Config_US_Users" &
                                       " WHERE US_Group = '" &
                                       UserGroupName & "'", False, Nothing) Then
      ' The row identifier combines the group name, the UID from DBProps and the table code "98".
      Dim rowID As clRowIdentifier = New clRowIdentifier(UserGroupName, Settings.DBProps.UID.Value, "98")
      Dim usRow As clRowData = New clRowData(rowID)
      ' The status is set to enPreparedForAdding before the row is passed to AddNewData_NoLog.
      usRow.Status = clRowData.enRowStatus.enPreparedForAdding
      usRow.SetFieldData("98801", "Musterfirma Support-Gruppe", False)
      ' The language and culture fields are written only if the field map knows them, so the row
      ' can still be added on schemas without those fields.
      If mdGlobals.FieldMap.ContainsKey("98606") Then
        usRow.SetFieldData("98606", "de", False)
      End If
      If mdGlobals.FieldMap.ContainsKey("98816") Then
        usRow.SetFieldData("98816", "de-DE", False)
      End If
      usRow.SetFieldData("98800", "group", False)

      DataEngine.AddNewData_NoLog({usRow}, True, "Patch 3.15.1628_01", Nothing)
    End If
  End Sub

  Private Sub PatchConfigRGReportGroupsAddWebContent()
    Dim reportGroupName As String = "Web-Content"
    ' N'' makes the literal a Unicode string for the comparison with RG_Group. The group is added
    ' only when the count of matching groups reads as False.
    If Not DataEngine.GetBoolFromQuery("SELECT Count(*) FROM Config_RG_ReportGroups " &
                                       " WHERE RG_Group = N'" & reportGroupName & "'", False, Nothing) Then
      Dim reportGroupRow As New clRowData(New clRowIdentifier(reportGroupName, Settings.UID, eAgentur.xtbl.RG.Table))
      reportGroupRow.Status = clRowData.enRowStatus.enPreparedForAdding
      reportGroupRow.SetFieldData("97001", "Bilder und Html-Dateien für die Webportale", False)
      reportGroupRow.SetFieldData("97800", True, False)
      reportGroupRow.SetFieldData("97801", "Allgemein", False)
      DataEngine.AddNewData_NoLog({reportGroupRow}, True, "Patch 3.15.1628_02", Nothing)
    End If
  End Sub

  Private Sub PatchConfigRGReportGroupsAddWebPublic()
    Dim reportGroupName As String = "Web-Public"
    If Not DataEngine.GetBoolFromQuery("SELECT Count(*) FROM Config_RG_ReportGroups " &
                                       " WHERE RG_Group = N'" & reportGroupName & "'", False, Nothing) Then
      Dim reportGroupRow As New clRowData(New clRowIdentifier(reportGroupName, Settings.UID, eAgentur.xtbl.RG.Table))
      reportGroupRow.Status = clRowData.enRowStatus.enPreparedForAdding
      ' This step matches the Web-Content step except for the group name, the description text and
      ' the patch label.
      reportGroupRow.SetFieldData("97001", "Öffentliche Berichte für die Webportale", False)
      reportGroupRow.SetFieldData("97800", True, False)
      reportGroupRow.SetFieldData("97801", "Allgemein", False)
      DataEngine.AddNewData_NoLog({reportGroupRow}, True, "Patch 3.15.1628_03", Nothing)
    End If
  End Sub

  Private Sub PatchCaseReopen()
    ' Like the finalize step, this one depends on a CASE_APPROVE action existing and adds nothing
    ' otherwise.
    Dim caseApproveRow As clRowData = DataEngine.GetRowDataFromQuery("SELECT * FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_APPROVE'", Nothing)
    If caseApproveRow IsNot Nothing Then
      Dim reopenRow As clRowData = caseApproveRow.CloneRowForAddNew(DataEngine)
      ' A2802 is copied into A26A1 before the next line overwrites it; swapping these two lines
      ' would lose the original value.
      reopenRow.SetFieldData("A26A1", reopenRow.FieldData("A2802", Nothing).ValueString, False)
      ' The value written to A2802 is PA_TargetZUID of the CASE_CHANGEASSIGNED action, which is
      ' read directly from the table.
      reopenRow.SetFieldData("A2802", DataEngine.GetStrFromQuery("SELECT PA_TargetZUID FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_CHANGEASSIGNED'", False, Nothing), False)
      reopenRow.SetFieldData("A2814", "CASE_REOPEN", False)
      reopenRow.SetFieldData("A2808", "NoVerificationNeeded", False)
      reopenRow.SetFieldData("A2800", "button", False)
      reopenRow.SetFieldData("A2801", "Vorgang nachbearbeiten", False)
      reopenRow.SetFieldData("A2805", "v2;cn0_0;cn0_1;20;20;[(836,249)|(815,205)|(410,205)|(410,244)]", False)
      DataEngine.AddNewData_NoLog({reopenRow}, True, "Patch 3.15.1680_01", Nothing)
    End If
  End Sub

  Private Function PatchCaseReopen1() As Boolean
    ' Returns True only when no action named CASE_REOPEN exists yet, because the count must be
    ' exactly 0.
    Return DataEngine.GetIntFromQuery("SELECT COUNT(*) FROM Agentur_PA_ProzessAktionen WHERE PA_Name = 'CASE_REOPEN'", False, Nothing) = 0
  End Function

  Private Sub PatchConfigLookupListDataAddTableNames1()
    AddDefaultLookupListEntries("TableNames")
  End Sub

  Private Sub PatchLookupListAbfragenHauptgruppen9()
    AddDefaultLookupListEntries("WS_OpenData")
  End Sub

#End Region

End Class
