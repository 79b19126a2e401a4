' Builds and caches the configuration rows that the configuration management works with, and
' pushes converted configuration XML to a GitLab repository. GetRows is the entry point for
' reading rows: it first refreshes the issuer, product and accounting-mandator lists where needed,
' then merges rows from GetObjects into per-type dictionaries, keyed by row identifier, that
' persist between calls. Every loaded row has its owner rewritten to ConfigurationOwner before it
' is cached or returned. DeleteLocal and DeleteLocalRow remove rows from the data block and then
' from those caches through RemoveRow. DownloadFilesAndPushCorrectConfigXML fetches blobs by hash,
' rewrites owners and file names, and commits the result in one push.
Imports eAgentur.xtbl
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports mimevel.common.Exceptions

Partial Public Module mdConfigurationManagement

    ''' <summary>
    ''' Returns the number of files in the push. Each non-file element's HashGit and, for table
    ''' "9H", its FileNameServer are updated in place, so callers see the new repository state.
    ''' </summary>
    Friend Function DownloadFilesAndPushCorrectConfigXML(oDataBlock As clDataBlock,
                                                         oGit As clGitlabApi,
                                                         colConfigurationElements As List(Of clConfigurationElement),
                                                         strCommitMessage As String) As Integer
        ' Validation runs before any blob is fetched, so an empty message leaves the repository
        ' and the elements untouched.
        If mdTools.IsEmpty(strCommitMessage) Then Throw New MimevelException("mdConfigurationManagement:DownloadFilesAndPushCorrectConfigXML Empty Commit Message")
        Dim dFilesToPush = New Dictionary(Of String, Byte())
        Dim dFilesToMove = New Dictionary(Of String, String)

        ' File elements and elements without a git hash are skipped, so neither ever adds to the
        ' returned count.
        For Each oChange In colConfigurationElements.Where(Function(oElem) Not oElem.IsFile)
            If mdTools.IsNotEmpty(oChange.HashGit) Then
                Dim bByteArray = oGit.GetFile(oChange.HashGit)
                Dim strConfigXML = System.Text.Encoding.UTF8.GetString(bByteArray)
                ' A document starting with "<rowset>" holds several rows. Anything else is parsed
                ' as a single row.
                If strConfigXML.StartsWith("<rowset>") Then
                    Dim colrdFromList = clRowData.RowListFromValidXML(strConfigXML, True)
                    ' Only the first row's table is checked, so the owner rewrite applies to every
                    ' row of the rowset or to none.
                    If colrdFromList.Any AndAlso colrdFromList.First.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                        For Each rd In colrdFromList
                            ChangeOwnerInConfigurationRow(rd, ConfigurationOwner)
                        Next
                    End If
                    strConfigXML = clRowData.RowListToConfigXML(colrdFromList)
                Else
                    Dim oRowData As New clRowData
                    oRowData.FromValidXML(strConfigXML)
                    If oRowData.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                        ChangeOwnerInConfigurationRow(oRowData, ConfigurationOwner)
                    End If
                    ' For "9H" rows the server file name embeds the owner. For example, with UID
                    ' "ABC" and owner "DEF", "x_ABC_y" becomes "x_DEF_y", and the old path is
                    ' recorded as a move.
                    If oRowData.TableID = "9H" Then
                        ChangeOwnerInConfigurationRow(oRowData, ConfigurationOwner)
                        Dim strOldName As String = oChange.FileNameServer
                        Dim strNewName As String = strOldName.Replace("_" & Settings.UID & "_", "_" & ConfigurationOwner & "_")
                        If strNewName <> strOldName Then
                            ' Dictionary.Add throws ArgumentException if two elements share the
                            ' same old file name.
                            dFilesToMove.Add(strOldName, strNewName)
                            dFilesToPush.Add(strNewName, System.Text.Encoding.UTF8.GetBytes(strConfigXML))
                            ' Because FileNameServer now holds the new name, the assignment after
                            ' this block overwrites the bytes added just above with the converted
                            ' XML.
                            oChange.FileNameServer = strNewName
                        End If
                    End If
                    strConfigXML = oRowData.ToConfigXML()
                End If
                ' Line endings are normalised to LF both in the pushed bytes and in the hashed
                ' bytes, so the stored HashGit matches the blob that is committed.
                dFilesToPush(oChange.FileNameServer) = System.Text.Encoding.UTF8.GetBytes(strConfigXML.Replace(vbCrLf, vbLf))
                oChange.HashGit = clGitlabApi.CalcBlobHash(System.Text.Encoding.UTF8.GetBytes(strConfigXML.Replace(vbCrLf, vbLf)))
            End If
        Next

        If dFilesToPush.Count > 0 Then
            Settings.DBProps.ConfigurationHead.Value = oGit.PushRepository(strCommitMessage, dFilesToPush, dFilesToMove)
        End If
        ' The head id is read back from the repository even when nothing was pushed.
        Settings.DBProps.ConfigurationHead.Value = oGit.GetRepositoryHead().id
        Return dFilesToPush.Count
    End Function


    ''' <summary>
    ''' Rows are loaded once per type into a persistent dictionary and merged on later calls, so
    ''' rows that GetObjects no longer returns stay in the cache until RemoveRow drops them.
    ''' </summary>
    Friend Function GetRows(oDataBlock As clDataBlock, oConfigType As enConfigType,
                            oProgress As clProgressCallback) As List(Of clRowData)
        ' Issuer and product lists are refreshed first, for these three types only.
        If oConfigType.IsAnyOf(enConfigType.enSystemConfig, enConfigType.enCMSConfig, enConfigType.enProductConfig) Then
            SetConfigIssuerAndProducts(oDataBlock)
        End If

        If oConfigType.IsAnyOf(enConfigType.enSystemConfig, enConfigType.enProductConfig, enConfigType.enCMSConfig,
                enConfigType.enDataBaseConfig,
                enConfigType.enAccountingConfig) Then
            Using oTracer = mdTracer.TraceTimed("frmConfigurationManagement", "GetRows")
                ' A cache that is not empty is merged: existing identifiers are replaced and new
                ' ones added. An empty cache is filled with Add, which throws if GetObjects yields
                ' the same identifier twice.
                If ConfigCache(oConfigType).Count > 0 Then
                    ' A type that was never loaded reports 1 Jan 1900. A date stored by an earlier
                    ' call is normally earlier than the current Now, so the merge runs again.
                    If LastUpdateDate(oConfigType) < DateTime.Now Then
                        For Each oRow In GetObjects(oDataBlock, oConfigType, oProgress)
                            ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)
                            If ConfigCache(oConfigType).ContainsKey(oRow.Identifier) Then
                                ConfigCache(oConfigType)(oRow.Identifier) = oRow
                            Else
                                ConfigCache(oConfigType).Add(oRow.Identifier, oRow)
                            End If
                        Next
                    End If
                Else
                    For Each oRow In GetObjects(oDataBlock, oConfigType, oProgress)
                        ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)
                        ConfigCache(oConfigType).Add(oRow.Identifier, oRow)
                    Next
                End If
                ' The timestamp is set only when the user did not abort, so a cancelled load is
                ' not recorded as a completed update.
                If oProgress Is Nothing OrElse Not oProgress.UserTerminated Then
                    SetLastUpdateDate(oConfigType, DateTime.Now)
                End If
            End Using
            Return ConfigCache(oConfigType).Values.ToList
        ElseIf oConfigType = enConfigType.enAifConfig Then
            Using oTracer = mdTracer.TraceTimed("frmConfigurationManagement", "GetRows")
                If mDictAifRows.Count > 0 Then
                    If LastUpdateDate(oConfigType) < DateTime.Now Then
                        For Each oRow In GetObjects(oDataBlock, oConfigType, oProgress)
                            ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)
                            If mDictAifRows.ContainsKey(oRow.Identifier) Then
                                mDictAifRows(oRow.Identifier) = oRow
                            Else
                                mDictAifRows.Add(oRow.Identifier, oRow)
                            End If
                        Next
                    End If
                Else
                    For Each oRow In GetObjects(oDataBlock, oConfigType, oProgress)
                        ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)
                        mDictAifRows.Add(oRow.Identifier, oRow)
                    Next
                End If
                If oProgress Is Nothing OrElse Not oProgress.UserTerminated Then
                    SetLastUpdateDate(oConfigType, DateTime.Now)
                End If
            End Using
            Return mDictAifRows.Values.ToList
        ElseIf oConfigType = enConfigType.enSettingsConfig Then
            ' Settings rows are queried fresh on every call and never cached.
            Return GetSettingRows(oDataBlock, oConfigType)
        ElseIf oConfigType = enConfigType.eni18nConfig Then
            ' i18n rows are loaded and merged without a timing trace, and otherwise in the same
            ' way as the other types.
            If mDicti18n.Count = 0 Then
                For Each oRow In GetObjects(oDataBlock, oConfigType, oProgress)
                    ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)
                    mDicti18n.Add(oRow.Identifier, oRow)
                Next
            ElseIf LastUpdateDate(oConfigType) < DateTime.Now Then
                For Each oRow In GetObjects(oDataBlock, oConfigType, oProgress)
                    ChangeOwnerInConfigurationRow(oRow, ConfigurationOwner)
                    If mDicti18n.ContainsKey(oRow.Identifier) Then
                        mDicti18n(oRow.Identifier) = oRow
                    Else
                        mDicti18n.Add(oRow.Identifier, oRow)
                    End If
                Next
            End If
            If oProgress Is Nothing OrElse Not oProgress.UserTerminated Then
                SetLastUpdateDate(oConfigType, DateTime.Now)
            End If
            Return mDicti18n.Values.ToList
        End If
        ' Any other configuration type yields an empty list.
        Return New List(Of clRowData)
    End Function

    ''' <summary>
    ''' Maps a configuration type to its persistent row dictionary. The settings type and unknown
    ''' types get Nothing, so callers must handle that before indexing.
    ''' </summary>
    Private Function ConfigCache(oConfigType As enConfigType) As Dictionary(Of clRowIdentifier, clRowData)
        Select Case oConfigType
            Case enConfigType.enSystemConfig
                Return mDictSystemRows
            Case enConfigType.enProductConfig
                Return mDictProductRows
            Case enConfigType.enAccountingConfig
                Return mDictAccountingRows
            Case enConfigType.enAifConfig
                Return mDictAifRows
            Case enConfigType.enCMSConfig
                Return mDictCMSRows
            Case enConfigType.eni18nConfig
                Return mDicti18n
            Case enConfigType.enDataBaseConfig
                Return mDictDataBaseRows
            Case enConfigType.enSettingsConfig
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub DeleteLocalRow(oDataBlock As clDataBlock, oRd As clRowData)
        Dim oIdentifier As clRowIdentifier
        ' Owner-bound tables are looked up by key, owner and table ID, because the same key can
        ' exist once per owner. Other tables are looked up by key and table.
        If oRd.Table.OwnerType.IsAnyOf(mdFieldmap.enOwnerType.enOwnerProdukt, mdFieldmap.enOwnerType.enOwnerMandant, mdFieldmap.enOwnerType.enOwnerMandator) Then
            oIdentifier = New clRowIdentifier(oRd.Key, oRd.Owner, oRd.TableID)
        Else
            oIdentifier = New clRowIdentifier(oRd.Key, oRd.Table)
        End If
        ' For table "79", the sub rows are deleted in one bulk save before the parent row is
        ' deleted.
        If oIdentifier.TableID = "79" Then
            Dim oRows As New clRowObjectsBulk
            For Each oSub In oRd.SubRows
                oRows.AddDelete(oDataBlock.QueryRow(New clRowIdentifier(oSub.Key, oSub.Table), False))
            Next
            oRows.Save(oDataBlock)
        End If
        oDataBlock.QueryRow(oIdentifier, False).Delete(oDataBlock)
        ' The cached copy is removed under the row's own Identifier, not under the lookup
        ' identifier built above.
        RemoveRow(oRd.Identifier)
    End Sub

    ''' <summary>
    ''' Drops the identifier from each of the six caches listed. Remove on a missing key is a no-op,
    ''' so the caller does not need to know which cache holds it.
    ''' </summary>
    Friend Sub RemoveRow(oIdentifier As clRowIdentifier)
        mDictSystemRows.Remove(oIdentifier)
        mDictCMSRows.Remove(oIdentifier)
        mDicti18n.Remove(oIdentifier)
        mDictProductRows.Remove(oIdentifier)
        mDictAifRows.Remove(oIdentifier)
        mDictAccountingRows.Remove(oIdentifier)
    End Sub


    ''' <summary>
    ''' Deletes the local side of each element. Elements that also exist in git stay in the list,
    ''' flagged as locally deleted. Any exception is wrapped and rethrown, and elements processed
    ''' before the failure stay deleted.
    ''' </summary>
    Public Sub DeleteLocal(oDataBlock As clDataBlock, ByVal listElements As List(Of clConfigurationElement), oForm As frmManagedForm, oList As clBindingListView(Of clConfigurationElement), oGrid As ucDataGridView)
        Try
            Dim arrFieldIDs As New List(Of String)
            For Each oElement As clConfigurationElement In listElements
                If oElement.IsFile Then
                    ' A local file is deleted only if it also has a git hash. A failed delete is
                    ' reported and the loop goes on with the next element.
                    If mdTools.IsNotEmpty(oElement.FileNameLocal) AndAlso mdTools.IsNotEmpty(oElement.HashGit) Then
                        Try
                            clArchiveStorage.Delete(oElement.FileNameLocal)
                        Catch ex As Exception
                            ShowError(_TF("Die Datei {0} konnte nicht gelöscht werden", FixPath(oElement.FileNameLocal)))
                        End Try
                    End If
                Else
                    Dim oRd = oElement.GetLocalRow(oDataBlock)
                    If oRd IsNot Nothing AndAlso Not oRd.Empty Then
                        ' Field-map rows ("00") go through DeleteFieldMapRow, which reports linked
                        ' properties through the ByRef flag. The keys collected this way are
                        ' listed to the user after the loop.
                        If oRd.TableID = "00" Then
                            Dim bLinkedProperties As Boolean = False
                            DeleteFieldMapRow(oDataBlock, oRd, Nothing, bLinkedProperties)
                            If bLinkedProperties Then arrFieldIDs.Add(oRd.Key)
                        Else
                            DeleteLocalRow(oDataBlock, oRd)
                            oElement.SetLocalRow(Nothing)
                        End If
                    Else
                        ' When no single local row is available, every row from GetLocalRows is
                        ' deleted and the element is reset to an empty row list.
                        For Each oLocalRow In oElement.GetLocalRows(oDataBlock)
                            DeleteLocalRow(oDataBlock, oLocalRow)
                        Next
                        oElement.SetLocalRows(New List(Of clRowData))
                    End If
                End If
                If mdTools.IsEmpty(oElement.HashGit) Then
                    oForm.Invoke(Sub()
                                 End Sub)
                Else
                    ' Clearing HashLocal while keeping HashGit marks the element as present
                    ' remotely only.
                    oElement.HashLocal = String.Empty
                    oElement.DeletedLocal = True
                End If
            Next
            If arrFieldIDs.Count > 0 Then
                oForm.ShowInfo(_T(""), _T(""), _TF("Betroffene FieldID's:" & vbCrLf & "{0}", String.Join(", ", arrFieldIDs.ToArray)))
            End If
        Catch ex As Exception
            Throw New MimevelException(_T(""), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 Jan 1900 for a type with no recorded update, so the first comparison in GetRows
    ''' treats it as stale.
    ''' </summary>
    Friend Function LastUpdateDate(oConfigType As enConfigType) As Date
        If mColLastUpdated.ContainsKey(oConfigType) Then
            Return mColLastUpdated(oConfigType)
        Else
            Return New Date(1900, 1, 1)
        End If
    End Function


    Friend Sub SetLastUpdateDate(oConfigType As enConfigType, dLastUpdated As Date)
        mColLastUpdated(oConfigType) = dLastUpdated
    End Sub

    ''' <summary>
    ''' The static query templates are built once and then reused on every call. Issuers are loaded
    ''' first, because the product filter and the mandator filter are both built from the issuer
    ''' list.
    ''' </summary>
    Friend Sub SetConfigIssuerAndProducts(oDataBlock As clDataBlock)
        Static oQueryIssuer As clSQLQueryNew
        If oQueryIssuer Is Nothing Then
            oQueryIssuer = New clSQLQueryNew(eAgentur.xtbl.GS.Table, enSqlFlags.None)
            oQueryIssuer.Fields.Add("2A000")
            oQueryIssuer.Where.AddSimplePart("2A915", False) 'Nur Zeilen mit Status Offen holen
            oQueryIssuer.Where.AddSimplePart("2A999", Settings.UID) 'Nur eigene Zeilen holen
        End If

        Static oQueryProducts As clSQLQueryNew
        If oQueryProducts Is Nothing Then
            oQueryProducts = New clSQLQueryNew(eAgentur.xtbl.PR.Table, enSqlFlags.None)
            oQueryProducts.Fields.Add("21000")
            oQueryProducts.Where.AddSimplePart("21915", False) 'Nur Zeilen mit Status Offen holen
        End If

        Static oQueryAccountingMandators As clSQLQueryNew
        If oQueryAccountingMandators Is Nothing Then
            oQueryAccountingMandators = New clSQLQueryNew(eAgentur.xtbl.MN.Table, enSqlFlags.None)
            oQueryAccountingMandators.Fields.Add("24000")
            oQueryAccountingMandators.Distinct = True
            Dim oSub = New clSQLQueryNew(eAgentur.xtbl.AF.Table, enSqlFlags.None)
            oSub.Fields.Add("23000")
            oSub.Distinct = True
            If eAgentur.xtbl.AF.Table.ContainsConfigIgnoreColumn Then
                oQueryAccountingMandators.Where.AddSimplePart(eAgentur.xtbl.AF.Table.ConfigIgnoreField, False)
            End If
            oQueryAccountingMandators.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            oQueryAccountingMandators.Where.AddSimpleInPart("24000", oSub)

            If eAgentur.xtbl.MN.Table.ContainsConfigIgnoreColumn Then
                oQueryAccountingMandators.Where.AddSimplePart(eAgentur.xtbl.MN.Table.ConfigIgnoreField, False)
            End If
        End If

        ' The three lists are cleared and refilled on each call, so they always reflect the latest
        ' query results.
        mColConfigIssuers.Clear()

        Dim arrIssuers As Object(,) = oDataBlock.GetDataEngine().GetListFromQuery(oQueryIssuer.GetSQLEx(enSqlFlags.WithNoLock))
        If arrIssuers IsNot Nothing Then
            For Each oRow As Object In arrIssuers
                mColConfigIssuers.Add(mdTypes.MakeText(oRow))
            Next
        End If

        ' The static template is deep-cloned before the issuer filter is added, so the added
        ' conditions do not accumulate in the template across calls.
        Dim oClonedQueryProducts = oQueryProducts.CloneDeep()

        Dim oFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)

        ' A product matches if "2162A" is empty or null, or if it holds one of the loaded issuers.
        oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("2162A"))
        oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("2162A", mColConfigIssuers.ToArray))

        oClonedQueryProducts.Where.Parts.Add(oFilter)

        mColConfigProducts.Clear()

        Dim arrProducts As Object(,) = oDataBlock.GetDataEngine().GetListFromQuery(oClonedQueryProducts.GetSQLEx(enSqlFlags.WithNoLock))
        If arrProducts IsNot Nothing Then
            For Each oRow As Object In arrProducts
                mColConfigProducts.Add(mdTypes.MakeText(oRow))
            Next
        End If

        Dim oClonedQueryAccountingMandators = oQueryAccountingMandators.CloneDeep()

        ' Each IN condition is added only when its list is non-empty, and it is appended to the
        ' Where built above, which uses OR logic.
        If mColConfigIssuers.Count > 0 Then
            oClonedQueryAccountingMandators.Where.Parts.Add(New clSQLQueryNew.clConditionIn("24000", mColConfigIssuers.ToArray))
        End If
        If mColConfigProducts.Count > 0 Then
            oClonedQueryAccountingMandators.Where.Parts.Add(New clSQLQueryNew.clConditionIn("24000", mColConfigProducts.ToArray))
        End If

        mColConfigAccountingMandators.Clear()

        Dim arrMandators As Object(,) = oDataBlock.GetDataEngine().GetListFromQuery(oClonedQueryAccountingMandators.GetSQLEx(enSqlFlags.WithNoLock))
        If arrMandators IsNot Nothing Then
            For Each oRow As Object In arrMandators
                mColConfigAccountingMandators.Add(mdTypes.MakeText(oRow))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the PM rows whose "93000" value is one of the configuration-management properties,
    ''' with owners rewritten. Any other type gets an empty list.
    ''' </summary>
    Friend Function GetSettingRows(oDataBlock As clDataBlock, oConfigType As enConfigType) As List(Of clRowData)
        If oConfigType = enConfigType.enSettingsConfig Then
            Dim oQueryPM = New clSQLQueryNew(eAgentur.xtbl.PM.Table, enSqlFlags.None)
            oQueryPM.Where.Parts.Add(New clSQLQueryNew.clConditionIn("93000", Settings.DBProps.ConfigManagementProperties()))
            Dim colPropertyValues As List(Of clRowData) = oQueryPM.GetRowDataList(oDataBlock)
            colPropertyValues.ForEach(
                Sub(oSettingsRow As clRowData)
                    ChangeOwnerInConfigurationRow(oSettingsRow, ConfigurationOwner)
                End Sub)
            Return colPropertyValues
        End If
        Return New List(Of clRowData)
    End Function


End Module
