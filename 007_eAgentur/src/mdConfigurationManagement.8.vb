' Stamps configuration rows with the file path and hash they are stored under, clears those stamps
' again, and reads local stamps back merged with the stored configuration-element list of a
' branch. UpdateConfigElementRecords collects rows for one config type, clones them, sets the
' owner to Settings.UID, stamps path and hash through the recursive SetHashAndPathInRow and saves
' them in batches through one clRowObjectsBulk. For CMS rows (9S) each attached 7Q sub-row instead
' gets its own path from GetConfigFileName and a blob hash of its archived bytes.
' GetLocalConfigElements unions one grouped query per table, full-outer-joins
' Config_CE_ConfigurationElements on path and branch, and maps each result row to a
' clConfigurationElement.
Partial Public Module mdConfigurationManagement

#Region "BuildConfig"


    ''' <summary>
    ''' Works in two passes that share one bulk and one batch counter: single rows from GetRows,
    ''' each with its own file name and hash, then row sets from GetRowSets, where every row of a
    ''' set gets the same name and hash. Intermediate flushes pass False as the fourth argument of
    ''' SaveApplyConfig and the last flush passes True. ProgressMax grows by the row count and the
    ''' set count, so each row and each set adds exactly one Increment.
    ''' </summary>
    Public Sub UpdateConfigElementRecords(oDataBlock As clDataBlock, oProgress As clProgressCallback, oConfigType As enConfigType)

        ' enNone returns before any progress message, query or save.
        If oConfigType = enConfigType.enNone Then Exit Sub

        If oProgress IsNot Nothing Then
            oProgress.Increment(1, _TF("Erstelle {0} Konfigelemente", GetDescription(oConfigType)))
        End If

        Dim strFileName As String = ""
        Dim strHash As String = ""

        Dim oRows As List(Of clRowData) = GetRows(oDataBlock, oConfigType, oProgress)
        If oProgress IsNot Nothing Then
            oProgress.ProgressMax += oRows.Count
        End If
        Dim bulk As New clRowObjectsBulk
        Dim lastSaveItemCount As Integer = 0
        For Each oRow In oRows
            Dim relPath As String = ""
            strFileName = GetFileName(oRow, relPath)
            strHash = GetGitHash(oRow)

            ' Owner change and stamping are applied to the clone returned by Clone, not to oRow.
            Dim oRowClone As clRowData = oRow.Clone()
            ChangeOwnerInConfigurationRow(oRowClone, Settings.UID)
            SetHashAndPathInRow(oRowClone, strFileName, strHash)

            oRowClone.GetSubRowsHierarchical().ForEach(Sub(oSingleRow) oSingleRow.SaveBulk(bulk))

            ' For CMS rows each 7Q sub-row gets the path from GetConfigFileName in 7Q917 and in
            ' 7Q914 the blob hash of the bytes stored under the 7Q801 value. A missing file stores
            ' a null path and the marker FILE_NOT_EXISTS; any exception is logged and stores
            ' EXCEPTION_GETTING_FILE, so one bad attachment does not stop the loop.
            If oRowClone.TableID = "9S" Then
                For Each oSubRowCMS In oRowClone.SubRows
                    If oSubRowCMS.TableID = "7Q" Then
                        Try
                            Dim strFileNameLocal As String = GetConfigFileName(oSubRowCMS, oRowClone)
                            If clArchiveStorage.Exists(oSubRowCMS.FieldData("7Q801", Nothing).ValueString) Then
                                oSubRowCMS.SetFieldData("7Q917", strFileNameLocal, False)
                                oSubRowCMS.SetFieldData("7Q914", clGitlabApi.CalcBlobHash(clArchiveStorage.ReadAllBytes(oSubRowCMS.FieldData("7Q801", Nothing).ValueString)), False)
                            Else
                                oSubRowCMS.SetFieldData("7Q917", Nothing, False)
                                oSubRowCMS.SetFieldData("7Q914", "FILE_NOT_EXISTS", False)

                            End If
                        Catch ex As Exception
                            LogException("mdConfigurationManagement:UpdateConfigElementRecords", ex)
                            oSubRowCMS.SetFieldData("7Q917", Nothing, False)
                            oSubRowCMS.SetFieldData("7Q914", "EXCEPTION_GETTING_FILE", False)
                        End Try

                    End If
                Next
            End If

            If oProgress IsNot Nothing Then
                oProgress.Increment(1, Nothing)
            End If

            ' The check runs before the increment and after the row was queued. Traced: the
            ' counter is 100 after row 100, so at row 101 the flush sends rows 1 to 101; it is
            ' reset and counted to 1, and row 201 then flushes rows 102 to 201. Only top-level
            ' rows are counted, not the sub-rows queued with them.
            If lastSaveItemCount = 100 Then
                bulk.SaveApplyConfig(oDataBlock, Nothing, Nothing, False, Nothing)
                bulk = New clRowObjectsBulk()
                lastSaveItemCount = 0
            End If

            lastSaveItemCount += 1
        Next
        ' The FL rows found here are queued into the same bulk after the first pass; only keys
        ' that FieldMap.IsDefaultField accepts get their path and hash fields cleared.
        If oConfigType = enConfigType.enDataBaseConfig Then

            'Alle weiteren ConfigPath der FL-Tabelle zurücksetzen
            Dim oSQL As clSQLQueryNew = New clSQLQueryNew(FL.Table, enSqlFlags.None)
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("00917"))
            For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
                If FieldMap.IsDefaultField(oRow.Key) Then
                    oRow.SetFieldData(oRow.Table.ConfigPathField, Nothing)
                    oRow.SetFieldData(oRow.Table.ConfigHashField, Nothing)
                    oRow.SaveBulk(bulk)
                End If
            Next
        End If

        oRows = Nothing
        ' In this pass the file name and hash are computed once per set, from the whole set and
        ' from the Owner of its first row with a new clRowIdentifier.
        Dim oBulkData As List(Of List(Of clRowData)) = GetRowSets(oDataBlock, oConfigType)
        If oProgress IsNot Nothing Then
            oProgress.ProgressMax += oBulkData.Count
        End If

        For Each oRowset In oBulkData

            Dim config_folder As String = ""
            Dim newRowset As New List(Of clRowData)

            strFileName = GetFileName(oRowset, oRowset.First.Owner, New clRowIdentifier, config_folder)
            strHash = GetGitHash(oRowset)

            For Each oRow In oRowset

                ' Unlike the first pass, the 7Q handling here runs on the original row before it
                ' is cloned; the markers and the catch behave the same way.
                If oRow.TableID = "9S" Then
                    For Each oSubRowCMS In oRow.SubRows
                        If oSubRowCMS.TableID = "7Q" Then
                            Try
                                Dim strFileNameLocal As String = GetConfigFileName(oSubRowCMS, oRow)
                                If clArchiveStorage.Exists(oSubRowCMS.FieldData("7Q801", Nothing).ValueString) Then
                                    oSubRowCMS.SetFieldData("7Q917", strFileNameLocal, False)
                                    oSubRowCMS.SetFieldData("7Q914", clGitlabApi.CalcBlobHash(clArchiveStorage.ReadAllBytes(oSubRowCMS.FieldData("7Q801", Nothing).ValueString)), False)
                                Else
                                    oSubRowCMS.SetFieldData("7Q917", Nothing, False)
                                    oSubRowCMS.SetFieldData("7Q914", "FILE_NOT_EXISTS", False)

                                End If
                            Catch ex As Exception
                                LogException("mdConfigurationManagement:UpdateConfigElementRecords", ex)
                                oSubRowCMS.SetFieldData("7Q917", Nothing, False)
                                oSubRowCMS.SetFieldData("7Q914", "EXCEPTION_GETTING_FILE", False)
                            End Try

                        End If
                    Next
                End If

                Dim oRowClone As clRowData = oRow.Clone()
                ChangeOwnerInConfigurationRow(oRowClone, Settings.UID)
                newRowset.Add(oRowClone)

            Next

            ' Stamping and queuing run only after every row of the set was cloned and reowned; the
            ' batch counter keeps counting across sets and carries over from the first pass.
            For Each oRow As clRowData In newRowset
                SetHashAndPathInRow(oRow, strFileName, strHash)

                oRow.GetSubRowsHierarchical().ForEach(Sub(oSingleRow) oSingleRow.SaveBulk(bulk))
                If lastSaveItemCount = 100 Then
                    bulk.SaveApplyConfig(oDataBlock, Nothing, Nothing, False, Nothing)
                    bulk = New clRowObjectsBulk()
                    lastSaveItemCount = 0
                End If

                lastSaveItemCount += 1

            Next

            If oProgress IsNot Nothing Then
                oProgress.Increment(1, Nothing)
            End If
        Next

        ' For CMS config, rows of xtbl.FI left-joined with xtbl.CS that find no 9S000 value but
        ' still hold 7Q914 and 7Q917 get both fields cleared and join the final batch.
        If oConfigType = enConfigType.enCMSConfig Then

            Dim oSQL As clSQLQueryNew = New clSQLQueryNew(xtbl.FI.Table, enSqlFlags.None)
            oSQL.Fields.AddRange(xtbl.FI.Table.Fields)
            oSQL.From.AddTable(xtbl.CS.Table, JOIN_TYPE.LEFT_JOIN)
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("9S000"))
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q914"))
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q917"))
            For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
                oRow.SetFieldData("7Q914", Nothing, False)
                oRow.SetFieldData("7Q917", Nothing, False)
                oRow.SaveBulk(bulk)
            Next
        End If

        ' The final flush always runs, also when nothing was queued since the last batch.
        bulk.SaveApplyConfig(oDataBlock, Nothing, Nothing, True, Nothing)

    End Sub

    ''' <summary>
    ''' Selects US rows whose 98800 is UserSpecial or group and whose 98914 or 98917 is set; the OR
    ''' filter is added as one nested part of the AND where clause. Each match has hash and path set
    ''' to Nothing through SetHashAndPathInRow and is saved with bulk.Save, not SaveApplyConfig.
    ''' </summary>
    Public Sub ClearNonConfigElementRecords(oDataBlock As clDataBlock, oProgress As clProgressCallback)
        If oProgress IsNot Nothing Then oProgress.Increment(1, _T("", Nothing))

        Dim oSQL As New clSQLQueryNew(xtbl.US.Table, enSqlFlags.None)
        oSQL.Where.AddSimplePart("98800", New String() {"UserSpecial", "group"}, enClause_Operator.Clause_IN)
        Dim oOuter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        oOuter.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("98914"))
        oOuter.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("98917"))
        oSQL.Where.Parts.Add(oOuter)
        Dim bulk As New clRowObjectsBulk()
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            SetHashAndPathInRow(oRow, Nothing, Nothing)
            oRow.SaveBulk(bulk)
        Next
        bulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)

    End Sub

    ''' <summary>
    ''' Writes hash and path into the table's config hash and path fields and recurses into
    ''' sub-rows. A 7Q row passed in directly stays unchanged, and 7Q sub-rows are skipped together
    ''' with everything below them.
    ''' </summary>
    Public Sub SetHashAndPathInRow(ByRef oRow As clRowData, strPath As String, strHash As String)
        If oRow.TableID <> "7Q" Then 'für den Dateianhang nur bei Prov/Zahl/Fleet
            oRow.SetFieldData(oRow.Table.ConfigHashField, strHash)
            oRow.SetFieldData(oRow.Table.ConfigPathField, strPath)

            For Each oSubRow As clRowData In oRow.SubRows
                If oSubRow.TableID <> "7Q" Then 'für den Dateianhang nur bei Prov/Zahl/Fleet
                    SetHashAndPathInRow(oSubRow, strPath, strHash)
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Builds 7Q813 + "_" + the 7Q801 file name with WebFullID replaced + "." + extension. Traced
    ''' with Owner "X", WebFullID "X+12", file "X+12.png", 7Q813 "logo": Substring(2) gives "12", so
    ''' the name is "logo_configuration+12.png". A WebFullID shorter than Owner plus "+" makes
    ''' Substring throw.
    ''' </summary>
    Friend Function GetConfigFileName(oFileRow As clRowData, oCMSRow As clRowData) As String
        Dim oFileName As New clFileName(FixPath(oFileRow.FieldData("7Q801", Nothing).ValueString))
        Dim strServerRelativePath As String = oFileRow.FieldData("7Q813", Nothing).ValueString & "_" &
                                              oFileName.FileName.Replace(oFileRow.Identifier.WebFullID, "configuration+" & oFileRow.Identifier.WebFullID.Substring((oFileRow.Owner & "+").Length)) &
                                              "." &
                                              oFileName.Extension

        ' 9S805 picks the folder. Every branch puts "/cms/" into the path, which is what the
        ' '%/cms/%' patterns in GetLocalConfigElements select for CMS config and exclude from
        ' system, product and accounting config.
        Select Case oCMSRow.FieldData("9S805", Nothing).ValueString
            Case "21"
                Return ProductConfigurationBasePath + oCMSRow.FieldData("9S803", Nothing).ValueString & "/cms/" + strServerRelativePath
            Case "29"
                Return ProductConfigurationBasePath & oCMSRow.FieldData("9S804", Nothing).ValueString & "/cms/" & xtbl.TF.Table.Entity & "/" & strServerRelativePath
            Case "2A"
                Return "ixberen/issuer/cms/" + strServerRelativePath
            Case Else
                Return "ixberen/cms/" + strServerRelativePath
        End Select

    End Function

    ''' <summary>
    ''' Returns one element per local (hash, path) pair, per stored element of the branch, or per
    ''' matched pair of both. Because of the full outer join, either side's columns can be null. The
    ''' result is empty for enNone or when the config type maps to no tables.
    ''' </summary>
    Public Function GetLocalConfigElements(oDataBlock As clDataBlock, oConfigType As enConfigType, strBranch As String, Optional bWithRenames As Boolean = False) As List(Of clConfigurationElement)
        Dim oResults As List(Of clConfigurationElement) = New List(Of clConfigurationElement)()

        If oConfigType = enConfigType.enNone Then Return oResults

        Dim arrLocalQueries As New List(Of String)()
        For Each tableEntry In TableIDsForConfigType(oConfigType)
            Dim oTM As TableMap.Entry = TableMap(tableEntry)
            Dim oHashSQL As New clSQLQueryNew(oTM, enSqlFlags.None)
            ' The aliases line up with the column list of the localconfig CTE, so every UNION ALL
            ' branch needs the same columns in the same order. That is why tables without modified
            ' columns get NULL constants and why IS_AUTOCOUNTER is added to all branches or to
            ' none.
            oHashSQL.Fields.Add(New clSQLQueryNew.clAdvancedField(oTM.ConfigHashField, "CONFIG_HASH"))
            oHashSQL.Fields.Add(New clSQLQueryNew.clAdvancedField(oTM.ConfigPathField, "CONFIG_PATH"))
            If oTM.ContainsModifiedColumns Then
                oHashSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField(oTM.ModifiedField, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, "MODIFIED"))
                ' Correlated subquery on the same table under the token alias: it takes the
                ' modifying user of a row with the same config path whose modified value equals
                ' the group maximum, and TOP 1 picks one row on ties.
                oHashSQL.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField("SELECT TOP 1 " & oTM.ModifiedUserField.GetSQLWithAlias(False, """" & oTM.Token & """", enSqlFlags.None) & " FROM " & oTM.SQLTableName & " """ & oTM.Token & """ WHERE " & oTM.ModifiedField.GetSQLWithAlias(False, """" & oTM.Token & """", enSqlFlags.None) & " = MAX(" & oTM.ModifiedField.GetSQL() & ") AND " & oTM.ConfigPathField.GetSQLWithAlias(False, """" & oTM.Token & """", enSqlFlags.None) & " = " & oTM.ConfigPathField.GetSQL(), "MODIFIER"))
            Else
                oHashSQL.Fields.Add(New clSQLQueryNew.clConstantField("NULL", "MODIFIED"))
                oHashSQL.Fields.Add(New clSQLQueryNew.clConstantField("NULL", "MODIFIER"))
            End If
            If bWithRenames Then
                If oTM.KeyField.FieldType = enFieldType.enAutoCounterXP Then
                    oHashSQL.Fields.Add(New clSQLQueryNew.clConstantField("1", "IS_AUTOCOUNTER"))
                Else
                    oHashSQL.Fields.Add(New clSQLQueryNew.clConstantField("0", "IS_AUTOCOUNTER"))
                End If
            End If
            ' Table-specific filters: 93 keeps only InternalCode for system config and otherwise
            ' the ConfigManagementProperties list; 7Q keeps rows with 7Q809 false; 91 keeps rows
            ' with 91500 true.
            If oTM.TableID = "93" Then
                If oConfigType = enConfigType.enSystemConfig Then
                    oHashSQL.Where.AddSimplePart("93000", "InternalCode")
                Else
                    oHashSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("93000", Settings.DBProps.ConfigManagementProperties()))
                End If
            ElseIf oTM.TableID = "7Q" Then
                '7Q-Anlagen Kennzeichen das kein Dokument ist
                oHashSQL.Where.AddSimplePart("7Q809", False)
            ElseIf oTM.TableID = "91" Then
                oHashSQL.Where.AddSimplePart("91500", True)
            End If

            If oTM.ContainsVersionColumn Then
                '20240416 - keinerei Config, falls Datensatz eine Version hat
                oHashSQL.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(oTM.VersionField))
            End If
            ' Rows flagged in the config-ignore column are left out, like versioned rows above.
            If oTM.ContainsConfigIgnoreColumn Then
                oHashSQL.Where.AddSimplePart(oTM.ConfigIgnoreField, False)
            End If
            oHashSQL.Distinct = True
            ' Grouping gives one row per (hash, path) per table; the same pair from several tables
            ' is merged later by the outer GROUP BY.
            oHashSQL.GroupBy.AddRange(New FieldMap.Entry() {oTM.ConfigHashField, oTM.ConfigPathField})
            arrLocalQueries.Add(oHashSQL.GetSQLEx(enSqlFlags.WithNoLock))
        Next

        If arrLocalQueries.Count > 0 Then
            ' The branch goes into SQL literals, so single quotes are doubled ("o'x" becomes
            ' "o''x") and Nothing becomes an empty string.
            Dim strBranchSql As String = If(strBranch, "").Replace("'", "''")
            ' localconfig drops pairs with an empty hash or path; the outer select then takes
            ' MAX(MODIFIED) per pair and the modifier of the latest row with that path.
            Dim strSQL As String = "WITH localconfig AS (
	SELECT CONFIG_HASH, CONFIG_PATH, MODIFIED , MODIFIER " & If(bWithRenames, ", IS_AUTOCOUNTER ", "") & "
