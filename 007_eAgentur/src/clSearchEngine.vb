' Keeps Elasticsearch indexes in step with database tables and runs searches over them.
' StartBackgroundWorker loads the index definitions, builds the shared client and starts one
' thread. That thread connects, calls UpdateIndex once to fully load any empty index, and then
' calls WatchIndex about every 31 seconds to push logged row changes and fill missing embeddings.
' Each index keeps its progress as a "LastUpdate" value in its own "params" document. UpdateIndex
' and WatchIndex lock on the shared client so their passes never overlap, and
' StartBackgroundWorker must have run before any other member touches that client or DataBlock.
Imports System.Data.Common
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json.Linq

Public Class clSearchEngine
	''' <summary>
	''' Filled by StartBackgroundWorker with only those definitions whose row key resolves to a
	''' known table; never contains Nothing entries.
	''' </summary>
	Public Shared Indexes As List(Of clSearchIndex)
	''' <summary>
	''' Set at the start of every WatchIndex pass, whether or not the pass finds any changes.
	''' </summary>
	Public Shared LastIndexUpdate? As Date
	Private Shared moElasticSearch As clElasticsearch

	''' <summary>
	''' Data block owned by this engine, used for the change-log queries, for index data loads and
	''' for read-access checks in the search methods.
	''' </summary>
	Private Shared DataBlock As clDataBlock
	''' <summary>
	''' Serves both as the query timeout and as the number of one-second sleeps between watch passes
	''' (0 To 30 is 31 sleeps, about 31 seconds).
	''' </summary>
	Public Const SQLTimeout As Integer = 30
	Private Const SQLLog As String = "SELECT LO_UniqueID, LO_Owner, LO_TableID, LO_Created FROM dbo.Config_LO_Log WITH (NOLOCK) WHERE LO_Created > CONVERT(datetime, @From, 127) AND LO_TableID IN (SELECT Id FROM @Tables) ORDER BY LO_Created ASC"
	Public Enum enSearchEngineStatus
		enNotInitialized
		enRunning
		enStopped
	End Enum
	''' <summary>
	''' WaitSleepJoin counts as running because the worker spends most of its life in Thread.Sleep
	''' between passes.
	''' </summary>
	Public Shared Function Status() As enSearchEngineStatus
		If moBackgroundWorker Is Nothing Then Return enSearchEngineStatus.enNotInitialized
		If moBackgroundWorker.ThreadState = System.Threading.ThreadState.Running Then Return enSearchEngineStatus.enRunning
		If moBackgroundWorker.ThreadState = System.Threading.ThreadState.WaitSleepJoin Then Return enSearchEngineStatus.enRunning
		Return enSearchEngineStatus.enStopped
	End Function
	''' <summary>
	''' Reads one value from the index's "params" document; any failure, including a missing
	''' document or index, returns the default of T, so a DateTime? caller gets Nothing.
	''' </summary>
	Public Shared Function GetSystemParameter(Of T)(strIndex As String, strName As String) As T
		Try
			Return moElasticSearch.GetData(strIndex, "params").Value(Of T)(strName)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Read-modify-write of the "params" document, so other parameters already stored there are
	''' kept. If the fetch returned an error object with content, an empty object is used instead so
	''' the error payload is not saved as parameters.
	''' </summary>
	Public Shared Sub SetSystemParameter(Of T)(strIndex As String, strName As String, value As T)
		Dim joxParams As Newtonsoft.Json.Linq.JObject = moElasticSearch.GetData(strIndex, "params")
		If joxParams.Item("error")?.HasValues Then
			joxParams = New Newtonsoft.Json.Linq.JObject
		End If
		joxParams.Item(strName) = New Newtonsoft.Json.Linq.JValue(value)
		moElasticSearch.UpsertData(strIndex, "params", joxParams)
	End Sub
	''' <summary>
	''' Because LastUpdate lives in the index's own "params" document, deleting the index makes the
	''' following UpdateIndex read the 1900 default and run a full rebuild.
	''' </summary>
	Public Shared Sub StartReIndex(index As String)
		Dim si As clSearchIndex = GetIndex(index)
		If si IsNot Nothing Then
			DeleteIndex(si)
			UpdateIndex(si)
		End If

	End Sub
	Public Shared Function GetIndex(index As String) As clSearchIndex
		Return Indexes.FirstOrDefault(Function(i) i.Key = index)
	End Function
	''' <summary>
	''' Failures are isolated per index: one failing index is logged and the loop moves on. An
	''' exception text is returned only if the iteration itself fails; otherwise the result is an
	''' empty string.
	''' </summary>
	Public Shared Function UpdateIndex() As String
		SyncLock moElasticSearch
			Try
				For Each oIndex As clSearchIndex In Indexes
					Try
						oIndex = UpdateIndex(oIndex)
					Catch ex As Exception
						LogException("clSearchEngine", "UpdateIndex " & oIndex.Key, ex)
					End Try
				Next
			Catch ex As Exception
				LogException("clSearchEngine", "UpdateIndex", ex)
				Return ex.ToString
			End Try
			Return String.Empty
		End SyncLock
	End Function
	Private Shared Sub DeleteIndex(oIndex As clSearchIndex)
		moElasticSearch.DeleteIndex(oIndex.Key)
		oIndex.Status = clSearchIndex.enIndexStatus.enOffline
		' Pause after deletion before the index is recreated by the caller.
		System.Threading.Thread.Sleep(1000)
	End Sub
	''' <summary>
	''' Creates the index if absent, then does a complete load only when no LastUpdate is stored.
	''' The stored time is the timestamp IndexData returns, so later WatchIndex passes read the
	''' change log from that point.
	''' </summary>
	Private Shared Function UpdateIndex(oIndex As clSearchIndex) As clSearchIndex
		If Not moElasticSearch.GetIndex(oIndex.Key) Then
			moElasticSearch.CreateIndex(oIndex.Key)
		End If

		'01. Falls der Index leer ist -> neu laden
		oIndex.LastIndexedDataChange = GetSystemParameter(Of DateTime?)(oIndex.Key, "LastUpdate").GetValueOrDefault(New DateTime(1900, 1, 1))
		' The 1900-01-01 default marks "never indexed"; a clIndexComplete item is the single work
		' item for the full load.
		If oIndex.LastIndexedDataChange <= New DateTime(1900, 1, 1) Then
			oIndex.Status = clSearchIndex.enIndexStatus.enRebuild
			Dim oProgress As New clProgressCallback(1)
			Dim dNow As DateTime? = oIndex.IndexData(moElasticSearch, DataBlock.GetDataEngine, oProgress, New List(Of clIndexItem)({New clIndexComplete}))
			If dNow IsNot Nothing Then
				oIndex.LastIndexedDataChange = dNow
				SetSystemParameter(oIndex.Key, "LastUpdate", oIndex.LastIndexedDataChange)
			End If
		End If
		' Still 1900 here means the full load returned Nothing, so the index is not marked live.
		If oIndex.LastIndexedDataChange = New DateTime(1900, 1, 1) Then Throw New mimevel.common.Exceptions.MimevelException("Update von Suchindex " & oIndex.Key & " hat nicht geklappt")
		oIndex.Status = clSearchIndex.enIndexStatus.enLive
		Return oIndex
	End Function
	Public Shared Sub Restart()
		' The server address is read from the current client before stopping, so the restart
		' reuses the same URL.
		Dim server = moElasticSearch.SearchEngine
		StopBackgroundWorker()
		StartBackgroundWorker(server)
	End Sub
	Public Shared Function Ping() As Double?
		Return moElasticSearch.Ping
	End Function
	''' <summary>
	''' Per index, gathers rows changed since LastIndexedDataChange, indexes them, advances
	''' LastUpdate, and then embeds documents that lack embeddings. Errors are logged per index and
	''' concatenated into the returned string, so an empty result means every index succeeded.
	''' </summary>
	Public Shared Function WatchIndex() As String
		SyncLock moElasticSearch
			LastIndexUpdate = Now
			Dim oProgressCallback As New clProgressCallback(1)
			Dim sErr As String = ""
			For Each oIndex As clSearchIndex In Indexes
				Dim dLogFrom As Date
				Try
					Dim alIndexItems As New List(Of clIndexItem)
					dLogFrom = oIndex.LastIndexedDataChange
					' Guards against out-of-range stored dates before the value is formatted for
					' SQL, for example year 0001 becomes 1990-01-01.
					If dLogFrom.Year < 1900 OrElse dLogFrom.Year > 2999 Then dLogFrom = New Date(1990, 1, 1)
					Using DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(SQLLog,
																						New DbParameter() {New SqlParameter("From", dLogFrom.ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)), mdGlobals.DBLayer.CreateIdListSqlDataRecord("@Tables", oIndex.WatchedTables)}, True, False, SQLTimeout)
						While DbDataReader?.Read
							alIndexItems.Add(New clIndexItem(MakeText(DbDataReader.GetValue(0)), MakeText(DbDataReader.GetValue(1)), MakeText(DbDataReader.GetValue(2)), DbDataReader.GetDateTime(3)))
						End While
					End Using
					' Only tables whose LogType is enNoInserts and that have created columns are
					' handled here. Rows with a created date after dLogFrom are read straight from
					' the table and added next to the log entries.
					For Each strWatchedTable As String In oIndex.WatchedTables
						Dim oTableEntry As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(strWatchedTable)
						If oTableEntry.LogType = enLogType.enNoInserts Then
							If oTableEntry.ContainsCreatedColumns Then
								Dim oQuery As New clSQLQueryNew(oTableEntry, enSqlFlags.None)
								oQuery.Fields.Add(oTableEntry.KeyField)
								oQuery.Fields.Add(oTableEntry.OwnerField)
								oQuery.Fields.Add(oTableEntry.CreatedField)
								oQuery.Where.AddSimplePart(oTableEntry.CreatedField, dLogFrom, enClause_Operator.Clause_GreaterThan)
								Using DbDataReader = DataBlock.GetDataEngine.GetDataReaderFromQuery(oQuery, True, Nothing, True, True, SQLTimeout)
									While DbDataReader?.Read
										alIndexItems.Add(New clIndexItem(MakeText(DbDataReader.GetValue(0)), MakeText(DbDataReader.GetValue(1)), strWatchedTable, DbDataReader.GetDateTime(2)))
									End While
								End Using
							End If
						End If
					Next

					' Weekly safety rebuild: it runs only when nothing changed, the last change is
					' more than 6 days old, and the clock is in the 02:00 hour on a Monday. For
					' example, last change 8 days ago and Monday 02:20 triggers a full reindex,
					' while Monday 03:05 does not.
					If alIndexItems.Count = 0 Then
						'Prüfen, ob die SearchEngine dreckig sein könnte -> Alle 7 Tage vorab reindexen
						If (Date.Now - dLogFrom).TotalDays > 6 Then
							If Date.Now.Hour = 2 Then
								If Date.Now.DayOfWeek = DayOfWeek.Monday Then
									dLogFrom = Now
									alIndexItems = New List(Of clIndexItem)({New clIndexComplete})
								End If
							End If
						End If
					End If

					' LastUpdate moves only when IndexData returns a timestamp, so a failed load
					' is retried from the same point on the next pass.
					If alIndexItems.Count > 0 Then
						Dim dNow As DateTime? = oIndex.IndexData(moElasticSearch, DataBlock.GetDataEngine, oProgressCallback, alIndexItems)
						If dNow IsNot Nothing Then
							oIndex.LastIndexedDataChange = dNow
							SetSystemParameter(oIndex.Key, "LastUpdate", oIndex.LastIndexedDataChange)
						End If
					End If

					If oIndex.EnableAISearch Then
						Dim dict As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
						Dim client As New mimevel.apiclient.mimevelLlm.MimevelLlmClient(dict, mdGlobals.Settings.UID)

						' Fetches documents without embeddings; the hit total is read as Int16,
						' and a missing "hits" or "total" leaves totals Nothing, which skips the
						' block.
						Dim sa As String = moElasticSearch.SearchEmptyEmbeddings(oIndex.Key)
						Dim hits As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.Parse(sa)?.Value(Of Newtonsoft.Json.Linq.JToken)("hits")
						Dim shitTotalValue As Int16? = hits?.Value(Of Newtonsoft.Json.Linq.JToken)("total")?.Value(Of Int16)("value")
						Dim totals As Int32? = shitTotalValue
						If totals > 0 Then

							Dim h As Newtonsoft.Json.Linq.JArray = hits.Value(Of Newtonsoft.Json.Linq.JArray)("hits")
							Dim hitss As List(Of KeyValuePair(Of String, Newtonsoft.Json.Linq.JObject)) = h.Select(Function(hit) New KeyValuePair(Of String, Newtonsoft.Json.Linq.JObject)(hit.Value(Of String)("_id"), hit.Value(Of Newtonsoft.Json.Linq.JObject)("_source"))).ToList()
							' Works in batches of 3 documents. For example, 7 hits give batches
							' starting at 0, 3 and 6, with sizes 3, 3 and 1.
							For i As Int32 = 0 To hitss.Count - 1 Step 3
								Dim sublistIds As List(Of String) = hitss.Skip(i).Take(3).Select(Function(kvp) kvp.Key).ToList()
								Dim listSources As List(Of Newtonsoft.Json.Linq.JObject) = hitss.Skip(i).Take(3).Select(Function(kvp) kvp.Value).ToList()

								' Each input is title;data1;data2;data3;data4 cut to its first
								' 2000 characters.
								Dim response As mimevel.apiclient.mimevelLlm.llm.priv.embed.Response = client.GetEmbeddings(New mimevel.apiclient.mimevelLlm.llm.priv.embed.Request() With {
								  .input = listSources.Select(Function(j) Left(j.Value(Of String)("title") & ";" & j.Value(Of String)("data1") & ";" & j.Value(Of String)("data2") & ";" & j.Value(Of String)("data3") & ";" & j.Value(Of String)("data4"), 2000)).ToArray()
								})

								' Embeddings are matched to documents by position in the batch,
								' and each document is upserted with its vector under its original
								' _id.
								If response IsNot Nothing AndAlso response.embeddings IsNot Nothing Then
									For iListCount As Int32 = 0 To response.embeddings.Count - 1
										listSources(iListCount)("embedding") = Newtonsoft.Json.Linq.JToken.FromObject(response.embeddings(iListCount))
										moElasticSearch.UpsertData(oIndex.Key, sublistIds(iListCount), listSources(iListCount))
									Next
								End If
							Next
						End If
					End If

				Catch ex As Exception
					LogInfo($"clSearchEngine.WatchIndex Error for table {oIndex.TableID} dLogFrom={dLogFrom}", ex.ToString, Nothing)
					sErr &= $"clSearchEngine.WatchIndex Error for table {oIndex.TableID} dLogFrom={dLogFrom} Exception={ex.ToString}"
				End Try
			Next
			Return sErr
		End SyncLock
	End Function

	Private Shared moBackgroundWorker As Thread
	Private Shared mbRunning As Boolean = True
	''' <summary>
	''' If no index definition survives the table filter, no thread is started and Status keeps
	''' reporting enNotInitialized.
	''' </summary>
	Public Shared Sub StartBackgroundWorker(strServerUrl As String)
		Try
			moElasticSearch = New clElasticsearch(strServerUrl)
			DataBlock = clDataEngine.GetNewDataBlock("clSearchEngine.BackgroundWorker")

			Dim SQLQuery = New clSQLQueryNew(xtbl.SX.Table, enSqlFlags.None)
			Indexes = SQLQuery.GetRows(Of clSearchIndex)(DataBlock,
			 Function(db As clDataBlock, rd As clRowData)
				 If mdGlobals.TableMap.FindTable(rd.Key) IsNot Nothing Then
					 Return New clSearchIndex(db, rd)
				 Else
					 Return Nothing
				 End If
			 End Function)
			Indexes = Indexes.Where(Function(sx) sx IsNot Nothing).ToList

			mbRunning = True
			If Indexes.Count = 0 Then Exit Sub

			moBackgroundWorker = New System.Threading.Thread(
			 Sub()
				 Try
					 Connect()
				 Catch ex As Exception
					 LogException("clSearchEngine", "clSearchEngine.Connect", ex)
					 Exit Sub
				 End Try

				 If Ping() Is Nothing Then Exit Sub

				 UpdateIndex()

				 While mbRunning
					 Try
						 WatchIndex()
						 ' Sleeps in one-second steps and rechecks mbRunning each time, so
						 ' StopBackgroundWorker waits at most about a second beyond the current
						 ' pass.
						 For i As Int32 = 0 To SQLTimeout
							 If mbRunning Then System.Threading.Thread.Sleep(1000)
						 Next
					 Catch ex As Exception
						 LogException("clSearchEngine", "clSearchEngine.UpdateIndex", ex)
					 End Try
				 End While
			 End Sub)
			moBackgroundWorker.Start()
		Catch ex As Exception
			LogException("clSearchEngine.Backgroundworker not started", ex)
		End Try
	End Sub
	''' <summary>
	''' Up to 100 ping attempts with 2 seconds between failures, which is 99 pauses or about 198
	''' seconds, before throwing so the worker exits.
	''' </summary>
	Private Shared Sub Connect()
		Dim nRetriesLeft As Int32 = 100
		While nRetriesLeft > 0
			Try
				moElasticSearch.Ping()
			Catch ex As Exception
				nRetriesLeft -= 1
				If nRetriesLeft > 0 Then
					TraceWarn("Elasticsearch not yet ready. Waiting 2 seconds. nRetriesLeft=" & nRetriesLeft)
					System.Threading.Thread.Sleep(2000)
				End If
				Continue While
			End Try
			Return
		End While
		Throw New mimevel.common.Exceptions.MimevelException("Could not connect to elasticsearch in time. Disabling search")
	End Sub
	''' <summary>
	''' Signals the loop to end and polls every 10 ms until the thread leaves the Running and
	''' WaitSleepJoin states, which includes waiting for a WatchIndex pass in progress.
	''' </summary>
	Public Shared Sub StopBackgroundWorker()
		If Not moBackgroundWorker Is Nothing Then
			Try
				mbRunning = False
				While moBackgroundWorker.ThreadState = System.Threading.ThreadState.Running OrElse moBackgroundWorker.ThreadState = System.Threading.ThreadState.WaitSleepJoin
					System.Threading.Thread.Sleep(10)
				End While
				moBackgroundWorker = Nothing
			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try
		End If
	End Sub
	''' <summary>
	''' One hit as returned to callers; id packs key and owner as key__owner, matching the document
	''' ids used in the index.
	''' </summary>
	Class clSearchResult
		Public Sub New()

		End Sub
		Public Sub New(hit As Newtonsoft.Json.Linq.JObject)
			Me.New(hit.Value(Of String)("_index"), hit)
		End Sub
		Public Sub New(strIndex As String, hit As Newtonsoft.Json.Linq.JObject)
			index = strIndex
			id = hit.Value(Of String)("_id")
			table = strIndex

			score = RoundKfmDec(MakeDecimal(hit.Value(Of Decimal)("_score"), Nothing), 2)

			Dim hitFields As Newtonsoft.Json.Linq.JToken = hit.Value(Of Newtonsoft.Json.Linq.JToken)("fields")
			Dim jHighlight As Newtonsoft.Json.Linq.JToken = hit.Value(Of Newtonsoft.Json.Linq.JToken)("highlight")

			' Title is the first element of the hit's "fields.title" array, or empty when that
			' array is absent or empty.
			Dim oTitle = hitFields?.Value(Of Newtonsoft.Json.Linq.JToken)("title")
			If oTitle IsNot Nothing AndAlso oTitle.HasValues Then
				title = oTitle(0).Value(Of String)
			Else
				title = ""
			End If
			' Takes the first of data1..data5 that yields text. For each attribute, highlight
			' fragments are preferred and joined with " ... "; otherwise the field values are
			' joined with spaces. The result is Nothing when no attribute has content.
			highlight = (Function()
							 Dim sAttributes = {"data1", "data2", "data3", "data4", "data5"}
							 For Each sAttibute As String In sAttributes
								 Select Case True
									 Case jHighlight IsNot Nothing AndAlso jHighlight(sAttibute) IsNot Nothing
										 Return CleanHighlightText(String.Join(" ... ", jHighlight(sAttibute).ToObject(Of String())))
									 Case Not hitFields Is Nothing
										 Dim jaListss As JToken = hitFields.Value(Of JToken)(sAttibute)
										 If jaListss IsNot Nothing AndAlso jaListss.HasValues Then
											 Return CleanHighlightText(String.Join(" ", jaListss.ToObject(Of String())))
										 End If
								 End Select
							 Next
							 Return Nothing
						 End Function)()
		End Sub
		''' <summary>
		''' Splits on any line-break style, trims each line, and drops empty lines and lines made
		''' only of 4 to 6 uppercase letters or digits. For example, "Name\r\nAB12\r\n  Main "
		''' becomes "Name Main".
		''' </summary>
		Private Shared Function CleanHighlightText(text As String) As String
			If String.IsNullOrEmpty(text) Then Return text

			Dim s = text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
			Dim liLines As New List(Of String)

			For Each sThisLine As String In s
				Dim sThisLineTrim As String = sThisLine.Trim
				If Not String.IsNullOrEmpty(sThisLineTrim) Then
					If Not System.Text.RegularExpressions.Regex.IsMatch(sThisLineTrim, "^[A-Z0-9]{4,6}$") Then
						liLines.Add(sThisLineTrim)
					End If
				End If
			Next

			Return String.Join(" ", liLines)
		End Function
		Public Sub New(strIndex As String, strId As String, strTitle As String, dScore As Decimal)
			id = strId
			index = strIndex
			table = strIndex
			title = strTitle
			score = dScore
		End Sub

		Public Property id As String
			Get
				Return key & "__" & owner
			End Get
			Set(value As String)
				' Empty or Nothing clears both parts. Otherwise "123__X7" gives key "123" and
				' owner "X7", and any further "__" segments are ignored.
				If String.IsNullOrEmpty(value) Then
					key = ""
					owner = ""
				Else
					Dim s As String() = value.Split({"__"}, StringSplitOptions.None)
					key = s(0)
					owner = s(1)
				End If

			End Set
		End Property
		Public Property table As String
		Public Property key As String = ""
		Public Property owner As String = ""
		Public Property title As String = ""
		Public Property highlight As String = ""
		Public Property index As String
		Public Property score As Decimal
	End Class
	Class clSearchIndexElement
		Inherits clSearchResult
		Public Property data1 As String = ""
		Public Property data2 As String = ""
		Public Property data3 As String = ""
		Public Property data4 As String = ""
		Public Property data5 As String = ""
		Public Property timestamp As Date?
		Public Property Embedding As Double() = Nothing

		Public Sub New()

		End Sub
		Public Sub New(strJson As String)

		End Sub
		''' <summary>
		''' Repeated "title" values are joined with ", ". Each data value is appended as a field
		''' line and a value line, for example "Street\r\nMain\r\n", which is why CleanHighlightText
		''' splits on line breaks.
		''' </summary>
		Friend Sub [Set](prop As String, field As String, oData As Object)
			Select Case prop
				Case "id" : id = mdTypes.MakeText(oData)
				Case "title" : If String.IsNullOrEmpty(title) Then title = MakeText(oData) Else title &= ", " & MakeText(oData)
				Case "@timestamp" : timestamp = MakeDateNullable(oData, Nothing)
				Case "data1" : data1 &= field & vbCrLf & mdTypes.MakeText(oData) & vbCrLf
				Case "data2" : data2 &= field & vbCrLf & mdTypes.MakeText(oData) & vbCrLf
				Case "data3" : data3 &= field & vbCrLf & mdTypes.MakeText(oData) & vbCrLf
				Case "data4" : data4 &= field & vbCrLf & mdTypes.MakeText(oData) & vbCrLf
				Case "data5" : data5 &= field & vbCrLf & mdTypes.MakeText(oData) & vbCrLf
			End Select
		End Sub
		''' <summary>
		''' Builds the stored document without the id, in compact form; "embedding" is added only
		''' when a vector is set.
		''' </summary>
		Friend Function GetJson() As String
			Dim joxNode = New Newtonsoft.Json.Linq.JObject
			joxNode.Add("title", title)
			joxNode.Add("@timestamp", timestamp)
			joxNode.Add("data1", data1)
			joxNode.Add("data2", data2)
			joxNode.Add("data3", data3)
			joxNode.Add("data4", data4)
			joxNode.Add("data5", data5)
			If Not Embedding Is Nothing Then joxNode.Add("embedding", Newtonsoft.Json.Linq.JToken.FromObject(Embedding))
			Return joxNode.ToString(Newtonsoft.Json.Formatting.None)
		End Function
	End Class
	Class clIndexItem
		Inherits clRowIdentifier
		Public Sub New(key As String, owner As String, table As String, lastchange As Date)
			MyBase.New(key, owner, table)
			Me.LastChange = lastchange
		End Sub

		Public Property LastChange As Date
	End Class
	''' <summary>
	''' Wildcard work item with key and owner "*" on the dummy table, used wherever a complete load
	''' is requested instead of row-by-row changes.
	''' </summary>
	Class clIndexComplete
		Inherits clIndexItem
		Public Sub New()
			MyBase.New("*", "*", mdFieldmap.DummyTable().TableID, Date.Now.AddDays(-2))
		End Sub
	End Class

	''' <summary>
	''' Hits are kept only if their index is in arrLimitIndizes (when one is given) and the user has
	''' read access. The table id for that check is resolved from the index name, since table is set
	''' to the index name.
	''' </summary>
	Public Shared Function SearchIndex(strQuery As String, Optional arrLimitIndizes As IEnumerable(Of String) = Nothing) As List(Of clSearchResult)
		Dim response As String = moElasticSearch.Search(strQuery)
		Dim res As New List(Of clSearchResult)
		Dim hits As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.Parse(response)?.Value(Of Newtonsoft.Json.Linq.JToken)("hits")
		Dim shitTotalValue As Int16? = hits?.Value(Of Newtonsoft.Json.Linq.JToken)("total")?.Value(Of Int16)("value")
		Dim totals As Int32? = shitTotalValue
		If totals > 0 Then
			For Each hit As Newtonsoft.Json.Linq.JObject In hits.Value(Of Newtonsoft.Json.Linq.JArray)("hits")
				Dim osr As New clSearchResult(hit)
				If arrLimitIndizes Is Nothing OrElse arrLimitIndizes.Contains(osr.index) Then
					If clACLManagement.CheckReadAccess(DataBlock, New clRowIdentifier(osr.key, osr.owner, mdGlobals.TableMap.TableIDbyEntity(osr.table))) Then
						res.Add(osr)
					End If
				End If
			Next
		End If
		Return res
	End Function
	''' <summary>
	''' Builds the source document's id the same way the stored ids are built, so the document
	''' itself can be dropped from its own similar-results list.
	''' </summary>
	Public Shared Function SearchSimilar(strIndex As String, strKey As String, strOwner As String) As List(Of clSearchResult)
		Dim id As String = (New clSearchResult With {.key = strKey, .owner = strOwner}).id
		Dim resultList As New List(Of clSearchResult)
		If moElasticSearch Is Nothing Then
			' Without a client, the method returns one placeholder result whose id splits into key
			' "--notbl--" and owner "--nosearchengine--".
			resultList.Add(New clSearchEngine.clSearchResult("---nosearchengine---", "--notbl--__--nosearchengine--", mdGlobals._T("Search engine is currently not available", Nothing), 1))
			Return resultList
		End If
		Dim response As String = moElasticSearch.SearchSimilar(strIndex, id)
		Dim hits As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.Parse(response)?.Value(Of Newtonsoft.Json.Linq.JToken)("hits")
		Dim shitTotalValue As Int16? = hits?.Value(Of Newtonsoft.Json.Linq.JToken)("total")?.Value(Of Int16)("value")
		Dim totals As Int32? = shitTotalValue
		If totals > 0 Then
			For Each hit As Newtonsoft.Json.Linq.JObject In hits.Value(Of Newtonsoft.Json.Linq.JArray)("hits")
				Dim osr As New clSearchResult(strIndex, hit)
				If id <> osr.id Then
					If clACLManagement.CheckReadAccess(DataBlock, New clRowIdentifier(osr.key, osr.owner, mdGlobals.TableMap.TableIDbyEntity(osr.table))) Then
						resultList.Add(osr)
					End If
				End If
			Next
		End If
		Return resultList
	End Function
End Class
