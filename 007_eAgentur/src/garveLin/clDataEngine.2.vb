Option Strict Off
Option Explicit On

Imports eAgentur
Imports System.Text
Imports System.ComponentModel
Imports mimevel.http
Imports mimevel.common.Exceptions
Imports garveLin
Imports mimevel.common.CSharp
Imports eAgentur.xtbl
Imports garveLin.Net.Tools
Imports mimevel

Namespace Global.eAgentur
'***************************************************************
' Allgemeine Datenfunktionen für den Datenzugriff
'***************************************************************


Partial Public Class clDataEngine
    Implements IDisposable


    'Delete aus der Datenbank beim Synchronisieren holen
    Public Shared Sub DeleteData_Sync(oDataBlock As clDataBlock, oDeleteID As clRowIdentifier, strUser As String)

        oDataBlock.GetDataEngine.DeleteData_int(oDataBlock, {oDeleteID}, False, GetUsernameForLogging(strUser), bCheckRefInt:=False, bCheckReadOnly:=False, lAdditionalMessageEventType:=clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, oSaveSession:=Nothing)

    End Sub

    Friend Sub DeleteData_Patch(arrDeleteRows As clRowData(), strUser As String)

        DeleteData_Core(Nothing, Nothing, arrDeleteRows, True, GetUsernameForLogging(strUser), False, False, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, Nothing)

    End Sub


    Private Sub DeleteData_int(ByVal oDataBlock As clDataBlock, ByVal arrDeleteIDs As clRowIdentifier(), ByVal bDLChangedFlag As Boolean, strUser As String, bCheckRefInt As Boolean, bCheckReadOnly As Boolean, lAdditionalMessageEventType As clDataChangeEventMgr.enChangeEventMessageType, oSaveSession As clDataBlock.clSaveSession)

        DeleteData_Core(oDataBlock, Function(a) oDataBlock.QueryRows(a), arrDeleteIDs, bDLChangedFlag, GetUsernameForLogging(strUser), bCheckRefInt, bCheckReadOnly, lAdditionalMessageEventType, Nothing, oSaveSession)

    End Sub

    ''' <summary>
    ''' NUR INTERN VERWENDEN
    ''' Wird als Optimierung verwendet. Der DL wird nur dann bei Änderungen beschrieben, wenn irgendwo gar kein Sync-Tool läuft (wird bei Triggern festgestellt).
    ''' Dann spart man sich nämlich das setzen des DL beim Upload, wenn es eh noch nie gesetzt wurde.
    ''' </summary>
    Friend Sub DeleteData_NoChanged(oDataBlock As clDataBlock, arrDeleteIDs As clRowIdentifier(), bCheckRefInt As Boolean, bCheckReadOnly As Boolean, lAdditionalMessageEventType As clDataChangeEventMgr.enChangeEventMessageType, oProgress As clProgressCallback, oSaveSession As clDataBlock.clSaveSession)
        DeleteData_Core(oDataBlock, Function(a) oDataBlock.QueryRows(a), arrDeleteIDs, False, strUser:=GetUsernameForLogging(Nothing), bCheckRefInt, bCheckReadOnly, lAdditionalMessageEventType, oProgress, oSaveSession)
    End Sub

    Private Sub DeleteData_Core(oDataBlock As clDataBlock, oQueryRowFunction As Func(Of clRowIdentifier(), clRowData()), arrDeleteIDs As clRowIdentifier(), bDLChangedFlag As Boolean, strUser As String, bCheckRefInt As Boolean, bCheckReadOnly As Boolean, lAdditionalMessageEventType As clDataChangeEventMgr.enChangeEventMessageType, oProgress As clProgressCallback, oSaveSession As clDataBlock.clSaveSession)

        Dim oSQL As clSQLQuery
        Dim oTrans As clExecLayer.clSqlTransaction = Nothing
        Dim arrDeleteRows As clRowData()

        'User bestimmen:
        strUser = GetUsernameForLogging(strUser)


        Try

            oTrans = ExecLayer.TryBeginTrans()

            If oQueryRowFunction Is Nothing Then
                arrDeleteRows = arrDeleteIDs.Select(Function(ri) DirectCast(ri, clRowData)).ToArray
            Else
                arrDeleteRows = oQueryRowFunction(arrDeleteIDs)
            End If

            If oProgress IsNot Nothing Then oProgress.ProgressMax = arrDeleteRows.Length

            If bCheckRefInt Then
                'Prüft, ob ein zu löschender Datensatz noch referenziert wird.
                Dim oNonDeletableRecords = New List(Of clRowData)
                Dim oBlockingRecords = New List(Of clRowData)
                GetReferencingRecords(arrDeleteRows, True, oNonDeletableRecords, oBlockingRecords)


                If oBlockingRecords.Count > 0 Then
                    Dim sMessage = ""
                    Dim i = 0
                    For Each oBlockingRecord In oBlockingRecords.Take(25)
                        sMessage &= oBlockingRecord.Table.FriendlyName & " (" & oBlockingRecord.Table.TableID & "): Datensatz " & oBlockingRecord.Key & "/" & oBlockingRecord.Owner & vbNewLine
                        i += 1
                    Next
                    If mdTools.IsNotEmpty(sMessage) Then
                        sMessage = "Ein Datensatz in der Tabelle " & arrDeleteIDs.First.Table.FriendlyName & "(" & arrDeleteIDs.First.Table.TableID & ") konnte nicht gelöscht werden!" &
                                vbNewLine &
                                "Er wird noch von folgenden Datensätzen referenziert:" & vbNewLine &
                                sMessage
                        If i >= 25 Then
                            sMessage &= vbNewLine & " ..."
                        End If
                        Throw New MimevelException(sMessage)
                    End If
                End If

            End If

            Const iMaxRowsPerDeleteStatement As Integer = 10_000
            Dim iRowIndex = 0
            For Each chunkedDeleteRows In arrDeleteRows.GroupBy(Function(a)
                                                                    Dim iChunk = iRowIndex \ iMaxRowsPerDeleteStatement
                                                                    iRowIndex += 1
                                                                    Return iChunk
                                                                End Function,
                                                                Function(Chunk, a) New With {.Chunk = Chunk, .Rows = a})

                Dim sbDeleteStatements As New StringBuilder(capacity:=iMaxRowsPerDeleteStatement * 100)
                Dim oSaveSessions As New List(Of Func(Of Object))

                For Each oDeleteRecord In chunkedDeleteRows.Rows
                    RequiresDatabaseChangeRight(oDataBlock, oDeleteRecord, $"Datensätze in Tabelle {{0}} zu löschen")

                    If oProgress IsNot Nothing Then
                        oProgress.Increment(1, Nothing)
                        If oProgress.UserTerminated Then
                            Throw New MimevelException("Die Löschung wurde abgebrochen.")
                        End If
                    End If

                    If String.IsNullOrEmpty(oDeleteRecord.Key) Then
                        Throw New MimevelException("DeleteData: Der Key darf nicht leer sein!")
                    End If

                    Dim oTableKeyData = oDeleteRecord.FieldData(oDeleteRecord.Table.KeyField)
                    Dim oTableOwnerData = oDeleteRecord.FieldData(oDeleteRecord.Table.OwnerField)
                    If oTableKeyData.ValueStringNullable Is Nothing OrElse oTableOwnerData.ValueStringNullable Is Nothing Then
                        'Es wurde nicht richtig geladen. Keine weitere(n) DL-Eintrag/Einträge erzeugen, auch keine Done/deleted (Lösch)-Einträge vornehmen!
                        If oDeleteRecord.Status = clRowData.enRowStatus.enPreparedForAdding Then
                            Continue For
                        ElseIf oDeleteRecord.Status <> clRowData.enRowStatus.enReady Then
                            Throw New MimevelException("Der Datensatz " & DirectCast(oDeleteRecord, clRowIdentifier).ToString() & " konnte nicht oder nur unvollständig aus der Datenbank geladen werden." & vbNewLine &
                                                      "Der Löscheintrag konnte nicht erzeugt werden. Die gesamte Lösch-Transaktion wird nun rückgängig gemacht.")
                        End If
                    End If

                    If bCheckReadOnly AndAlso oDeleteRecord.ReadOnly Then
                        Throw New MimevelException("Der Datensatz " & oDeleteRecord.Identifier.ToString() & " ist schreibgeschützt und kann nicht gelöscht werden.")
                    End If

#Region "DL-bzw info falls variante"
                    'beim Löschen wird auch der gesamte datensatz in xml gepackt und in t94 gelegt

                    Dim sXML As String = oDeleteRecord.ToXML(False, False, False, False, True, False, Nothing, True)

                    'Change Flag unbedingt mit durchspielen! Bei Setup / Init muss unbedingt beim Löschen der originale
                    'DL Eintrag beibehalten werden.

                    Dim strDLKey = oDeleteRecord.Table.TableID & "_" & oDeleteRecord.Key
                    If oDeleteRecord.Table.ContainsKey2Column Then strDLKey &= "_" & oDeleteRecord.Key2

                    If Not DBLayer.WebPostgres Then
                        ' .....Delete darf keine Join-Abfrage sein!

                        'Wir legen jetzt eine Eintrag in TDone an... der bei der Synchro als DELETED erkannt wird!
                        oSQL = New clSQLQuery(Me)
                        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE
                        oSQL.AddTable("94")
                        oSQL.AddSimpleWhereClause(oField:=DL.Table.KeyField,
                                                  Value:=strDLKey)
                        oSQL.AddSimpleWhereClause(oField:=DL.Table.OwnerField,
                                                  Value:=oDeleteRecord.Owner)

                        sbDeleteStatements.Append(oSQL.SQL)
                        sbDeleteStatements.Append(";"c)

                        oSQL = New clSQLQuery(Me)
                        oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT
                        oSQL.AddFieldAndValue(New clRowData.clFieldData(DL.Table.KeyField, strDLKey))
                        oSQL.AddFieldAndValue(FieldName:="94001", Value:=oDeleteRecord.Table.TableID)
                        oSQL.AddFieldAndValue(FieldName:="94002", Value:=oDeleteRecord.Key)
                        If mdTypes.MakeText(sXML).Length <= 8 Then
                            Throw New MimevelException("Für den Datensatz " & oDeleteRecord.Identifier.ToString() & " konnten die Löschinformationen nicht als XML generiert werden." & vbNewLine &
                                                      "Der Löscheintrag konnte nicht erzeugt werden. Die gesamte Lösch-Transaktion wird nun rückgängig gemacht.")
                        End If

                        oSQL.AddFieldAndValue(FieldName:="94003", Value:=sXML)

                        ' DL flag in DL-tabelle setzen. erst setzen, wenn der daten-upload fertig ist
                        oSQL.AddFieldAndValue(New clRowData.clFieldData(DL.Table.ChangedField, bDLChangedFlag))
                        oSQL.AddFieldAndValue(New clRowData.clFieldData(DL.Table.ReplicationDateField, oDeleteRecord.ReplicationDate))
                        oSQL.AddFieldAndValue(New clRowData.clFieldData(DL.Table.OwnerField, oDeleteRecord.Owner))
                        'Hält identifer dessen der gelöscht wurde und änderungsdatum.
                        oSQL.AddFieldAndValue(FieldName:="94903", Value:=Now())
                        oSQL.AddFieldAndValue(FieldName:="94904", Value:=GetUsernameForLogging(strUser))


                        sbDeleteStatements.AppendLine()
                        sbDeleteStatements.Append(oSQL.SQL).Append(";"c)
                    Else
                        Dim sWhereClause = $" WHERE t{oDeleteRecord.TableID.ToLower}id = '{oDeleteRecord.Key.Replace("'", "''")}' AND t{oDeleteRecord.TableID.ToLower}owner = '{If(oDeleteRecord.Owner, "").Replace("'", "''")}'"
                        sbDeleteStatements.AppendLine($"DELETE FROM t{oDeleteRecord.TableID.ToLower}_deleted {sWhereClause}").Append(";"c)
                        sbDeleteStatements.AppendLine($"INSERT INTO t{oDeleteRecord.TableID.ToLower}_deleted" &
                                                        $" SELECT * FROM t{oDeleteRecord.TableID.ToLower}" & sWhereClause).Append(";"c)
                        sbDeleteStatements.AppendLine($"UPDATE t{oDeleteRecord.TableID.ToLower}_deleted SET t{oDeleteRecord.TableID.ToLower}changed = CURRENT_TIMESTAMP{sWhereClause}").Append(";"c)
                    End If
#End Region

                    'Löschen des eigentlichen Datensatzes
                    oSQL = New clSQLQuery(Me)
                    oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE

                    'Rechte checken wir in dieser Funktion vorher selbst, und immer für alle zu löschenden Datensätze.
                    'Das hier ist eine der wenigen Stellen in der Verarbeitungskette, in der wir garantieren können,
                    'dass jeder Löschvorgang aus derselben Transaktion kommt, und wir alle Rechte checken können.
                    'Siehe in der Funktion den Aufruf von RequiresDatabaseChangeRight(...).
                    oSQL.SkipDataBaseRightCheck = True

                    oSQL.AddTable(oDeleteRecord.Table.TableID)
                    oSQL.AddSimpleWhereClause(oDeleteRecord.Table.KeyField, oDeleteRecord.Key)

                    If oDeleteRecord.Table.ContainsKey2Column Then
                        oSQL.AddSimpleWhereClause(oDeleteRecord.Table.Key2Field, oDeleteRecord.Key2)
                    End If
                    oSQL.AddSimpleWhereClause(oDeleteRecord.Table.OwnerField, oDeleteRecord.Owner)

                    sbDeleteStatements.AppendLine()
                    sbDeleteStatements.AppendLine(oSQL.SQL)
                    sbDeleteStatements.Append(";"c)

                    Dim oSession As New clDataChangeEventMgr.clSession() With {
                        .SQL = oSQL,
                        .RowOld = oDeleteRecord,
                        .User = strUser,
                        .SaveSession = oSaveSession
                        }

#Region "DataChangeEventMgr OnDelete (after actual delete... meh)"
                    If EnableChangeObserver AndAlso oDataBlock IsNot Nothing AndAlso DataChangeEventMgr.Notify(oDataBlock, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or lAdditionalMessageEventType, oSession).OK AndAlso DataChangeEventMgr.IsEventRegistered(oDeleteRecord.TableID, clDataChangeEventMgr.enChangeEventMessageType.After Or (clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.Delete) Or lAdditionalMessageEventType) Then
                        oSaveSessions.Add(Function()
                                              DataChangeEventMgr.Notify(oDataBlock, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.Delete Or lAdditionalMessageEventType, oSession)
                                              Return Nothing
                                          End Function)
                    End If
#End Region

                Next

                If sbDeleteStatements.Length <> 0 Then
                    ExecLayer.Execute(sbDeleteStatements.ToString(), True)

                    For Each oNotify In oSaveSessions
                        oNotify()
                    Next
                End If
            Next

            ExecLayer.CommitTrans(oTrans)

        Catch ex As Exception
            ExecLayer.RollbackTrans(oTrans)
            Throw

        Finally
            If oProgress IsNot Nothing Then
                oProgress.Done()
            End If

            ExecLayer.RollbackTrans(oTrans)
            Call moCache.EmptyCache(arrDeleteIDs)
            If Not DBLayer.WebPostgres Then
                moCache.EmptyCache({"94"})
            End If
        End Try

    End Sub

    Public Shared Sub UpdateDeletedRecord(ByVal oDataBlock As clDataBlock,
                                          ByVal oRowData As clRowData)
        RequiresDatabaseChangeRight(oDataBlock, oRowData, $"Datensätze in Tabelle {{0}} zu aktualisieren")

        Dim oTableMap = oDataBlock.TableMap("94")
        Dim oExecLayer = oDataBlock.ExecLayer
        Dim oTrans As clExecLayer.clSqlTransaction = Nothing

        Try
            oTrans = oExecLayer.TryBeginTrans()
            Dim sDoneKey As String = oRowData.Table.TableID & "_" & oRowData.Key
            If oRowData.Table.ContainsKey2Column AndAlso mdTools.IsNotEmpty(oRowData.Key2) Then
                Dim sKey2 As String = oRowData.Key2
                sDoneKey &= "_" & sKey2
            End If
            Dim oStm = New clSQLQuery(oDataBlock.GetDataEngine)
            oStm.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
            oStm.AddSimpleWhereClause(oTableMap.KeyField,
                                      Value:=sDoneKey,
                                      TableName:="",
                                      GroupFunction:=clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                                      op:=enClause_Operator.Clause_Equals,
                                      logic:=WHERE_CLAUSE_LOGIC.LOGIC_AND)
            oStm.AddSimpleWhereClause(oTableMap.OwnerField,
                                      Value:=oRowData.Owner,
                                      TableName:="",
                                      GroupFunction:=clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                                      op:=enClause_Operator.Clause_Equals,
                                      logic:=WHERE_CLAUSE_LOGIC.LOGIC_AND)

            oStm.AddSimpleWhereClause("94001",
                                      Value:=oRowData.Table.TableID,
                                      TableName:="",
                                      GroupFunction:=clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP,
                                      op:=enClause_Operator.Clause_Equals,
                                      logic:=WHERE_CLAUSE_LOGIC.LOGIC_AND)

            oStm.AddFieldAndValue(New clRowData.clFieldData(oTableMap.ChangedField, oRowData.Changed()))
            oStm.AddFieldAndValue(New clRowData.clFieldData(oTableMap.ReplicationDateField, oRowData.ReplicationDate()))
            oExecLayer.Execute(oStm.SQL(), True)

            oExecLayer.CommitTrans(oTrans)

        Catch ex As Exception
            oExecLayer.RollbackTrans(oTrans)
            Throw
        End Try

    End Sub


    Public Sub EmptyCache(Optional vTables As Object = Nothing)
        If vTables Is Nothing Then
            moCache.Clear()
            moCache.Disabled = CacheDisabled
        Else
            If TypeOf vTables Is String Then
                moCache.EmptyCache({CStr(vTables)})
            ElseIf TypeOf vTables Is IEnumerable(Of String) Then
                moCache.EmptyCache(DirectCast(vTables, IEnumerable(Of String)))
            Else
                Throw New MimevelException("clData.EmptyCache: Does not accept Parameters of Type " & TypeName(vTables))
            End If
        End If
    End Sub

    Public Function DeleteRecord(oDataBlock As clDataBlock, oRecord As clRowData, Optional ByVal oBlockingRecords As List(Of clRowData) = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing, Optional oProgress As clProgressCallback = Nothing) As enDataChangeResult
        ' Wenn wir hier einen Einzel-Delete machen,
        ' haben wir selbst versucht, alle "abhängigen" Datensätze zu finden
        ' (siehe GetReferencingRecords). Diese dürft wir nicht mit löschen
        ' (oder zumindest nicht referentielle Integrität verletzen)

        If oRecord.Status = clRowData.enRowStatus.enPreparedForAdding Then Return enDataChangeResult.enDataChangeOK

        Dim oTrans As clExecLayer.clSqlTransaction = Nothing

        Try
            Dim alleReferenzenDeleted = New List(Of clRowData)

            Using SetHourglass()
                If oBlockingRecords Is Nothing Then
                    oBlockingRecords = New List(Of clRowData)
                End If
                'Wir löschen alleReferenziertenDatensätze und sehen danach nach, ob unser Eintrag noch referenziert wird!
                If oProgress IsNot Nothing Then oProgress.Increment(1, _T(""))
                GetReferencingRecords({oRecord}, True, alleReferenzenDeleted, oBlockingRecords)

                If oBlockingRecords.Count > 0 Then
                    Return enDataChangeResult.enRecordStillReferenced
                End If

                oTrans = ExecLayer.TryBeginTrans

                'Fehler können hier willkürlich sein
                DeleteDataWithoutReferences(oDataBlock, oRecord, True, oSaveSession)

                If CheckIDExists(oRecord) Then
                    Return enDataChangeResult.enCannotDeleteRecord
                End If

                'Hat also alles geklappt
                'damit auch die referenzierten Records summt neuem DL-Eintrag gelöscht sind.
                Dim iProgressStep = 1
                If oProgress IsNot Nothing Then
                    oProgress.ProgressMax = alleReferenzenDeleted.Count + 1
                    oProgress.Start()
                End If
                For Each rdd In alleReferenzenDeleted
                    If oProgress IsNot Nothing Then
                        oProgress.Increment(1, _TF("Lösche referenzierten Datensatz ({0}/{1})", iProgressStep, alleReferenzenDeleted.Count))
                        iProgressStep += 1
                    End If

                    DeleteDataWithoutReferences(oDataBlock, oDataBlock.GetRow(rdd, True, False), False, oSaveSession)
                Next
                ExecLayer.CommitTrans(oTrans)

                Return enDataChangeResult.enDataChangeOK
            End Using

        Catch ex As Exception
            LogException("clDataEngine.DeleteRecord", ex)
            ExecLayer.RollbackTrans(oTrans)
            Return enDataChangeResult.enCannotDeleteRecord
        End Try

    End Function

    Public Function DeleteRecordShowError(oDataBlock As clDataBlock,
                                          rd As clRowData,
                                          Optional ByVal arrOptionsOnError As String() = Nothing,
                                          Optional ByVal oBlockingRecordsResult As List(Of clRowData) = Nothing,
                                          Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing,
                                          Optional ByVal oProgress As clProgressCallback = Nothing) As Integer

        Dim oBlockingRecords = If(oBlockingRecordsResult, New List(Of clRowData))
        Dim Result = oDataBlock.GetDataEngine.DeleteRecord(oDataBlock, rd, oBlockingRecords, oSaveSession, oProgress)

        Dim iResult = 0

        Select Case Result
            Case enDataChangeResult.enCannotDeleteRecord
                iResult = ShowInfo(Nothing,
                                _T(""),
                                _TF("Der Datensatz '{0}' konnte nicht gelöscht werden!", rd.Key & IIf(rd.Table.OwnerType = enOwnerType.enOwnerProdukt OrElse
                                                                                                      rd.Table.OwnerType = enOwnerType.enOwnerMandator OrElse
                                                                                                      rd.Table.OwnerType = enOwnerType.enOwnerMandant, "/" & rd.Owner, Nothing)),
                                Nothing,
                                Nothing,
                                arrOptionsOnError,
                                garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Error,
                                False,
                                -1,
                                -1)

            Case enDataChangeResult.enRecordStillReferenced
                Dim sDetails = ""
                Dim i = 0
                For Each blockingRecord In oBlockingRecords
                    sDetails &= vbTab & blockingRecord.Table.FriendlyName & " (" & blockingRecord.TableID & "): Datensatz " & blockingRecord.Key _
                                      & IIf(blockingRecord.Table.OwnerType = enOwnerType.enOwnerProdukt OrElse
                                            blockingRecord.Table.OwnerType = enOwnerType.enOwnerMandator OrElse
                                            blockingRecord.Table.OwnerType = enOwnerType.enOwnerMandant, "/" & blockingRecord.Owner, Nothing) &
                                      vbNewLine
                    i += 1
                    If i > 30 Then
                        sDetails &= vbTab & "..." & vbNewLine & vbTab & oBlockingRecords.Count & " Datensätze"
                        Exit For
                    End If
                Next
                iResult = ShowInfo(Nothing,
                                   _T(""),
                                    _TF("Der Datensatz '{0}' konnte nicht gelöscht werden!", rd.Key & IIf(rd.Table.OwnerType = enOwnerType.enOwnerProdukt OrElse
                                                                                                          rd.Table.OwnerType = enOwnerType.enOwnerMandator OrElse
                                                                                                          rd.Table.OwnerType = enOwnerType.enOwnerMandant, "/" & rd.Owner, Nothing)),
                                    _T(""),
                                    sDetails,
                                    arrOptionsOnError,
                                    garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Warning,
                                    False,
                                    -1,
                                    -1)
        End Select
        Return iResult
    End Function

    ''' <summary>
    ''' Ändert den Key des geladenen Datensatzes ab (mit allen Referenzen)
    ''' oDataBlock und die Datenlayer werden entsprechend des Referenzspeicherns ebenta verändert
    ''' Der Datensatz muss als Referenz gesetzt sein
    ''' </summary>
    ''' <param name="oDatablock">oDataBlock der den Datensatz enthält oder nothing. In diesem Block wird der Status der Records abgeändert,
    ''' wenn nothing wird der Datensatz nach Anweisung von oRecord neu geladen!</param>
    ''' <param name="oRecord">Der Datensatz in der Datenbank</param>
    ''' <param name="oNewID">Die neue Identifikation des Datensatzes</param>
    ''' <returns>enDataChangeResult als Ergenis der operation</returns>
    ''' <remarks></remarks>

    Public Shared Function ChangeRecordID(ByVal oDatablock As clDataBlock,
                                                   ByVal oRecord As clRowData,
                                                   ByVal oNewID As clRowIdentifier,
                                                   Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing) As clDataEngine.enDataChangeResult

        Return oDatablock.GetDataEngine.ChangeOrEliminateRecord(oDatablock, oRecord, oNewID, True, oSaveSession).ChangeResult

    End Function

    ''' <summary>
    ''' Ändert den Key des geladenen Datensatzes ab (mit allen Referenzen)
    ''' oDataBlock und die Datenlayer werden entsprechend des Referenzspeicherns ebenta verändert
    ''' Der Datensatz muss als Referenz gesetzt sein
    ''' </summary>
    ''' <param name="oDatablock">oDataBlock der den Datensatz enthält oder nothing. In diesem Block wird der Status der Records abgeändert,
    ''' wenn nothing wird der Datensatz nach Anweisung von oRecord neu geladen!</param>
    ''' <param name="oRecord">Der Datensatz in der Datenbank</param>
    ''' <param name="oNewID">Die neue Identifikation des Datensatzes</param>
    ''' <returns>enDataChangeResult als Ergenis der operation</returns>
    ''' <remarks></remarks>

    Public Shared Function ChangeRecordIDEx(ByVal oDatablock As clDataBlock,
                                                   ByVal oRecord As clRowData,
                                                   ByVal oNewID As clRowIdentifier,
                                                   Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing) As clDataEngine.clDataChangeResult

        Return oDatablock.GetDataEngine.ChangeOrEliminateRecord(oDatablock, oRecord, oNewID, True, oSaveSession)

    End Function

    ''' <summary>
    ''' Löscht den geladenen Datensatz ohne ihn aus der Datenbank zu nehmen, die alte Referenzen mit allen Referenzen werden zurückgesetzt.
    ''' oDataBlock und die Datenlayer werden entsprechend des Referenzspeicherns ebenta verändert
    ''' Der Datensatz muss als Referenz gesetzt sein
    ''' </summary>
    ''' <param name="oDatablock">oDataBlock der den Datensatz enthält oder nothing. In diesem Block wird der Status der Records abgeändert,
    ''' wenn nothing wird der Datensatz nach Anweisung von oRecord neu geladen!</param>
    ''' <param name="oRecord">Der Datensatz in der Datenbank</param>
    ''' <param name="oNewID">Die neue Identifikation des Referenzeinträge</param>
    ''' <returns>enDataChangeResult als Ergenis der operation</returns>
    ''' <remarks></remarks>

    Public Shared Function EliminateRecord(ByVal oDatablock As clDataBlock,
                                                   ByVal oRecord As clRowData,
                                                   ByVal oNewID As clRowIdentifier) As clDataEngine.enDataChangeResult

        Return oDatablock.GetDataEngine.ChangeOrEliminateRecord(oDatablock, oRecord, oNewID, False, New clDataBlock.clSaveSession(oRecord.Identifier)).ChangeResult

    End Function

    ''' <summary>
    ''' Löscht den geladenen Datensatz ohne ihn aus der Datenbank zu nehmen, die alte Referenzen mit allen Referenzen werden zurückgesetzt.
    ''' oDataBlock und die Datenlayer werden entsprechend des Referenzspeicherns ebenta verändert
    ''' Der Datensatz muss als Referenz gesetzt sein
    ''' </summary>
    ''' <param name="oDatablock">oDataBlock der den Datensatz enthält oder nothing. In diesem Block wird der Status der Records abgeändert,
    ''' wenn nothing wird der Datensatz nach Anweisung von oRecord neu geladen!</param>
    ''' <param name="oRecord">Der Datensatz in der Datenbank</param>
    ''' <param name="oNewID">Die neue Identifikation des Referenzeinträge</param>
    ''' <returns>enDataChangeResult als Ergenis der operation</returns>
    ''' <remarks></remarks>

    Public Shared Function EliminateRecordEx(ByVal oDatablock As clDataBlock,
                                                   ByVal oRecord As clRowData,
                                                   ByVal oNewID As clRowIdentifier) As clDataEngine.clDataChangeResult

        Return oDatablock.GetDataEngine.ChangeOrEliminateRecord(oDatablock, oRecord, oNewID, False, New clDataBlock.clSaveSession(oRecord.Identifier))

    End Function

End Class


End Namespace