FROM 
(
(" + String.Join(")
UNION ALL
(
", arrLocalQueries.ToArray()) + ")
) config
 WHERE IsNull(CONFIG_HASH, '') != '' AND IsNull(CONFIG_PATH, '') != '')


SELECT CONFIG_HASH, CONFIG_PATH, MODIFIED , MODIFIER, CE_Hash, CE_Element FROM (
SELECT CONFIG_HASH, CONFIG_PATH , MAX(MODIFIED) AS MODIFIED 
, (SELECT TOP 1 configtest.MODIFIER FROM localconfig configtest WHERE configtest.MODIFIED = MAX(localconfig.MODIFIED) AND configtest.CONFIG_PATH = localconfig.CONFIG_PATH) AS MODIFIER
" & If(bWithRenames, ", IS_AUTOCOUNTER ", "") & "
FROM localconfig
"

            ' Ignore conditions apply to the local side before grouping; empty results are removed
            ' so that no empty "WHERE ()" is produced.
            Dim whereParts As New List(Of String)()
            Select Case oConfigType
                Case enConfigType.enProductConfig
                    whereParts.Add(GetProductIgnoreCondition(oDataBlock))
                Case enConfigType.enWholeConfig, enConfigType.enCMSConfig
                    whereParts.Add(GetProductIgnoreCondition(oDataBlock))
                    whereParts.Add(GetCMSIssuerIgnoreCondition(oDataBlock))
            End Select
            whereParts.RemoveAll(Function(strCondition As String) strCondition Is Nothing OrElse IsEmpty(strCondition.Trim()))

            If whereParts.Count > 0 Then
                strSQL &= "WHERE (" + String.Join(vbCrLf & "AND" & vbCrLf, whereParts.ToArray()) + ")"
            End If

            ' Joining on the branch inside ON keeps stored elements of other branches as unmatched
            ' rows. With bWithRenames a local path of an autocounter table may also match through
            ' a LIKE pattern built from a prefix of CE_Element, a literal underscore ('[_]'
            ' escapes the wildcard) and its last four characters.
            strSQL &= "GROUP BY CONFIG_HASH, CONFIG_PATH" & If(bWithRenames, ", IS_AUTOCOUNTER ", "") & vbCrLf & ")temp" & vbCrLf &
                      vbCrLf &
                      "FULL OUTER JOIN Config_CE_ConfigurationElements " & vbCrLf &
                      "	On" & vbCrLf &
                     If(bWithRenames, "((CONFIG_PATH LIKE LEFT(CE_Element, len(CE_Element) - (CharIndex('/', REVERSE(CE_Element) + '/') -10) ) + '[_]%' + RIGHT(CE_Element, 4) AND IS_AUTOCOUNTER = 1) OR CE_Element = CONFIG_PATH)", "CE_Element = CONFIG_PATH") & vbCrLf &
                      "And" & vbCrLf &
                      "CE_Branch = '" & strBranchSql & "'" & vbCrLf

            ' Each type tests CONFIG_PATH or CE_Element, so elements known on only one side still
            ' pass. In LIKE, '_' is one character: 'ixberen/language/__/_%.xml%' matches
            ' "ixberen/language/de/texts.xml", and '__-__' matches folders such as "de-ch".
            ' enWholeConfig adds no type filter.
            Dim oInnerWhereParts As New List(Of String)()
            Select Case oConfigType
                Case enConfigType.enSystemConfig
                    oInnerWhereParts.Add("((CONFIG_PATH NOT LIKE 'ixberen/product/%' " & vbCrLf &
                    "AND CONFIG_PATH NOT LIKE '%/cms/%'" & vbCrLf &
                    "AND CONFIG_PATH NOT LIKE 'ixberen/config/fieldmap/t%'" & vbCrLf &
                    "AND CONFIG_PATH NOT LIKE 'ixberen/config/settings/%'" & vbCrLf &
                    "AND CONFIG_PATH NOT LIKE 'ixberen/accounting/%'" & vbCrLf &
                    "AND CONFIG_PATH NOT LIKE 'ixberen/language/__/_%.xml%'" & vbCrLf &
                    "AND CONFIG_PATH NOT LIKE 'ixberen/language/__-__/_%.xml%'" & vbCrLf &
                    "AND IsNull(CONFIG_PATH,'') NOT LIKE 'dalmeRia/%')OR (CE_Element NOT LIKE 'ixberen/product/%' " & vbCrLf &
                    "AND CE_Element NOT LIKE '%/cms/%'" & vbCrLf &
                    "AND CE_Element NOT LIKE 'ixberen/config/fieldmap/t%'" & vbCrLf &
                    "AND CE_Element NOT LIKE 'ixberen/config/settings/%'" & vbCrLf &
                    "AND CE_Element NOT LIKE 'ixberen/accounting/%'" & vbCrLf &
                    "AND CE_Element NOT LIKE 'ixberen/language/__/_%.xml%'" & vbCrLf &
                    "AND CE_Element NOT LIKE 'ixberen/language/__-__/_%.xml%')" & vbCrLf &
                    "AND IsNull(CE_Element,'') NOT LIKE 'dalmeRia/%')AND (CONFIG_PATH LIKE '%.xml' OR CE_Element LIKE '%.xml')")
                Case enConfigType.enProductConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE 'ixberen/product/%' AND CONFIG_PATH NOT LIKE '%/cms/%')" & vbCrLf &
                                         "OR (CE_Element LIKE 'ixberen/product/%' AND CE_Element NOT LIKE '%/cms/%'))" & vbCrLf &
                                         "AND" & vbCrLf &
                                         " (CONFIG_PATH LIKE '%.xml' OR CE_Element LIKE '%.xml')")
                Case enConfigType.enAccountingConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE 'ixberen/accounting/%' AND CONFIG_PATH NOT LIKE '%/cms/%')" & vbCrLf &
                                         "OR (CE_Element LIKE 'ixberen/accounting/%' AND CE_Element NOT LIKE '%/cms/%'))" & vbCrLf &
                                         "AND" & vbCrLf &
                                         " (CONFIG_PATH LIKE '%.xml' OR CE_Element LIKE '%.xml')")
                Case enConfigType.enAifConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE 'dalmeRia/%')" & vbCrLf &
                                         "OR (CE_Element LIKE 'dalmeRia/%'))" & vbCrLf)
                Case enConfigType.enSettingsConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE 'ixberen/config/settings/%')" & vbCrLf &
                                         "OR (CE_Element LIKE 'ixberen/config/settings/%'))" & vbCrLf)
                Case enConfigType.enDataBaseConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE 'ixberen/config/fieldmap/t%')" & vbCrLf &
                                         "OR (CE_Element LIKE 'ixberen/config/fieldmap/t%'))" & vbCrLf)
                Case enConfigType.enCMSConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE '%/cms/%')" & vbCrLf &
                                         "OR (CE_Element LIKE '%/cms/%'))" & vbCrLf)
                Case enConfigType.eni18nConfig
                    oInnerWhereParts.Add("((CONFIG_PATH LIKE 'ixberen/language/__/_%.xml%' OR CONFIG_PATH LIKE 'ixberen/language/__-__/_%.xml%')" & vbCrLf &
                                         "OR (CE_Element LIKE 'ixberen/language/__/_%.xml%' OR CE_Element LIKE 'ixberen/language/__-__/_%.xml%'))" & vbCrLf)

            End Select

            ' The join below wraps each part in parentheses, so this OR stays grouped: "(type
            ' filter) AND (CE_Branch = 'x' OR CE_Branch IS NULL)". The IS NULL case keeps rows
            ' that exist only locally.
            oInnerWhereParts.Add("CE_Branch = '" & strBranchSql & "' OR CE_Branch IS NULL")

            If oInnerWhereParts.Count > 0 Then
                strSQL &= "WHERE (" + String.Join(")" & vbCrLf & "AND" & vbCrLf & "(", oInnerWhereParts.ToArray()) + ")"
            End If


            ' Column order follows the final SELECT: local hash, local path, modified, modifier,
            ' CE_Hash, CE_Element. The DBNull checks leave unset whichever side the full join did
            ' not find, and both paths pass through Decode.
            For Each oRow As DataRow In oDataBlock.GetDataEngine().GetDataTableFromQuery(strSQL, True, Nothing, -1).Rows
                Dim oResult As New clConfigurationElement()
                If Not TypeOf (oRow(0)) Is DBNull Then
                    oResult.HashLocal = MakeText(oRow(0))
                End If
                If Not TypeOf (oRow(1)) Is DBNull Then
                    oResult.FileNameLocal = Decode(MakeText(oRow(1)))
                End If
                If Not TypeOf (oRow(2)) Is DBNull Then
                    oResult.SetModified(MakedateNullable(oRow(2), Nothing))
                End If
                If Not TypeOf (oRow(3)) Is DBNull Then
                    oResult.SetModifiedBy(MakeText(oRow(3)))
                End If
                If Not TypeOf (oRow(4)) Is DBNull Then
                    oResult.HashGit = MakeText(oRow(4))
                End If
                If Not TypeOf (oRow(5)) Is DBNull Then
                    oResult.FileNameServer = Decode(MakeText(oRow(5)))
                End If

                ' In CMS config any non-empty FileName not ending in .xml is marked as a file.
                If oConfigType = enConfigType.enCMSConfig AndAlso IsNotEmpty(oResult.FileName) AndAlso Not oResult.FileName.EndsWithCI(".xml") Then
                    oResult.IsFile = True
                End If
                oResults.Add(oResult)
            Next

            ' Both post-processing calls run in this order, and only when at least one table query
            ' was built.
            AddMandatorConfigToConfigurationElements(oDataBlock, oResults, oConfigType)

            RemoveUnAllowedElementsFromConfiguration(oConfigType, oResults)
        End If

        Return oResults
    End Function

    ''' <summary>
    ''' The SQL produces the condition text itself, one string per product that is ignored directly
    ''' or through its company. Traced: owner "P1" yields "CONFIG_PATH NOT LIKE
    ''' 'ixberen/product/P1/%' AND CONFIG_PATH NOT LIKE 'ixberen/accounting/P1/%'", and an owner
    ''' "O'x" becomes "O''x".
    ''' </summary>
    Private Function GetProductIgnoreCondition(oDataBlock As clDataBlock) As String

        Dim strSQL As String = "SELECT 'CONFIG_PATH NOT LIKE ''ixberen/product/' + REPLACE(PR_Owner, '''', '''''') + '/%'' AND CONFIG_PATH NOT LIKE ''ixberen/accounting/' + REPLACE(PR_Owner, '''', '''''') + '/%'''" &
                          " FROM Agentur_PR_Produkte WITH (NOLOCK) WHERE PR_ConfigIgnore = 1 OR PR_Gesellschaft IN (SELECT GS_Kuerzel FROM Agentur_GS_Gesellschaften WITH (NOLOCK) WHERE GS_ConfigIgnore = 1)"
        Dim bError As Boolean = False
        Dim oProductIgnoreRows As Object(,) = oDataBlock.GetDataEngine().GetListFromQuery(strSQL, False, bError, Nothing, True, -1)

        Dim itemList As New List(Of String)()
        ' A null result is treated as no ignored products.
        If Not oProductIgnoreRows Is Nothing Then
            For Each obj In oProductIgnoreRows
                itemList.Add(MakeText(obj))
            Next
        End If

        ' All strings are joined with AND inside parentheses; without ignored products an empty
        ' string is returned, which the caller drops.
        If itemList.Count > 0 Then
            Return vbCrLf & "(" + String.Join(vbCrLf & " AND " & vbCrLf, itemList.ToArray()) + ")" & vbCrLf
        Else
            Return ""
        End If
    End Function

#End Region

End Module
