' Keeps the stored configuration hash and path columns in step with data changes: each changed row
' is traced to the configuration element or row set it belongs to, and that element is saved with
' a file name and hash. Run receives the change event. For single-row element tables on insert or
' update, it writes hash and path straight into oSQL; for other change types, it hands the
' resulting row to CreateConfigInfo. CreateConfigInfo dispatches by table ID, or by membership in
' ElementConfigTables and RowSetConfigTables, to the Create... routines. These re-query the full
' element or row set and finish in a SetConfigElement overload, which resets owners and saves
' through AddRowToSaveBulk and SaveApplyConfig. Under a bulk-logging transaction, row-set changes
' are only recorded and are later regenerated per owner and table by UpateConfigHashesBulk.
Imports eAgentur.xtbl

Public Class clDataChangeEvent_ConfigHash
    Inherits clDataChangeEventMgr.clMessage

    ''' <summary>
    ''' Every path returns Nothing, including the one through CreateConfigInfo, which itself returns
    ''' Nothing in all cases.
    ''' </summary>
    Public Overrides Function Run(oDataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object

        ' Any message carrying the After flag is ignored; all work, including adding fields to
        ' oSQL, happens on the other notification of the change.
        If lType And clDataChangeEventMgr.enChangeEventMessageType.After Then Return Nothing

        Dim oRow As clRowData
        ' oRow shows the row as it will be after the change. On insert it is a clone of the new
        ' row, and on delete it is the old row. On update it is a clone of the old row with every
        ' field of oDiffRow laid over it: old A=1, B=2 with diff B=5 gives A=1, B=5.
        If lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew Then
            oRow = oRowNew.Clone
        ElseIf lType And clDataChangeEventMgr.enChangeEventMessageType.Delete Then
            oRow = oRowOld
        Else
            oRow = oRowOld.Clone

            For Each oField In oDiffRow.ToFieldDataArray
                oRow.SetFieldData(oField)
            Next
        End If

        ' When the change itself comes from applying configuration, each Return below ends the
        ' whole handling of the message. Work goes on only for an unignored, unversioned row of a
        ' table having both the path and the hash columns, outside the excluded table IDs.
        If mdTools.IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig) Then

            If Not oRow.Table.ContainsConfigPathColumn OrElse Not oRow.Table.ContainsConfigHashColumn Then Return Nothing

            If oRow.Table.ContainsConfigIgnoreColumn AndAlso oRow.ContainsField(oRow.Table.ConfigIgnoreField) Then
                If oRow.FieldData(oRow.Table.ConfigIgnoreField).ValueBoolean Then
                    Return Nothing
                End If
            End If

            If oRow.Table.ContainsVersionColumn AndAlso oRow.ContainsField(oRow.Table.VersionField) Then
                If Not oRow.FieldData(oRow.Table.VersionField).Empty Then Return Nothing
            End If

            If oRow.TableID.IsAnyOf("73", "79", "91", "7Q", "08") Then Return Nothing

            ' Except for table "9H", a row that carries the hash field goes on only if it also
            ' carries the path field and both are empty; a row without the hash field goes on.
            If oRow.TableID <> "9H" Then
                If oRow.ContainsField(oRow.Table.ConfigHashField) Then
                    If Not oRow.ContainsField(oRow.Table.ConfigPathField) OrElse (Not oRow.FieldData(oRow.Table.ConfigHashField).Empty OrElse Not oRow.FieldData(oRow.Table.ConfigPathField).Empty) Then Return Nothing
                End If
            End If
        End If

        ' Tables "2A" and "21" also trigger SetConfigIssuerAndProducts for any message type that
        ' gets this far.
        If oRow.TableID.IsAnyOf("2A", "21") Then
            SetConfigIssuerAndProducts(oDataBlock)
        End If

        ' A table listed in ElementConfigTables with Nothing as its sub-table list is handled here
        ' on anything but a delete. Its hash and path go into oSQL, the query of this change,
        ' instead of a later save. CreateConfigInfo does nothing for such tables.
        If ElementConfigTables.ContainsKey(oRow.Table) AndAlso ElementConfigTables(oRow.Table) Is Nothing AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) <= 0 Then
            ' A versioned row is left untouched here, as in the ApplyConfig path above.
            If oRow.Table.ContainsVersionColumn AndAlso oRow.ContainsField(oRow.Table.VersionField) Then
                If Not oRow.FieldData(oRow.Table.VersionField).Empty Then Return Nothing
            End If

            ' Both columns are set to Nothing rather than left out, so a default field of "00800"
            ' or a row flagged to be ignored ends up with no hash and no path.
            If oRow.TableID = "00800" AndAlso mdGlobals.FieldMap.IsDefaultField(oRow.Key) Then
                oSQL.AddFieldAndValue(oRow.Table.ConfigHashField, Nothing)
                oSQL.AddFieldAndValue(oRow.Table.ConfigPathField, Nothing)
            Else
                If oRow.Table.ContainsConfigIgnoreColumn AndAlso oRow.ContainsField(oRow.Table.ConfigIgnoreField.FieldID) AndAlso oRow.FieldData(oRow.Table.ConfigIgnoreField.FieldID).ValueBoolean Then
                    oSQL.AddFieldAndValue(oRow.Table.ConfigHashField, Nothing)
                    oSQL.AddFieldAndValue(oRow.Table.ConfigPathField, Nothing)
                ElseIf oRow.TableID <> "9S" AndAlso (lType And (clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update)) > 0 Then
                    oSQL.AddFieldAndValue(oRow.Table.ConfigHashField, GetGitHash(ChangeOwnerInConfigurationRow(oRow, "configuration")))
                    oSQL.AddFieldAndValue(oRow.Table.ConfigPathField, GetFileName(oRow))
                End If
            End If
        End If

        ' Inserts and updates are fully handled by now; other types, such as deletes, go on to
        ' regenerate the element or row set that contains the row.
        If lType And (clDataChangeEventMgr.enChangeEventMessageType.AddNew Or clDataChangeEventMgr.enChangeEventMessageType.Update) Then
            Return Nothing
        End If

        Return CreateConfigInfo(oDataBlock, oRow, lType)

    End Function

    ''' <summary>
    ''' Regenerates configuration for a "9S" row. An empty "9S805" means the row is looked up as its
    ''' own element in ElementConfigTables. Otherwise "9S803", "9S804" and "9S805" identify a
    ''' row-set row, and the whole set is saved under one file name and hash. In both cases an
    ''' insert or delete with "9S67Q" set first refreshes each file row whose "7Q813" matches,
    ''' passing bIgnoreCMS True.
    ''' </summary>
    Private Shared Sub CreateCMSConfigInfo(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)

        If oConfigRow.FieldData("9S805").Empty Then
            If lType And clDataChangeEventMgr.enChangeEventMessageType.Delete OrElse lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew Then
                If oConfigRow.ContainsField("9S67Q") Then
                    If Not oConfigRow.FieldData("9S67Q").Empty Then
                        Dim oFileQuery As New clSQLQueryNew(FI.Table, enSqlFlags.None)
                        oFileQuery.Where.AddSimplePart("7Q813", oConfigRow.FieldData("9S67Q").Value)
                        For Each oFileRow As clRowData In oFileQuery.GetRowDataList(oDataBlock)
                            CreateFileConfigInfo(oDataBlock, oFileRow, lType, True)
                        Next
                    End If
                End If
            End If
            ' Only the first row of the hierarchical result is used; it comes back with its
            ' sub-rows, which AddRowToSaveBulk saves along with it.
            Dim oConfigQuery As clSQLQueryNew = GetDefaultConfigQuery(oConfigRow.Table, ElementConfigTables(oConfigRow.Table))
            oConfigQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oConfigRow.Identifier))
            Dim oElementList As List(Of clRowData) = oConfigQuery.GetHierarchicalRowDataList(oDataBlock)
            If oElementList IsNot Nothing AndAlso oElementList.Count > 0 Then
                Dim oRow As clRowData = oElementList.First
                oRow = ChangeOwnerInConfigurationRow(oRow, "configuration")

                SetConfigElement(oDataBlock, oRow, GetFileName(oRow), GetGitHash(oRow))
            End If
        Else
            If lType And clDataChangeEventMgr.enChangeEventMessageType.Delete OrElse lType And clDataChangeEventMgr.enChangeEventMessageType.AddNew Then
                If oConfigRow.ContainsField("9S67Q") AndAlso Not oConfigRow.FieldData("9S67Q").Empty Then
                    Dim oFileQuery As New clSQLQueryNew(FI.Table, enSqlFlags.None)
                    oFileQuery.Where.AddSimplePart("7Q813", oConfigRow.FieldData("9S67Q").Value)
                    For Each oFileRow As clRowData In oFileQuery.GetRowDataList(oDataBlock)
                        CreateFileConfigInfo(oDataBlock, oFileRow, lType, True)
                    Next
                End If
            End If

            Dim oConfigQuery As clSQLQueryNew = GetDefaultConfigQuery(oConfigRow.Table, RowSetConfigTables(oConfigRow.Table))
            ' The identifier is built from the row's stored "9S803", "9S804" and "9S805" values
            ' rather than from oConfigRow's own identifier.
            oConfigQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(oConfigRow.FieldData("9S803").ValueString, oConfigRow.FieldData("9S804").ValueString, oConfigRow.FieldData("9S805").ValueString), "9S803", "9S804", "9S805"))
            Dim oConfigElements As New List(Of clRowData)
            For Each oDataRow In oConfigQuery.GetHierarchicalRowDataList(oDataBlock)
                oConfigElements.Add(ChangeOwnerInConfigurationRow(oDataRow, "configuration"))
            Next
            If oConfigElements IsNot Nothing AndAlso oConfigElements.Count > 0 Then
                ' All rows share one file name, derived with the owner of the first row, and one
                ' hash computed over the full list.
                SetConfigElement(oDataBlock, oConfigElements, GetFileName(oConfigElements, oConfigElements.First.Owner), GetGitHash(oConfigElements))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the stored file name ("7Q917") and content hash ("7Q914") of the file rows joined
    ''' to CMS rows by this row's "7Q813" key. A row with "7Q656" set, or without a "7Q813" value,
    ''' is skipped.
    ''' </summary>
    Private Shared Sub CreateFileConfigInfo(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType, Optional bIgnoreCMS As Boolean = False)

        If oConfigRow.ContainsField("7Q656") AndAlso Not oConfigRow.FieldData("7Q656").Empty Then Return
        If Not oConfigRow.ContainsField("7Q813") OrElse oConfigRow.FieldData("7Q813").Empty Then Return

        ' Unless bIgnoreCMS is set, each CS row pointing at this file is regenerated first. The
        ' True passed by CreateCMSConfigInfo keeps the two methods from calling each other in a
        ' loop.
        If Not bIgnoreCMS Then
            Dim oCMSQuery As New clSQLQueryNew(CS.Table, enSqlFlags.None)
            oCMSQuery.Where.AddSimplePart("9S67Q", oConfigRow.FieldData("7Q813").ValueString)
            For Each oCMSRow As clRowData In oCMSQuery.GetRowDataList(oDataBlock)
                CreateCMSConfigInfo(oDataBlock, oCMSRow, If((lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) > 1, clDataChangeEventMgr.enChangeEventMessageType.Update, lType))
            Next
        End If

        ' Joins the CS rows to file rows where "9S67Q" matches, "7Q809" is false and "7Q801" is
        ' not empty. The hierarchical result returns each CS row with the joined file row as a
        ' sub-row, so the first sub-row is checked for table "7Q".
        Dim oQuery As New clSQLQueryNew(CS.Table, enSqlFlags.None)
        oQuery.SqlFlags = enSqlFlags.WithNoLock
        oQuery.From.AddTable(FI.Table, JOIN_TYPE.INNER_JOIN)
        oQuery.Where.AddSimplePart("9S67Q", oConfigRow.FieldData("7Q813").ValueString)
        oQuery.Where.AddSimplePart("7Q809", False)
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q801"))
        Dim oCMS As List(Of clRowData) = oQuery.GetHierarchicalRowDataList(oDataBlock)
        If oCMS.Count > 0 Then
            For Each oCmsRow As clRowData In oCMS
                If oCmsRow.SubRows.Count > 0 AndAlso oCmsRow.SubRows.First.TableID = "7Q" Then
                    Dim oFileRow As clRowData = oCmsRow.SubRows.First
                    If oFileRow IsNot Nothing Then
                        ' When the archive holds the file at the "7Q801" path, the hash is
                        ' computed from its bytes and saved through UpdateData_ApplyConfig.
                        ' Otherwise both values are cleared and saved with the plain UpdateData.
                        If clArchiveStorage.Exists(mdTools.FixPath(oFileRow.FieldData("7Q801").ValueString)) Then
                            oFileRow.SetFieldData("7Q917", GetConfigFileName(oFileRow, oCmsRow), False)
                            oFileRow.SetFieldData("7Q914", clGitlabApi.CalcBlobHash(clArchiveStorage.ReadAllBytes(mdTools.FixPath(oFileRow.FieldData("7Q801").ValueString))), False)
                            clDataEngine.UpdateData_ApplyConfig(oDataBlock, Nothing, {oFileRow}, Nothing, Nothing)
                        Else
                            oFileRow.SetFieldData("7Q917", Nothing, False)
                            oFileRow.SetFieldData("7Q914", Nothing, False)
                            clDataEngine.UpdateData(oDataBlock, Nothing, {oFileRow}, Nothing, Nothing)
                        End If
                    End If
                End If
            Next
        Else
            ' With no joined CS row, a file row that still has a path or hash has both cleared.
            ' This happens only if CheckIDExists finds the row, so a removed row is not written
            ' back.
            If oConfigRow.ContainsField(oConfigRow.Table.ConfigPathField) AndAlso oConfigRow.ContainsField(oConfigRow.Table.ConfigHashField) AndAlso (Not oConfigRow.FieldData(oConfigRow.Table.ConfigPathField).Empty OrElse Not oConfigRow.FieldData(oConfigRow.Table.ConfigHashField).Empty) Then
                If oDataBlock.DataEngine.CheckIDExists(oConfigRow.Identifier) Then
                    oConfigRow.SetFieldData(oConfigRow.Table.ConfigPathField, Nothing)
                    oConfigRow.SetFieldData(oConfigRow.Table.ConfigHashField, Nothing)
                    clDataEngine.UpdateData_ApplyConfig(oDataBlock, Nothing, {oConfigRow}, Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Regenerates the element of the row whose key equals Settings.UID; any other key, and any
    ''' delete, is ignored.
    ''' </summary>
    Private Shared Sub CreateCarerConfigInfo(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
        If oConfigRow.Key <> Settings.UID OrElse (lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) > 0 Then Return

        Dim oConfigQuery As clSQLQueryNew = GetDefaultConfigQuery(oConfigRow.Table, ElementConfigTables(oConfigRow.Table))
        oConfigQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oConfigRow.Identifier))
        Dim oElementList As List(Of clRowData) = oConfigQuery.GetHierarchicalRowDataList(oDataBlock)
        If oElementList IsNot Nothing AndAlso oElementList.Count > 0 Then
            CreateElementConfig(oDataBlock, oElementList.First, lType)
        End If
    End Sub

    Private Shared Sub CreateAddressConfigInfo(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)

        ' Each element table whose first sub-table is "B0" is queried by the address row's
        ' identifier, and every element found is regenerated through CreateElementConfig after its
        ' owner is changed to "configuration".
        For Each oConfigTable In ElementConfigTables
            If oConfigTable.Value IsNot Nothing AndAlso oConfigTable.Value.First.TableID = "B0" Then
                Dim oConfigQuery As clSQLQueryNew = GetDefaultConfigQuery(oConfigTable.Key, ElementConfigTables(oConfigTable.Key))
                oConfigQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oConfigRow.Identifier))

                For Each oConfigElement In oConfigQuery.GetHierarchicalRowDataList(oDataBlock)
                    oConfigElement = ChangeOwnerInConfigurationRow(oConfigElement, "configuration")
                    CreateElementConfig(oDataBlock, oConfigElement, lType)
                Next
            End If
        Next

        ' The MO.Table entry of DalmeRiaElementConfigTables is handled the same way, but only when
        ' table "H0" is in the table map.
        If mdGlobals.TableMap.ContainsKey("H0") AndAlso DalmeRiaElementConfigTables.ContainsKey(MO.Table) Then
            Dim oConfigQuery As clSQLQueryNew = GetDefaultConfigQuery(MO.Table, DalmeRiaElementConfigTables(MO.Table))
            oConfigQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oConfigRow.Identifier))

            For Each oConfigElement In oConfigQuery.GetHierarchicalRowDataList(oDataBlock)
                oConfigElement = ChangeOwnerInConfigurationRow(oConfigElement, "configuration")
                CreateElementConfig(oDataBlock, oConfigElement, lType)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds one element from the database with its sub-tables, so the hash covers the current
    ''' sub-rows and not only the changed row, then saves it. If the query finds nothing, the given
    ''' row is used as it stands.
    ''' </summary>
    Private Shared Sub CreateElementConfig(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
        Dim oQuery As clSQLQueryNew = GetDefaultConfigQuery(oConfigRow.Table, ElementConfigTables(oConfigRow.Table))
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oConfigRow.Identifier))
        oQuery.SqlFlags = enSqlFlags.WithNoLock
        Dim oElementList As List(Of clRowData) = oQuery.GetHierarchicalRowDataList(oDataBlock)
        Dim oElement As clRowData
        If oElementList IsNot Nothing AndAlso oElementList.Count > 0 Then
            oElement = oElementList.First
            ' An "A0" element also gets the WR.Table rows with "776A0" equal to its key and
            ' "77999" to its owner. They are appended as sub-rows in key order, after their owner
            ' is changed to "configuration".
            If oElement.TableID = "A0" Then
                Dim oSubquery As New clSQLQueryNew(WR.Table, enSqlFlags.None)
                oSubquery.Where.AddSimplePart("776A0", oElement.Key)
                oSubquery.Where.AddSimplePart("77999", oElement.Owner)
                oSubquery.Sort.Add(WR.Table.KeyField.FieldID, Nothing)
                For Each oParam In oSubquery.GetRowDataList(oDataBlock)
                    oParam = ChangeOwnerInConfigurationRow(oParam, "configuration")
                    oElement.SubRows.Add(oParam)
                Next
            End If
        Else
            oElement = oConfigRow
        End If

        ' Default lookup lists of "79", and "98" rows whose "98800" is neither "UserSpecial" nor
        ' "group", are saved with no file name or hash, which SetConfigElement turns into cleared
        ' columns.
        If oElement.TableID = "79" AndAlso IsDefaultLookupList(oElement) Then
            SetConfigElement(oDataBlock, oElement, Nothing, Nothing)
            Return
        End If

        If oElement.TableID = "98" AndAlso oElement.ContainsField("98800") Then
            If Not oElement.FieldData("98800").ValueString.IsAnyOf("UserSpecial", "group") Then
                SetConfigElement(oDataBlock, oElement, Nothing, Nothing)
                Return
            End If
        End If

        SetConfigElement(oDataBlock, oElement, GetFileName(oElement), GetGitHash(oElement))
    End Sub

    ''' <summary>
    ''' Handles a row of an element's sub-table. It takes the first element table whose sub-table
    ''' list contains this table; First throws if none does, but CreateConfigInfo calls here only
    ''' after finding the table ID in such a list. It then looks up the parent through this row's
    ''' identifier and regenerates it as an update.
    ''' </summary>
    Private Shared Sub CreateSubElementConfig(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
        Dim oElementTable As mdFieldmap.TableMap.Entry = ElementConfigTables.Where(Function(x) x.Value IsNot Nothing AndAlso x.Value.Contains(oConfigRow.Table)).First.Key
        Dim oQuery As clSQLQueryNew = GetDefaultConfigQuery(oElementTable, ElementConfigTables(oElementTable))
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oConfigRow.Identifier))
        oQuery.Fields.AddRange(oElementTable.NormalFields)
        Dim oRow As clRowData = oQuery.GetFirstRowData(oDataBlock)
        If oRow IsNot Nothing Then
            CreateElementConfig(oDataBlock, oRow, clDataChangeEventMgr.enChangeEventMessageType.Update)
        Else
            If (lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) = 0 Then
                SetConfigElement(oDataBlock, oConfigRow, Nothing, Nothing)
            Else
                If (lType And clDataChangeEventMgr.enChangeEventMessageType.Delete) > 0 Then
                    ' Joins are searched in both directions, and only a single, unambiguous join
                    ' is used.
                    Dim oJoins As List(Of mdFieldmap.JoinMapEntry) = oDataBlock.GetDataEngine.GetJoinData(oElementTable.TableID, False, oConfigRow.TableID)
                    If oJoins.Count = 0 Then
                        oJoins = oDataBlock.GetDataEngine.GetJoinData(oConfigRow.TableID, False, oElementTable.TableID)
                    End If
                    If oJoins.Count = 1 Then
                        Dim oJoin As mdFieldmap.JoinMapEntry = oJoins(0)
                        Dim strField, strOwner As String
                        ' The join side that belongs to the sub-row names the fields holding the
                        ' parent's key and owner. For example, with Table1 equal to the sub-row's
                        ' table ID, Field1 and Owner1 are read from the deleted row.
                        If oJoin.Table1 = oConfigRow.TableID Then
                            strField = oJoin.Field1
                            strOwner = oJoin.Owner1
                        Else
                            strField = oJoin.Field2
                            strOwner = oJoin.Owner2
                        End If
                        ' When either field name starts with the element table's ID, nothing is
                        ' done. Otherwise the parent is read by that key: as an integer for int or
                        ' auto-counter key fields, as a string otherwise. It is regenerated only
                        ' if it loaded as ready.
                        If strField.StartsWith(oElementTable.TableID) OrElse strOwner.StartsWith(oElementTable.TableID) Then
                        Else
                            If oElementTable.KeyField.FieldType.IsAnyOf(mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt) Then
                                oRow = oDataBlock.QueryRow(New clRowIdentifier(oConfigRow.FieldData(strField).ValueInteger, oConfigRow.FieldData(strOwner).ValueString, oElementTable.TableID), False)
                            Else
                                oRow = oDataBlock.QueryRow(New clRowIdentifier(oConfigRow.FieldData(strField).ValueString, oConfigRow.FieldData(strOwner).ValueString, oElementTable), False)
                            End If
                            If oRow.Status = clRowData.enRowStatus.enReady Then
                                CreateElementConfig(oDataBlock, oRow, clDataChangeEventMgr.enChangeEventMessageType.Update)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Regenerates a whole row set: all rows of the row-set table, limited to the row's owner for
    ''' product- or mandant-owned tables, are loaded with sub-rows and saved together under one name
    ''' and hash. Nothing happens for a Nothing row or a change carrying ApplyConfig.
    ''' </summary>
    Private Shared Sub CreateRowSetElementConfig(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
        If oConfigRow IsNot Nothing AndAlso Not mdTools.IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig) Then

            Dim oConfigQuery As clSQLQueryNew = GetRowSetBaseQuery(oConfigRow.Table, RowSetConfigTables(oConfigRow.Table))
            Dim oConfigElements As New List(Of clRowData)
            If oConfigRow.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse oConfigRow.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
                oConfigQuery.Where.AddSimplePart(oConfigRow.Table.OwnerField, oConfigRow.Owner)
            End If

            ' A failing query is logged, not rethrown; rows gathered before the failure are still
            ' saved, and an empty list ends the method at the check below.
            Try
                For Each oDataRow In oConfigQuery.GetHierarchicalRowDataList(oDataBlock)
                    ChangeOwnerInConfigurationRow(oDataRow, "configuration")
                    oConfigElements.Add(oDataRow)
                Next
            Catch ex As Exception
                LogException("mdConfigmanagement:AddRowSets", ex)
            End Try

            If oConfigElements Is Nothing OrElse oConfigElements.Count = 0 Then Return

            SetConfigElement(oDataBlock, oConfigElements, GetFileName(oConfigElements, oConfigRow.Owner), GetGitHash(oConfigElements))

        End If
    End Sub

    ''' <summary>
    ''' Maps a row-set sub-table row to its row-set table and fetches one row of that table, with
    ''' the same owner for product- or mandant-owned tables. Any row serves, because
    ''' CreateRowSetElementConfig uses only its table and owner. If none is found, Nothing is passed
    ''' and nothing is saved.
    ''' </summary>
    Private Shared Sub CreateSubRowSetElementConfig(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType)
        Dim oRowSetTable As mdFieldmap.TableMap.Entry = RowSetConfigTables.Where(Function(x) x.Value IsNot Nothing AndAlso x.Value.Contains(oConfigRow.Table)).First.Key
        Dim oQuery As New clSQLQueryNew(oRowSetTable, enSqlFlags.None)
        If oConfigRow.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse oConfigRow.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
            oQuery.Where.AddSimplePart(oRowSetTable.OwnerField, oConfigRow.Owner)
        End If
        oQuery.MaxRecords = 1

        CreateRowSetElementConfig(oDataBlock, oQuery.GetFirstRowData(oDataBlock), lType)
    End Sub

    ''' <summary>
    ''' Tables not owned per product, mandator or mandant get their table's default owner; the
    ''' others keep their own owner. An empty file name or empty hash clears both, so this overload
    ''' never stores just one of them. The row and its sub-rows are saved in one bulk.
    ''' </summary>
    Friend Shared Sub SetConfigElement(oDataBlock As clDataBlock, oRow As clRowData, strFileName As String, strHash As String)
        If oRow.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso oRow.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator AndAlso oRow.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandant Then
            ChangeOwnerInConfigurationRow(oRow, oRow.Table.DefaultOwner)
        Else
            ChangeOwnerInConfigurationRow(oRow, oRow.Owner)
        End If

        If mdTools.IsEmpty(strFileName) OrElse mdTools.IsEmpty(strHash) Then
            SetHashAndPathInRow(oRow, Nothing, Nothing)
        Else
            SetHashAndPathInRow(oRow, strFileName, strHash)
        End If

        Dim oSaveBulk As New clRowObjectsBulk
        AddRowToSaveBulk(oDataBlock, oRow, oSaveBulk)
        oSaveBulk.SaveApplyConfig(oDataBlock, Nothing, Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' Processes row sets recorded by CreateConfigInfo during a bulk-logging transaction;
    ''' ConfigRowSetChanges maps each owner key to its changed table IDs. The connection lock is
    ''' held, and idle is awaited, before any query runs.
    ''' </summary>
    Friend Shared Sub UpateConfigHashesBulk(oDataBlock As clDataBlock, ConfigRowSetChanges As Dictionary(Of String, List(Of String)))

        Dim oExecLayer As clExecLayer = oDataBlock.ExecLayer

        SyncLock oExecLayer.Connection
            oExecLayer.WaitForIdle()

            For Each clientID In ConfigRowSetChanges

                For Each tableID In clientID.Value

                    ' Only main row-set table IDs are accepted; any other throws an
                    ' ArgumentException, which stops the remaining owners and tables.
                    If mdConfigurationManagement.IsMainRowSetTableID(tableID) Then
                        Dim oTable As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(tableID)
                        Dim oQuery As clSQLQueryNew = GetRowSetBaseQuery(oTable, RowSetConfigTables(oTable))
                        Dim oConfigElements As New List(Of clRowData)
                        ' Unlike CreateRowSetElementConfig, this owner filter also covers
                        ' mandator-owned tables, using the owner key from the dictionary.
                        If oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator OrElse oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
                            oQuery.Where.AddSimplePart(oTable.OwnerField, clientID.Key)
                        End If

                        Try
                            For Each oDataRow In oQuery.GetHierarchicalRowDataList(oDataBlock)
                                ChangeOwnerInConfigurationRow(oDataRow, "configuration")
                                oConfigElements.Add(oDataRow)
                            Next
                        Catch ex As Exception
                            LogException("mdConfigmanagement:AddRowSets", ex)
                        End Try

                        If oConfigElements Is Nothing OrElse oConfigElements.Count = 0 Then Return

                        ' The owner and table pair is removed from the pending set before the
                        ' save; CType throws if the current transaction info is not a
                        ' clSimpleTransactionInfo.
                        CType(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).RemoveConfigRowSet(clientID.Key, tableID)

                        SetConfigElement(oDataBlock, oConfigElements, GetFileName(oConfigElements, clientID.Key), GetGitHash(oConfigElements))

                    Else
                        Throw New ArgumentException("Wrong tableid for update confighash bulk: " & tableID)
                    End If

                Next

            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Saves every row of a row set in one bulk, all with the same file name and hash. Unlike the
    ''' single-row overload, empty values are written as given instead of clearing both. A Nothing
    ''' or empty list saves nothing.
    ''' </summary>
    Private Shared Sub SetConfigElement(oDataBlock As clDataBlock, colRows As List(Of clRowData), strFileName As String, strHash As String)
        If colRows IsNot Nothing AndAlso colRows.Count <> 0 Then
            Dim oSaveBulk As New clRowObjectsBulk
            For Each oRow In colRows
                If oRow.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt AndAlso oRow.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandator AndAlso oRow.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerMandant Then
                    ChangeOwnerInConfigurationRow(oRow, oRow.Table.DefaultOwner)
                Else
                    ChangeOwnerInConfigurationRow(oRow, oRow.Owner)
                End If
                SetHashAndPathInRow(oRow, strFileName, strHash)
                AddRowToSaveBulk(oDataBlock, oRow, oSaveBulk)
            Next
            oSaveBulk.SaveApplyConfig(oDataBlock, Nothing, Nothing, True, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches a changed row to the routine that regenerates its element. Special table IDs are
    ''' checked first, then row-set tables and element tables, and last the tables that appear only
    ''' as sub-tables of either kind. A table matching none is ignored.
    ''' </summary>
    Public Shared Function CreateConfigInfo(oDataBlock As clDataBlock, oConfigRow As clRowData, lType As clDataChangeEventMgr.enChangeEventMessageType) As Object

        ' Without a clSimpleTransactionInfo, bulkLog is Nothing, the nullable AndAlso yields
        ' Nothing or False, and the deferred branch is not taken.
        Dim oTransactionInfo As clDataEngine.clSimpleTransactionInfo = TryCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo)
        Dim bulkLog As Boolean? = oTransactionInfo?.BulkLog
        Dim bCreateConfigRowset As Boolean? = bulkLog AndAlso mdConfigurationManagement.IsRowSetTableID(oConfigRow.TableID)
        ' In a bulk-logging transaction, changes to row-set tables other than "9S" are only
        ' recorded per owner and table ID, the pairs UpateConfigHashesBulk later reads and
        ' removes. A "6Q" row with "6Q620" set is not recorded.
        If bCreateConfigRowset AndAlso oConfigRow.TableID <> "9S" Then
            If oConfigRow.TableID = "6Q" AndAlso oConfigRow.ContainsField("6Q620") Then
                If Not oConfigRow.FieldData("6Q620").Empty Then Return Nothing
            End If
            oTransactionInfo.AddChangedConfigRowSet(oConfigRow.Owner, oConfigRow.TableID)
            Return Nothing
        End If

        If oConfigRow.TableID = "9S" Then
            CreateCMSConfigInfo(oDataBlock, oConfigRow, lType)

        ElseIf oConfigRow.TableID = "7Q" Then
            CreateFileConfigInfo(oDataBlock, oConfigRow, lType)

        ElseIf oConfigRow.TableID = "B0" Then
            CreateAddressConfigInfo(oDataBlock, oConfigRow, lType)

        ElseIf oConfigRow.TableID = "93" Then
            ' Table "93" rows count only when their key is one of the ConfigManagementProperties
            ' in the database settings.
            If oConfigRow.Key.IsAnyOf(mdGlobals.Settings.DBProps.ConfigManagementProperties) Then CreateElementConfig(oDataBlock, oConfigRow, lType)

        ElseIf oConfigRow.TableID = "77" Then
            ' A "77" row without "776A0" is ignored; otherwise the PZ.Table row named by that
            ' field is loaded and, if ready, regenerated.
            If oConfigRow.FieldData("776A0").Empty Then
                Return Nothing
            End If
            Dim oParams As clRowData = oDataBlock.QueryRow(New clRowIdentifier(oConfigRow.FieldData("776A0").ValueString, PZ.Table), False)
            If oParams.Status = clRowData.enRowStatus.enReady Then
                CreateElementConfig(oDataBlock, oParams, lType)
            End If

        ElseIf RowSetConfigTables.ContainsKey(oConfigRow.Table) Then
            CreateRowSetElementConfig(oDataBlock, oConfigRow, lType)

        ElseIf ElementConfigTables.ContainsKey(oConfigRow.Table) Then

            ' Deletes of element rows are ignored here, and element tables with Nothing as
            ' sub-table list are left to Run, which writes their hash and path into oSQL.
            If lType And clDataChangeEventMgr.enChangeEventMessageType.Delete Then
                Return Nothing
            End If

            If ElementConfigTables(oConfigRow.Table) IsNot Nothing Then
                CreateElementConfig(oDataBlock, oConfigRow, lType)
            End If

        ElseIf ElementConfigTables.Values.Where(Function(x) x IsNot Nothing).SelectMany(Function(x) x.ToArray).Select(Function(x) x.TableID).ToArray.Contains(oConfigRow.TableID) Then

            ' Membership is tested by table ID across all non-Nothing sub-table lists.
            CreateSubElementConfig(oDataBlock, oConfigRow, lType)

        ElseIf RowSetConfigTables.Values.Where(Function(x) x IsNot Nothing).SelectMany(Function(x) x.ToArray).Select(Function(x) x.TableID).ToArray.Contains(oConfigRow.TableID) Then

            ' Same test against the sub-table lists of RowSetConfigTables.
            CreateSubRowSetElementConfig(oDataBlock, oConfigRow, lType)

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Adds each row returned by oRow.GetSubRowsHierarchical to the bulk, each with a callback that
    ''' receives the saved row.
    ''' </summary>
    Private Shared Sub AddRowToSaveBulk(oDataBlock As clDataBlock, oRow As clRowData, oBulk As clRowObjectsBulk)
        oRow.GetSubRowsHierarchical().ForEach(Sub(rd) oBulk.AddSave(rd, Sub(oSavedRow)
                                                                            ' If the data block holds a row of the saved table
                                                                            ' with the same identifier that is still empty,
                                                                            ' GetRow loads it, so the block does not keep an
                                                                            ' empty copy of a row that has just been saved.
                                                                            If oDataBlock.Rows.ContainsKey(oSavedRow.Table) AndAlso oDataBlock.Rows(oSavedRow.Table).Identifier.Equals(oSavedRow.Identifier) AndAlso oDataBlock.Rows(oSavedRow.Table).Status = clRowData.enRowStatus.enEmpty Then
                                                                                oDataBlock.GetRow(oSavedRow.Identifier, False, False)
                                                                            End If
                                                                        End Sub))
    End Sub

End Class
