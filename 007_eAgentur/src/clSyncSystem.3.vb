' Answers a sync peek request on the server and defines the task objects the client uses to decide
' which table and owner syncs can be skipped. GetServerSyncpeekData reads a JSON request listing
' tables and owner/date pairs, builds one UNION ALL query returning the latest replication date
' per table and owner, with optional deleted-row and fieldmap-hash rows, and wraps the rows in a
' JSON reply. SyncTaskSimple names a table/owner pair, and SyncTask copies it with a concrete
' action. Peek results are later stored on the SyncTask, and CanSkip compares them. clSyncTaskList
' holds tasks and resolves the owners of a table through static caches that are emptied by a
' settings notification or by an expired cache entry.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports eAgentur.clNotificationBroker
Imports SocketIOClient.Transport
Imports mimevel
Imports vb = Microsoft.VisualBasic
Imports System.Text.RegularExpressions

Partial Public Class clSyncSystem
    Inherits BackgroundWorker
    Implements clInetTransfer.IProgress



    ''' <summary>
    ''' Every result row has three columns: a label (the table id, or the id with "_deleted" or
    ''' "_fieldmap" appended), an owner, and a max date or hash. The rows are returned in query
    ''' order, so the caller tells them apart by the label suffix and not by position.
    ''' </summary>
    Public Shared Function GetServerSyncpeekData(DataBlock As clDataBlock, requestJson As String) As String

        Dim oData = Linq.JObject.Parse(requestJson)
        Dim bgetdata As Boolean = oData.Value(Of Boolean)("data")
        Dim getDeletedData As Boolean = oData.Value(Of Boolean)("deleted")
        Dim getFieldmap As Boolean = oData.Value(Of Boolean)("fieldmap")

        Dim protocolVersion As Integer = oData.Value(Of Integer)("protocolVersion")


        Dim queryArray As JArray = oData.Value(Of JArray)("query")

        Dim query As New Text.StringBuilder()
        Dim pInSkip As New Dictionary(Of String, Boolean)
        Dim tables As New List(Of String)

        For Each oq As Linq.JObject In queryArray
            ' Only letters, digits, underscore and hyphen are kept, because the id is later
            ' written inside a quoted SQL literal; for example "2'1" becomes "21".
            Dim TableId As String = RegexReplace(oq.Value(Of String)("table"), "[^0-9a-zA-Z_-]", "")
            Dim SQLTableName As String = TableMap(TableId).SQLTableName
            tables.Add(TableId)

            Dim owners = New Text.StringBuilder()
            Dim OldestReplicationDate As Date? = Nothing
            Dim OwnersArray As Linq.JArray = oq.Value(Of Linq.JArray)("owners")

            ' For a table whose id starts with "0" and that has exactly one owner entry, the date
            ' stored in that entry under the current UID key is kept. The entry is then replaced
            ' by a single "System" owner carrying that date, so the query runs against the System
            ' owner.
            If TableId.StartsWith("0"c) AndAlso OwnersArray.Count = 1 Then
                Dim confirmedDate As Date = OwnersArray(0).Value(Of Date)(mdGlobals.Settings.UID)
                OwnersArray.Clear()
                Dim obj As Linq.JObject = New Linq.JObject()
                obj("System") = confirmedDate
                OwnersArray.Add(obj)

            End If

            For Each JObjectOwners As Linq.JObject In OwnersArray


                ' The owner id is the name of the first property of each owner object, with single
                ' quotes removed before SQLStringValue quotes it. pInSkip works as a set, so an
                ' owner listed under several tables appears in it once.
                Dim OwnerId As String = DirectCast(JObjectOwners.First, Linq.JProperty).Name.Replace("'", "")
                Dim dateValue = JObjectOwners.Value(Of Date?)(OwnerId)
                pInSkip(OwnerId) = True
                If owners.Length > 0 Then owners.Append(","c)
                owners.Append(DBLayer.SQLStringValue(OwnerId))
                ' An owner without a date gets a fixed fallback date. The oldest date among all
                ' owners becomes the lower bound for the whole table. For example, owner A at t1
                ' and owner B at t0 with t0 earlier give a bound of t0, and grouping still returns
                ' a separate max per owner.
                If Not dateValue.HasValue Then dateValue = New Date(2000, 1, 1)
                If Not OldestReplicationDate.HasValue Then
                    OldestReplicationDate = dateValue
                Else
                    OldestReplicationDate = If(dateValue.Value.CompareTo(OldestReplicationDate.Value) < 0, dateValue, OldestReplicationDate)

                End If



            Next

            Dim PartialQuery As New Text.StringBuilder
            Dim MapEntry As mdFieldmap.TableMap.Entry = TableMap(TableId)
            PartialQuery.Append(String.Format("{0} IN ({1})", TableMap(TableId).OwnerField.RealFieldName, owners))
            PartialQuery.Append(String.Format("AND {0} >= {1}", TableMap(TableId).ReplicationDateField.RealFieldName, DBLayer.SQLTIMESTAMP(MakeDate(OldestReplicationDate, Nothing))))

            If PartialQuery.Length Then
                If bgetdata Then
                    If query.Length > 0 Then
                        ' UNION ALL requires every branch to have the same column count, so each
                        ' select produces exactly label, owner and a max value.
                        query.Append("union all").Append(vbNewLine)
                    End If
                    query.Append("select '").Append(TableId).Append("',").Append(MapEntry.OwnerField.RealFieldName).Append(", max(").Append(MapEntry.ReplicationDateField.RealFieldName).Append(")  from ").Append(MapEntry.SQLTableName).Append(" where ").Append(PartialQuery).Append(" group by ").Append(MapEntry.OwnerField.RealFieldName).Append(vbNewLine)
                End If

                If getDeletedData Then
                    If query.Length > 0 Then
                        query.Append("union all").Append(vbNewLine)
                    End If
                    Dim deletedRows = New Text.StringBuilder()
                    deletedRows.Append(String.Format("DL_TableID = {0}", DBLayer.SQLStringValue(TableId)))
                    deletedRows.Append(String.Format("AND DL_Owner IN ({0})", owners))
                    deletedRows.Append(String.Format("AND DL_ReplicationDate >= {0}", DBLayer.SQLTIMESTAMP(MakeDate(OldestReplicationDate, Nothing))))
                    ' Deleted rows come from config_DL_Deleted and are filtered by table id, the
                    ' same owner list and the same lower date bound as the data rows.
                    query.Append("select '").Append(TableId).Append("_deleted', DL_Owner, max(DL_ReplicationDate) from config_DL_Deleted WHERE ").Append(deletedRows).Append(" group by DL_Owner").Append(vbNewLine)

                End If

            End If
        Next


        Dim results As New JArray
        ' When the result table is Nothing, results stays an empty array and the reply is still
        ' built.
        Dim dt As Data.DataTable = DataBlock.ExecLayer.ExecuteDataTable(query.ToString(), Nothing, Nothing, False, -1)
        If dt IsNot Nothing Then
            For Each row As Data.DataRow In dt.Rows
                Dim jarr As New JArray
                For i As Integer = 0 To dt.Columns.Count - 1
                    ' Each row becomes a JSON array in column order, matching the label, owner,
                    ' value layout.
                    jarr.Add(row(i))
                Next
                results.Add(jarr)
            Next
        End If

        If getFieldmap Then
            Dim list As String = $"'{String.Join("','", tables)}'"
            Dim pInclude As IEnumerable(Of String) = pInSkip.Keys
            Dim pIncludelist As String = $"'{String.Join("','", pInclude)}'"
            ' The inner TOP allows the ORDER BY inside a derived table in SQL Server. Field ids of
            ' any two characters followed by 902 or 905 are excluded. The remaining field
            ' definitions are joined per owner and table and hashed with MD5, and the hash bytes
            ' go into the row array.
            Dim sql = "select FL_TableID + '_fieldmap', FL_Owner, HashBytes('MD5', STRING_AGG(FL_FieldID +','+  CONVERT (NVARCHAR (MAX), FL_FieldType) +','+ FL_FieldName +',' + FL_FriendlyName +','+ FL_Parameters, ',')) from ( " &
  " select top 10000000 * from Config_FL_Fieldmap  where FL_owner in ('System') and FL_TableID in ('01') and FL_FieldID not like '__902' and FL_FieldID not like '__905' " &
  " order by FL_FieldID asc ) AS tmp " &
  " group by FL_Owner,FL_TableID"

            For Each fieldmapRow As DataRow In DataBlock.ExecLayer.ExecuteDataTable(sql.ToString(), Nothing, Nothing, True, -1).Rows
                Dim jarr As New JArray
                For i As Integer = 0 To fieldmapRow.Table.Columns.Count - 1
                    jarr.Add(fieldmapRow(i))
                Next
                results.Add(jarr)
            Next
        End If

        Dim response = New JObject()
        response("results") = results

        ' The reply has the shape {"data":{"results":[[...],...]},"ok":true}.
        Return New JObject From {
            {"data", response},
            {"ok", True}
        }.ToString()

    End Function



    ''' <summary>
    ''' Holds an owner id with its owner type. IsAdditionalDownloadOwner is True only for owners
    ''' taken from the DownloadAdditionalOwners setting in GetSyncOwners.
    ''' </summary>
    Public Class clSyncOwner
        Public Owner As String
        Public [Type] As enOwnerType
        Public IsAdditionalDownloadOwner As Boolean
        Public Sub New(strOwner As String, nType As enOwnerType, Optional bDownOnly As Boolean = False)
            Owner = strOwner
            [Type] = nType
            IsAdditionalDownloadOwner = bDownOnly

        End Sub

    End Class

    <DebuggerDisplay("Table {TableID} Owner {Owner.Owner} {Action} IncDoc={IncludeDocuments} ChkRef={CheckReferences} Filter={Filter} IsAdditionalDownloadOwner {Owner.IsAdditionalDownloadOwner} ")>
    Public Class SyncTaskSimple
        Public TableID As String
        Public Action As enSyncSimpleType
        Public Owner As clSyncOwner
        Public IncludeDocuments As Boolean
        Public CheckReferences As Boolean
        Public Filter As String

        Public Sub New(strTableID As String, oOwner As clSyncOwner)
            Me.TableID = strTableID
            Owner = oOwner
            ' A new pair starts with enNoSync until a caller assigns an action.
            Action = enSyncSimpleType.enNoSync
        End Sub


        Public ReadOnly Property Key As String
            Get
                ' The key joins the table and owner with an underscore; for example, table "21"
                ' and owner "A" give "21_A".
                Return Me.TableID & "_" & Owner.Owner
            End Get
        End Property
    End Class

    Public Class SyncTaskFinishedEventArgs
        Inherits EventArgs
        Public Errors As List(Of String)

    End Class

    <DebuggerDisplay("{Action} {TableID} {Owner} {Filter} incdoc={IncludeDocuments}")>
    Public Class SyncTask


        ''' <summary>
        ''' The server address is evaluated for each new instance, and a shared flag picks one of
        ''' two address functions.
        ''' </summary>
        Public ServerUrl As String = If(SyncServerIsMimevelLive, mdEService.GetMimevelLiveServerAddress(Nothing), mdEService.GetWebServerAddress())


        Friend Username As String
        ''' <summary>
        ''' The password is read from the settings when the task is created, so later settings
        ''' changes do not reach existing tasks.
        ''' </summary>
        Friend Password As String = mdGlobals.Settings.DBProps.PWD.StringValue

        Friend AlternativeImportDataFunction As Func(Of clRowData, clRowData)

        Public Event TaskFinished As EventHandler(Of SyncTaskFinishedEventArgs)

        Public DownloadChangesSince As Date? = Nothing

        Public TableID As String
        Public Action As enSyncType
        Public Owner As String
        Public IncludeDocuments As Boolean
        Public CheckReferences As Boolean
        Public Filter As String
        Friend TempFilter As String

        Public ListViewItem As ListViewItem = Nothing
        Public FileName As String

        ''' <summary>
        ''' The fields from here to LocalFieldmapHash hold peek results. PeekDataAvailable must be
        ''' True before CanSkip uses any of them, and ClearPeekData resets them all together.
        ''' </summary>
        Public PeekDataAvailable As Boolean = False
        Public LocalReplicationDate As Date?
        Public ServerReplicationDate As Date?
        Public ServerDeletedReplicationDate As Date?

        Friend ServerFieldmapHash As String
        Friend LocalChangedCount As Integer
        Friend LocalDeletedChangedCount As Integer
        Friend LocalDeletedReplicationDate As Date?
        Friend LocalFieldmapHash As String
        Public Sub New(TaskSimple As SyncTaskSimple, lAction As enSyncType)
            TableID = TaskSimple.TableID
            Owner = TaskSimple.Owner.Owner
            ' Tasks that upload deletions never carry documents; every other action copies the
            ' flag from the simple task.
            IncludeDocuments = IIf(lAction = enSyncType.UploadDeleted, False, TaskSimple.IncludeDocuments)
            CheckReferences = TaskSimple.CheckReferences
            Filter = TaskSimple.Filter
            Action = lAction

            Username = Coalesce(mdGlobals.Settings.DBProps.SyncUsername.Value, TaskSimple.Owner.Owner)

        End Sub
        ''' <summary>
        ''' A file-based task is always a download. TableID, Owner and the credentials stay unset.
        ''' </summary>
        Public Sub New(strFileName As String)
            Action = enSyncType.Download
            FileName = strFileName
        End Sub

        ''' <summary>
        ''' The server counts as newer only when it reports a date and that date is strictly later
        ''' than the local one, or when no local date exists. Equal dates give False.
        ''' </summary>
        Friend Function ServerDataAvailable() As Boolean

            If Not ServerReplicationDate.HasValue Then Return False
            If Not LocalReplicationDate.HasValue Then Return True
            Dim locRepl As Date = LocalReplicationDate.Value
            Return ServerReplicationDate.Value > locRepl

        End Function

        ''' <summary>
        ''' Uses the same rule as ServerDataAvailable, applied to the dates of the deletion log.
        ''' </summary>
        Friend Function ServerDeletedDataAvailable() As Boolean

            If Not ServerDeletedReplicationDate.HasValue Then Return False
            If Not LocalDeletedReplicationDate.HasValue Then Return True

            Return ServerDeletedReplicationDate.Value > LocalDeletedReplicationDate.Value

        End Function

        Friend Function LocalDataAvailable() As Boolean

            Return LocalChangedCount > 0

        End Function

        Friend Function LocalDeletedDataAvailable() As Boolean

            Return LocalDeletedChangedCount > 0

        End Function

        ''' <summary>
        ''' A missing hash on either side counts as a difference, so a fieldmap upload is skipped
        ''' only when both hashes are known and equal.
        ''' </summary>
        Friend Function FieldmapDiffers() As Boolean

            If String.IsNullOrEmpty(Me.ServerFieldmapHash) OrElse String.IsNullOrEmpty(Me.LocalFieldmapHash) Then
                Return True
            Else
                Return Me.ServerFieldmapHash <> Me.LocalFieldmapHash
            End If

        End Function


        ''' <summary>
        ''' Without peek data a task never skips. A Transfer is skipped only when nothing changed
        ''' locally and the server has neither newer rows nor newer deletions. An unknown action
        ''' trips an assertion and returns False, so the task still runs.
        ''' </summary>
        Friend Function CanSkip() As Boolean

            If Not PeekDataAvailable Then Return False

            Select Case Action

                Case enSyncType.UploadFieldmap
                    Return Not FieldmapDiffers()

                Case enSyncType.Download, enSyncType.DownloadCommon
                    Return Not ServerDataAvailable() AndAlso Not ServerDeletedDataAvailable()

                Case enSyncType.Upload
                    Return Not LocalDataAvailable()

                Case enSyncType.Transfer
                    Return Not LocalDataAvailable() AndAlso Not ServerDataAvailable() AndAlso Not ServerDeletedDataAvailable()

                Case enSyncType.UploadDeleted
                    Return Not LocalDeletedDataAvailable()


                Case Else
                    Diagnostics.Trace.Assert(False, "Unexpected Action " & Action)
                    Return False
            End Select

        End Function

        Friend Sub ClearPeekData()
            PeekDataAvailable = False
            LocalReplicationDate = Nothing
            ServerReplicationDate = Nothing
            ServerDeletedReplicationDate = Nothing
            ServerFieldmapHash = Nothing
            ' Assigning Nothing to an Integer field sets it to 0, which makes the local-data
            ' checks False.
            LocalChangedCount = Nothing
            LocalDeletedChangedCount = Nothing
            LocalDeletedReplicationDate = Nothing
            LocalFieldmapHash = Nothing

        End Sub


        Friend Sub OnTaskFinished(e As SyncTaskFinishedEventArgs)

            RaiseEvent TaskFinished(Me, e)

        End Sub

    End Class


    Partial Public Class clSyncTaskList
        Inherits List(Of SyncTask)


        Public Sub New()

        End Sub
        Public Sub New(oTask As SyncTask)

            Me.Add(oTask)

        End Sub


        ''' <summary>
        ''' Returns a new list holding the same task objects, keeping only tasks whose item is
        ''' checked and still attached to a ListView. Tasks without a list-view item are left out.
        ''' </summary>
        Public Function GetChecked() As clSyncTaskList
            Dim objResult As New clSyncTaskList
            For Each objTask As SyncTask In Me
                If objTask.ListViewItem IsNot Nothing Then
                    If objTask.ListViewItem.Checked Then
                        If objTask.ListViewItem.ListView IsNot Nothing Then
                            objResult.Add(objTask)
                        End If
                    End If
                End If
            Next
            Return objResult
        End Function

        Private Shared Function GetSyncOwners(oDataBlock As clDataBlock, strTableID As String) As List(Of clSyncOwner)
            ' Static locals in a Shared function exist once for the whole process, so every caller
            ' shares these owner lists.
            Static syncProductOwners As New List(Of clSyncOwner)
            Static syncVertriebOwners As New List(Of clSyncOwner)
            Static syncProductOwnersValid As Boolean = False
            Dim syncTaskOwners As List(Of clSyncOwner)
            Dim OwnerType As enOwnerType

            OwnerType = TableMap.GetOwnerType(strTableID)

            Const SyncProductOwnersCacheValidKey As String = "clSyncSystem_Product_Cache_Valid"
            ' The settings subscription is registered only on the first call. The notification
            ' empties both cached lists, so the next call rebuilds them.
            If Not syncProductOwnersValid Then
                clNotificationBroker.Register("Settings", Sub()
                                                              syncProductOwners.Clear()
                                                              syncVertriebOwners.Clear()
                                                          End Sub)
                syncProductOwnersValid = True
            End If

            'check if syncproducts have changed because of reauthentication, new plan or whatever
            Dim OwnerCacheValidKey As String = SyncProductOwnersCacheValidKey & 1
            ' The cache key is the constant followed by "1". When the entry is missing, it is
            ' recreated and only the product owner list is emptied.
            If oDataBlock.GetDataEngine.Cache.GetCacheEntry(OwnerCacheValidKey, 0) Is Nothing Then
                'entry expired -> refill list
                oDataBlock.DataEngine.Cache.AddCacheEntry(OwnerCacheValidKey, {"21"}, "True", False, -1)
                syncProductOwners.Clear()
            End If

            Select Case OwnerType
                Case enOwnerType.enOwnerProdukt, enOwnerType.enOwnerMandant
                    ' Product and Mandant tables share one cached list, so its entries carry the
                    ' owner type of the call that filled it.
                    syncTaskOwners = syncProductOwners
                    If syncTaskOwners.Count = 0 Then
                        For Each syncProductOwner As String In oDataBlock.GetDataEngine.GetSyncProductsList.moIncludeList
                            syncTaskOwners.Add(New clSyncOwner(syncProductOwner, OwnerType, False))
                        Next
                    End If

                Case enOwnerType.enOwnerMandator
                    ' A new list is built on every call, so mandator owners are not cached.
                    syncTaskOwners = New List(Of clSyncOwner)
                    If syncTaskOwners.Count = 0 Then
                        For Each syncMandatorOwner As String In oDataBlock.GetDataEngine.GetSyncMandatorsList.moIncludeList
                            syncTaskOwners.Add(New clSyncOwner(syncMandatorOwner, OwnerType, False))
                        Next
                    End If

                Case enOwnerType.enOwnerVertrieb
                    syncTaskOwners = syncVertriebOwners
                    If syncTaskOwners.Count = 0 Then
                        ' The current UID is the regular owner. Each comma-separated entry of
                        ' DownloadAdditionalOwners is trimmed and added as a download-only owner;
                        ' for example, "B,C" adds B and C after the UID.
                        syncTaskOwners.Add(New clSyncOwner(mdGlobals.Settings.DBProps.UID.Value, OwnerType, False))

                        Dim parr As String() = mdGlobals.Settings.DBProps.DownloadAdditionalOwners.Value.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        For i As Integer = 0 To parr.Length - 1
                            Dim DownloadOwner = parr(i)
                            syncTaskOwners.Add(New clSyncOwner(DownloadOwner.Trim(), OwnerType, True))
                        Next

                    End If

                Case Else
                    syncTaskOwners = New List(Of clSyncOwner)
                    Dim strOwner As String = oDataBlock.GetDataEngine.GetCurrentOwner(strTableID)
                    ' Tables 93, H0 and 24 with a system owner type use the current UID instead of
                    ' the owner reported by the data engine.
                    If strTableID.IsAnyOf({"93", "H0", "24"}) AndAlso OwnerType = enOwnerType.enOwnerSystem Then strOwner = mdGlobals.Settings.DBProps.UID.Value
                    syncTaskOwners.Add(New clSyncOwner(strOwner, OwnerType, False))

            End Select
            ' For product, Mandant and Vertrieb tables this is the cached list itself, so a caller
            ' that changes it also changes the cache.
            Return syncTaskOwners

        End Function

    End Class

End Class
