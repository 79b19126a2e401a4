' Checks local sync state against a sync server, looks up and caches server versions, sends a
' usage hit and fetches tickets from a ticket API. SyncPeek clears every task's peek data and
' collects local aggregates per table and owner: latest replication date, changed-row count,
' deleted-row figures and a hash of the field map. It posts these as one JSON query and copies the
' server's answers back onto the tasks. The version getters cache their first result in the module
' fields, and SyncPeek uses that cached version to choose both its field map query and its
' endpoint. GetTicketList builds authenticated ticket API URLs and merges each returned ticket
' with any locally stored ticket row.
Option Compare Text

Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports mimevel.common.Exceptions
Imports mimevel.interfaces

Partial Public Module mdEService


    ''' <summary>
    ''' Nothing until the first successful or failed lookup; after that the module keeps the value
    ''' for the rest of the process.
    ''' </summary>
    Private gmXmlTransferServerVersion As Version
    ''' <summary>
    ''' Cache for GetOpenDataServerVersion, filled on first call just like the field above.
    ''' </summary>
    Private gmOpenDataServerVersion As Version

	Public Function SyncPeek(Datablock As clDataBlock, ByVal arrSyncTasks As clSyncSystem.SyncTask()) As Boolean

		Try


            ' Clearing first means an owner or table the queries below don't return keeps no
            ' values from an earlier peek.
            For Each t In arrSyncTasks
                t.ClearPeekData()
            Next

            ' Only tasks whose Action is nonzero are queried locally and sent to the server. The
            ' result loop further down still matches server answers against every task in
            ' arrSyncTasks.
            Dim enumSyncTasksGroups = From Detail In arrSyncTasks
                                      Where Detail.Action <> 0
                                      Group By Detail.TableID Into Rows = Group

            For Each kv In enumSyncTasksGroups
                Dim objTable As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(kv.TableID)

                ' One row per owner: the latest replication date and the number of rows whose
                ' changed field is nonzero. For example, changed values 0, 1 and 2 sum to 0 + 1 +
                ' 1 = 2.
                Dim strQuery As String = String.Format("SELECT {0}, MAX({1}), SUM(CASE WHEN {2} = 0 THEN 0 ELSE 1 END) FROM {3} GROUP BY {0}", objTable.OwnerField.GetSQL, objTable.ReplicationDateField.GetSQL, objTable.ChangedField.GetSQL, objTable.SQLTableName)
                Using drSingle As DbDataReader = Datablock.GetDataEngine().GetDataReaderFromQuery(strQuery, True, Nothing, True, True, -1)
                    While drSingle.Read
                        Dim strOwner As String = drSingle.GetString(0)
                        Dim dtLocalRD As Date? = MakedateNullable(drSingle.GetValue(1), Nothing)
                        Dim intLocalCC As Integer = drSingle.GetInt32(2)
                        ' Each grouped task with this owner gets the figures. Tasks whose owner
                        ' has no rows keep the values cleared at the top.
                        For Each Detail In kv.Rows.Where(Function(a) a.Owner = strOwner)
                            Detail.LocalReplicationDate = dtLocalRD
                            Detail.LocalChangedCount = intLocalCC
                        Next
                    End While
                End Using

                ' Same aggregates taken from the deletion log table, limited to entries for this
                ' table ID that carry a replication date. Quotes in the ID are doubled for the SQL
                ' literal.
                Dim strQueryDeleted As String = String.Format("SELECT {0}, MAX({1}), SUM(CASE WHEN {2} = 0 THEN 0 ELSE 1 END) FROM {3} WHERE DL_TableID = '{4}' AND {1} IS NOT NULL GROUP BY {0}", xtbl.DL.Table.OwnerField.GetSQL, xtbl.DL.Table.ReplicationDateField.GetSQL, xtbl.DL.Table.ChangedField.GetSQL, xtbl.DL.Table.SQLTableName, Replace(objTable.TableID, "'", "''"))
                Using drSingle As DbDataReader = Datablock.GetDataEngine().GetDataReaderFromQuery(strQueryDeleted, True, Nothing, True, True, -1)
                    While drSingle.Read
                        Dim strOwner As String = drSingle.GetString(0)
                        Dim dtLocalRD As Date? = MakedateNullable(drSingle.GetValue(1), Nothing)
                        Dim intLocalCC As Integer = drSingle.GetInt32(2)
                        For Each Detail In kv.Rows.Where(Function(a) a.Owner = strOwner)
                            Detail.LocalDeletedReplicationDate = dtLocalRD
                            Detail.LocalDeletedChangedCount = intLocalCC
                        Next
                    End While
                End Using

                ' The field map lines include FL_Parameters only for the live server or an
                ' xmltransfer server newer than 3.32. This changes the hash, so it must match what
                ' that server hashes.
                Dim bAddChangedate As Boolean = clSyncSystem.SyncServerIsMimevelLive OrElse GetXmlTransferServerVersion() > New System.Version(3, 32)
                ' The interpolated string turns {{0}} into {0}, which String.Format then fills
                ' with the table ID. ORDER BY 1 keeps the line order fixed, so the hash is
                ' repeatable.
                Dim strLFQueryFL As String = String.Format($"SELECT FL_FieldID + ',' + Convert(NVARCHAR(2), FL_FieldType) + ',' + FL_FieldName + ',' + FL_FriendlyName {If(bAddChangedate, "+ ',' + IsNull(FL_Parameters, '')", "")}FROM Config_FL_Fieldmap WHERE FL_TableID = '{{0}}' ORDER BY 1", Replace(kv.TableID, "'", "''"))
                Using objDRTmp As System.Data.Common.DbDataReader = Datablock.GetDataEngine().GetDataReaderFromQuery(CObj(strLFQueryFL), True, Nothing, True, True, -1)
                    Dim arrFields As New List(Of String)
                    While objDRTmp.Read
                        arrFields.Add(objDRTmp.GetString(0))
                    End While


                    ' The lines are joined with commas and hashed. The hash is lower-cased so it
                    ' compares with the server hash, which is lower-cased when read back.
                    Dim strLocalHash As String = clCryptoAPI.CreateHash(Encoding.UTF8.GetBytes(String.Join(",", arrFields.ToArray))).ToLower
                    For Each t In kv.Rows
                        t.LocalFieldmapHash = strLocalHash
                    Next
                End Using
            Next

            ' The XElement only collects text. x.Value joins all text nodes and drops the tags, so
            ' strXML is plain JSON text.
            Dim x As New XElement(XName.Get("xml"))
			x.Add("
												  {
														""data"":true,
														""deleted"":true,
														""fieldmap"":true,
														""protocolVersion"": 2,
														""query"": [ 
												")


			' Each table group becomes one entry. For example, table K1 with owner X and no local
			' date gives {"table": "K1", "owners": [{"X":null}]}. Dates are sent as yyyy-MM-dd
			' HH:mm:ss in quotes.
			x.Add(enumSyncTasksGroups.Select(Function(Detail) <row>
																	{ "table": "<%= Detail.TableID %>", "owners": [<%= String.Join(", ", (From r In Detail.Rows Select String.Concat("{", String.Format("""{0}"":{1}", r.Owner, If(r.LocalReplicationDate.HasValue, """" & r.LocalReplicationDate.Value.ToString("yyyy-MM-dd HH:mm:ss") & """", "null")), "}")).ToArray) %>]} ,
														</row>))

			x.Add("
																 ]
													}
											  ")

			Dim strXML As String = x.Value
			If IsDebugFlagTrue("SYNCPEEK", False) Then mdTracer.Trace("mdEService.SyncPeek Request ", strXML, "")
			Dim strServerData As String
            ' Two transports: the live API takes the JSON wrapped in a "data" property, while
            ' other servers get it as a raw POST body.
            If clSyncSystem.SyncServerIsMimevelLive Then
                Dim strURL As String = GetXmltransferUrl("peek")
                Dim jsonRequestData As New JObject(
                    New JProperty("async", False),
                    New JProperty("data", strXML)
                )
                Dim jsonResponse As JObject = GetMimevelLiveApiJsonWaiting(strURL, jsonRequestData, "syncpeek", clInetTransfer.DummyInetTransferProgress.Instance)
                strServerData = jsonResponse.Value(Of String)("data")
                ' A reported error is only traced; the returned data is still parsed below.
                Dim strError As String = jsonResponse.Value(Of String)("error")
                If IsNotEmpty(strError) Then
                    mdTracer.Trace($"mdEService.SyncPeek Error: {strError}", "", "")
                End If
            Else
                Dim byteData() As Byte = Encoding.ASCII.GetBytes(strXML)
                Dim httpReq As System.Net.HttpWebRequest
                Dim bUseLoginObject As Boolean = False

                Dim strUrl As String
                ' From 3.24 on, credentials go in the query string of the xmltransfer URL. Older
                ' servers, including the 0.0.0 a failed version lookup yields, get an
                ' Authorization header on the MW address.
                If GetXmlTransferServerVersion() >= New Version(3, 24) Then
                    strUrl = GetXmltransferUrl("syncpeek")
                    bUseLoginObject = True
                Else
                    strUrl = GetMWServerAddress() & "/eAgenturMW/action/syncpeek"
                End If

                ' Coalesce falls back to the UID when no sync username is set.
                Dim strUsername As String = mdTools.Coalesce(Settings.DBProps.SyncUsername.Value, Settings.DBProps.UID.Value)
                If bUseLoginObject Then
                    strUrl = strUrl & "?username=" & UrlEncode(strUsername) & "&password=" & UrlEncode(Settings.DBProps.PWD.StringValue) & "&client=ixbeRen"
                    httpReq = CreateHttpWebRequest(strUrl)
                Else
                    Dim strCredentials As String = "Logintype:Poweruser " & "Custom User:" & strUsername & " Owner:" & Settings.DBProps.UID.Value & " Password:" & UrlEncode(Settings.DBProps.PWD.Value)
                    httpReq = CreateHttpWebRequest(strUrl)
                    httpReq.Headers.Add("Authorization", strCredentials)
                End If

                httpReq.Method = "POST"
                httpReq.ContentType = "application/json"
                ' HttpWebRequest expects exactly ContentLength bytes to be written to the request
                ' stream before GetResponse.
                httpReq.ContentLength = byteData.Length
                Using reqStream As Stream = httpReq.GetRequestStream()
                    reqStream.Write(byteData, 0, byteData.Length)
                End Using
                Dim objResponse As WebResponse = httpReq.GetResponse()
                strServerData = New StreamReader(objResponse.GetResponseStream()).ReadToEnd()
            End If

            If IsDebugFlagTrue("SYNCPEEK", False) Then mdTracer.Trace("mdEService.SyncPeek Result", strServerData, "")

            ' An HTML reply is an error page; its stripped text becomes the exception message,
            ' which the catch below logs.
            If strServerData.StartsWith("<html") Then
                Throw New MimevelException("Syncpeek: " & clInetTransfer.StripHtmlError(strServerData, "red"))
            End If

            Dim jsObj As JSONHashTable = clJSON.ParseJSON(strServerData)
            ' Each result is an array of key, owner and value.
            For Each objEntry In CType(jsObj("/data/results"), ArrayList)

				Dim arrData As ArrayList = CType(objEntry, ArrayList)
				Dim strKey As String = MakeText(arrData(0))
                Dim strTableID As String = MakeText(arrData(1)) 'owner
                Dim strValue As String = MakeText(arrData(2))
                Dim strPeekType As String

				' The first two key characters give the map type. A two-character key means a
				' table date; otherwise the text after the third character names the kind. For
				' example, "0A_fieldmap" gives "fieldmap", and "0A" alone gives "table".
				Dim strMapType = strKey.Substring(0, 2)
				If strKey.Length = 2 Then strPeekType = "table" Else strPeekType = strKey.Substring(3)

				' For map types starting with "0", the server reports the owner as "System".
				' Swapping in the UID lets these rows match tasks owned by the local UID.
				If strMapType.StartsWith("0"c) AndAlso strTableID = "System" Then
					strTableID = Settings.DBProps.UID.Value
                End If
                For Each Detail In arrSyncTasks.Where(Function(d) d.Owner = strTableID)
                    Select Case strPeekType
                        Case "table"
                            Detail.ServerReplicationDate = MakedateNullable(strValue, Nothing)
                        Case "deleted"
                            Detail.ServerDeletedReplicationDate = MakedateNullable(strValue, Nothing)
                        Case "fieldmap"
                            Detail.ServerFieldmapHash = MakeText(strValue).ToLower
                    End Select
                    ' Set for any matched result, even one whose kind fits none of the cases
                    ' above.
                    Detail.PeekDataAvailable = True
                Next


            Next


            ' Any exception along the way is logged and turns into False, so callers get no
            ' exception from this function.
            SyncPeek = True
		Catch ex As Exception
			LogException("mdEService.SyncPeek failed", ex)
			Return False
		End Try

	End Function

    ''' <summary>
    ''' The first result, fallbacks included, is cached for the process and is shared by both values
    ''' of bMimevelPublicData. A non-JSON reply counts as 3.23, just below the 3.24 login switch; a
    ''' failed request caches 0.0.0 and is not retried.
    ''' </summary>
    Public Function GetXmlTransferServerVersion(Optional bMimevelPublicData As Boolean = False
    ) As System.Version

        ' These two cases return 0.0.0 without touching the cache, so the cache only ever holds a
        ' real lookup.
        If clSyncSystem.SyncServerIsMimevelLive OrElse Settings.DBProps.ActAsXmltransferServer.Value Then Return New Version(0, 0, 0)

        If gmXmlTransferServerVersion IsNot Nothing Then Return gmXmlTransferServerVersion

        Try
            Dim strVersion = CreateWebClient().DownloadString((If(bMimevelPublicData, "https://publicdata.example/xmltransfer", GetXmltransferUrl(Nothing)) & "/version"))
            If String.IsNullOrEmpty(strVersion) OrElse Not strVersion.StartsWith("{"c) Then
                gmXmlTransferServerVersion = New Version(3, 23)
            Else
                mdTracer.TraceInfo("xmlTransfer Version: " & strVersion)
                ' The version is read from the "version" member of the parsed root object. A
                ' string Version.Parse rejects also ends in the catch and caches 0.0.0.
                gmXmlTransferServerVersion = System.Version.Parse(MakeText(CType(clJSON.ParseJSON(strVersion)(""), JSONHashTable)("version")))
            End If

        Catch ex As Exception
            gmXmlTransferServerVersion = New Version(0, 0, 0)
        End Try

        Return gmXmlTransferServerVersion
    End Function
    ''' <summary>
    ''' Same caching pattern for the OpenData service: a non-JSON reply counts as 1.0.0 and any
    ''' failure caches 0.0.0. Unlike the xmltransfer getter, it has no early return that skips the
    ''' lookup.
    ''' </summary>
    Public Function GetOpenDataServerVersion(
    ) As System.Version

        If gmOpenDataServerVersion IsNot Nothing Then Return gmOpenDataServerVersion

        Try
            Dim strVersion = CreateWebClient().DownloadString(GetWebServerAddress() & "/OpenData/version")
            If String.IsNullOrEmpty(strVersion) OrElse Not strVersion.StartsWith("{"c) Then
                gmOpenDataServerVersion = New Version(1, 0, 0)
            Else
                mdTracer.TraceInfo("OpenData Version: " & strVersion)
                gmOpenDataServerVersion = System.Version.Parse(MakeText(CType(clJSON.ParseJSON(strVersion)(""), JSONHashTable)("version")))
            End If

        Catch ex As Exception
            gmOpenDataServerVersion = New Version(0, 0, 0)
        End Try

        Return gmOpenDataServerVersion
    End Function

    Public Sub LogMimevel(strTask As String, strOwner As String)
        ' The rand value uses the current ticks, so each call sends a different URL. The owner is
        ' URL-encoded as a path segment.
        Dim URL = "https://log.example/piwik.php?" _
                & "idsite=6" _
                & "&rec=1" _
                & "&url=https://Software/" & SoftwareName & "/" & strTask & "/" & UrlEncode(strOwner) _
                & "&rand=" & Now.Ticks.ToString

        Try
            ' Failures are passed to SilentlyIgnoreException, so logging never interrupts the
            ' caller.
            clInetTransfer.GetPage(URL, Nothing, False)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The token is a hash of the UID followed by a fixed suffix, so it changes only when the UID
    ''' changes.
    ''' </summary>
    Private Function GetTicketApiToken() As String
        Dim strUID As String = Settings.DBProps.UID.StringValue
        Dim strTemp As String = strUID & "<TICKET_API_SALT>"
        Return clCryptoAPI.CreateHash(Text.Encoding.UTF8.GetBytes(strTemp))
    End Function

    Private Function GetTicketApiURL(strFunction As String) As String
        Return "https://ticket.example/" & strFunction & ".aspx"
    End Function

    Public Function GetTicketApiURLForUID(action As String) As String
        ' For example, action "List" gives List.aspx with UID, TicketUID and token parameters, and
        ' callers append further parameters with "&".
        Return GetTicketApiURL(action) & "?UID=" & Settings.DBProps.UID.StringValue() & "&TicketUID=" & Settings.DBProps.TicketSystemDeviatingUID.StringValue & "&token=" & GetTicketApiToken()

    End Function

    ''' <summary>
    ''' Ticket numbers are sent in batches of MaxTicketsPerRequest. Each batch's tickets are
    ''' appended to one list, and a failed batch is reported or logged while the loop moves on.
    ''' </summary>
    Public Function GetTicketList(oDataBlock As clDataBlock, arrTicketNrs As IEnumerable(Of Integer)) As List(Of clTicket)


        Dim arrTickets = arrTicketNrs.ToList

        Dim arrOutput = New List(Of clTicket)()

        ' The batch count is rounded up. With 25 tickets and a batch size of 10, this gives 3
        ' batches starting at 0, 10 and 20, and the last takes Min(10, 25 - 20) = 5. An empty
        ' input runs no batch and returns an empty list.
        For i = 0 To MakeInt(Math.Ceiling(arrTickets.Count / MaxTicketsPerRequest)) - 1

            Dim strURL As String =
                (GetTicketApiURLForUID("List") &
              "&tickets=" &
              String.Join(",", arrTickets.GetRange(i * MaxTicketsPerRequest, Math.Min(MaxTicketsPerRequest, arrTickets.Count - (i * MaxTicketsPerRequest))).ToArray) &
              "&version=3"
              )

            Dim elapsedMS As Double = 0
            Try
                Dim start As DateTime = DateTime.Now
                Dim strOutput As String = clInetTransfer.GetPage(strURL, Nothing, True)
                ' Stays 0 when GetPage throws, so the log entry in the catch then records no
                ' duration.
                elapsedMS = DateTime.Now.Subtract(start).TotalMilliseconds


                ' Only a reply starting with "[" is parsed. Anything else is shown to the user
                ' along with the raw reply, and that batch adds nothing.
                If strOutput IsNot Nothing AndAlso strOutput.StartsWith("["c) Then
                    Dim oArray As JArray = JArray.Parse(strOutput)
                    For Each oItem As JObject In oArray
                        Dim oTicketData As clRowData = oDataBlock.QueryRow(New clRowIdentifier(MakeText(oItem("ticket_number")), xtbl.TS.Table), False)
                        Dim strDescription As String = MakeText(oItem("description"))

                        Dim aTicket As clTicket
                        ' A ready local row seeds the ticket with the stored data; otherwise a new
                        ' ticket gets just the number. Either way, the server fields below
                        ' overwrite the shared properties.
                        If oTicketData.Status = clRowData.enRowStatus.enReady Then
                            aTicket = New clTicket(oDataBlock, oTicketData)
                        Else
                            aTicket = New clTicket(oDataBlock)
                            aTicket.TicketNr = MakeInt(CType(oItem, JToken).Value(Of Object)("ticket_number"))
                        End If

                        aTicket.Subject = MakeText(oItem("subject"))
                        aTicket.Priority = CType(CType(oItem, JToken).Value(Of Integer)("priority"), clTicket.enPriority)
                        aTicket.Typ = LookupList.GetKeyByDescription("TicketTyp", MakeText(oItem("category")))
                        aTicket.Assigned = MakeText(oItem("assigned_to")).ToLower 'Andere
                        aTicket.Created = MakeDate(CType(oItem, JToken).Value(Of Object)("create_date"), Nothing)
                        aTicket.CreatedBy = MakeText(oItem("creator")).ToLower
                        aTicket.StableInVersion = MakeText(oItem("stable_in_version"))
                        aTicket.FixedInVersion = MakeText(oItem("fixed_in_version"))
                        aTicket.ReleaseNotes = MakeText(oItem("release_notes"))
                        aTicket.Status = CType(CType(oItem, JToken).Value(Of Integer)("status"), clTicket.enStatus)
                        aTicket.RequestedCompletion = MakedateNullable(oItem("requested_completion_date"), Nothing)

                        ' An assigned ticket becomes enInquiry when milestone_id is 10. Otherwise
                        ' it becomes enInProcess when started is true, and it stays assigned when
                        ' neither holds.
                        If (aTicket.Status = clTicket.enStatus.enAssigned) Then
                            If CType(oItem, JToken).Value(Of Integer)("milestone_id") = 10 Then
                                aTicket.Status = clTicket.enStatus.enInquiry
                            ElseIf CType(oItem, JToken).Value(Of Boolean)("started") Then
                                aTicket.Status = clTicket.enStatus.enInProcess
                            End If
                        End If


                        aTicket.Description = clTicket.StripXProMarker(strDescription)

                        arrOutput.Add(aTicket)
                    Next
                Else
                    ShowError(Nothing, _T("Die Ticket-Liste konnte nicht vom Server abgerufen werden", Nothing), strOutput, Nothing, Nothing)
                End If

            Catch ex As Exception
                ' Web errors are logged through the interface log with the status code and
                ' response body instead of being shown; any other exception is shown to the user.
                If TypeOf ex Is WebException Then
                    Dim logger As IAPIClientLogger = New clInterfaceLog(oDataBlock)
                    Using oResp As WebResponse = CType(ex, WebException).Response
                        logger.LogRequest(Nothing, Nothing, strURL, "", CType(oResp, HttpWebResponse)?.StatusCode, clInetTransfer.ReadResponse(oResp), "TicketAPI|GETLIST", "GET", Nothing, Nothing, elapsedMS, Nothing)
                    End Using
                Else
                    ShowError(ex, _T("Die Ticket-Liste konnte nicht vom Server abgerufen werden", Nothing), True)
                End If
            End Try
        Next

        Return arrOutput

    End Function

End Module
