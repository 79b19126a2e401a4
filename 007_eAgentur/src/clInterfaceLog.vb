' Records outgoing API calls for an API client. Each call goes to the trace with its method, URL,
' headers, payload, status, timing and response headers. When a data block is attached, the call
' is also inserted as a row into the interface log table. A log row can be tied to an interface
' relation. For calls with no real target, GetDummyRelationForLogging finds or creates a
' placeholder relation per interface and partner and keeps it in a shared cache for the life of
' the process.
#If Not EXCLUDE_MIMEVEL_ENTITIES Then

Imports eAgentur.PublicEnums
Imports Microsoft.Extensions.Logging
Imports mimevel.apiclient
Imports mimevel.interfaces

Public Class clInterfaceLog
    Inherits clManagedClass
    Implements IAPIClientLogger

    ''' <summary>
    ''' Written into ExtID and all three target columns of a placeholder relation, so the lookup
    ''' below can find that row again by an exact match on all four.
    ''' </summary>
    Private Const LOG_WITHOUT_TARGET_MARKER As String = "RelationOnlyForLog"

    ''' <summary>
    ''' Cache shared by every instance and keyed by "Interface~Partner". It is created lazily on
    ''' first use and never cleared here, so after the first call for a key, later calls get the
    ''' cached relation without a query.
    ''' </summary>
    Private Shared smDictDummyRelations As Dictionary(Of String, IInterfaceRelation) = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Traces the call first, so the trace entry exists even without a data block or when the
    ''' insert fails. Any exception from either step is caught and handed to LogException and is not
    ''' rethrown to the API client.
    ''' </summary>
    Public Sub LogRequest(ByVal oTraceLevel As LogLevel, ByVal oRelation As Object, ByVal strRequestURL As String, ByVal strPayload As String, ByVal nResponseCode As Integer?, ByVal strResponse As String, ByVal strCaller As String, ByVal strMethod As String, Optional oHeaders As IEnumerable(Of LogHeader) = Nothing, Optional ByVal strSpoolerID As String = Nothing, Optional nRequestTime As Double = 0, Optional dictResponseHeader As Dictionary(Of String, String) = Nothing) Implements IAPIClientLogger.LogRequest
        Try

            TraceRequest(oTraceLevel, strRequestURL, strPayload, nResponseCode, strResponse, strMethod, oHeaders, nRequestTime, dictResponseHeader)

            If DataBlock IsNot Nothing Then
                Dim lstParams As New List(Of Data.Common.DbParameter)
                ' Only a clInterfaceRelation supplies a key and an owner. Any other object,
                ' Nothing included, is logged with a NULL relation and the settings UID as owner.
                Dim oInterfaceRelation As clInterfaceRelation = TryCast(oRelation, clInterfaceRelation)
                If oInterfaceRelation Is Nothing Then
                    lstParams.Add(DBLayer.NewParameter("@Relation", DBNull.Value))
                Else
                    lstParams.Add(DBLayer.NewParameter("@Relation", oInterfaceRelation.Key))
                End If
                lstParams.Add(DBLayer.NewParameter("@RequestURL", strRequestURL))
                ' Each optional text value and the response code are stored as SQL NULL when they
                ' are Nothing.
                lstParams.Add(DBLayer.NewParameter("@Payload", If(strPayload Is Nothing, DBNull.Value, strPayload)))
                lstParams.Add(DBLayer.NewParameter("@ResponseCode", If(nResponseCode Is Nothing, DBNull.Value, nResponseCode)))
                lstParams.Add(DBLayer.NewParameter("@Response", If(strResponse Is Nothing, DBNull.Value, strResponse)))
                lstParams.Add(DBLayer.NewParameter("@Caller", If(strCaller Is Nothing, DBNull.Value, strCaller)))
                lstParams.Add(DBLayer.NewParameter("@Method", If(strMethod Is Nothing, DBNull.Value, strMethod)))
                lstParams.Add(DBLayer.NewParameter("@Created", Date.Now))
                If oHeaders IsNot Nothing Then
                    ' Headers are stored one per line, using each LogHeader's ToString.
                    Dim strHeaders As String = String.Join(vbCrLf, oHeaders.ToList.Select(Function(Header) Header.ToString).ToArray)
                    lstParams.Add(DBLayer.NewParameter("@Header", strHeaders))
                Else
                    lstParams.Add(DBLayer.NewParameter("@Header", DBNull.Value))
                End If
                If oInterfaceRelation Is Nothing Then
                    lstParams.Add(DBLayer.NewParameter("@Owner", Settings.UID))
                Else
                    ' Uses the relation's owner and falls back to the settings UID when that owner
                    ' is empty.
                    lstParams.Add(DBLayer.NewParameter("@Owner", Coalesce(oInterfaceRelation.Owner, Settings.UID)))
                End If
                ' An empty or missing spooler ID is stored as NULL. A request time of zero or
                ' less, which is the default when no time is passed, is stored as NULL too.
                If IsNotEmpty(strSpoolerID) Then
                    lstParams.Add(DBLayer.NewParameter("@Spooler", strSpoolerID))
                Else
                    lstParams.Add(DBLayer.NewParameter("@Spooler", DBNull.Value))
                End If
                If nRequestTime > 0 Then
                    lstParams.Add(DBLayer.NewParameter("@RequestTime", nRequestTime))
                Else
                    lstParams.Add(DBLayer.NewParameter("@RequestTime", DBNull.Value))
                End If
                If dictResponseHeader IsNot Nothing AndAlso dictResponseHeader.Count > 0 Then
                    ' Each entry becomes "Key: Value" on its own line; for example,
                    ' Content-Type=json and Retry-After=5 give "Content-Type: json" CRLF
                    ' "Retry-After: 5". The outer Join over a one-element array returns that
                    ' string unchanged.
                    lstParams.Add(DBLayer.NewParameter("@ResponseHeader", String.Join(vbCrLf, {String.Join(vbCrLf, dictResponseHeader.Select(Function(kvp) kvp.Key & ": " & kvp.Value).ToArray)})))
                Else
                    lstParams.Add(DBLayer.NewParameter("@ResponseHeader", DBNull.Value))
                End If

                lstParams.Add(DBLayer.NewParameter("@CreatedBy", SessionInfo.User.UserID))
                lstParams.Add(DBLayer.NewParameter("@ReplicationDate", DBNull.Value))
                ' New rows always get IL_Changed as the literal 1 and IL_ReplicationDate as NULL.
                Dim strSQL As String = "INSERT INTO Agentur_IL_InterfaceLogs ( IL_Relation, IL_RequestURL, IL_Payload, IL_ResponseCode, IL_Response, IL_Caller, IL_Owner, IL_Changed, IL_Created, " & _
                                       "IL_CreatedBy, IL_ReplicationDate, IL_Method, IL_Header, IL_Spooler, IL_RequestTime, IL_ResponseHeader) " & _
                                       " VALUES" & _
                                       vbTab & "( @Relation, @RequestURL, @Payload, @ResponseCode, @Response, @Caller, @Owner, 1, @Created, @CreatedBy, @ReplicationDate, @Method, @Header, @Spooler, @RequestTime, @ResponseHeader)"

                DataBlock.ExecLayer.ExecuteWithParametersNoTrace(strSQL, lstParams, True, 0)     'interessiert keinen Trace!!
            End If
        Catch ex As Exception
            LogException("clInterfaceLog:LogRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one multi-line message and sends it through Trace at the given level, with the
    ''' request URL as caller. It writes nothing to the database and is also called first by
    ''' LogRequest.
    ''' </summary>
    Public Sub TraceRequest(ByVal oTraceLevel As LogLevel, ByVal strRequestURL As String, ByVal strPayload As String, ByVal nResponseCode As Integer?, ByVal strResponse As String, ByVal strMethod As String, Optional oHeaders As IEnumerable(Of LogHeader) = Nothing, Optional nRequestTime As Double = 0, Optional dictResponseHeader As Dictionary(Of String, String) = Nothing) Implements IAPIClientLogger.TraceRequest
        Dim nTraceLvl As LogLevel = oTraceLevel

        Dim strCaller As String = strRequestURL
        ' The placeholders are used out of order so that the request line shows the method before
        ' the URL, e.g. "POST /orders". Missing headers or response headers print as empty text,
        ' and a request time left at zero prints as "0 ms".
        Dim strMsg As String = String.Format("API-Request:" & vbCrLf & "{1} {0}" & vbCrLf & "Header: {2}" & vbCrLf & "Payload: {3}" & vbCrLf & "Response:" & vbCrLf & "StatusCode: {4}, RequestTime: {6} ms. Response: {5}" & vbCrLf & "ReponseHeader:" & vbCrLf & "{7}",
                                             strRequestURL, strMethod, If(oHeaders Is Nothing, String.Empty, String.Join(vbCrLf, oHeaders.ToList.Select(Function(Header) Header.ToString).ToArray)), strPayload, nResponseCode, strResponse, nRequestTime, If(dictResponseHeader Is Nothing, String.Empty, String.Join(vbCrLf, dictResponseHeader.Select(Function(kvp) kvp.Key & ": " & kvp.Value).ToArray)))
        Trace(nTraceLvl, strCaller, strMsg, "")
    End Sub

    ''' <summary>
    ''' Returns the placeholder relation for the client's interface and partner. It looks first in
    ''' the shared cache, then in the database, and creates and saves the row if neither has it. The
    ''' result is cast to T.
    ''' </summary>
    Public Function GetDummyRelationForLogging(Of T As IInterfaceRelation)(oAPIClient As IAPIClient) As IInterfaceRelation Implements IAPIClientLogger.GetDummyRelationForLogging

        If smDictDummyRelations Is Nothing Then smDictDummyRelations = New Dictionary(Of String, IInterfaceRelation)

        ' Key example: interface "Billing" and partner "PartnerA" give "Billing~PartnerA".
        Dim strKey As String = oAPIClient.InterfaceName & "~" & oAPIClient.PartnerName

        If smDictDummyRelations.ContainsKey(strKey) Then
            Return CType(smDictDummyRelations(strKey), T)
        End If

        ' Reads without locks. The match requires the marker in ExtID and in all three target
        ' columns, so relations that point at a real target are not picked up.
        Dim oQuery As New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None) With {.SqlFlags = enSqlFlags.WithNoLock}
        oQuery.Where.AddSimplePart(xtbl.IR.Interface, If(oAPIClient Is Nothing, "UnknownAPIClient", oAPIClient.InterfaceName))
        oQuery.Where.AddSimplePart(xtbl.IR.InterfacePartner, If(oAPIClient Is Nothing, "UnknownAPIClientPartner", oAPIClient.PartnerName))
        oQuery.Where.AddSimplePart(xtbl.IR.ExtID, LOG_WITHOUT_TARGET_MARKER)
        oQuery.Where.AddSimplePart(xtbl.IR.TargetID, LOG_WITHOUT_TARGET_MARKER)
        oQuery.Where.AddSimplePart(xtbl.IR.TargetTable, LOG_WITHOUT_TARGET_MARKER)
        oQuery.Where.AddSimplePart(xtbl.IR.TargetOwner, LOG_WITHOUT_TARGET_MARKER)

        Dim oRow As clRowData = oQuery.GetFirstRowData(DataBlock)
        If oRow Is Nothing Then
            ' The new row takes its key from the autocounter and is saved before it is wrapped, so
            ' later lookups find it through the query above.
            oRow = DataBlock.GetNewRowWithAutocounter(xtbl.IR.Table, Nothing)
            oRow.SetFieldData(xtbl.IR.Interface, oAPIClient.InterfaceName, False)
            oRow.SetFieldData(xtbl.IR.InterfacePartner, oAPIClient.PartnerName, False)
            oRow.SetFieldData(xtbl.IR.ExtID, LOG_WITHOUT_TARGET_MARKER, False)
            oRow.SetFieldData(xtbl.IR.TargetID, LOG_WITHOUT_TARGET_MARKER, False)
            oRow.SetFieldData(xtbl.IR.TargetTable, LOG_WITHOUT_TARGET_MARKER, False)
            oRow.SetFieldData(xtbl.IR.TargetOwner, LOG_WITHOUT_TARGET_MARKER, False)
            oRow.Save(DataBlock, Nothing, Nothing)
        End If

        ' The wrapper is built from the row in the current DataBlock and cached, so later callers
        ' with the same key get this same instance.
        smDictDummyRelations(strKey) = New clInterfaceRelation(DataBlock, oRow)
        Return CType(smDictDummyRelations(strKey), T)
    End Function
End Class
#End If
