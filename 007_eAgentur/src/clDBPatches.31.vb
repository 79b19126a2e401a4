' Holds one-off database and settings migration steps as methods of the nested pa class, alongside
' small Boolean functions that test whether a table, field, database backend or settings state is
' present. Data steps open an engine from DataEngineFactory under a patch tag, often with a
' clDataBlock over a fresh clCache. They then read rows with SQL and either add cloned rows in
' bulk or save rows one at a time. Most row steps first check whether the target already exists,
' so a repeated run skips or fills in rather than duplicating. Settings steps edit
' Settings.DBProps values in place. The steps that merge into existing rows record any mismatch
' across all rows and show a single hint after the engine is disposed.
Partial Public Class clDBPatches

    Partial Friend NotInheritable Class pa

        ''' <summary>
        ''' Copies report translation rows to new keys that carry a 90001 segment, then makes sure
        ''' 90001 is part of the translation field settings. The settings update runs after the
        ''' engine is disposed, and it runs even when no row was copied.
        ''' </summary>
        Friend Sub CopyReportTranslationsTo90001()
            Dim list = New List(Of clRowData)()
            ' In LIKE, each underscore matches exactly one character, so only IDs of the form
            ' report|<nine characters>/... are read. The NOT LIKE excludes rows that already carry
            ' the 90001 segment. NOT EXISTS skips a source row when the same language and owner
            ' already have a row whose ID starts with the report prefix followed by |90001/.
            ' Together these make a rerun add nothing new.
            Dim whereClause = "SELECT * 
												FROM Agentur_IN_Internationalisierung
												WHERE IN_ID LIKE 'report|_________/%' AND IN_ID NOT LIKE 'report|%|90001/%'
													AND NOT EXISTS (SELECT 1 FROM Agentur_IN_Internationalisierung innerIN
																	WHERE innerIN.IN_ID LIKE SubString(Agentur_IN_Internationalisierung.IN_ID, 0, 17) + '|90001/%'
																		AND innerIN.IN_Language = Agentur_IN_Internationalisierung.IN_Language
																		AND innerIN.IN_Owner = Agentur_IN_Internationalisierung.IN_Owner)"
            Using dataEngine = DataEngineFactory("DBPatch_1.26.0301")
                Dim rows = dataEngine.GetRowDataList(whereClause, Nothing, True, True)
                For Each row In rows
                    Dim ID = row.Identifier.Key
                    ' Drops everything from the last slash on and then appends the new segment.
                    ' For example, key report|ABCDEFGHI/x with field 46100 holding de becomes
                    ' report|ABCDEFGHI|90001/de.
                    ID = ID.Substring(0, ID.LastIndexOf("/"c))
                    ID &= "|90001/" & row.FieldData("46100", Nothing).ValueString
                    ' CloneForAddNew gives the copy the new key, and the source row itself stays
                    ' in the table.
                    Dim newrow = row.CloneForAddNew(ID)
                    list.Add(newrow)
                Next

                ' The bulk add is skipped entirely when the query returned no rows.
                If list.Count > 0 Then
                    dataEngine.AddNewData_NoLog(list.ToArray(), True, "Patch_1.26.0303", Nothing)
                End If
            End Using

            Dim newFields = New List(Of String)
            Dim newFieldAdded = False
            Dim add90001 = "90001"
            ' add 900 fields in Fields for translation
            For Each value In Settings.DBProps.FieldsForTranslation
                If value.StartsWith("90") Then
                    ' This flag is set for any entry starting with 90, including one that already
                    ' contains 90001. That stops 90001 from being appended a second time as its
                    ' own entry.
                    newFieldAdded = True
                    Dim fields = New List(Of String)(value.Split(","))
                    If Not fields.Contains(add90001) Then
                        fields.Insert(0, add90001)
                        value = String.Join(",", fields)
                    End If
                End If
                newFields.Add(value)
            Next
            ' When no entry starts with 90, 90001 is added as a separate entry at the end. For
            ' example, {"10,20"} becomes {"10,20", "90001"}.
            If Not newFieldAdded Then
                newFields.Add(add90001)
            End If
            Settings.DBProps.FieldsForTranslation = newFields.ToArray
        End Sub

        ''' <summary>
        ''' Renames RM_UmsetzungEnde to RM_ValidFrom in the risk measures table. The next method
        ''' renames the companion column RM_UmsetzungPlan in the same table.
        ''' </summary>
        Friend Sub RenameRiskMeasureUmsetzungEnde()
            ''DB Patch = TOR13096
            DBLayer.RenameDbColumn("AIFM_RM_RisikoMassnahmen", "RM_UmsetzungEnde", "RM_ValidFrom")
        End Sub

        Friend Sub RenameRiskMeasureUmsetzungPlan()
            ''DB Patch = TOR13096
            DBLayer.RenameDbColumn("AIFM_RM_RisikoMassnahmen", "RM_UmsetzungPlan", "RM_ValidUntil")
        End Sub

        ''' <summary>
        ''' Runs two stored SQL scripts by name through one engine, in the order shown, passing
        ''' False to both.
        ''' </summary>
        Friend Sub RecreateRiskViews()
            Using dataEngine = DataEngineFactory("Patch_1.26.0312")
                dataEngine.ExecuteStoredSQL("View_RI_Risiko", False)
                dataEngine.ExecuteStoredSQL("GetViewRiskByDate", False)
            End Using
        End Sub

        ''' <summary>
        ''' AndAlso short-circuits, so DBLayer.SQLServer() is not called when table S0 is absent
        ''' from the table map. The result is True only when both conditions hold.
        ''' </summary>
        Friend Function HasTableS0OnSqlServer() As Boolean
            Return mdGlobals.TableMap.ContainsKey("S0") AndAlso DBLayer.SQLServer()
        End Function

        ''' <summary>
        ''' Same pattern as the table check above, applied to field A0811 in the field map.
        ''' </summary>
        Friend Function HasFieldA0811OnSqlServer() As Boolean
            Return mdGlobals.FieldMap.ContainsKey("A0811") AndAlso DBLayer.SQLServer()
        End Function

        ''' <summary>
        ''' Sets the archive path setting to Nothing rather than to an empty string.
        ''' </summary>
        Friend Sub ClearArchivePathElo()

            Settings.DBProps.ArchivePathElo.Value = Nothing

        End Sub

        Friend Function IsArchiveStorageNotElo() As Boolean
            ' DBSettingsReady is tested first, so DefaultArchiveStorage is read only once the
            ' settings are available. While they are not ready, the function returns False.
            Return Settings.DBSettingsReady AndAlso Settings.DBProps.DefaultArchiveStorage.Value <> "ELO"
        End Function

        ''' <summary>
        ''' Renames up to three records in the xtbl.CF table to new IDs through
        ''' clDataEngine.ChangeRecordID, using one data block for all of them.
        ''' </summary>
        Friend Sub RenameControllingRecords()
            Using dataEngine = DataEngineFactory("Patch_1.28.0379")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.28.0379")
                    '' aus: 20230410_Entwicklungsliste 6968
                    Dim tables = New Dictionary(Of String, String) From {
                        {"Main_Plan", "Main_Controlling"},
                        {"Main_Risiken", "Main_Risk"},
                        {"Main_Mandator_Timeseries", "Main_Controlling"}
                    }
                    ' Two old IDs, Main_Plan and Main_Mandator_Timeseries, both map to
                    ' Main_Controlling. Because the absence of the new ID is checked on every
                    ' iteration, a target that already exists is never overwritten.
                    For Each table In tables
                        Dim identifier = New clRowIdentifier(table.Key, xtbl.CF.Table)
                        Dim newIdentifier = New clRowIdentifier(table.Value, xtbl.CF.Table)
                        ' A record is renamed only when the old ID exists and the new ID does not.
                        ' A rerun after a successful rename therefore does nothing.
                        If dataEngine.CheckIDExists(identifier) AndAlso Not dataEngine.CheckIDExists(newIdentifier) Then
                            clDataEngine.ChangeRecordID(dataBlock, dataBlock.QueryRow(identifier, False), newIdentifier, Nothing)
                        End If
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Creates one new address row in xtbl.AD for every xtbl.AF row whose 236B0 field is empty
        ''' or null, then links that row back through 236B0.
        ''' </summary>
        Friend Sub CreateDistributorAddresses()
            Using dataEngine = DataEngineFactory("Patch_1.28.0392")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.28.0392")
                    Dim sqlQuery = New clSQLQueryNew(xtbl.AF.Table, enSqlFlags.None)
                    ' Rows that already hold a link in 236B0 are filtered out here. A rerun
                    ' therefore creates no second address for them.
                    sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("236B0"))
                    For Each AFdata In dataEngine.GetRowDataList(sqlQuery.GetSQL(), Nothing, True, True)
                        Dim ADdata = dataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
                        ' Fixed defaults are set on every new address row: B0892 is 63 and B0891
                        ' is the company address type.
                        ADdata.SetFieldData("B0892", 63, False)
                        ADdata.SetFieldData("B0891", clAddress.enAddressType.enCompany, False)

                        ' In DistributorAddressFieldMapping, the key names the target address
                        ' field and the value names the source field. A pair is copied only when
                        ' the source field is in the global field map and present in the row.
                        For Each field In DistributorAddressFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(field.Value) AndAlso AFdata.ContainsField(field.Value) Then
                                ADdata.SetFieldData(New clRowData.clFieldData(field.Key, AFdata.FieldData(field.Value, Nothing).Value))
                            End If
                        Next
                        ' The search name is computed only after the mapped fields are copied,
                        ' because GetSuchname receives the filled address row.
                        ADdata.SetFieldData("B0890", clAddress.GetSuchname(dataBlock, ADdata), False)
                        ' The address row is saved before its key is written into 236B0, so the
                        ' link points to a stored row.
                        ADdata.Save(dataBlock, Nothing, "Patch_1.28.0392")
                        AFdata.SetFieldData("236B0", ADdata.Key, False)
                        AFdata.Save(dataBlock, Nothing, "Patch_1.28.0392")
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' For every xtbl.PR row, finds the address row linked in 216B0 or creates a new one, fills
        ''' in its empty fields from the product, and stores the link again.
        ''' </summary>
        Friend Sub CreateProductAddresses()
            ' This flag collects mismatches across all rows so that the hint is shown at most
            ' once, after the loop finishes.
            Dim warningDisplayed = False
            Using dataEngine = DataEngineFactory("Patch_1.28.0393")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.28.0393")
                    Dim sqlQuery = New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                    For Each ACdata In dataEngine.GetRowDataList(sqlQuery.GetSQL(), Nothing, True, True)
                        Dim ADData As clRowData = Nothing
                        Dim referenceFieldData = ACdata.FieldData("216B0", Nothing)
                        If Not referenceFieldData.Empty Then
                            referenceFieldData = ACdata.FieldData("216B0", Nothing)
                            Dim adId = New clRowIdentifier(referenceFieldData.ValueString, xtbl.AD.Table)
                            ' A link whose target ID no longer exists is treated like an empty
                            ' link, and a new address row is created instead.
                            If dataEngine.CheckIDExists(adId) Then
                                ADData = dataBlock.QueryRow(adId, False)
                            End If
                        End If

                        If ADData Is Nothing Then
                            ADData = dataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
                        End If
                        ' On a reused address row, B0892 and B0891 are set only when they are
                        ' empty, so existing values are kept.
                        referenceFieldData = ADData.FieldData("B0892", Nothing)
                        If referenceFieldData.Empty Then
                            ADData.SetFieldData("B0892", 63, False)
                        End If
                        referenceFieldData = ADData.FieldData("B0891", Nothing)
                        If referenceFieldData.Empty Then
                            ADData.SetFieldData("B0891", clAddress.enAddressType.enCompany, False)
                        End If

                        For Each field In ProductAddressFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(field.Value) AndAlso ACdata.ContainsField(field.Value) Then
                                referenceFieldData = ADData.FieldData(field.Key, Nothing)
                                ' Mapped values are written only into empty target fields and
                                ' never overwrite existing ones. When a filled target differs from
                                ' the source as a string, the flag is raised and the existing
                                ' value stays.
                                If referenceFieldData.Empty Then
                                    ADData.SetFieldData(New clRowData.clFieldData(field.Key, ACdata.FieldData(field.Value, Nothing).Value))
                                ElseIf referenceFieldData.ValueString <> ACdata.FieldData(field.Value, Nothing).ValueString Then
                                    warningDisplayed = True
                                End If
                            End If
                        Next

                        ADData.SetFieldData("B0890", clAddress.GetSuchname(dataBlock, ADData), False)
                        ADData.Save(dataBlock, Nothing, "Patch_1.28.0393")
                        ' 216B0 is written on every row. For a reused address row it receives the
                        ' same key again, and for a new one it receives the new key.
                        ACdata.SetFieldData("216B0", ADData.Key, False)
                        ACdata.Save(dataBlock, Nothing, "Patch_1.28.0393")
                    Next
                End Using
            End Using
            ' The hint is shown after both Using blocks have ended, so the engine and data block
            ' are already disposed by then.
            If warningDisplayed Then
                '' aus: 20230414_Entwicklungsliste 6982/3696
                ShowHint(_T("Die Adresse enthält Inhalt im Feld der Wasserkennziffer. Dieses mappt seit Version 1.23.0312 in das pro. " &
                            "Daher besorgen Sie bitte vor dem Umstieg in die neue Version die Produktadress- und Produkt-Stammdaten " &
                            "für den Kunden um Ausgangsvergleiche zu sichern.", Nothing))
            End If
        End Sub

        Friend Sub DeleteImmoRegionLookup()
            Dim dsSql = "SELECT * FROM crm_LL_LookupListen WHERE LL_Group = 'Immo_Region' AND ((LL_Key = 'N' AND LL_Sort = 1) OR (LL_Key = 'S' AND LL_Sort = 2) OR (LL_Key = 'E' AND LL_Sort = 3) OR (LL_Key = 'W' AND LL_Sort = 4))"
            Using dataEngine = DataEngineFactory("DBPatch_1.28.0401")
                Dim dr = dataEngine.GetRowDataFromQuery(dsSql, Nothing)
                If dr IsNot Nothing Then
                    Using dataBlock = New clDataBlock(dataEngine, New clCache(), "DBPatch_1.28.0401")
                        dr.Delete(dataBlock)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Follows the same steps as the product address migration, but for xtbl.GS rows, with
        ''' 2A6B0 as the link field and IssuerAddressFieldMapping as the field pairs.
        ''' </summary>
        Friend Sub CreateIssuerAddresses()
            Dim warningDisplayed = False
            Using dataEngine = DataEngineFactory("Patch_1.28.0403")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.28.0403")
                    Dim sqlQuery = New clSQLQueryNew(xtbl.GS.Table, enSqlFlags.None)
                    For Each ACdata In dataEngine.GetRowDataList(sqlQuery.GetSQL(), Nothing, True, True)
                        Dim ADData As clRowData = Nothing
                        Dim referenceFieldData = ACdata.FieldData("2A6B0", Nothing)
                        ' An empty 2A6B0, or a link to an address ID that does not exist, both
                        ' lead to a new autocounter address row.
                        If Not referenceFieldData.Empty Then
                            referenceFieldData = ACdata.FieldData("2A6B0", Nothing)
                            Dim adId = New clRowIdentifier(referenceFieldData.ValueString, xtbl.AD.Table)
                            If dataEngine.CheckIDExists(adId) Then
                                ADData = dataBlock.QueryRow(adId, False)
                            End If
                        End If

                        If ADData Is Nothing Then
                            ADData = dataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
                        End If
                        referenceFieldData = ADData.FieldData("B0892", Nothing)
                        If referenceFieldData.Empty Then
                            ADData.SetFieldData("B0892", 63, False)
                        End If
                        referenceFieldData = ADData.FieldData("B0891", Nothing)
                        If referenceFieldData.Empty Then
                            ADData.SetFieldData("B0891", clAddress.enAddressType.enCompany, False)
                        End If

                        For Each field In IssuerAddressFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(field.Value) AndAlso ACdata.ContainsField(field.Value) Then
                                referenceFieldData = ADData.FieldData(field.Key, Nothing)
                                If referenceFieldData.Empty Then
                                    ' Only empty address fields are filled. A differing value that
                                    ' is already present is kept and raises the flag.
                                    ADData.SetFieldData(New clRowData.clFieldData(field.Key, ACdata.FieldData(field.Value, Nothing).Value))
                                ElseIf referenceFieldData.ValueString <> ACdata.FieldData(field.Value, Nothing).ValueString Then
                                    warningDisplayed = True
                                End If
                            End If
                        Next

                        ADData.SetFieldData("B0890", clAddress.GetSuchname(dataBlock, ADData), False)
                        ADData.Save(dataBlock, Nothing, "Patch_1.28.0403")
                        ' The link field is rewritten with the key of the saved address row,
                        ' whether that row was reused or new.
                        ACdata.SetFieldData("2A6B0", ADData.Key, False)
                        ACdata.Save(dataBlock, Nothing, "Patch_1.28.0403")
                    Next
                End Using
            End Using
            If warningDisplayed Then
                '' aus: 20230414_Entwicklungsliste 6982/3696
                ShowHint(_T("Die Adresse enthält Inhalt im Feld der Wasserkennziffer. Dieses mappt seit Version 1.23.0312 in das pro. " &
                            "Daher besorgen Sie bitte vor dem Umstieg in die neue Version die Produktadress- und Produkt-Stammdaten " &
                            "für den Kunden um Ausgangsvergleiche zu sichern.", Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Repeats the product address merge but restricts it to mapping pairs whose source field
        ''' is one of four listed fields. This fills those fields on addresses that a previous run
        ''' already linked.
        ''' </summary>
        Friend Sub UpdateProductAddressSelectedFields()
            Dim warningDisplayed = False
            Using dataEngine = DataEngineFactory("Patch_1.28.0404")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.28.0404")
                    Dim sqlQuery = New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                    For Each ACdata In dataEngine.GetRowDataList(sqlQuery.GetSQL(), Nothing, True, True)
                        Dim ADData As clRowData = Nothing
                        Dim referenceFieldData = ACdata.FieldData("216B0", Nothing)
                        If Not referenceFieldData.Empty Then
                            referenceFieldData = ACdata.FieldData("216B0", Nothing)
                            Dim adId = New clRowIdentifier(referenceFieldData.ValueString, xtbl.AD.Table)
                            If dataEngine.CheckIDExists(adId) Then
                                ADData = dataBlock.QueryRow(adId, False)
                            End If
                        End If

                        If ADData Is Nothing Then
                            ADData = dataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
                        End If
                        referenceFieldData = ADData.FieldData("B0892", Nothing)
                        If referenceFieldData.Empty Then
                            ADData.SetFieldData("B0892", 63, False)
                        End If
                        referenceFieldData = ADData.FieldData("B0891", Nothing)
                        If referenceFieldData.Empty Then
                            ADData.SetFieldData("B0891", clAddress.enAddressType.enCompany, False)
                        End If

                        For Each field In ProductAddressFieldMapping
                            ' IsAnyOf limits the pairs by their source field name. For example, a
                            ' pair whose source is 21879 is processed, while every pair with an
                            ' unlisted source is skipped even if the row contains that field.
                            If mdGlobals.FieldMap.ContainsKey(field.Value) AndAlso field.Value.IsAnyOf({"21879", "21878", "21860", "21895"}) AndAlso ACdata.ContainsField(field.Value) Then
                                referenceFieldData = ADData.FieldData(field.Key, Nothing)
                                If referenceFieldData.Empty Then
                                    ADData.SetFieldData(New clRowData.clFieldData(field.Key, ACdata.FieldData(field.Value, Nothing).Value))
                                ElseIf referenceFieldData.ValueString <> ACdata.FieldData(field.Value, Nothing).ValueString Then
                                    warningDisplayed = True
                                End If
                            End If
                        Next

                        ADData.SetFieldData("B0890", clAddress.GetSuchname(dataBlock, ADData), False)
                        ADData.Save(dataBlock, Nothing, "Patch_1.28.0404")
                        ACdata.SetFieldData("216B0", ADData.Key, False)
                        ACdata.Save(dataBlock, Nothing, "Patch_1.28.0404")
                    Next
                End Using
            End Using
            If warningDisplayed Then
                '' aus: 20230501 Diskussion Versand und Auftragung
                ShowHint(_T("Die Adresse enthält Inhalt im Feld der Wasserkennziffer. Dieses mappt seit Version 1.23.0312 in das pro. " &
                            "Daher besorgen Sie bitte vor dem Umstieg in die neue Version die Produktadress- und Produkt-Stammdaten " &
                            "für den Kunden um Ausgangsvergleiche zu sichern.", Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when field 21412 is a key in the global field map.
        ''' </summary>
        Friend Function HasField21412() As Boolean
            Return mdGlobals.FieldMap.ContainsKey("21412")
        End Function

        ''' <summary>
        ''' For every row read from xtbl.AF, loads or prepares an xtbl.MN row with the same key,
        ''' fills in its empty mapped fields, and saves it.
        ''' </summary>
        Friend Sub CreateDistributorAccountingRows()
            Dim warningDisplayed = False
            Using dataEngine = DataEngineFactory("Patch_1.29.0430")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.29.0430")
                    Dim sqlQuery = New clSQLQueryNew(xtbl.AF.Table, enSqlFlags.None)
                    For Each MNdata In dataEngine.GetRowDataList(sqlQuery.GetSQL(), Nothing, True, True)
                        Dim BBdata As clRowData = Nothing
                        ' The target row uses the source row's key, so each source row has at most
                        ' one matching target row.
                        Dim identifier = New clRowIdentifier(MNdata.Key, xtbl.MN.Table)
                        If dataEngine.CheckIDExists(identifier) Then
                            BBdata = dataBlock.QueryRow(identifier, False)
                        End If

                        If BBdata Is Nothing Then
                            ' When no target row exists, a new row with that key is marked as
                            ' prepared for adding, so Save inserts it rather than updating it.
                            BBdata = New clRowData(New clRowIdentifier(MNdata.Key, xtbl.MN.Table))
                            BBdata.Status = clRowData.enRowStatus.enPreparedForAdding
                        End If

                        For Each field In DistributorAccountingFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(field.Value) AndAlso MNdata.ContainsField(field.Value) Then
                                ' Existing values in the target are never overwritten. A differing
                                ' value only raises the flag that leads to the hint after the
                                ' loop.
                                If BBdata.FieldData(field.Key, Nothing).Empty Then
                                    BBdata.SetFieldData(New clRowData.clFieldData(field.Key, MNdata.FieldData(field.Value, Nothing).Value))
                                ElseIf BBdata.FieldData(field.Key, Nothing).ValueString <> MNdata.FieldData(field.Value, Nothing).ValueString Then
                                    warningDisplayed = True
                                End If
                            End If
                        Next

                        ' No link field is written back to the source row, because the shared key
                        ' already connects the two rows.
                        BBdata.Save(dataBlock, Nothing, "Patch_1.29.0430")

                    Next
                End Using
            End Using
            If warningDisplayed Then
                '' aus: 20230501 Diskussion Versand und Auftragung
                ShowHint(_T("Das Rechnungsdatum eines Produktes, fügt bei Buchungen das Historiendatum in die Nummernkreisen ein, " &
                    "wodurch die Nummernkreise manuell zurückgesetzt werden müssen.", Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Follows the same load-or-prepare merge as the step above, but reads xtbl.PR rows and
        ''' uses ProductAccountingFieldMapping.
        ''' </summary>
        Friend Sub CreateProductAccountingRows()
            Dim warningDisplayed = False
            Using dataEngine = DataEngineFactory("Patch_1.29.0431")
                Using dataBlock = New clDataBlock(dataEngine, New clCache(), "Patch_1.29.0431")
                    Dim sqlQuery = New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                    For Each MNdata In dataEngine.GetRowDataList(sqlQuery.GetSQL(), Nothing, True, True)
                        Dim BBdata As clRowData = Nothing
                        Dim identifier = New clRowIdentifier(MNdata.Key, xtbl.MN.Table)
                        If dataEngine.CheckIDExists(identifier) Then
                            BBdata = dataBlock.QueryRow(identifier, False)
                        End If

                        If BBdata Is Nothing Then
                            ' A missing target row is created with the product row's key and saved
                            ' as a new row.
                            BBdata = New clRowData(New clRowIdentifier(MNdata.Key, xtbl.MN.Table))
                            BBdata.Status = clRowData.enRowStatus.enPreparedForAdding
                        End If

                        For Each field In ProductAccountingFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(field.Value) AndAlso MNdata.ContainsField(field.Value) Then
                                If BBdata.FieldData(field.Key, Nothing).Empty Then
                                    BBdata.SetFieldData(New clRowData.clFieldData(field.Key, MNdata.FieldData(field.Value, Nothing).Value))
                                ElseIf BBdata.FieldData(field.Key, Nothing).ValueString <> MNdata.FieldData(field.Value, Nothing).ValueString Then
                                    warningDisplayed = True
                                End If
                            End If
                        Next

                        BBdata.Save(dataBlock, Nothing, "Patch_1.29.0431")

                    Next
                End Using
            End Using
            If warningDisplayed Then
                '' aus: 20230501 Diskussion Versand und Auftragung
                ShowHint(_T("Das Rechnungsdatum eines Produktes, fügt bei Buchungen das Historiendatum in die Nummernkreisen ein, " &
                    "wodurch die Nummernkreise manuell zurückgesetzt werden müssen.", Nothing))
            End If
        End Sub

        ''' <summary>
        ''' Moves translations keyed under cms|config|documents| to keys of the form
        ''' cmskey|&lt;name&gt;/&lt;language&gt;. It adds the copies first and then deletes the
        ''' originals, using the same patch tag for both steps.
        ''' </summary>
        Friend Sub MoveCmsDocumentTranslations()
            Dim DBPatch = "Patch_1.29.0430"
            Dim insertItems = New List(Of clRowData)
            Dim deleteItems = New List(Of clRowData)
            Using dataEngine = DataEngineFactory(DBPatch)
                Dim sql As String

                ' The two SQL texts do the same work in different dialects. SQL Server uses +, LEN
                ' and CharIndex over REVERSE, while the other branch uses ||, length and
                ' split_part.
                If DBLayer.SQLServer() Then
                    ' The prefix cms|config|documents| is 21 characters long, so the name starts
                    ' at position 22. The final slash and the segment after it are cut off. For
                    ' example, the 27-character ID cms|config|documents|abc/de gives length 27 -
                    ' 22 - 2 = 3, which is abc, and with language de it becomes cmskey|abc/de.
                    sql = "SELECT * 
FROM (
	SELECT NameNeu =  N'cmskey|' + Name + N'/' + IN_Language, *
	FROM (
		SELECT Name = SubString(IN_ID, 22, len(IN_ID) - 22 - LEN(RIGHT(IN_ID, CharIndex('/', REVERSE(IN_ID)) - 1) )), *
		FROM Agentur_IN_Internationalisierung
		WHERE IN_ID LIKE 'cms|config|documents|%/%'
	) data
) data2
WHERE NOT EXISTS (
		SELECT 1 
		FROM Agentur_IN_Internationalisierung innerIN
		WHERE innerIN.IN_ID = data2.NameNeu
			AND data2.IN_Language = innerIN.IN_Language
			AND data2.IN_Owner = innerIN.IN_Owner)"
                Else
                    sql = "SELECT * 
FROM (
	SELECT N'cmskey|' || Name || '/' || IN_Language AS NameNeu, *
	FROM (
		select substring(in_id FROM 22 FOR length(in_id) - 22 - length(split_part(in_id, '/', -1))) AS name, *
		FROM Agentur_IN_Internationalisierung
		WHERE IN_ID LIKE 'cms|config|documents|%/%'
	) data
) data2
WHERE NOT EXISTS (
		SELECT 1 
		FROM Agentur_IN_Internationalisierung AS innerIN 
		WHERE innerIN.IN_ID = data2.NameNeu
			AND data2.IN_Language = innerIN.IN_Language
			AND data2.IN_Owner = innerIN.IN_Owner);"
                End If

                For Each data As DataRow In dataEngine.GetDataTableFromQuery(sql, True, Nothing, -1).Rows
                    Dim rowdata = New clRowData("46", data)
                    ' The new key comes from the computed NameNeu column, while the cloned row
                    ' keeps the other column values of the source row.
                    Dim newData = rowdata.CloneForAddNew(MakeText(data("NameNeu")))
                    insertItems.Add(newData)
                    deleteItems.Add(rowdata)
                Next

                If insertItems.Count > 0 Then
                    ' Inserts run before deletes, so an exception while adding leaves the original
                    ' rows in place.
                    dataEngine.AddNewData_NoLog(insertItems.ToArray, True, DBPatch, Nothing)
                End If

                If deleteItems.Count > 0 Then
                    dataEngine.DeleteData_Patch(deleteItems.ToArray, DBPatch)
                End If

            End Using
        End Sub

        Friend Sub FixActivationCodeExcludeChars()
            If Settings.DBProps.ActivationCodeExcludeChars.StringValue = "li1O0" Then
                Settings.DBProps.ActivationCodeExcludeChars.StringValue = "liI1O0"
            End If
        End Sub

        ''' <summary>
        ''' Die Tabelle 24 Dashboard soll immer als Master synchronisiert werden
        ''' </summary>
        Friend Sub EnsureDashboardMasterTable()
            ' The export, import and master lists are joined into one comma list, so a listing in
            ' any of the three counts. Empty items from the joining are dropped, and each item is
            ' trimmed before comparison.
            Dim all = Settings.DBProps.ExportTables.Value & "," & Settings.DBProps.ImportTables.Value & "," & Settings.DBProps.MasterTables.Value
            Dim exist = False
            For Each value In all.Split(","c, StringSplitOptions.RemoveEmptyEntries)
                If "24".Equals(value.Trim()) Then
                    exist = True
                End If
            Next
            ' The value is appended with a leading comma and space. For example, 10,12 becomes
            ' 10,12, 24, and the trimming above still recognises 24 on a later run.
            If Not exist Then
                Settings.DBProps.MasterTables.Value &= ", 24"
            End If
        End Sub

        Friend Sub ActivateDeviceManagement()
            ' Parses the stored XML, sets one login flag, and writes the whole serialized object
            ' back into the same setting.
            Dim onlineAPIConfiguration = clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.Value)
            onlineAPIConfiguration.LoginSettings.DeviceManagementActive = True
            Settings.DBProps.MimevelOnlineAPIConfiguration.Value = clMimevelOnlineAPIConfiguration.ToXML(onlineAPIConfiguration)
        End Sub

        Friend Sub SetConfirmationMailTokenLifespan()
            Dim onlineAPIConfiguration = clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.Value)
            ' Overwrites the confirmation mail token lifespan unconditionally, replacing any value
            ' already configured.
            onlineAPIConfiguration.LoginTokens.TokenLifespanConfirmationMail = 600  '10 minuten
            Settings.DBProps.MimevelOnlineAPIConfiguration.Value = clMimevelOnlineAPIConfiguration.ToXML(onlineAPIConfiguration)
        End Sub

        ''' <summary>
        ''' Buchstabierfehler in 1.29.0416 Patch
        ''' </summary>
        Friend Sub FixDebugFlagSpelling()
            ' String.Replace changes every occurrence of the old flag name and leaves the string
            ' unchanged when that name is absent. Running this step twice therefore does no harm.
            Settings.DBProps.DebugFlags.StringValue = Settings.DBProps.DebugFlags.StringValue.Replace("DISABLE_119010_FINANCE_PRO_ZALBETRA_ID_UPDATE", "DISABLE_119010_FINANCE_PRO_MIMEVEL_ID_UPDATE")
        End Sub

    End Class

End Class
