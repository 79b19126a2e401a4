' Seeds missing default entries into database tables and runs large UPDATE statements in repeated
' batches. UpdateDefaultEntries loads default rows for distribution and product owners and inserts
' only those not yet present: address types by key, address patterns only into an empty table,
' property event types per owner, and message types for DalmeRia. The batch helpers repeat one
' statement until a pass changes no rows or a 10000-pass cap runs out; the string overload builds
' an UPDATE TOP statement that also flags rows as changed.
Imports Microsoft.Data.SqlClient
Imports Renci.SshNet.Common
Imports eAgentur.EricClient.Antrag.Fields
Imports eAgentur.EricClient.Antrag.Tables
Imports mimevel.EricClient

Partial Public Class clDBPatches


    Private Sub UpdateDefaultEntries()
        Dim ProductNumbers = DataEngine.GetProducts
        ' Existing address type IDs are read once into a hash set, so each default row is checked
        ' by lookup instead of a query.
        Dim TA_ADRESSTYPENIDs = DirectCast(DataEngine.GetDataTableFromQuery("SELECT TA_ID FROM Agentur_TA_AdressTypen"), DataTable).Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr(0))).ToHashSet
        Dim strQ As clSQLQuery

        ' B1 rows are inserted only while this is True, so address patterns fill an empty table
        ' and are never merged into existing ones.
        Dim AM_Empty = Not MakeBool(ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM Agentur_AM_AdressMuster"))

        ' Stays Nothing unless the software is DalmeRia. It is only read in the DalmeRia
        ' branch.
        Dim MT_IDs As HashSet(Of String) = Nothing
        If Software = mdFieldmap.enSoftware.enDalmeRia Then
            MT_IDs = DirectCast(DataEngine.GetDataTableFromQuery("SELECT MT_ID FROM AIFM_MT_MeldungsTypen"), DataTable).Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr(0))).ToHashSet
        End If

        For Each o In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerVertrieb)
            For Each row In o.Rows
                ' The branches are tested in order and are exclusive, so a row matching an earlier
                ' TableID never reaches the DalmeRia check below.
                If row.TableID = "B9" AndAlso TA_ADRESSTYPENIDs.Contains(row.Key) = False Then
                    row.Identifier.Owner = xtbl.TA.Table.DefaultOwner
                    strQ = New clSQLQuery(DataEngine)
                    strQ.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT
                    strQ.AddFieldsAndValues(row.ToFieldDataArray)
                    strQ.AddFieldAndValue("B9999", xtbl.TA.Table.DefaultOwner)
                    strQ.AddFieldAndValue("B9903", Now)
                    strQ.AddFieldAndValue("B9904", "mimevel")
                    strQ.Execute()
                ElseIf row.TableID = "B1" AndAlso AM_Empty Then
                    strQ = New clSQLQuery(DataEngine)
                    strQ.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT
                    strQ.AddFieldsAndValues(row.ToFieldDataArray)
                    strQ.AddFieldAndValue("B1999", xtbl.AM.Table.DefaultOwner)
                    strQ.Execute()
                ElseIf mdTools.IsOneOf(row.TableID, "74", "75", "7B") Then
                    Dim EventTypeConfig = clArchive.GetConfig(row.TableID).EventTypeConfig
                    Dim IsPropFieldData = row.FieldData(EventTypeConfig.IsPropertyFieldID)
                    ' Only event types flagged as properties are seeded; other rows of these
                    ' tables are skipped.
                    If IsPropFieldData.ValueBoolean Then
                        strQ = New clSQLQuery(DataEngine)
                        strQ.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
                        ' The count acts as an existence test for this key under the default
                        ' owner, so reruns insert nothing twice.
                        strQ.AddField(EventTypeConfig.Table.KeyField.FieldID, GroupFunction:=clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount)
                        strQ.AddSimpleWhereClause(EventTypeConfig.Table.KeyField.FieldID, row.Key)
                        strQ.AddSimpleWhereClause(EventTypeConfig.Table.OwnerField, EventTypeConfig.Table.DefaultOwner)
                        If DataEngine.GetBoolFromQuery(strQ) = False Then
                            ' Keys and owner have single quotes doubled before being embedded, so
                            ' a key like O'Brien becomes 'O''Brien'; the type and free-entry
                            ' values come from GetSQL.
                            ExecLayer.Execute(String.Format("INSERT INTO {0} ({1}_EreignisTyp, {1}_IsProperty, {1}_DatenTypProp, {1}_FreieEingabeProp, {1}_Owner, {1}_Changed)", EventTypeConfig.Table.SQLTableName, EventTypeConfig.Table.Token) & vbNewLine &
                    String.Format("VALUES ('{0}', 1, {1}, {2}, '{3}', 1)", Replace(row.Key, "'", "''"), row.FieldData(EventTypeConfig.PropTypeFieldID).GetSQL(), row.FieldData(EventTypeConfig.PropFreeEntryFieldID).GetSQL(), Replace(EventTypeConfig.Table.DefaultOwner, "'", "''")), True,, True)
                        End If
                    End If
                ElseIf Software = mdFieldmap.enSoftware.enDalmeRia Then
                    If row.TableID = "Q2" AndAlso MT_IDs.Contains(row.Key) = False Then
                        ' The row is cloned for insertion under its own key, and only its owner is
                        ' replaced before saving.
                        Dim NewData = row.CloneForAddNew(row.Key)
                        NewData.Owner = xtbl.MT.Table.DefaultOwner
                        DataEngine.AddNewData_NoLog({NewData}, True, "mimevel", Nothing)
                    End If
                End If
            Next
        Next

        ' Product-owned property event types are checked and inserted once per product, so 2 such
        ' rows and 3 products give up to 6 inserts.
        For Each o In clDefaultEntries.LoadDefaults(enOwnerType.enOwnerProdukt)
            For Each row In o.Rows
                If row.TableID = "76" Then
                    Dim EventTypeConfig = clArchive.GetConfig(row.TableID).EventTypeConfig
                    Dim IsPropFieldData = row.FieldData(EventTypeConfig.IsPropertyFieldID)
                    If IsPropFieldData.ValueBoolean Then
                        For Each ProdNo In ProductNumbers
                            strQ = New clSQLQuery(DataEngine)
                            strQ.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
                            strQ.AddField(EventTypeConfig.Table.KeyField.FieldID, GroupFunction:=clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount)
                            strQ.AddSimpleWhereClause(EventTypeConfig.Table.KeyField.FieldID, row.Key)
                            strQ.AddSimpleWhereClause(EventTypeConfig.Table.OwnerField, ProdNo)
                            If DataEngine.GetBoolFromQuery(strQ) = False Then
                                ' Column order here is key, IsProperty, property type, free entry,
                                ' owner, changed flag, which must match the VALUES list below.
                                ExecLayer.Execute(
                                TranslateFIDandTIDs(String.Format("INSERT INTO {0} (fid{1}000, fid{1}801, fid{1}802, fid{1}803, fid{1}999, fid{1}900)", EventTypeConfig.Table.SQLTableName, EventTypeConfig.Table.TableID)) & vbNewLine &
                    String.Format("VALUES ('{0}', 1, {1}, {2}, '{3}', 1)", Replace(row.Key, "'", "''"), row.FieldData(EventTypeConfig.PropTypeFieldID).GetSQL(), row.FieldData(EventTypeConfig.PropFreeEntryFieldID).GetSQL(), Replace(ProdNo, "'", "''")), True,, True)
                            End If
                        Next
                    End If
                End If
            Next
        Next

    End Sub

    Friend Shared Function ExecuteBatchedUpdates(oExecLayer As clExecLayer, strSql As String) As Boolean
        ' Counts down the passes still allowed; at zero the loop stops even if rows remain.
        Dim i As Integer = 10000
        Dim lngImpactedRows As Integer
        Do
            ' The affected-row count from each pass decides whether another pass runs.
            oExecLayer.Execute(strSql, True, -1, True, lngImpactedRows)
            i -= 1
        Loop While lngImpactedRows > 0 AndAlso i > 0
        ' True only when passes remain, i.e. a pass changed no rows before the cap; after 10000
        ' full passes it returns False.
        Return (i > 0)
    End Function

    Friend Function ExecuteBatchedUpdates(strSql As String) As Boolean
        ' Delegates to the shared overload using this instance's execution layer.
        Return ExecuteBatchedUpdates(Me.ExecLayer, strSql)
    End Function

    Friend Sub ExecuteBatchedUpdates(strTableName As String, SetStatements As String, Where As String, Optional batchSize As Integer = 10000)
        ' The column prefix is the part after the first underscore, so Agentur_TA_AdressTypen
        ' gives TA_Changed; Where is inserted verbatim and must exclude already updated rows, or
        ' passes continue until the cap.
        Dim strSql = String.Format("UPDATE TOP ({0}) {1}" & vbNewLine &
                                   "SET {2}_Changed = 1, {3}" & vbNewLine &
                                   "{4}",
                                   batchSize, strTableName, strTableName.Split("_"c)(1), SetStatements, Where)
        ' Reaching the cap is reported to the user.
        If Not ExecuteBatchedUpdates(strSql) Then
            ShowError(_TF("Patch {0} did not update all rows", strSql))
        End If
    End Sub

End Class
