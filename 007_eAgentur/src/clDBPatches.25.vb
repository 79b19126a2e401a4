' Versioned database patches for the partial class clDBPatches, each in its own private method
' whose name ends in a version suffix. Most methods either call AddDefaultLookupListEntries for
' one or more lookup groups, or adjust field-map entries through FieldMap (Update,
' UpdateWithDefaults or a BeginAlterTables transaction). The rest edit data: rows go through
' DataEngine for reads, inserts and deletes, and raw SQL goes through ExecLayer, with a separate
' SQL Server or Postgres branch where the dialects differ. Many methods first check that a field
' ID is in FieldMap, or that the data is still in its old state, so a repeated run leaves the data
' as it is.
Imports System.Data.Common
Imports eAgentur.Fonds
Imports eAgentur.OutputPro
Imports eAgentur.Meldewesen
Imports eAgentur.OutputPro.clCategoryTreeElement

Partial Public Class clDBPatches

#Region "Patches"

	''' <summary>
	''' Adds one row with identifier "19" to xtbl.TT.Table, but only when DataEngine.CheckUniqueID
	''' returns True for that identifier; otherwise the method returns, so a second run inserts
	''' nothing.
	''' </summary>
	Private Sub Fixupdatetimeandkeepsilentd_1_29_0451()

		Dim idCampaign = New clRowIdentifier("19", xtbl.TT.Table)

		If Not DataEngine.CheckUniqueID(idCampaign) Then
			Return
		End If

		Dim rowData = New clRowData(idCampaign)
		' The enPreparedForAdding status marks the row as new for the insert done by
		' AddNewData_NoLog below.
		rowData.Status = clRowData.enRowStatus.enPreparedForAdding
		rowData.SetFieldData("6E800", "Fälligstellungslauf")
		DataEngine.AddNewData_NoLog(New clRowData() {rowData}, True, "Patch_1.29.0451")
	End Sub

	Private Sub AddNewLookupAgreementPartyType_1_29_0458()
		AddDefaultLookupListEntries("AgreementPartyType")
	End Sub

	''' <summary>
	''' Each of L6807 and L6808 is handled on its own, so a database that has only one of the two
	''' fields still gets that field changed. "N0" is the .NET numeric format with no decimal
	''' places, so 1234.56 is shown as 1,235 under an English culture.
	''' </summary>
	Private Sub RemoveDecimalsFromPurchasePricePerUnitFeesCostsPerUnit_1_29_0459()
		If Not FieldMap.ContainsKey("L6807") AndAlso Not FieldMap.ContainsKey("L6808") Then
			Return
		End If

		If FieldMap.ContainsKey("L6807") Then
			FieldMap("L6807").FieldFormat = "N0"
			' Update persists the changed FieldFormat through ExecLayer; without it the new format
			' would exist only in memory.
			FieldMap("L6807").Update(ExecLayer)
		End If

		If FieldMap.ContainsKey("L6808") Then
			FieldMap("L6808").FieldFormat = "N0"
			FieldMap("L6808").Update(ExecLayer)
		End If
	End Sub


	''' <summary>
	''' For each product row whose field 213B0 is not empty, builds an administrator address that
	''' carries the product's 216B0 and 213B0 values in B06B0 and B0895. Its remaining data is
	''' copied from the address whose B0000 equals the product's 213B0.
	''' </summary>
	Private Sub TransferAdminAdr_1_30_0454()
		If Not FieldMap.ContainsKey("213B0") Then
			Return
		End If

		Dim sqlProducts = New clSQLQueryNew(xtbl.PR.Table)
		sqlProducts.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("213B0"))

		For Each rowProduct In DataEngine.GetRowDataList(sqlProducts.GetSQL())

			'Adressen der Haupttabelle anpassen
			Dim resId = clCounter.GetInstance.CounterValue(DataEngine, "B0")
			' The new address ID is taken from the "B0" counter.
			Dim rowAdrNew = New clRowData(New clRowIdentifier(resId, xtbl.AD.Table))
			rowAdrNew.Status = clRowData.enRowStatus.enPreparedForAdding
			rowAdrNew.SetFieldData("B06B0", rowProduct.FieldData("216B0").Value)
			rowAdrNew.SetFieldData("B0895", rowProduct.FieldData("213B0").Value)
			rowAdrNew.SetFieldData("B0891", clAddress.enAddressType.enAdministrator)

			Dim sqlGetAdrPartner = New clSQLQueryNew(xtbl.AD.Table)
			sqlGetAdrPartner.Where.AddSimplePart("B0000", rowProduct.FieldData("213B0").ValueString)

			Dim rowAdrPartner = DataEngine.GetRowDataFromQuery(sqlGetAdrPartner)

			' If no partner address is found, rowAdrPartner?.Status yields Nothing, the comparison
			' is not True, and the product is skipped without any insert.
			If rowAdrPartner?.Status = clRowData.enRowStatus.enReady Then
				'Adresse kopieren
				clAddress.CopyData(Nothing, rowAdrPartner, rowAdrNew, clAddress.GetAllExcludedFieldsLinkCopy)

				'Pruefen ob die neue Adresse bereits existiert
				Dim sql = New clSQLQueryNew(xtbl.AD.Table)
				' Counts existing addresses with the same link values and type. Inserting only
				' when the count is 0 means a product already handled by an earlier run gets no
				' second administrator address.
				sql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B0000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
				sql.Where.AddSimplePart("B06B0", rowProduct.FieldData("216B0").Value)
				sql.Where.AddSimplePart("B0895", rowProduct.FieldData("213B0").Value)
				sql.Where.AddSimplePart("B0891", clAddress.enAddressType.enAdministrator)
				If (DataEngine.GetIntFromQuery(sql) = 0) Then
					DataEngine.AddNewData_NoLog(New clRowData() {rowAdrNew}, False, "Patch_1.30.0454")
				End If

			End If
		Next
	End Sub

	Private Sub CK_Agentur_AD_Adressen_Use_Validity_1_30_0462()
		' The constraint is replaced only on SQL Server; Postgres and WebPostgres return at once.
		If mdGlobals.DBLayer.Postgres() OrElse mdGlobals.DBLayer.WebPostgres() Then
			Return
		End If

		' The constraint is dropped and re-added only if it already exists. Under the new rule a
		' role validity range may be set only when both usage fields are NULL or 0. For example, a
		' row with AD_Verwendung = 2 and a non-null AD_RoleValidFrom is rejected.
		ExecLayer.Execute("IF EXISTS (SELECT CONSTRAINT_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE CONSTRAINT_NAME ='CT_Agentur_AD_Adressen_Use_Validity')
											BEGIN
												ALTER TABLE Agentur_AD_Adressen DROP CONSTRAINT CT_Agentur_AD_Adressen_Use_Validity
												ALTER TABLE Agentur_AD_Adressen ADD CONSTRAINT CT_Agentur_AD_Adressen_Use_Validity CHECK (((AD_Verwendung IS NULL OR AD_Verwendung = 0) AND (AD_VerwendungOption IS NULL OR AD_VerwendungOption = 0)) OR (AD_RoleValidFrom IS NULL AND AD_RoleValidUntil IS NULL))
											END")
	End Sub

	''' <summary>
	''' Two separate steps. First the field-map row for J3808 is renamed, but only while its real
	''' name is still AC_Currency. Then the physical column is renamed, whatever the outcome of the
	''' first step.
	''' </summary>
	Private Sub RenameCurrencyRttC_1_30_466()
		If mdGlobals.FieldMap.ContainsKey("J3808") AndAlso mdGlobals.FieldMap("J3808").RealFieldName = "AC_Currency" Then
			ExecLayer.Execute("UPDATE Config_FL_Fieldmap SET FL_FriendlyName = 'Einheit', FL_FieldName = 'AC_Unit', FL_Changed = 1 WHERE FL_FieldID = 'J3808' AND FL_FieldName = 'AC_Currency'")
			' Keeps the in-memory FieldMap entry in line with the Config_FL_Fieldmap row just
			' updated.
			mdGlobals.FieldMap("J3808").RealFieldName = "AC_Unit"
		End If

		If mdGlobals.DBLayer.Postgres() OrElse mdGlobals.DBLayer.WebPostgres() Then
			mdGlobals.DBLayer.RenameDbColumn("AIFM_AC_AgreementCalculation", "AC_Currency", "AC_Unit")
		Else
			' Renames only when AC_Currency exists and AC_Unit does not, so a repeated run on SQL
			' Server leaves the table unchanged.
			ExecLayer.Execute("IF EXISTS(SELECT 1 FROM sys.columns  WHERE Object_ID = Object_ID(N'dbo.AIFM_AC_AgreementCalculation') AND Name = N'AC_Currency') BEGIN 
														IF NOT EXISTS(SELECT 1 FROM sys.columns  WHERE Object_ID = Object_ID(N'AIFM_AC_AgreementCalculation') AND Name = N'AC_Unit') BEGIN 
															EXEC sp_rename 'AIFM_AC_AgreementCalculation.AC_Currency', 'AC_Unit', 'COLUMN' 
														END
													END")
		End If
	End Sub

	Private Sub AddNewEmailCredentialLookupList_1_30_467()
		AddDefaultLookupListEntries("EMailFetchMethods")
		AddDefaultLookupListEntries("BackOfficeUserParameter")
		AddDefaultLookupListEntries("WS_EMailCredentials")
		AddDefaultLookupListEntries("WebserverSettingsLookupLists", New String() _
															 {"EMailCredentials"})
	End Sub

	Private Sub PaymentTypeLookUP_1_30_0469()
		AddDefaultLookupListEntries("PurchaseType")
	End Sub

	Private Sub Productconfig_1_30_473()
		AddDefaultLookupListEntries("KonfigurationsProfile")
	End Sub


	''' <summary>
	''' For all message types with recipient BBk_AUSWI, the nested REPLACE calls rewrite the
	''' description text. For example, "bis zum 50. Kalendertag" becomes "bis zum 50. Werktag".
	''' </summary>
	Private Sub Kmap_Periodendefinition_1_30_481()
		If FieldMap.ContainsKey("Q2804") Then
			ExecLayer.Execute("UPDATE AIFM_MT_MeldungsTypen SET MT_Description = REPLACE(REPLACE(REPLACE(MT_Description, '10. Tag', '10. Werktag'), '20. Tag', '10. Werktag'), '50. Kalendertag', '50. Werktag'), MT_Changed = 1 WHERE MT_Empfaenger = 'BBk_AUSWI'")
		End If
	End Sub

	Private Sub Rechtsträgerkennung_1_30_0484()
		' Fills AD_LEI only on addresses where it is NULL or empty. The value comes from the first
		' mandator row that the subquery returns for MO_AddressID = AD_ID. An address with no
		' mandator gets NULL but is still flagged with AD_Changed = 1.
		If FieldMap.ContainsKey("H0804") AndAlso FieldMap.ContainsKey("B0860") Then
			ExecLayer.Execute("UPDATE Agentur_AD_Adressen SET AD_LEI = (SELECT TOP 1 MO_LegalEntityID FROM Agentur_MO_Mandator WHERE MO_AddressID = AD_ID), AD_Changed = 1 WHERE IsNull(AD_LEI, '') = ''")
		End If

		' Same backfill for AD_GIIN, guarded by its own pair of field IDs, so either column can be
		' filled without the other.
		If FieldMap.ContainsKey("H0814") AndAlso FieldMap.ContainsKey("B0854") Then
			ExecLayer.Execute("UPDATE Agentur_AD_Adressen SET AD_GIIN = (SELECT TOP 1 MO_GIIN FROM Agentur_MO_Mandator WHERE MO_AddressID = AD_ID), AD_Changed = 1 WHERE IsNull(AD_GIIN, '') = ''")
		End If
	End Sub

	Private Sub Rename_BeSearchField_1_30_0485()
		If Not FieldMap.ContainsKey("34500") Then
			Return
		End If

		Dim fd = FieldMap("34500")
		' Returns once the field no longer has the old name, which makes a repeated run do
		' nothing.
		If (fd.RealFieldName <> "PB_BeSearch") Then
			Return
		End If

		' Set before the UPDATE because the @FieldName parameter value is read back from
		' fd.RealFieldName.
		fd.RealFieldName = "PB_SearchAgent"

		ExecLayer.ExecuteWithParameters("UPDATE Config_FL_FieldMap SET FL_FieldName = @FieldName WHERE FL_FieldID = @FieldID",
										New DbParameter() {mdGlobals.DBLayer.NewParameter("FieldID", fd.FieldID),
										mdGlobals.DBLayer.NewParameter("FieldName", fd.RealFieldName)})
	End Sub

	Private Sub Immo_AssetSubType_1_30_0490()
		AddDefaultLookupListEntries("Immo_AssetSubType")
	End Sub

	Private Sub IC_PEP_1_30_0486()
		' All existing DORAFinancialEntity rows are deleted before the defaults are added, so
		' entries added by users in that group are removed as well.
		Dim rows As List(Of clRowData) = DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'DORAFinancialEntity'").ToList()
		DataEngine.DeleteData_Patch(rows.ToArray(), "Patch 1.30.0467")
		AddDefaultLookupListEntries("DORAFinancialEntity")

		' Same delete-then-add sequence for DORAIdentification. DORAActivity and DORAReintegration
		' below are only added to, not cleared.
		rows = DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'DORAIdentification'").ToList()
		DataEngine.DeleteData_Patch(rows.ToArray(), "Patch 1.30.0467")
		AddDefaultLookupListEntries("DORAIdentification")

		AddDefaultLookupListEntries("DORAActivity")
		AddDefaultLookupListEntries("DORAReintegration")

		If FieldMap.ContainsKey("H3500") Then
			FieldMap.Item("H3500").UpdateWithDefaults(ExecLayer)
		End If

		If FieldMap.ContainsKey("H3801") Then
			FieldMap.Item("H3801").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub AddNewLookupAgreementStatus_1_30_0492()
		AddDefaultLookupListEntries("AgreementStatus")
	End Sub


	Private Sub boolean_1_30_0500()
		' Every DORACriticality lookup row is deleted, and then DORABoolean defaults are added.
		' The four fields are reset to their defaults before the type checks.
		Dim rows As List(Of clRowData) = DataEngine.GetRowDataList("SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'DORACriticality'").ToList()
		DataEngine.DeleteData_Patch(rows.ToArray(), "Patch 1.30.0469")
		AddDefaultLookupListEntries("DORABoolean")

		If FieldMap.ContainsKey("M0800") Then
			FieldMap.Item("M0800").UpdateWithDefaults(ExecLayer)
		End If

		If FieldMap.ContainsKey("M0811") Then
			FieldMap.Item("M0811").UpdateWithDefaults(ExecLayer)
		End If

		If FieldMap.ContainsKey("M0807") Then
			FieldMap.Item("M0807").UpdateWithDefaults(ExecLayer)
		End If

		If FieldMap.ContainsKey("L6811") Then
			FieldMap.Item("L6811").UpdateWithDefaults(ExecLayer)
		End If

		' The enBool checks come after the UpdateWithDefaults calls, so they test the field state
		' those calls left behind. Each qualifying field gets its own BeginAlterTables block,
		' which is disposed before the next one starts.
		If (FieldMap.ContainsKey("M0807")) AndAlso (FieldMap.Item("M0807").FieldType = mdFieldmap.enFieldType.enBool) Then
			Using tx = DataEngine.BeginAlterTables()
				tx.ChangeFieldmapField("M0807", "", "", "", "", 1, "", "", "", Nothing, True, Nothing, Nothing)
			End Using
		End If

		If (FieldMap.ContainsKey("M0811")) AndAlso (FieldMap.Item("M0811").FieldType = mdFieldmap.enFieldType.enBool) Then
			Using tx = DataEngine.BeginAlterTables()
				tx.ChangeFieldmapField("M0811", "", "", "", "", 1, "", "", "", Nothing, True, Nothing, Nothing)
			End Using
		End If

		If (FieldMap.ContainsKey("L6811")) AndAlso (FieldMap.Item("L6811").FieldType = mdFieldmap.enFieldType.enBool) Then
			Using tx = DataEngine.BeginAlterTables()
				tx.ChangeFieldmapField("L6811", "", "", "", "", 1, "", "", "", Nothing, True, Nothing, Nothing)
			End Using
		End If

	End Sub


	Private Sub Fieldmap_60930_1_30_0504()
		' Resets field 60930 only while its Parameters string is exactly "proxy,80930"; a field
		' configured any other way is left untouched.
		If FieldMap.ContainsKey("60930") AndAlso FieldMap("60930").Parameters = "proxy,80930" Then
			FieldMap("60930").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Fieldmap_7K500_1_30_0506()
		If FieldMap.ContainsKey("7K500") Then
			FieldMap("7K500").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Q4804_1_30_0505()
		' Every detail row whose message has ML_NationaleBilanz set gets MD_NationaleBilanz = 1;
		' the update needs both Q4804 and Q0198.
		If FieldMap.ContainsKey("Q4804") AndAlso FieldMap.ContainsKey("Q0198") Then

			' SQL Server compares the flag as a number through IsNull; any other engine takes the
			' boolean coalesce form.
			If mdGlobals.DBLayer.SQLServer Then
				ExecLayer.Execute("UPDATE AIFM_MD_MeldungsDetails SET MD_NationaleBilanz = 1, MD_Changed = 1 WHERE MD_MeldungID IN (SELECT ML_ID FROM AIFM_ML_Meldungen WHERE IsNull(ML_NationaleBilanz, 0) = 1)")
			Else
				' Otherwise a type-mismatch is displayed. postgres cannot compare int and boolean
				ExecLayer.Execute("UPDATE AIFM_MD_MeldungsDetails SET MD_NationaleBilanz = 1, MD_Changed = 1 WHERE MD_MeldungID IN (SELECT ML_ID FROM AIFM_ML_Meldungen WHERE coalesce(ML_NationaleBilanz, false) = true)")
			End If
		End If
	End Sub

	Private Sub BankCredentialsLookupList_1_30_0507()
		AddDefaultLookupListEntries("WS_BankCredentials")
	End Sub

	''' <summary>
	''' 613B2 is always added to the fields ignored when cloning, while 61809 is added only if it is
	''' in the field map.
	''' </summary>
	Private Sub CloningAdress_SWIFT_1_30_0508()
		If mdGlobals.FieldMap.ContainsKey("61809") Then
			AddIgnoreFieldForCloning("61809")
		End If
		AddIgnoreFieldForCloning("613B2")
	End Sub


	Private Sub Lookup_Ereignistyp_1_30_0514()
		AddDefaultLookupListEntries("EreignisTyp")
	End Sub

	Private Sub Rename_Unit_1_30_0516()
		' Each listed field is renamed only while its FriendlyName is still "Produkt". Absent or
		' already renamed fields are skipped, and each rename runs in its own alter-tables block.
		Dim FieldIDs() As String = New String() {"60999", "61999", "65999", "66999", "67999", "68999", "6A999", "6B999", "6C999", "6D999", "6G999", "6J999", "6M999", "G2999"}

		For Each FieldID In FieldIDs
			If mdGlobals.FieldMap.ContainsKey(FieldID) AndAlso (mdGlobals.FieldMap(FieldID).FriendlyName = "Produkt") Then
				Using tx = DataEngine.BeginAlterTables()
					tx.ChangeFieldmapField(tx, FieldID, "Buchhaltungsmandant", "", "", "", -1, "", "")
				End Using
			End If
		Next
	End Sub

	Private Sub Patch_AddLookup_Legitimation_1_30_0498()
		AddDefaultLookupListEntries("Legitimation")
	End Sub

	Private Sub WS_Spider_Lookup_1_30_0549()
		AddDefaultLookupListEntries("WS_Spider")
	End Sub

	''' <summary>
	''' Each UPDATE matches the exact old description, e.g. 'MaterialArt' becomes 'Materialart'. A
	''' description already changed to other text is not overwritten.
	''' </summary>
	Private Sub Patch_OptionalRename_1_30_0553()
		ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Desc = 'Schadensfall Priorität', LG_Changed = 1 WHERE LG_Group = 'DamagePriority' AND LG_Desc = 'Schadensfall priorität'")
		ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Desc = 'Materialart', LG_Changed = 1 WHERE LG_Group = 'MaterialKategorie' AND LG_Desc = 'MaterialArt'")
		ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Desc = 'Implementierte Newsletteranbindungen', LG_Changed = 1 WHERE LG_Group = 'Newsletter' AND LG_Desc = 'ImplementierteNewsletteranbindungen'")
	End Sub

	Private Sub Patch_FixTypo_1_30_0555()
		' Matching on the misspelled "uws." means only the untouched default description is
		' corrected.
		ExecLayer.Execute("UPDATE crm_LG_LookupGruppen SET LG_Desc = 'Zugehörigkeit von Ländern zu z.B. EU, EFTA, usw.', LG_Changed = 1 WHERE LG_Group = 'Laenderzugehoerigkeit' AND LG_Desc = 'Zugehörigkeit von Ländern zu z.B. EU, EFTA, uws.'")
	End Sub


	Private Sub Patch_XOnlineAPICustomReports_1_30_0557()
		AddDefaultLookupListEntries("mimevelOnlineAPICustomReports")
		AddDefaultLookupListEntries("mimevelOnlineAPIPrintableReports")
	End Sub

	Private Sub Patch_ServiceArgentinaOptions_1_30_0558()
		AddDefaultLookupListEntries("CareAgreementOptions")
	End Sub

	Private Sub Patch_StatusVorgang_1_30_0562()
		AddDefaultLookupListEntries("StatusVorgang", {"ungueltigeAnfrage"})
	End Sub

	Private Sub Patch_GebProuft_Lookup_1_30_0563()
		AddDefaultLookupListEntries("GeprueftDurch")
	End Sub

	Private Sub Patch_BlacklistCleaner_1_30_0565()
		AddDefaultLookupListEntries("BlacklistDomains")
	End Sub

	Private Sub Patch_frontdeskapiversionsuser_1_30_488()

		' Add default user only if its not existing
		Dim sql = New clSQLQueryNew(xtbl.US.Table)
		' Counts special-type users with this name, and the count is read back as a Boolean by
		' GetBoolFromQuery.
		sql.Fields.Add(New clSQLQueryNew.clGroupFunctionField("98000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
		sql.Where.AddSimplePart("98000", "Frontdesk-Api-Default-User") ' username
		sql.Where.AddSimplePart("98800", clUser.GetUserTypeFromEnum(clUser.enUserType.enUserSpecial)) ' user type

		Dim hasFrontdeskUser As Boolean = DataEngine.GetBoolFromQuery(sql.GetSQL())

		If Not hasFrontdeskUser Then
			' A separate engine and data block, both labelled with the patch name, are used to
			' create and save the user. Both are disposed when the Using blocks end.
			Using patchEngine = mdGlobals.DataEngineFactory("Patch_1.30.0488")
				Using dataBlock = New clDataBlock(patchEngine, New clCache(), "Patch_1.30.0488")
					Dim loadUser = New eAgentur.clUser(dataBlock, "Frontdesk-Api-Default-User", eAgentur.clUser.enUserType.enUserSpecial, True)
					loadUser.Save()

					' The rights row gets a new ID for xtbl.RS.Table based on the database UID
					' setting. It gives the new user the RightPoweruser right with state enAllow,
					' and it is inserted through the outer DataEngine.
					Dim row = clRowData.GetRowForAddNew(dataBlock,
														eAgentur.xtbl.RS.Table,
														mdGlobals.Settings.DBProps.UID.Value)
					row.SetFieldData("99698", "Frontdesk-Api-Default-User")
					row.SetFieldData("99800", "RightPoweruser")
					row.SetFieldData("99801", eAgentur.clRightsManagement.enRightsState.enAllow)

					DataEngine.AddNewData_NoLog({row}, True, "Patch_1.30.0488")
				End Using
			End Using
		End If

	End Sub

	Private Sub Patch_BankCredentialsLookupLists_1_30_0586()
		AddDefaultLookupListEntries("WS_BankCredentials")
	End Sub

	Private Sub Patch_DMSTypLookupLists_1_31_0577()
		AddDefaultLookupListEntries("DMSTyp", {"PaymentFileProtocollPTK", "PaymentFileProtocollHAC"})
	End Sub

	Private Sub Patch_DownloadBankReceiptsLookupLists_1_31_0581()
		AddDefaultLookupListEntries("WS_BankCredentials", {"downloadBankReceipts"})
	End Sub

	Private Sub Patch_MeldungsEmpfaengerBaFin_1_31_0583()
		AddDefaultLookupListEntries("MeldungsEmpfaenger",
									{
										"BaFin_InfoReg"
						 })
	End Sub

	Private Sub Patch_Fonds_MD_FeederFundEinlagezahl_1_31_0584()
		If FieldMap.ContainsKey("L0831") AndAlso FieldMap("L0831").FriendlyName = "Einlagezahl" Then
			FieldMap("L0831").UpdateWithDefaults(ExecLayer)
		End If
	End Sub

	Private Sub Patch_Immo_Status_1_31_0587()
		' only remove the values introduced in err
		ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 99 WHERE LL_Group = 'Immo_Status' AND LL_Key = '-' AND LL_Caption = '-' AND LL_Sort = 6")

		AddDefaultLookupListEntries("Immo_Status")
	End Sub

	Private Sub Patch_Immo_LeaseratetypeCategory_1_31_0589()
		' remove wrongly added entries
		ExecLayer.Execute("UPDATE crm_LL_LookupListen SET LL_Changed = 1, LL_Sort = 99 WHERE LL_Group = 'Immo_LeaseratetypeCategory' AND LL_Key = 'other' AND LL_Caption = 'Sonstiges' AND LL_Sort = 5")

		AddDefaultLookupListEntries("Immo_LeaseratetypeCategory")
	End Sub

	Private Sub Patch_InvvGroupLookups_1_31_0590()
		AddDefaultLookupListEntries("InvvArtRuecknahme")
		AddDefaultLookupListEntries("InvvGeogrFokus")
		AddDefaultLookupListEntries("InvvRentenFokus")
		AddDefaultLookupListEntries("InvvImmoFokus")
		AddDefaultLookupListEntries("InvvESGTyp")
		AddDefaultLookupListEntries("InvvVermPos")
		AddDefaultLookupListEntries("InvvKrypto")
		AddDefaultLookupListEntries("InvvRentenFokus")
	End Sub

	Private Sub Patch_Immo_Equipment_1_31_0595()
		AddDefaultLookupListEntries("Immo_Equipment")
	End Sub

	Private Sub Patch_Immo_StakeholderType_1_31_0596()
		AddDefaultLookupListEntries("Immo_StakeholderType")

		' After the Immo_StakeholderType defaults are added, field 11801 is bound to that lookup
		' through the parameter string "Lookup,Immo_StakeholderType".
		If mdGlobals.FieldMap.ContainsKey("11801") Then
			Using tx = DataEngine.BeginAlterTables()
				tx.ChangeFieldmapField("11801", "", "", "", "", -1, "", "",
														"Lookup,Immo_StakeholderType", Nothing, True, Nothing, Nothing)
			End Using
		End If

	End Sub

	Private Sub Patch_Immo_TenderStatus_1_31_0605()
		AddDefaultLookupListEntries("Immo_TenderStatus")

		' Same binding for field S7801 with the Immo_TenderStatus lookup, done after its defaults
		' are added.
		If mdGlobals.FieldMap.ContainsKey("S7801") Then
			Using tx = DataEngine.BeginAlterTables()
				tx.ChangeFieldmapField("S7801", "", "", "", "", -1, "", "",
														"Lookup,Immo_TenderStatus", Nothing, True, Nothing, Nothing)
			End Using
		End If
	End Sub

	Private Sub Patch_Immo_TransactionStatus_1_31_0606()
		AddDefaultLookupListEntries("Immo_TransactionStatus")
	End Sub

	Private Sub Patch_AddLookupsListForCapExEvaluation_1_31_0593()
		AddDefaultLookupListEntries("Immo_CapExEvaluation_BudgetType")
		AddDefaultLookupListEntries("Immo_CapExEvaluation_CostType")
	End Sub

#End Region

End Class
