' Runs database access over an HTTP API instead of a direct socket connection: each command
' becomes a JSON request posted to a remote-db-layer endpoint. Result rows come back as a base64
' zip holding a binary-formatted row stream. The outer layer class hands out the custom
' connection, command, adapter and parameter types, and probes version queries to tell whether the
' remote engine is SQL Server or Postgres. The shared ExecuteScalar, ExecuteNonQuery and
' ExecuteDbDataReader helpers all go through ExecuteRemoteDbApiFunction, which calls
' CallRemoteDbApiFunction for the HTTP round trip and for turning failures into exceptions. A
' connection fetches a master-key token when it is constructed and always reports itself open. Its
' transactions commit and roll back nothing. Parameters infer their DbType and SqlDbType from the
' value's runtime type.
Imports System.Data.Common
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports System.Data.SqlTypes
Imports System.Text
Imports mimevel.ericclient
Imports System.Linq
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports mimevel.common.Exceptions
Imports eAgentur.Db.MimevelLiveRemoteDb
Imports eAgentur.Net.Tools.TaskDialog

''' <summary>
''' Database layer whose DSN holds the server scheme, host and API key instead of a SQL connection
''' string; several schema and index hooks of the base class are left empty here.
''' </summary>
Public Class clDBLayerMimevelLiveRemoteDb
    Inherits clDBLayerSQLServerBase

    Public Overrides ReadOnly Property CONNECTIONSTRING_MAXPOOLSIZE As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property CONNECTIONSTRING_INITIAL_CATALOG As String
        Get
            Return "db"
        End Get
    End Property

    Public Sub New()
        ' Records in the shared Settings that this remote layer is the active engine type.
        Settings.DBType = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb
    End Sub

    Public Overrides Sub SaveDataTableToNewTextDataTableInDataBase(oADOConn As clExecLayer, oDt As DataTable, strTableName As String)

    End Sub

    Public Overrides Function GetDSN() As String
        ' The DSN is kept in Settings, so SaveDSN and GetDSN share one stored value across
        ' instances.
        Return Settings.MimevelLiveRemoteDbDSN
    End Function

    Public Overrides Sub SaveDSN(strDSN As String)
        Settings.MimevelLiveRemoteDbDSN = strDSN
    End Sub

    Friend Function GetParsedDSN() As clMimevelLiveRemoteDbDSNStringBuilder
        ' Parses the stored DSN anew on every call, so a DSN saved through SaveDSN is picked up
        ' the next time without any cache to clear.
        Return New clMimevelLiveRemoteDbDSNStringBuilder(GetDSN)
    End Function

    Public Overrides Function ConnectedDB() As String
        ' Reports the server's scheme and host rather than a database name, because the DSN names
        ' a server endpoint.
        Dim oDsn As New clMimevelLiveRemoteDbDSNStringBuilder(GetDSN)
        Return oDsn.ServerSchemeAndHost
    End Function

    Public Overrides Function DataBaseList() As List(Of String)
        ' The list always holds exactly one entry, the host parsed from the DSN.
        Return New List(Of String)({GetParsedDSN.Host})
    End Function

#Region "* SQL-Objects *"

    Public Overrides Function NewConnection(strConnection As String) As DbConnection
        Return New MimevelLiveRemoteDbConnection(strConnection)
    End Function
    Public Overrides Function NewQueryAnalyzerConnection(strConnection As String) As DbConnection
        ' The query analyzer gets the same HTTP-backed connection type as normal data access.
        Return NewConnection(strConnection)
    End Function

    Public Overrides Function NewCommand() As DbCommand
        Return New MimevelLiveRemoteDbCommand
    End Function
    Public Overrides Function NewCommand(strSQL As String, oConn As DbConnection) As DbCommand
        ' DirectCast throws InvalidCastException if oConn is any connection type other than
        ' MimevelLiveRemoteDbConnection.
        Return New MimevelLiveRemoteDbCommand(strSQL, DirectCast(oConn, MimevelLiveRemoteDbConnection))
    End Function

    Public Overrides Function NewDataAdapter() As DbDataAdapter
        Return New MimevelLiveRemoteDbDataAdapter
    End Function

    Public Overrides Function NewParameter() As DbParameter
        Return New MimevelLiveRemoteDbParameter
    End Function

    Public Overrides Function NewParameter(strParameterName As String, oObj As Object) As DbParameter
        Return New MimevelLiveRemoteDbParameter(strParameterName, oObj)
    End Function

