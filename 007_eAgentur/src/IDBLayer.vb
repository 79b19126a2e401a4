' Abstracts the SQL back end, so callers can create connections, commands, adapters and parameters
' and obtain dialect-specific SQL fragments without knowing the server type. The returned objects
' are the provider-neutral base types from System.Data.Common. Boolean checks such as SQLServer
' and Postgres report which back end is in use. Schema maintenance members cover functions,
' rights, indexes, modules, views and schema checks, and they take the clDataEngine or clExecLayer
' to run against.
Imports System.Data.Common

''' <summary>
''' Generische Kapselung der SQL-Datenbankabstraktion -&gt; Microsoft SQL, PostgresQL
''' </summary>
Public Interface IDBLayer


    Function GetDSN() As String
    Sub SaveDSN(ByVal strDSN As String)
    Function ConnectedDB() As String
    Function DataBaseList() As List(Of String)

    Function NewConnection(ByVal strConnection As String) As DbConnection
    Function NewQueryAnalyzerConnection(ByVal strConnection As String) As DbConnection
    Function NewCommand() As DbCommand
    ''' <summary>
    ''' This overload takes the SQL text and an existing connection, whereas the parameterless
    ''' overload takes neither.
    ''' </summary>
    Function NewCommand(ByVal strSQL As String, ByVal oConn As DbConnection) As DbCommand
    Function NewDataAdapter() As DbDataAdapter
    Function NewParameter() As DbParameter
    ''' <summary>
    ''' Sets the name and value in one call; oObj is typed Object, so a value of any type can be
    ''' passed.
    ''' </summary>
    Function NewParameter(ByVal strParameterName As String, ByVal oObj As Object) As DbParameter

    Function IndexIsInValue(ByVal nIndex As Integer, ByVal strSQL As String) As Boolean
    Function SQLServer() As Boolean
    Function Postgres() As Boolean
    Function WebPostgres() As Boolean
    Function MimevelLiveRemoteDb() As Boolean
    Function DSNDesc() As String
    Sub InstallPLJava()

    Function GetConnectionString(ByVal oDataBlock As clDataBlock) As String
    Function getAddIndexSQL(ByVal oIndex As clExecLayer.clDBFunctions.clIndex) As String
    Function GetExistsDatabaseQuery(strDBName As String) As String

    Sub StoreSQLFunctions(ByVal oDataEngine As clDataEngine)
    Sub SetSQLRights(ByVal moDataEngine As clDataEngine)

    Sub CreateMisssingIndizes(ByVal moDataEngine As clDataEngine)
    Sub CreateDefaultIndizes(ByVal moDataEngine As clDataEngine)

    Sub RefreshModules(ByVal oDataEngine As clDataEngine)
    Sub RefreshViews(ByVal oDataEngine As clDataEngine)

    Function CheckSQLObjectExists(ByVal strName As String, ByVal ExecLayer As clExecLayer) As Boolean
    Function CheckSQLFunctionExists(ByVal strName As String, ByVal ExecLayer As clExecLayer) As Boolean
    Function GetSQLFunctionDefinition(ByVal strName As String, ByVal ExecLayer As clExecLayer) As Object

    ''' <summary>
    ''' params is a ParamArray, so string arguments for the procedure are listed directly after its
    ''' name.
    ''' </summary>
    Sub ExecuteStoredProcedureIfAvailable(ByVal moDataEngine As eAgentur.clDataEngine, ByVal strSpName As String, ByVal ParamArray params() As String)

    ''' <summary>
    ''' nSize defaults to -1 when the caller omits it.
    ''' </summary>
    Function GetSQLFieldType(ByVal lType As enFieldType, ByVal bIsOwner As Boolean, Optional ByVal nSize As Integer = -1) As String
    Function SQLConvert(ByVal strType As String, ByVal strValue As String) As String
    Function TrimSQLFunctionName(ByVal strName As String) As String
    Function CheckRealFieldName(ByVal strRealFieldName As String, ByVal oExecLayer As clExecLayer) As String
    Function GetServername(ByVal moDataEngine As clDataEngine) As Object
    Sub CheckKompatibilityLevel(ByVal oADOConn As clExecLayer)
    Sub SaveDataTableToNewTextDataTableInDataBase(ByVal oADOConn As clExecLayer, ByVal oDt As System.Data.DataTable, ByVal strTableName As String)
    Function SQLASSELECT(ByVal strColumn As String, ByVal strAlias As String) As String
    ''' <summary>
    ''' SQLTrueValue, SQLFalseValue, SQLDateValue and SQLStringValue return literal text to embed in
    ''' SQL strings, so statements can be built in the form the active back end expects.
    ''' </summary>
    Function SQLTrueValue() As String
    Function SQLFalseValue() As String
    Function SQLDateValue(ByVal strDate As Object) As String
    Function SQLStringValue(ByVal strText As String) As String
    Function SQLPimaryKey(ByVal strTable As String) As String

    ''' <summary>
    ''' nRounds defaults to 0 when omitted.
    ''' </summary>
    Function ReplaceSQL(ByVal strSQL As String, ByVal oEcexLayer As clExecLayer, Optional ByVal nRounds As Integer = 0) As String

    Function SQLDateParameterObject(ByVal dDate As Date) As String
    Function SQLDateTimeParameterObject(ByVal dDate As Date) As String
    Function SQLTIMESTAMP(ByVal dDate As Date) As String
    Sub CheckDBSchema(oDataEngine As clDataEngine)


    ''' <summary>
    ''' Combines the SQL text and its DbParameter array into a single string.
    ''' </summary>
    Function GetSqlStringFromCommandAndParameters(strSQL As String, oParams() As DbParameter) As String
    ''' <summary>
    ''' Returns text for one parameter, taken from the DbParameter passed in.
    ''' </summary>
    Function GetDeclareForParameter(oDBParam As DbParameter) As String

    ''' <summary>
    ''' This member and the two that follow each pack a whole collection (key/value pairs, ID
    ''' strings, or row identifiers) into one DbParameter, so a list travels as a single parameter
    ''' rather than one parameter per item.
    ''' </summary>
    Function CreateKeyValuePairSqlDataRecord(strParameterName As String, oDict As Dictionary(Of String, String)) As DbParameter
    Function CreateIdListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of String)) As DbParameter
    Function CreateIdOwnerListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of clRowIdentifier)) As DbParameter

    ''' <summary>
    ''' Lets callers tell a timeout apart from other failures without knowing which provider raised
    ''' the exception.
    ''' </summary>
    Function IsTimeOutException(ex As Exception) As Boolean
    ''' <summary>
    ''' SQLTop, SQLUpdateTop and SQLLimit each take a record count and return SQL text for limiting
    ''' rows in the dialect of the back end.
    ''' </summary>
    Function SQLTop(nMaxRecords As Integer) As String
    Function SQLUpdateTop(nMaxRecords As Integer) As String
    Function SQLLimit(nMaxRecords As Integer) As String

    Function LookupParameter(strLookup As String, strRealFieldName As String) As String
    Function MakeRealFieldName(strPrefixTableAlias As String, strRealFieldName As String) As String
    Function FieldForSQLCalculated(strRealFieldName As String, strCalculation As String) As String
    Sub FinalizeTracerQuery(moCommand As DbCommand, oCallback As AsyncCallback, oQueryAnalyzer As ucQueryAnalyzer)

    ''' <summary>
    ''' Both counter members take the exec layer and a DbParameter array and return their result as
    ''' a string.
    ''' </summary>
    Function NextCounterVal(moExecLayer As clExecLayer, oParams() As DbParameter) As String
    Function QueryCounterValuePattern(moExecLayer As clExecLayer, oParams() As DbParameter) As String
    ''' <summary>
    ''' Returns a StringBuilder instead of being a Sub, so callers continue with the returned
    ''' instance.
    ''' </summary>
    Function CheckTemplateStringBuilder(ByVal sbSQL As System.Text.StringBuilder, ByVal strTemplateSQL As String) As System.Text.StringBuilder

    Sub AppendSQLCode(ByVal sbSQL As System.Text.StringBuilder, ByVal strName As String, ByVal strSQL As String)
    Sub AppendVersion(ByVal sbSQl As System.Text.StringBuilder, ByVal strName As String, ByVal strSQL As String)

    Function GetSQLForAddressForRow(ByVal strSQL As String) As String
    ''' <summary>
    ''' Accepts its parameters as an IEnumerable(Of DbParameter) and returns the result as a string.
    ''' </summary>
    Function ExecAdressForRowQuery(oDataBlock As clDataBlock, strSQL As String, ByVal [params] As IEnumerable(Of DbParameter)) As String

    Function UpdateForderungenExec(ByVal strOwner As String, ByVal vb As clVBA) As DataTable
    Sub TestLog(ByVal strString As String)
    Sub RenameDbColumn(ByVal strTable As String, ByVal strOldName As String, ByVal strNewName As String)
    Sub RenameDbTable(ByVal strOldname As String, ByVal strNewName As String)


End Interface