#End Region

    ''' <summary>
    ''' Both flags stay False until InitMimevelLiveDataBaseType has run, so SQLServer and Postgres
    ''' report neither engine before that.
    ''' </summary>
    Private bRemoteIsSQLServer As Boolean = False
    Private bRemoteIsPostgres As Boolean = False

    Public Overrides Function SQLServer() As Boolean
        Return bRemoteIsSQLServer
    End Function

    Public Overrides Function Postgres() As Boolean
        Return bRemoteIsPostgres
    End Function

    Friend Sub InitMimevelLiveDataBaseType(oExecLayer As clExecLayer)
        Try
            oExecLayer.ExecuteScalar("SELECT @@VERSION", Nothing, -1, True)

            ' No error occurred => database management system was SQL-Server
            bRemoteIsSQLServer = True
            Exit Sub
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
            ' No action
        End Try

        Try
            oExecLayer.ExecuteScalar("SELECT version();", Nothing, -1, True)

            bRemoteIsPostgres = True
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
            ' No action
        End Try
    End Sub

    Public Overrides Function DSNDesc() As String
        Return _T("SQL Server DSN", Nothing)
    End Function

    Public Overrides Sub InstallPLJava()

    End Sub

    Public Overrides Function GetConnectionString(oDataBlock As clDataBlock) As String
        Return oDataBlock.ExecLayer.Connection.ConnectionString
    End Function

    Public Overrides Sub CheckDBSchema(oDataEngine As clDataEngine)
        Const MANDT_SCHEMA As String = "dbo"
        Dim strSchema As String = ""
        ' SCHEMA_NAME() returns the current user's default schema; an empty result is treated as
        ' acceptable below.
        strSchema = mdTypes.MakeText(oDataEngine.ExecLayer.ExecuteScalar("SELECT SCHEMA_NAME()", Nothing, -1, True))

        ' Accepts an empty schema or dbo in any letter case; for example, DBO passes, while a
        ' schema named sales opens the warning dialog.
        Dim blnOK = strSchema = "" OrElse strSchema.Equals(MANDT_SCHEMA, StringComparison.InvariantCultureIgnoreCase)
        If Not blnOK Then
            Dim strTitle As String = _T("Standard-Datenbankschema des Benutzers falsch", Nothing)
            Dim strMessage As String = _T("Wenden Sie sich an den Nexora Support oder Ihren System-Administrator.", Nothing)
            Dim strNotes As String = _TF("Das Datenbankschema des aktuellen Benutzers ist nicht '{0}', sondern '{1}'.",
                                         MANDT_SCHEMA, strSchema)
            Dim strAbort As String = _T("Start abbrechen und Software beenden", Nothing)
            Dim strContinue As String = _TF("Start mit Schema '{0}' fortsetzen.  ACHTUNG: Nur für erfahrene Benutzer (hat Auswirkungen auf die Datenbank-Struktur)!", strSchema)

            ' A dialog result of 1000 ends the application; any other choice lets startup continue
            ' under the user's own schema.
            If ShowInfo(Nothing, _T("Falsches Datenbankschema", Nothing), strTitle, strMessage, strNotes,
                                    {strAbort, strContinue}, TaskDialogIcon.Error, False, -1, -1) = 1000 Then
                ExitApplication()
            End If
        End If
    End Sub

    Public Overrides Sub CreateDefaultIndizes(moDataEngine As clDataEngine)

    End Sub

    Public Overrides Sub CreateMisssingIndizes(moDataEngine As clDataEngine)

    End Sub

    Public Overrides Function CreateKeyValuePairSqlDataRecord(strParameterName As String, oDict As Dictionary(Of String, String)) As DbParameter
        ' Builds a table-valued parameter for the dbo.KeyValuePair type; the dictionary is stored
        ' as the value as is, and the request builder marks it as structured from SqlDbType.
        Dim oParam As New MimevelLiveRemoteDbParameter

        oParam.SqlDbType = System.Data.SqlDbType.Structured
        oParam.TypeName = "dbo.KeyValuePair"
        oParam.ParameterName = strParameterName
        oParam.Value = oDict

        Return oParam
    End Function

    Public Overrides Function CreateIdListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of String)) As DbParameter
        ' Same pattern as the key-value variant, but for the dbo.IdList table type; the list is
        ' stored unconverted.
        Dim oParam As New MimevelLiveRemoteDbParameter

        oParam.SqlDbType = System.Data.SqlDbType.Structured
        oParam.TypeName = "dbo.IdList"
        oParam.ParameterName = strParameterName
        oParam.Value = oList

        Return oParam
    End Function

    Public Overrides Function CreateIdOwnerListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of clRowIdentifier)) As DbParameter
        Dim oParam As New MimevelLiveRemoteDbParameter

        oParam.SqlDbType = System.Data.SqlDbType.Structured
        oParam.TypeName = "dbo.IdOwnerList"
        oParam.ParameterName = strParameterName
        ' Each row identifier becomes its own one-property JSON object with Key as the name and
        ' Owner as the value. For example, Key A1 with Owner X gives {"A1":"X"}. Repeated keys do
        ' no harm because every identifier gets a separate object.
        Dim oJAry As New JArray
        For Each oRowIdentifier As clRowIdentifier In oList
            oJAry.Add(New JObject(New JProperty(oRowIdentifier.Key, oRowIdentifier.Owner)))
        Next
        oParam.Value = oJAry

        Return oParam
    End Function

    Public Overrides Sub FinalizeTracerQuery(moCommand As DbCommand, oCallback As AsyncCallback, oQueryAnalyzer As ucQueryAnalyzer)
        ' Passes the command itself as the async state object, so the callback can get it back to
        ' finish the reader.
        DirectCast(moCommand, MimevelLiveRemoteDbCommand).BeginExecuteReader(oCallback, moCommand, CommandBehavior.CloseConnection)
    End Sub

    Friend Shared Sub InitFromRemoteLicToken(oConnection As MimevelLiveRemoteDbConnection)
        ' GETs the masterkeytoken endpoint with the connection's API key; no request body is sent.
        Dim oStatusObj = CallRemoteDbApiFunction(oConnection, HttpMethod.Get, "masterkeytoken", oConnection.ApiKey, Nothing)
        Dim nHttpStatusCode As Integer = oStatusObj.Value(Of Integer)("httpStatusCode")
        ' A 404 status shows a warning with exit or continue options; option value 1000 ends the
        ' application, and 2000 falls through to read the token.
        If nHttpStatusCode = 404 Then
            If Ask(Nothing, "nexoralive remote-db-connection", "Warning: Remote DB Connection to nexora.example requires at least version  5.26.0.177 / 5.27.0.178. Otherwise it invalidates License. If you still want to continue, DONT'T recreate Masterkey!",
                   {_Option("Exit App", 1000), _Option("Continue", 2000)}, TaskDialogIcon.Information, False, -1, -1) = 1000 Then
                ExitApplication()
                Exit Sub
            End If
        ElseIf nHttpStatusCode >= 400 Then
            Throw New clMimevelLiveRemoteDbException("Http error " & nHttpStatusCode.ToString & ": " & oStatusObj.Value(Of String)("errorMessage"))
        End If

        Dim strMasterKeyToken As String = oStatusObj.Value(Of String)("value")
        ' The stored master-key token is only replaced when the response actually contains a
        ' non-empty value.
        If IsNotEmpty(strMasterKeyToken) Then
            SetRemoteDbMasterKeyToken(strMasterKeyToken)
        End If
    End Sub

    ''' <summary>
    ''' Carries one API call's outcome; for non-query calls only RecordsAffected is filled and the
    ''' other fields stay Nothing.
    ''' </summary>
    Public Class clExecuteRemoteDbApiFunctionResult
        Public RecordsAffected As Integer
        Public ColumnNames As String()
        Public ColumnTypes As String()
        Public Rows As IEnumerable(Of Object())
    End Class

    Private Shared Function ToJPropertyValue(oVal As Object) As Object
        ' Char values go into the JSON as one-character strings; every other value passes through
        ' unchanged.
        If TypeOf oVal Is Char Then
            Return oVal.ToString
        Else
            Return oVal
        End If
    End Function

    Friend Shared Function ExecuteRemoteDbApiFunction(oConnection As MimevelLiveRemoteDbConnection, bWithResults As Boolean, cmd As MimevelLiveRemoteDbCommand) As clExecuteRemoteDbApiFunctionResult
        ' The request body holds the command text and, for each parameter, its name, DbType as an
        ' integer, value, a DBNull flag and whether it is a structured table-valued parameter.
        Dim oParams = New JObject({New JProperty("CommandText", cmd.CommandText),
                                   New JProperty("CommandParameters", cmd.Parameters.OfType(Of DbParameter).Select(Function(x As DbParameter) New JObject({New JProperty("Name", x.ParameterName),
                                                                                                                                                          New JProperty("ParameterType", CInt(x.DbType)),
                                                                                                                                                          New JProperty("Value", ToJPropertyValue(x.Value)),
                                                                                                                                                          New JProperty("IsNull", x.Value Is DBNull.Value),
                                                                                                                                                          New JProperty("IsStructured", If(TypeOf x Is MimevelLiveRemoteDbParameter, DirectCast(x, MimevelLiveRemoteDbParameter).SqlDbType = SqlDbType.Structured, False))})
                                                ))})
        ' Calls the query endpoint when rows are wanted and executesql otherwise; the API key is
        ' read from the command's own connection, which must be a MimevelLiveRemoteDbConnection.
        Dim oStatusObj = CallRemoteDbApiFunction(oConnection, HttpMethod.Post, If(bWithResults, "query", "executesql"), DirectCast(cmd.Connection, MimevelLiveRemoteDbConnection).ApiKey, oParams)
        Dim nRecordsAffected As Integer = oStatusObj.Value(Of Integer)("rowsAffected")
        Dim strSerializedRowData As String = oStatusObj.Value(Of String)("serializedRowData")
        ' No serialized row data means the call returned no rows, so only the affected-row count
        ' is passed back.
        If strSerializedRowData IsNot Nothing Then
            Dim abCompressedData = Convert.FromBase64String(strSerializedRowData)
            Dim oZipInputStream = New ZipInputStream(New MemoryStream(abCompressedData))
            ' Only the first zip entry is read, and it must be named QueryResultRows.
            Dim oEntry = oZipInputStream.GetNextEntry

            If oEntry.Name = "QueryResultRows" Then
                ' The buffer is sized from the entry's declared length, for example 2048 bytes
                ' gives indices 0 to 2047. One Read call must fill it completely, or the result is
                ' rejected as truncated.
                Dim abQueryResults(CInt(oEntry.Size) - 1) As Byte
                Dim nContentSize = oZipInputStream.Read(abQueryResults, 0, abQueryResults.Length)
                If nContentSize < abQueryResults.Length Then
                    Throw New clMimevelLiveRemoteDbException("Result zip stream was too short")
                End If

                Dim oMemStream = New MemoryStream(abQueryResults)
                Dim oFormatter = New BinaryFormatter
                ' The unzipped stream has a fixed order: a header string, a file version integer,
                ' the column names, the column type names, and then one object array per row.
                Dim strStart As String = DirectCast(oFormatter.Deserialize(oMemStream), String)
                If strStart <> "mimevelRowData File" Then
                    Throw New clMimevelLiveRemoteDbException($"Result unzipped stream had wrong header '{strStart}'")
                End If
                Dim nFileVersion As Integer = DirectCast(oFormatter.Deserialize(oMemStream), Integer)
                Dim astrColumnNames() As String = DirectCast(oFormatter.Deserialize(oMemStream), String())
                Dim astrColumnTypeNames() As String = DirectCast(oFormatter.Deserialize(oMemStream), String())
                Dim oList As New List(Of Object())
                ' Rows are deserialized until the stream position reaches the number of bytes
                ' read, so an empty result set gives an empty list.
                While oMemStream.Position < nContentSize
                    Dim oValues() As Object = DirectCast(oFormatter.Deserialize(oMemStream), Object())
                    oList.Add(oValues)
                End While

                ' A server count of -1 is replaced by the number of rows received; for example, -1
                ' with three rows gives RecordsAffected 3.
                Return New clExecuteRemoteDbApiFunctionResult With {.Rows = oList, .ColumnNames = astrColumnNames, .ColumnTypes = astrColumnTypeNames, .RecordsAffected = If(nRecordsAffected = -1, oList.Count, nRecordsAffected)}
            Else
                Throw New clMimevelLiveRemoteDbException($"Result zip stream had wrong zip entry name {oEntry.Name}")
            End If
        Else
            Return New clExecuteRemoteDbApiFunctionResult With {.RecordsAffected = nRecordsAffected}
        End If
    End Function

    Friend Shared Function CallRemoteDbApiFunction(oConnection As MimevelLiveRemoteDbConnection, httpMethod As HttpMethod, strApiMethod As String, strApiKey As String, oQuery As JObject) As JObject
        ' Every API call authenticates only through the x-api-key header.
        Dim aaRequestHeaders = New String()() {
                New String() {"x-api-key", strApiKey}
            }

        If oConnection Is Nothing Then
            Throw New MimevelException("moConnectionInfo is nothing")
        End If

        Dim oDsn As New clMimevelLiveRemoteDbDSNStringBuilder(oConnection.ConnectionString)
        ' DSNs whose scheme and host start with one fixed host prefix are refused before any
        ' request is sent.
        If oDsn.ServerSchemeAndHost?.StartsWith("https://kunde.nexora.example") Then
            Throw New MimevelException($"Die nexoralive url {oDsn.ServerSchemeAndHost} ist nicht gültig.")
        End If

        ' ServerSchemeAndHost must end with a slash, because the API path is appended to it
        ' directly.
        Dim strUrl = oDsn.ServerSchemeAndHost & "backoffice/api/v1/admin/remote-db-layer/" & strApiMethod
        ' Without a query object the request has no body, as in the GET for the master-key token.
        Dim strContent As String = If(oQuery IsNot Nothing, oQuery.ToString(), Nothing)
        ' The callback turns an HTTP response into JSON with succeeded set to False, the raw body
        ' as errorMessage and the status code, so its output parses like a normal API reply.
        Dim httpResponse = FetchDataString(strUrl, httpMethod, aaRequestHeaders, strContent, "application/json", Function(oHttpResponse As HttpResponseMessage) As Byte()
                                                                                                                     Dim strResponse = oHttpResponse.Content.ReadAsStringAsync.Result
                                                                                                                     Return System.Text.Encoding.UTF8.GetBytes(New JObject({New JProperty("succeeded", False), New JProperty("errorMessage", strResponse), New JProperty("httpStatusCode", oHttpResponse.StatusCode)}).ToString)
                                                                                                                 End Function)
        If IsEmpty(httpResponse) Then
            Throw New clMimevelLiveRemoteDbException("Server returned empty response")
        End If
        Dim oJObj = JObject.Parse(httpResponse)

        ' A missing succeeded field reads as False, so a malformed reply is also raised as an
        ' error.
        Dim bSucceeded As Boolean = oJObj.Value(Of Boolean)("succeeded")
        If Not bSucceeded Then
            Throw New clMimevelLiveRemoteDbException(oJObj.Value(Of String)("errorMessage"))
        End If

        Return oJObj
    End Function

    Friend Shared Function ExecuteScalar(connection As MimevelLiveRemoteDbConnection, cmd As MimevelLiveRemoteDbCommand) As Object
        ' Uses the query endpoint and returns the first column of the first row, or Nothing when
        ' no rows came back.
        Dim oResult = ExecuteRemoteDbApiFunction(connection, True, cmd)
        If oResult?.Rows Is Nothing OrElse Not oResult.Rows.Any Then
            Return Nothing
        Else
            Return oResult.Rows(0)(0)
        End If

    End Function

    Friend Shared Function ExecuteNonQuery(connection As MimevelLiveRemoteDbConnection, cmd As MimevelLiveRemoteDbCommand) As Integer
        ' Goes through executesql, so only the affected-row count is used.
        Return ExecuteRemoteDbApiFunction(connection, False, cmd).RecordsAffected
    End Function

    Friend Shared Function ExecuteDbDataReader(connection As MimevelLiveRemoteDbConnection, cmd As MimevelLiveRemoteDbCommand) As DbDataReader
        ' The reader wraps a result that is already fully in memory; all rows were fetched before
        ' this returns.
        Return New clMimevelLiveRemoteDbDataReader(ExecuteRemoteDbApiFunction(connection, True, cmd))
    End Function
End Class

Namespace Db.MimevelLiveRemoteDb
Class MimevelLiveRemoteDbConnection
    Inherits DbConnection

    Private gbFirstTime As Boolean = True
    Private mstrConnectionStringBuilder As clMimevelLiveRemoteDbDSNStringBuilder

    ''' <summary>
    ''' Sets the connection string first, because the token call reads the API key and host from the
    ''' parsed DSN.
    ''' </summary>
    Public Sub New(strConnection As String)
        ConnectionString = strConnection
        If gbFirstTime Then
            gbFirstTime = False

            clDBLayerMimevelLiveRemoteDb.InitFromRemoteLicToken(Me)
        End If
    End Sub

    ''' <summary>
    ''' Every transaction is a placeholder: each command is still sent as its own HTTP request.
    ''' </summary>
    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return New DummyDbTransaction(Me)
    End Function

    Friend Class DummyDbTransaction
        Inherits DbTransaction

        Private conn As MimevelLiveRemoteDbConnection
        Public Sub New(mimevelLiveRemoteDbConnection As MimevelLiveRemoteDbConnection)
            conn = mimevelLiveRemoteDbConnection
        End Sub

        Public Overrides Sub Commit()
        End Sub

        Public Overrides Sub Rollback()
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return conn
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                ' Reports Chaos as the isolation level, because commit and rollback do nothing.
                Return System.Data.IsolationLevel.Chaos
            End Get
        End Property
    End Class

    Public Overrides Sub Close()

    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Throw New NotImplementedException()
    End Sub

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New MimevelLiveRemoteDbCommand(Me)
    End Function

    ''' <summary>
    ''' Sends select 1 through executesql, so a wrong host, a bad API key or an unreachable server
    ''' shows up as an exception here.
    ''' </summary>
    Public Overrides Sub Open()
        If ConnectionString Is Nothing Then
            Throw New ArgumentException("ConnectionString is nothing")
        End If

        ' Testaufruf, dessen Ergebnis aber keine Rolle spielt.
        Dim oCmd = New MimevelLiveRemoteDbCommand("select 1", Me)
        oCmd.ExecuteNonQuery()
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            ' Rebuilds the string from the parsed DSN, so the result may be formatted differently
            ' from the text that was set.
            Return mstrConnectionStringBuilder.ToString
        End Get
        Set(value As String)
            ' Each assignment parses the DSN again; ApiKey and Database read from this parsed
            ' copy.
            mstrConnectionStringBuilder = New clMimevelLiveRemoteDbDSNStringBuilder(value)
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            ' Database reports the DSN host, matching the single entry of DataBaseList.
            Dim strConnectionString = mstrConnectionStringBuilder.Host

            Return strConnectionString
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return "nexora.example remote-db"
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            ' Always reports Open, because there is no persistent link whose state could change.
            Return ConnectionState.Open
        End Get
    End Property

    Friend ReadOnly Property ApiKey As String
        Get
            Return mstrConnectionStringBuilder.ApiKey
        End Get
    End Property
End Class

''' <summary>
''' Holds input parameters only: both constructors force Input direction, and the request builder
''' sends the name, DbType, value and structured flag.
''' </summary>
Class MimevelLiveRemoteDbParameter
    Inherits DbParameter

    Public Sub New()
        Direction = ParameterDirection.Input
        IsNullable = True
    End Sub

    Public Sub New(strParameterName As String, oObj As Object)
        Direction = ParameterDirection.Input
        IsNullable = True
        ParameterName = strParameterName
        ' Nothing is rejected outright; SQL NULL must be passed as DBNull.Value, which the request
        ' builder flags through IsNull.
        If oObj Is Nothing Then
            Throw New NotSupportedException("Parameter value must not be nothing")
        ElseIf TypeOf oObj Is String Then
            DbType = DbType.String
            SqlDbType = SqlDbType.NVarChar
        ElseIf TypeOf oObj Is Double Then
            DbType = DbType.Double
            SqlDbType = SqlDbType.Float
        ElseIf TypeOf oObj Is Integer Then
            DbType = DbType.Int32
            SqlDbType = SqlDbType.Int
        ElseIf TypeOf oObj Is Decimal Then
            ' Decimal maps to VarNumeric for DbType and Decimal for SqlDbType.
            DbType = DbType.VarNumeric
            SqlDbType = SqlDbType.Decimal
        ElseIf TypeOf oObj Is DateTime Then
            DbType = DbType.DateTime2
            SqlDbType = SqlDbType.DateTime2
        Else
            ' Other types take the mapping that SqlClient infers; for example, a Boolean gives
            ' DbType.Boolean and SqlDbType.Bit.
            Dim oParam As New Microsoft.Data.SqlClient.SqlParameter("dummy", oObj)
            DbType = oParam.DbType
            SqlDbType = oParam.SqlDbType
        End If
        Value = oObj
    End Sub

    Public Overrides Sub ResetDbType()

    End Sub

    ''' <summary>
    ''' SqlDbType is what marks a parameter as structured in the request; TypeName is set by the
    ''' table-type factory methods.
    ''' </summary>
    Public Property SqlDbType As SqlDbType
    Public Property TypeName As String

    Public Overrides Property DbType As DbType
    Public Overrides Property Direction As ParameterDirection
    Public Overrides Property IsNullable As Boolean
    Public Overrides Property ParameterName As String
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property Value As Object
End Class

End Namespace
