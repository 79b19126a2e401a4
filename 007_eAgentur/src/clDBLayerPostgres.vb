Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools
Imports Npgsql
Imports NpgsqlTypes
Imports mimevel.common.Exceptions

Public Class clDBLayerPostgres
	Inherits clDBLayer
	''' <summary>
	''' Lower-case name, because Postgres stores unquoted function names in lower case in pg_proc;
	''' ExecAdressForRowQuery checks for it through CheckSQLFunctionExists.
	''' </summary>
	Private Const strGetAdressePREXECName As String = "getadresseprexec"
	Sub New(Optional bFromUDL As Boolean = False)
		strsql_defaultschema = "public"
		' Deletes at most the two newest log rows (highest LO_ID) for one table, record and owner;
		' the inner ORDER BY … LIMIT 2 picks them. With LO_IDs 5, 8 and 12, rows 12 and 8 go and 5
		' stays.
		strsql_delete_log_delete_data = "DELETE FROM config_LO_Log WHERE  LO_TableID=@TableID AND LO_UniqueID=@UniqueID AND LO_Owner=@Owner AND LO_ID in (SELECT  LO_ID FROM config_LO_Log WHERE  LO_TableID=@TableID AND LO_UniqueID=@UniqueID AND LO_Owner=@Owner ORDER BY LO_ID DESC LIMIT 2)"
		' Lists sessions in the current database that wait on at least one other backend, since
		' pg_blocking_pids returns a non-empty array only for blocked sessions.
		strsql_get_blocking_session = "SELECT * From pg_stat_activity Where cardinality(pg_blocking_pids(pid)) > 0 AND datname = current_database();"
		strsql_enumerate_indizes = "SELECT indexname FROM pg_indexes"
		' A DO block that does nothing unless a database named a2alink exists and the named
		' procedure is found; {0} is the argument filled in by String.Format.
		strsql_update_a2a = "Do $$
										BEGIN
											IF (select oid from pg_database where datname = 'a2alink') IS NOT NULL THEN
												BEGIN	
													IF EXISTS (SELECT * FROM a2alink.sys.objects WHERE type = 'P' AND name = 'mimevel_update') THEN  
														BEGIN
															EXECUTE a2alink.mimevel_update '{0}';
														END;	
													END IF;
												END;
											END IF;
										END $$"
		' SQLTop(1) returns "" and SQLLimit(1) returns " LIMIT 1 ", so this becomes "SELECT  *
		' FROM <schema>.{0}  LIMIT 1 ;" with the table name still to be formatted in.
		strsql_first_field = "SELECT " & SQLTop(1) & " * FROM " & SQLSchema & ".{0} " & SQLLimit(1) & ";"
		strsql_alter_column = "ALTER TABLE {0} ALTER COLUMN {1} DROP NOT {2};"
		strsql_types_of_table = "SELECT data_type from information_schema.columns WHERE table_name = '{0}';"
		strsql_insert_log = "INSERT INTO config_LO_Log ( LO_TableID, LO_UniqueID, LO_Owner, LO_DataOld, LO_DataNew, LO_Action, LO_Changed, LO_Created, LO_CreatedBy, LO_ReplicationDate )  VALUES  ( @TableID,   @UniqueID,   @Owner,   @DataOld,   @DataNew,   @Action,   true,          @Created,   @CreatedBy,   @ReplicationDate   )"
		strsql_get_spid = "select pg_backend_pid()"
		strsql_find_conflictiong_record = "SELECT " & SQLTop(1) & " {0} from {1} Where {2}=@id " & SQLLimit(1)
		' Dialect tokens for the shared SQL builder: COALESCE is the null fallback and || is the
		' string concatenation operator.
		strsql_isnull = "COALESCE"
		strsql_concat_string = "||"
		strsql_exec_getadressepr = "SELECT GetAdressePR(@Muster, @ID, @Verwendung, @VerwendungOpt, @Produkt, @VertragsNr);"
		strsql_address_pr_stored_procedure = "select pg_get_functiondef(oid) from pg_proc where proname = 'getadressepr';"
		' Returns a row for every column that lives outside public and the system schemas, so any
		' row means tables exist in another schema.
		strsql_check_table_schema = "SELECT table_schema, TABLE_NAME from information_schema.columns where table_schema != 'public' and table_schema != 'information_schema' and table_schema != 'pg_catalog' and table_schema != 'sqlj';"
		strsql_enumerate_databases = "SELECT datname FROM pg_database WHERE datname NOT IN ('template0','template1','postgres') order by datname"
		strsql_enumerate_tables = "SELECT tablename FROM pg_tables WHERE schemaname = 'public'  ORDER BY tablename"
		' Settings.UID is spliced in once, when the instance is built, so a later change to the
		' user id does not reach this query.
		strsql_enumerate_non_tables = "SELECT *
									   FROM pg_proc      p
									   JOIN pg_namespace ns ON ns.oid = p.pronamespace
									   JOIN pg_authid au ON au.oid = p.proowner
									   WHERE  ns.nspname = 'public' AND (au.rolname = '" & Settings.UID & "' or au.rolname = 'postgres') order by proname;"
		strsql_create_database_stringformat = "CREATE DATABASE ""{0}"";"
		' Recovery-model and broker templates are plain SELECT 1, so callers can run them on
		' Postgres without effect.
		strsql_alter_table_recovery_simple_stringformat = "SELECT 1;"
		strsql_alter_table_enable_broker_stringformat = "SELECT 1;"
		strsql_drop_database_stringformat = "DROP DATABASE ""{0}"";"
		strsql_create_fuzzystrmatch_extension = "CREATE EXTENSION IF NOT EXISTS fuzzystrmatch;"
		' {0} is the schema and {1} the table; it returns the live row estimate and pg_size_pretty
		' of the total relation size, indexes and toast included.
		strsql_spacedused_stringformat = "SELECT n_live_tup As rows , pg_size_pretty( pg_total_relation_size(schemaname::TEXT || '.' || relname::TEXT) ) As data FROM pg_stat_user_tables WHERE schemaname = '{0}' AND relname = '{1}'"
		' The '{0}.{1}'::regclass cast raises an error if the table does not exist, instead of
		' returning no rows.
		strsql_primarykey_columns_stringformat = "SELECT a.attname AS ""COLUMN_NAME""
														FROM   pg_index i
														JOIN   pg_attribute a ON a.attrelid = i.indrelid
																			 AND a.attnum = ANY(i.indkey)
														WHERE  i.indrelid = '{0}.{1}'::regclass
														AND    i.indisprimary;"
		strsql_table_columns_stringformat = "SELECT column_name, data_type FROM information_schema.columns WHERE table_name = '{1}' AND table_schema = '{0}';"
		' Only columns that have a non-empty default are returned; COALESCE also turns a NULL
		' default into '' so it is filtered out.
		strsql_tabledefaultvalues_stringformat = "SELECT column_name, column_default FROM information_schema.columns WHERE table_name = '{1}' AND table_schema = '{0}' AND COALESCE(column_default, '') != '';"
		strsql_select_server_version = "SELECT version();"
		' Finds columns of tables that are named in config_fl_fieldmap but have no field map row
		' of their own. Both sides are compared with LOWER because unquoted Postgres identifiers
		' are stored in lower case.
		strsql_check_columns_for_fieldmap_entries = "SELECT data.table_name as table_name, data.column_name AS column_name FROM
										(SELECT table_name, column_name 
										FROM INFORMATION_SCHEMA.COLUMNS
										WHERE table_name IN (SELECT DISTINCT LOWER(fl_tablename) FROM config_fl_fieldmap)
										)data
										LEFT JOIN config_FL_fieldmap on data.table_name = LOWER(FL_Tablename) and data.column_name = LOWER(FL_FieldName)

										WHERE COALESCE(FL_FieldName, '') = ''

										ORDER BY data.table_name, data.column_name"
		strsql_select_database_collation = "SELECT datcollate AS CurrentDBCollation FROM pg_database WHERE datname = '{0}'"
		strsql_alter_database_collation = "SELECT ERROR"
		' Counts the columns in public per collation in ascending order, so the last row holds the
		' most frequent collation.
		strsql_check_table_collation = "SELECT collation_name, COUNT(collation_name)
										FROM information_schema.columns
										WHERE table_schema = 'public' AND collation_name IS NOT NULL
										GROUP BY collation_name
										ORDER BY COUNT(collation_name)"
	End Sub
	Public Overrides ReadOnly Property SQL_GETADRESSEPR As String
		Get
			Return SQLFunctions.GetAdressePRPsql
		End Get
	End Property

	Public Overrides ReadOnly Property SQL_GETADRESSE As String
		Get
			Return SQLFunctions.GetAdressePsql
		End Get
	End Property
	''' <summary>
	''' Connection string keywords as Npgsql spells them, used when the shared code edits a DSN.
	''' </summary>
	Public Overrides ReadOnly Property CONNECTIONSTRING_MAXPOOLSIZE As String
		Get
			Return "Maximum Pool Size"
		End Get
	End Property

	''' <summary>
	''' The name of the db connection parameter that defines the initial catalog.
	''' </summary>
	Public Overrides ReadOnly Property CONNECTIONSTRING_INITIAL_CATALOG As String
		Get
			Return "Database"
		End Get
	End Property
	''' <summary>
	''' Calls the set-returning function OffenePosten with twelve bound parameters and puts the
	''' field map search expression in front as BD_Search. Rows come back ordered by transaction,
	''' contract number and ID.
	''' </summary>
	Public Overrides ReadOnly Property SQL_QUERY_OPOS As String
		Get
			Return "SELECT " & FieldMap("60930").GetSQL & " AS BD_Search, */*NOT_MODIFY*/ FROM public.OffenePosten(@Owner, @HoldingNo, @ContractNo, @Currency, @SollBuchungsID, @SollBuchungsTrans, @NoSollBuchung, @Transaction, @Corporation, @AccountNo, @DebitCreditType, @OnlyOpen) ORDER BY BD_Transaction, BD_VertragsNr, BD_ID"
		End Get
	End Property
	''' <summary>
	''' The web variant names address columns with the tb0 prefix and the others with AD_;
	''' ExecAdressForRowQuery rewrites these same prefixes when it builds function argument names.
	''' </summary>
	Public Overrides ReadOnly Property ADDRESS_FIELD_PREFIX As String
		Get
			If WebPostgres() Then
				Return "tb0"
			Else
				Return "AD_"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property DB_SCHEMA As String
		Get
			Return "public"
		End Get
	End Property

	''' <summary>
	''' A probe: it reads config_fl_fieldmap, then calls convertTSQL on that query (the web variant
	''' also passes the user id) and throws the result away. Errors from the two queries are
	''' swallowed by the inner Try. Errors around them, such as a DSN that Npgsql cannot parse,
	''' reach the outer Catch and are shown unless the call came from the connection dialog
	''' (bFromUDL).
	''' </summary>
	Private Sub CheckPLJava(Optional bFromUDL As Boolean = False)
		Try
			Dim strExt As String
			If WebPostgres() Then
				strExt = "SELECT convertTSQL('SELECT * FROM config_fl_fieldmap', '" & Settings.UID & "');"
			Else
				strExt = "SELECT convertTSQL('SELECT * FROM config_fl_fieldmap');"
			End If
			Dim strConnection As String
			strConnection = GetDSN()
			Dim oDSN As NpgsqlConnectionStringBuilder = New NpgsqlConnectionStringBuilder(strConnection)
			Dim oCmd As NpgsqlCommand = New NpgsqlCommand
			oCmd.CommandTimeout = 1000
			' With no DSN for the current DB type, no connection is attempted.
			If Not String.IsNullOrEmpty(GetDSN()) Then
				Using oConn = NewConnection(GetDSN())
					If oConn.State <> ConnectionState.Open Then
						oConn.Open()
					End If
					oCmd = New NpgsqlCommand
					oCmd.CommandTimeout = 1000
					Try
						oCmd.CommandText = "SELECT * FROM config_fl_fieldmap"
						oCmd.Connection = oConn
						' This first query must succeed before convertTSQL is tried; if the table
						' is missing, the inner Catch skips the conversion call.
						oCmd.ExecuteScalar()
						oCmd = New NpgsqlCommand
						oCmd.CommandTimeout = 1000
						oCmd.CommandText = strExt
						oCmd.Connection = oConn
						Dim aa As Object = oCmd.ExecuteScalar
					Catch ex As Exception
						SilentlyIgnoreException(ex)
					End Try
					oConn.Close()
					oConn.Dispose()
				End Using
			End If
		Catch ex As Exception
			If Not bFromUDL Then
				ShowError(ex, _T("Fehler bei der Überprüfung auf PLJava", Nothing), True)
			End If
		End Try
	End Sub

	''' <summary>
	''' Only the three Postgres-based DB types have a DSN here; any other type yields Nothing.
	''' </summary>
	Public Overrides Function GetDSN() As String
		If Settings.DBType.Equals(clDataEngine.enDBType.SQL_Postgres) Then
			Return Settings.PostgresDSN
		ElseIf Settings.DBType.Equals(clDataEngine.enDBType.SQL_WebPostgres) Then
			Return Settings.WebDSN
		ElseIf Settings.DBType.Equals(clDataEngine.enDBType.SQL_MimevelLiveRemoteDb) Then
			Return Settings.MimevelLiveRemoteDbDSN
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' Writes to the same setting that GetDSN reads for the current DB type; any other type stores
	''' nothing.
	''' </summary>
	Public Overrides Sub SaveDSN(strDSN As String)
		If Settings.DBType.Equals(clDataEngine.enDBType.SQL_Postgres) Then
			Settings.PostgresDSN = strDSN
		ElseIf Settings.DBType.Equals(clDataEngine.enDBType.SQL_WebPostgres) Then
			Settings.WebDSN = strDSN
		ElseIf Settings.DBType.Equals(clDataEngine.enDBType.SQL_MimevelLiveRemoteDb) Then
			Settings.MimevelLiveRemoteDbDSN = strDSN
		End If
	End Sub
	''' <summary>
	''' The database name is parsed from the configured DSN, not asked from the server.
	''' </summary>
	Public Overrides Function ConnectedDB() As String
		Dim oCSB As New Npgsql.NpgsqlConnectionStringBuilder(GetDSN)
		Return oCSB.Database
	End Function
	''' <summary>
	''' Postgres connections are bound to one database, so only the connected one is listed.
	''' </summary>
	Public Overrides Function DataBaseList() As System.Collections.Generic.List(Of String)
		Return New List(Of String)({ConnectedDB()})
	End Function
	''' <summary>
	''' Appends ApplicationName so the server shows which program owns each session, for example in
	''' pg_stat_activity.application_name. Query analyzer connections below get no such suffix.
	''' </summary>
	Public Overrides Function NewConnection(strConnection As String) As Data.Common.DbConnection
		Select Case mdGlobals.Software
			Case enSoftware.enIxbeRen
				strConnection += ";ApplicationName=ixbeRen"
			Case enSoftware.enMimevelLive
				strConnection += ";ApplicationName=mimevelLive"
			Case enSoftware.enDalmeRia
				strConnection += ";ApplicationName=DalmeRia"
			Case Else
				strConnection += ";ApplicationName=Undefined_Software_from_mimevel"
		End Select
		Return New Npgsql.NpgsqlConnection(strConnection)
	End Function
	Public Overrides Function NewQueryAnalyzerConnection(strConnection As String) As Data.Common.DbConnection
		Return New Npgsql.NpgsqlConnection(strConnection)
	End Function
	Public Overrides Function NewCommand() As Data.Common.DbCommand
		Return New Npgsql.NpgsqlCommand
	End Function
	Public Overrides Function NewCommand(strSQL As String, oConn As Data.Common.DbConnection) As Data.Common.DbCommand
		Return New Npgsql.NpgsqlCommand(strSQL, oConn)
	End Function
	Public Overrides Function NewDataAdapter() As Data.Common.DbDataAdapter
		Return New Npgsql.NpgsqlDataAdapter
	End Function
	Public Overrides Function NewParameter() As Data.Common.DbParameter
		Return New Npgsql.NpgsqlParameter()
	End Function
	Public Overrides Function NewParameter(strParameterName As String, oObj As Object) As Data.Common.DbParameter
		' Npgsql writes no enum values: an enum goes as its number, as SqlClient sends it.
		If TypeOf oObj Is [Enum] Then oObj = Convert.ChangeType(oObj, [Enum].GetUnderlyingType(oObj.GetType()))
		' Values that are not enums pass through unchanged; Npgsql infers the database type from
		' the CLR type.
		Return New Npgsql.NpgsqlParameter(strParameterName, oObj)
	End Function
	''' <summary>
	''' DBLayer.Postgres selects the plain PostgreSQL label; every other type, the web and remote
	''' ones included, gets the web database label.
	''' </summary>
	Public Overrides Function DSNDesc() As String
		If DBLayer.Postgres Then
			Return _T("PostgreSQL DSN", Nothing)
		Else
			Return _T("Webdatenbank DSN", Nothing)
		End If
	End Function

	''' <summary>
	''' Runs the probe first, then connects with the DSN, filling in a default user name and
	''' password when they are empty. When pg_extension has no pljava row, it installs getdate(),
	''' fuzzystrmatch and the convertTSQL script. For the web variant it then stores the connection
	''' settings through setJavaProperty and reads them back with some check functions. Those
	''' read-back results are only converted and dropped, so their purpose is to raise an error when
	''' a function is missing.
	''' </summary>
	Public Overrides Sub InstallPLJava()
		CheckPLJava(False)
		Dim strConnection As String
		strConnection = GetDSN()
		Dim oDSN As NpgsqlConnectionStringBuilder = New NpgsqlConnectionStringBuilder(strConnection)
		If IsEmpty(oDSN.Username) Then
			oDSN.Username = "postgres"
		End If
		If IsEmpty(oDSN.Password) Then
			oDSN.Password = "test"
		End If
		Dim oExLayer As New clExecLayer(oDSN.ConnectionString, "frmUDL", IIf(DebugMode(True), 5, 2), Settings.SetupCreateDB)
		Dim ext As String = "select 1 from pg_extension where extname = 'pljava'"
		' The query returns a row only when pljava is registered, so a Nothing result means the
		' extension is absent.
		Dim res As Object = oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace(ext, Nothing, -1)
		If res Is Nothing Then
			' Creates getdate() as an alias of now(), so SQL that calls getdate() also runs on
			' Postgres.
			Dim extcurrency As String = "CREATE OR REPLACE FUNCTION public.getdate() returns timestamp with time zone
stable language sql as 'SELECT now()';"
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace(extcurrency, Nothing, -1)
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace(DBLayer.SQL_CREATE_FUZZYSTRMATCH_EXTENSION, Nothing, -1)
			' Without PL/Java its functions (convertTSQL, ...) come from the PL/pgSQL stand-in shipped with the program.
			Using sr As New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("eAgentur.convertTSQL.sql"))
				oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace(sr.ReadToEnd(), Nothing, -1)
			End Using
		End If
		If WebPostgres() Then
			' Apostrophes in user name, password and database name are doubled so they cannot end
			' the SQL string literal early.
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT setJavaProperty('mimevel.db.User','" & oDSN.Username.Replace("'", "''") & "');", Nothing, -1)
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT setJavaProperty('mimevel.db.Password','" & oDSN.Password.Replace("'", "''") & "');", Nothing, -1)
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT setJavaProperty('mimevel.db.Host','localhost');", Nothing, -1)
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT setJavaProperty('mimevel.db.Port','0');", Nothing, -1)
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT setJavaProperty('mimevel.db.Database','" & If(oDSN.Database, "").Replace("'", "''") & "');", Nothing, -1)
			oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT setJavaProperty('mimevel.db.AppName','postgresextension');", Nothing, -1)
			' Results are read back and thrown away; the calls serve to check that the functions
			' exist and run.
			MakeText(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM public.getDBUtilsConfigProperty('Host');", Nothing, -1))
			MakeText(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM public.getDBUtilsConfigProperty('Password');", Nothing, -1))
			MakeText(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM public.getDBUtilsConfigProperty('User');", Nothing, -1))
			MakeText(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM public.getDBUtilsConfigProperty('Database');", Nothing, -1))
			MakeBool(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM public.checkressources();", Nothing, -1))
			MakeText(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM public.checkressourcesExt();", Nothing, -1))
			MakeText(oExLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT * FROM convertTSQL('SELECT KU_MgNr, * FROM Agentur_KU_Kunden','" & Settings.UID & "');", Nothing, -1))
		End If
	End Sub

	''' <summary>
	''' Builds table_map from the field map XML, one row per Table element. web_name is "t" plus the
	''' ID attribute (the column holds at most three characters) and real_name is the RealName
	''' attribute. Note that the local names are swapped: strRealName holds the ID. An element with
	''' ID "xy" and RealName "KU_Kunden" becomes ('txy', 'KU_Kunden'). A missing attribute throws
	''' NullReferenceException.
	''' </summary>
	Private Sub CheckAndCreateWebTableMap(oDataEngine As clDataEngine)
		'#2666: es besteht die Möglichkeit das alle Tabellen gelöscht wurden, bevor ein neuer DBScrip aufgespielt wird.
		'Wir prüfen also ob es die table_map tabelle noch gibt, da diese nie gelöscht wird und den default Wert enthält.
		If Not CheckSQLObjectExists("table_map", oDataEngine.ExecLayer) Then
			oDataEngine.ExecLayer.Execute("CREATE TABLE public.table_map(web_name character varying(3), real_name character varying(250))", True, -1, True)
			Dim doc As Xml.XmlDocument = mdFieldmap.GetFMEntries
			For Each elem As Xml.XmlNode In doc.GetElementsByTagName("Table")
				Dim strRealName As String = elem.Attributes("ID").Value
				Dim strWebName As String = elem.Attributes("RealName").Value
				oDataEngine.ExecLayer.Execute("INSERT INTO table_map (web_name, real_name)VALUES('t" & strRealName & "','" & strWebName & "')", True, -1, True)
			Next
		End If
	End Sub

	Public Overrides Function GetConnectionString(oDataBlock As clDataBlock) As String
		Return GetDSN()
	End Function

	''' <summary>
	''' The web variant first makes sure table_map exists. The query then looks only for the public
	''' schema, so an empty result skips the warning. In the dialog, a return value of 1000 ends the
	''' application and anything else continues.
	''' </summary>
	Public Overrides Sub CheckDBSchema(oDataEngine As clDataEngine)
		Dim strCorrectSchema As String
		strCorrectSchema = "public"
		If WebPostgres() Then CheckAndCreateWebTableMap(oDataEngine)
		Dim strCurrentSchema As String = MakeText(oDataEngine.ExecLayer.ExecuteScalar("SELECT schema_name from information_schema.schemata WHERE schema_name = 'public'", Nothing, -1, True))
		If strCurrentSchema <> "" AndAlso Not strCurrentSchema.Equals(strCorrectSchema, StringComparison.InvariantCultureIgnoreCase) Then
			Dim strM1 As String = _T("Standard-Datenbankschema des Benutzers falsch", Nothing)
			Dim strM2 As String = _T("Wenden Sie sich an den mimevel Support oder Ihren System-Administrator.", Nothing)
			Dim strM3 As String = _TF("Das Datenbankschema des aktuellen Benutzers ist nicht '{0}', sondern '{1}'.", strCorrectSchema, strCurrentSchema)
			Dim strCancel As String = _T("Start abbrechen und Software beenden", Nothing)
			Dim strContinue As String = _TF("Start mit Schema '{0}' fortsetzen.  ACHTUNG: Nur für erfahrene Benutzer (hat Auswirkungen auf die Datenbank-Struktur)!", strCurrentSchema)
			If ShowInfo(Nothing, _T("Falsches Datenbankschema", Nothing), strM1, strM2, strM3, {strCancel, strContinue}, TaskDialog.TaskDialogIcon.Error, False, -1, -1) = 1000 Then
				ExitApplication()
			End If

		End If

	End Sub

	Public Overrides Function GetSqlStringFromCommandAndParameters(strSQL As String, oParams() As Data.Common.DbParameter) As String
		Return Regex.Replace(strSQL, "(@[a-zA-Z0-9_]+)", Function(match)
															 Dim oParam As Data.Common.DbParameter = Array.Find(oParams, Function(p) p.ParameterName = match.Groups(1).Value)
															 If oParam Is Nothing Then
																 Throw New MimevelException("Parameter " & match.Groups(1).Value & " nicht in oParams gefunden")
															 End If
															 ' The cast throws InvalidCastException when a
															 ' parameter that is not an Npgsql parameter is
															 ' passed in.
															 oParam = DirectCast(oParam, NpgsqlParameter)
															 Select Case oParam.DbType
																 Case DbType.Date, DbType.DateTime, DbType.String, DbType.StringFixedLength, DbType.DateTime2
																	 Return If(oParam.Value IsNot Nothing, "'" & oParam.Value.ToString.Replace("'", "''") & "'", "NULL")
																 Case Else
																	 Return If(oParam.Value IsNot Nothing, oParam.Value.ToString, "NULL")
															 End Select
														 End Function)
	End Function

	''' <summary>
	''' Builds the index columns with the equality fields first and the inequality fields after
	''' them, with a comma only when both lists are non-empty. It adds an INCLUDE clause when there
	''' are include fields, and falls back to a name built from "IX_", the table and RightNow. For
	''' example, table T with equality A, inequality B and include C gives "… ON T (A, B) INCLUDE
	''' (C)".
	''' </summary>
	Public Overrides Function getAddIndexSQL(oIndex As clExecLayer.clDBFunctions.clIndex) As String
		Dim strSql As String = ("/*noanalyze*/CREATE INDEX " & Coalesce(oIndex.Name, "IX_" & oIndex.Table & RightNow)) & " ON " & oIndex.Table
		strSql += " (" & oIndex.FieldsEqualityString & IIf(oIndex.FieldsEquality.Count > 0 AndAlso oIndex.FieldsInequality.Count > 0, ", ", "") & oIndex.FieldsInequalityString & ")"
		If oIndex.Include.Count > 0 Then strSql += " INCLUDE (" & oIndex.FieldsIncludeString & ")"
		Return strSql
	End Function

	''' <summary>
	''' Apostrophes in the name are doubled, and a Nothing name becomes '' so the query simply finds
	''' no row.
	''' </summary>
	Public Overrides Function GetExistsDatabaseQuery(strDBName As String) As String
		Return "SELECT 1 FROM pg_database WHERE datname = '" & If(strDBName, "").Replace("'", "''") & "'"
	End Function
	''' <summary>
	''' Runs the stored SQL scripts one after another in the order listed. UpdateUDF runs twice:
	''' once with True after LENPsql and once with False at the end. The Select Case has only Case
	''' Else, so the second call always runs.
	''' </summary>
	Public Overrides Sub StoreSQLFunctions(moDataEngine As clDataEngine)
		moDataEngine.ExecuteStoredSQL("LevenshteinScorePsql", False)
		moDataEngine.ExecuteStoredSQL("LookupPsql", False)
		moDataEngine.ExecuteStoredSQL("MetaphonePsql", False)
		moDataEngine.ExecuteStoredSQL("OffenePostenPsql", False)
		moDataEngine.ExecuteStoredSQL("OffenePostenWithTargetPsql", False)
		moDataEngine.ExecuteStoredSQL("SaldoPsql", False)
		moDataEngine.ExecuteStoredSQL("SaldoListPsql", False)
		moDataEngine.ExecuteStoredSQL("SaldoBetPsql", False)
		moDataEngine.ExecuteStoredSQL("SaldoListBetPsql", False)
		moDataEngine.ExecuteStoredSQL("SaldoBelegPsql", False)
		moDataEngine.ExecuteStoredSQL("SollProvisionPsql", False)
		moDataEngine.ExecuteStoredSQL("GetAdressIdPsql", False)
		moDataEngine.ExecuteStoredSQL("GetAdressIdForEtikettPsql", False)
		moDataEngine.ExecuteStoredSQL("GetAdressIdWithDistributionLockedPsql", False)
		moDataEngine.ExecuteStoredSQL("GetAdressePrDummyPsql", False)
		moDataEngine.ExecuteStoredSQL("GetAdresseExPsql", False)
		moDataEngine.ExecuteStoredSQL("GetZweckkontenPsql", False)
		moDataEngine.ExecuteStoredSQL("GetZweckkontenListPsql", False)
		moDataEngine.ExecuteStoredSQL("LENPsql", False)
		clAddressTemplates.UpdateUDF(moDataEngine, Nothing, True)
		moDataEngine.ExecuteStoredSQL("CounterValuePatternPsql", False)
		moDataEngine.ExecuteStoredSQL("CounterValueAutoCounterPsql", False)
		moDataEngine.ExecuteStoredSQL("GetAdressePRPsql", False)
		moDataEngine.ExecuteStoredSQL("PowerIntPsql", False)
		moDataEngine.ExecuteStoredSQL("GetDatePsql", False)
		moDataEngine.ExecuteStoredSQL("IsNumericPsql", False)
		moDataEngine.ExecuteStoredSQL("UnHtmlPsql", False)

		Select Case Software
			Case Else
				clAddressTemplates.UpdateUDF(moDataEngine, Nothing, False)
		End Select

	End Sub
	Public Overrides Sub SetSQLRights(moDataEngine As clDataEngine)
		moDataEngine.ExecuteStoredSQL("SetRightsPsql", False)
	End Sub
	''' <summary>
	''' Gathers the existing index names, sorts them, and compares the index of every join that asks
	''' for one against that list.
	''' </summary>
	Public Overrides Sub CreateDefaultIndizes(moDataEngine As clDataEngine)
		Dim l As List(Of String) = moDataEngine.ExecLayer.GetDBFunctions().EnumerateIndizes
		l.Sort()
		For Each oTable In TableMap.Values
			For Each oJoin In oTable.JoinMap
				If oJoin.CreateIndex Then
					Dim oIndex As clExecLayer.clDBFunctions.clIndex = oJoin.GetIndex()
					If Not l.Contains(oIndex.Name) Then

					End If
				End If
			Next
		Next

	End Sub

	Public Overrides Sub CreateMisssingIndizes(moDataEngine As clDataEngine)
	End Sub

	'#2581: Für Postgres haben wir eine Sonderregel: Die Views werden ohne Typen definiert und die Moduldefinitionen per CREATE OR REPLACE angelegt.
	'Da es auch hier Wiederum Abhängigkeiten gibt, die sich nur schwer bestimmen lassen, müssen wir sie immer neu anlegen -> CREATE OR REPLACE.
	Public Overrides Sub RefreshModules(oDataEngine As clDataEngine)
		' Only these two modules are recreated here; the comment above explains why they are
		' rebuilt every time with CREATE OR REPLACE.
		oDataEngine.ExecuteStoredSQL("GetZweckkontenPsql", False)
		oDataEngine.ExecuteStoredSQL("GetZweckkontenListPsql", False)
	End Sub
	Public Overrides Sub RefreshViews(oDataEngine As clDataEngine)
	End Sub
	''' <summary>
	''' Selects from the name as a table or view. A non-Nothing first value means it exists, so a
	''' table with no rows counts as absent. Any error, such as a missing relation, falls back to a
	''' function lookup in pg_proc.
	''' </summary>
	Public Overrides Function CheckSQLObjectExists(strName As String, ExecLayer As clExecLayer) As Boolean
		Try
			Dim aa As Object = ExecLayer.ExecuteScalarThrowingErrors("SELECT * FROM " & strName, Nothing, -1)
			Return (Not aa Is Nothing)
		Catch ex As Exception
			Return CheckSQLFunctionExists(strName, ExecLayer)
		End Try
	End Function
	''' <summary>
	''' Strips a lower-case "psql" and checks pg_proc for a function without probin, as SQL and
	''' PL/pgSQL functions have. The second query lowercases the name first: "GetZweckkontenPsql"
	''' misses in the first query, since Replace is case-sensitive, and becomes "getzweckkonten" in
	''' the second. Any error yields False.
	''' </summary>
	Public Overrides Function CheckSQLFunctionExists(strName As String, ExecLayer As clExecLayer) As Boolean
		Try
			Return MakeBool(ExecLayer.ExecuteScalar("select exists(select * from pg_proc where proname = '" & strName.Replace("psql", "") & "' and probin IS NULL)", Nothing, -1, True)) OrElse MakeBool(ExecLayer.ExecuteScalar("select exists(select * from pg_proc where proname = '" & strName.ToLower.Replace("psql", "") & "' and probin IS NULL)", Nothing, -1, True))
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' A "dbo." prefix is dropped and the name lowercased. prosrc holds only the function body,
	''' without the CREATE header, and LIMIT 1 picks one overload when there are several.
	''' </summary>
	Public Overrides Function GetSQLFunctionDefinition(strName As String, oExecLayer As clExecLayer) As Object
		If strName.StartsWith("dbo.") Then
			strName = strName.Substring(4)
		End If
		Return oExecLayer.ExecuteScalar("SELECT prosrc FROM pg_proc WHERE proname = '" & strName.ToLower & "' LIMIT 1;", Nothing, -1, True)
	End Function

	Public Overrides Sub ExecuteStoredProcedureIfAvailable(moDataEngine As clDataEngine, strSpName As String, ParamArray params() As String)
	End Sub

	''' <summary>
	''' Owner string columns are always VARCHAR(50). Other strings default to VARCHAR(250) and take
	''' nSize only when it is above 1, so nSize 80 gives VARCHAR(80) while 1 or -1 gives 250. A
	''' field type with no Case returns an empty string.
	''' </summary>
	Public Overrides Function GetSQLFieldType(lType As enFieldType, bIsOwner As Boolean, Optional nSize As Integer = -1) As String
		Dim oSQLFieldType As New System.Text.StringBuilder

		Select Case lType
			Case enFieldType.enString
				If bIsOwner Then
					oSQLFieldType.Append("VARCHAR(" & 50 & ")")
				Else
					Dim strSize As String = "250"
					If nSize > 1 Then 'Y#16
						strSize = nSize.ToString
					End If
					oSQLFieldType.Append("VARCHAR(" & strSize & ")")
				End If
			Case enFieldType.enInt 'Integer
				oSQLFieldType.Append("INT")
			Case enFieldType.enBool 'Boolean
				oSQLFieldType.Append("BOOLEAN")
			Case enFieldType.enAutoCounterInt 'AutoCounterInt
				oSQLFieldType.Append("SERIAL") 'Eigentlich ist das kein Typ, wird aber viel verwendet. Klappt nur bei Postgres, beim AIF jedoch nicht!
			Case enFieldType.enDate, enFieldType.enTimeStamp 'Date/Time
				oSQLFieldType.Append("TIMESTAMP(0)")
			Case enFieldType.enFloat ' Float
				oSQLFieldType.Append("FLOAT") 'Real
			Case enFieldType.enAutoCounterXP 'AutoCounterMimevel
				oSQLFieldType.Append("VARCHAR(9)")
			Case enFieldType.enMemo 'Memo
				oSQLFieldType.Append("TEXT")
			Case enFieldType.enBLOB ' BLOB
				oSQLFieldType.Append("BYTEa")
		End Select
		Return oSQLFieldType.ToString
	End Function

	''' <summary>
	''' The DO block first checks public for the column, case-insensitively, and renames only if it
	''' is found, so a missing column is a silent no-op. Names are spliced in unquoted, so Postgres
	''' folds them to lower case.
	''' </summary>
	Public Overrides Sub RenameDbColumn(strTableName As String, strOldName As String, strNewName As String)
		ExecLayer.Execute(String.Format("DO $$
							BEGIN
									IF EXISTS (SELECT 1  FROM information_schema.columns  WHERE table_schema = 'public' AND lower(table_name) = lower('{0}') AND lower(column_name) = lower('{1}')) THEN
										ALTER TABLE public.{2} RENAME COLUMN {3} TO {4};
								END If;
							End $$;", strTableName, strOldName, strTableName, strOldName, strNewName), True, -1, True)
	End Sub

	''' <summary>
	''' Same pattern for tables: the rename runs only if a table with that name, case-insensitive,
	''' exists in public.
	''' </summary>
	Public Overrides Sub RenameDbTable(strOldName As String, strNewName As String)
		ExecLayer.Execute(String.Format("DO $$
							BEGIN
									IF EXISTS (SELECT 1  FROM information_schema.tables WHERE table_schema = 'public' AND lower(table_name) = lower('{0}')) THEN
										ALTER TABLE public.{1} RENAME TO {2};
								END If;
							End $$", strOldName, strOldName, strNewName), True, -1, True)
	End Sub

	''' <summary>
	''' A money target gets an inner NUMERIC cast first, so "x" becomes Cast(Cast(x AS NUMERIC)AS
	''' money).
	''' </summary>
	Public Overrides Function SQLConvert(strType As String, strValue As String) As String
		If strType.EqualsCI("money") Then strValue = "Cast(" & strValue & " AS NUMERIC)"
		Return "Cast(" & strValue & "AS " & strType & ")"
	End Function
	''' <summary>
	''' Only the exact case "Psql" is removed; "LookupPsql" becomes "Lookup".
	''' </summary>
	Public Overrides Function TrimSQLFunctionName(strName As String) As String
		Return strName.Replace("Psql", "")
	End Function
	''' <summary>
	''' Names starting with t or T whose third character is not '_' are resolved through
	''' ixberenfieldname. "tb0Name" is looked up, while "TA_Name" and "KU_MgNr" pass
	''' unchanged. Names shorter than three characters that start with t throw
	''' IndexOutOfRangeException.
	''' </summary>
	Public Overrides Function CheckRealFieldName(strRealFieldName As String, oExecLayer As clExecLayer) As String
		Dim strRFN As String
		If strRealFieldName.StartsWithCI("t") AndAlso Not strRealFieldName.Chars(2) = "_"c Then
			strRFN = oExecLayer.ExecuteScalarThrowingErrorsNoReplace("select ixberenfieldname('" + strRealFieldName.ToLower + "');", Nothing, -1).ToString
		Else
			strRFN = strRealFieldName
		End If
		Return strRFN
	End Function
	''' <summary>
	''' Returns the host written in the DSN, not a name reported by the server.
	''' </summary>
	Public Overrides Function GetServername(moDataEngine As clDataEngine) As Object
		Dim oCSB As New Npgsql.NpgsqlConnectionStringBuilder(GetDSN)
		Return oCSB.Host
	End Function

	''' <summary>
	''' server_version_num encodes major and minor as digits, for example 90124 for 9.1.24, which is
	''' below 90200 (9.2) and triggers the warning, while 120005 passes. A value of 0, for example
	''' when the query fails to convert, is not reported, and errors are swallowed.
	''' </summary>
	Public Overrides Sub CheckKompatibilityLevel(oADOConn As clExecLayer)
		Try
			Dim nServerVersion As Integer = MakeInt(oADOConn.ExecuteScalar("SHOW server_version_num;", Nothing, -1, True))
			If nServerVersion > 0 AndAlso nServerVersion < 90200 Then
				ShowError(_TFKey("Warnung. Die Psql-Server Version für diese Datenbank ist auf einen Wert kleiner 9.2 eingestellt: {0}", "Warnung. Die Version für diese Datenbank ist auf einen Wert kleiner 9.2 eingestellt: : {0}" & vbNewLine & "Diese Version wird nicht mehr unterstützt, es kann daher zu Fehlermeldungen kommen. Die nötige Umstellung kann durch ihre EDV-Abteilung erfolgen.", nServerVersion))
			End If
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try
	End Sub

	Public Overrides Sub SaveDataTableToNewTextDataTableInDataBase(oADOConn As clExecLayer, oDt As DataTable, strTableName As String)
		Try
			YetToImplement()
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try
	End Sub

	''' <summary>
	''' Emits the second argument, then AS, then the first: ("Col", "X") gives "X AS Col".
	''' </summary>
	Public Overrides Function SQLASSELECT(strColumn As String, strAlias As String) As String
		Return strAlias & " AS " & strColumn
	End Function

	Public Overrides Function SQLTrueValue() As String
		Return "true"
	End Function
	Public Overrides Function SQLFalseValue() As String
		Return "false"
	End Function

	''' <summary>
	''' Quotes the text from FormatDBDateTimeSQL7 as a literal; SQLTIMESTAMP below uses the same
	''' form.
	''' </summary>
	Public Overrides Function SQLDateValue(strDate As Object) As String
		Return "'" & FormatDBDateTimeSQL7(MakeDate(strDate, Nothing)) & "'"
	End Function

	Public Overrides Function SQLTIMESTAMP(dDate As Date) As String
		Return SQLDateValue(dDate)
	End Function

	''' <summary>
	''' Matches the name Postgres gives by default to an unnamed primary key constraint,
	''' &lt;table&gt;_pkey.
	''' </summary>
	Public Overrides Function SQLPimaryKey(strTable As String) As String
		Return strTable & "_pkey"
	End Function

	Public Overrides Function ReplaceSQL(strSQL As String, oExecLayer As clExecLayer, Optional nRounds As Integer = 0) As String
		If strSQL.StartsWith(cstrNoReplace) Then Return strSQL
		Dim nTStart As Integer = -1
		Dim nTEnd As Integer = -1
		Dim nPStart As Integer = -1
		If strSQL.Contains("/*TSQL*/") OrElse strSQL.Contains("/*PSQL*/") Then
			nTStart = strSQL.IndexOf("/*TSQL*/")
			While IndexIsInValue(nTStart, strSQL)
				nTStart = strSQL.IndexOf("/*TSQL*/", nTStart + 8)
			End While
			nTEnd = strSQL.IndexOf("/*TSQL*/", nTStart + 8) + 8
			While IndexIsInValue(nTEnd, strSQL)
				nTEnd = strSQL.IndexOf("/*TSQL*/", nTEnd + 8)
			End While
			If strSQL.Contains("/*PSQL*/") Then
				nPStart = strSQL.IndexOf("/*PSQL*/", nTEnd + 9) + 8
				While IndexIsInValue(nPStart, strSQL)
					nPStart = strSQL.IndexOf("/*TSQL*/", nPStart + 8)
				End While
			End If
		End If
		Dim strTSQL As String = ""
		Dim strPSQL As String = ""
		If nTStart >= 0 AndAlso nTEnd > 0 Then
			strTSQL = strSQL.Substring(nTStart, nTEnd - nTStart)
		End If
		If nTEnd > 0 AndAlso nPStart > 0 Then
			strPSQL = strSQL.Substring(nTEnd, nPStart - nTEnd)
		End If
		If strTSQL.Length > 0 Then strSQL = strSQL.Replace(strTSQL, "")
		nTStart = strSQL.IndexOf("/*TSQL*/")
		While IndexIsInValue(nTStart, strSQL)
			nTStart = strSQL.IndexOf("/*TSQL*/", nTStart + 8)
		End While
		If strSQL.Contains("/*TSQL*/") AndAlso nTStart > -1 Then
			Return ReplaceSQL(strSQL, oExecLayer, nRounds + 1)
		End If
		If oExecLayer IsNot Nothing Then
			Try
				' Apostrophes are doubled because the whole statement travels inside a
				' single-quoted argument of convertTSQL.
				Dim strRepSQL As String = strSQL.Replace("'", "''")
				Dim blnVerbose As Boolean = (strRepSQL.Length > 200000)		'#2774
				Dim nTimeout As Integer = -1
				' Very large statements (over 200000 characters after escaping) get a 60-second
				' timeout for the conversion call; others keep the -1 default.
				If strRepSQL.Length > 200000 Then nTimeout = 60
				Dim strApp As String = If(WebPostgres, ", '" & Settings.UID & "'", "")
				Dim strPSQL1 As String = MakeText(oExecLayer.ExecuteScalarThrowingErrorsNoReplaceNoTrace("SELECT convertTSQL('" & strRepSQL & "'" & strApp & ");", Nothing, nTimeout))
				If Not strPSQL1.StartsWith("/*Fehler beim Umwandeln:") Then
					If strPSQL1.Contains("/*Webfeld existiert nicht*/") Then
					End If
				End If

				' Rewrites a converted column change into Postgres syntax. For example "ALTER
				' TABLE T ALTER COLUMN C NVARCHAR(20) NOT NULL;" becomes "ALTER TABLE T ALTER
				' COLUMN C TYPE VARCHAR(20) using C::VARCHAR(20);". The NOT NULL part is dropped.
				If strPSQL1.StartsWithCI("ALTER TABLE") Then
					'ALTER TABLE KU_Adressen_LoginData ALTER COLUMN AC_PW N VARCHAR(" & C_Ku_Login_PW_Laenge & ") NOT NULL;
					strPSQL1 = Regex.Replace(strPSQL1, "^ALTER TABLE\s+(.*?)\s+ALTER COLUMN\s+(.*?) N?(VARCHAR\([^;]*?\)|[^;]*)(\s+NOT\s+NULL);?$", "ALTER TABLE $1 ALTER COLUMN $2 TYPE $3 using $2::$3;", RegexOptions.IgnoreCase)
				End If

				Return strPSQL1
			Catch ex As PostgresException When ex.SqlState.IsAnyOf("55000", "57000", "57014", "57P01", "57P02", "57P03", "08000", "08003", "08006", "08001", "08004") AndAlso nRounds > Int32.MinValue + 10
				'#2990 -> bei Serverneustart wird auch konvertTSQL nicht ausgeführt. Deshalb warten wir, bis der SQL-Server wieder da ist.
				Return ReplaceSQL(strSQL, oExecLayer, Int32.MinValue)
			Catch ex As PostgresException When ex.SqlState.IsAnyOf("25P02")
				' SQLSTATE 25P02 means the current transaction is already aborted, so it must be
				' rolled back before the connection accepts more commands. The retry branch above
				' sets nRounds to Int32.MinValue, and its filter then fails, so a server restart
				' is retried only once.
				oExecLayer.RollbackTransIfTransRunning()
				ShowErrorWithDetails(ex, "Fehler beim SQL umwandeln: ", strSQL, True)
				oExecLayer.AbortCommand()
			Catch ex As PostgresException
				LogException("clDBPostgresLayer.ConvertTSQL", "State: " & ex.SqlState, ex)
				ShowErrorWithDetails(ex, "Fehler beim SQL umwandeln: ", strSQL, True)
			Catch ex As Exception
				ShowErrorWithDetails(ex, "Fehler beim SQL umwandeln: ", strSQL, True)
			End Try
		End If
		Return strSQL
	End Function

	''' <summary>
	''' Builds a command with the exec layer's timeout on its connection. A broken or closed
	''' connection is closed and reopened first, and Close also resets the broken state. If
	''' reopening fails, an exception is thrown that carries the original error text.
	''' </summary>
	Private Function CreateCommand(strSQL As String, oExecLayer As clExecLayer) As NpgsqlCommand
		Dim oPS As New NpgsqlCommand
		oPS.CommandTimeout = oExecLayer.CommandTimeout
		oPS.CommandText = strSQL
		If oExecLayer.Connection.State = ConnectionState.Broken OrElse oExecLayer.Connection.State = ConnectionState.Closed Then
			oExecLayer.Connection.Close()
			Try
				oExecLayer.Connection.Open()
			Catch ex As Exception
				Throw New MimevelException("Die Datenbankverbindung wurde unterbrochen und konnte nicht automatisch wiederhergestellt werden!" & VbNewLine & ex.ToString)
			End Try
		End If
		oPS.Connection = oExecLayer.Connection
		Return oPS
	End Function

	''' <summary>
	''' Invariant culture keeps digits and separators fixed whatever the user's locale; fractional
	''' seconds are dropped by the format.
	''' </summary>
	Public Overrides Function SQLDateParameterObject(dDate As Date) As String
		Return "(TIMESTAMP '" & Format(dDate, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "') "
	End Function
	Public Overrides Function SQLDateTimeParameterObject(dDate As Date) As String
		Return "(TIMESTAMP '" & Format(dDate, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "') "
	End Function

	Public Overrides Function GetDeclareForParameter(oDBParam As Data.Common.DbParameter) As String
		Dim oParam As NpgsqlParameter = oDBParam
		Dim strType As String = oParam.DbType.ToString
		Select Case oParam.DbType
			Case DbType.String
				strType = "text"
			Case DbType.StringFixedLength
				strType = "text"
		End Select
		Dim strParamName As String = oParam.ParameterName
		If Not strParamName.StartsWith("@"c) Then strParamName = "@" & strParamName
		Dim strValue As String = ""
		If oParam.Value Is Nothing OrElse IsDBNull(oParam.Value) Then
			strValue = " NULL "
		Else
			Select Case oParam.DbType
				Case DbType.Guid, DbType.Int16, DbType.Object, DbType.SByte, DbType.Single
				Case DbType.Boolean
					strValue = If(MakeBool(oParam.Value), "true", "false")
				Case DbType.Int32, DbType.Int64
					strValue = MakeLong(oParam.Value).ToString
				Case DbType.Double, DbType.Decimal, DbType.Currency
					strValue = Convert.ToString(oParam.Value, Globalization.NumberFormatInfo.InvariantInfo)
				Case DbType.String, DbType.StringFixedLength
					strValue = "'" & oParam.Value.ToString & "'"
				Case DbType.Date, DbType.DateTime, DbType.DateTime2
					strValue = MakeDate(oParam.Value, Nothing).ToShortDateString
			End Select
		End If
		Return ("DECLARE " & strParamName & " " & strType & " = " & strValue & VbNewLine)
	End Function

	Public Overrides Function CreateIdListSqlDataRecord(strParameterName As String, oList As System.Collections.Generic.IEnumerable(Of String)) As Data.Common.DbParameter
		Return New Npgsql.NpgsqlParameter() With {
			.ParameterName = strParameterName,
			.NpgsqlDbType = NpgsqlDbType.Array Or NpgsqlDbType.Varchar,
			.NpgsqlValue = oList.ToArray()
		}
	End Function

	''' <summary>
	''' Sent as jsonb, an array of {"Key", "Value"} objects, so SQL can read it with
	''' jsonb_to_recordset(...) AS t("Key" varchar, "Value" varchar).
	''' </summary>
	Public Overrides Function CreateKeyValuePairSqlDataRecord(strParameterName As String, oDict As Dictionary(Of String, String)) As Data.Common.DbParameter
		Return New Npgsql.NpgsqlParameter() With {
			.ParameterName = strParameterName,
			.NpgsqlDbType = NpgsqlDbType.Jsonb,
			.NpgsqlValue = Newtonsoft.Json.JsonConvert.SerializeObject(oDict.Select(Function(kvp) New With {kvp.Key, kvp.Value}))
		}
	End Function

	''' <summary>
	''' Sent as jsonb, an array of {"Id", "Owner"} objects, so SQL can read it with
	''' jsonb_to_recordset(...) AS t("Id" varchar, "Owner" varchar).
	''' </summary>
	Public Overrides Function CreateIdOwnerListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of clRowIdentifier)) As Data.Common.DbParameter
		Return New Npgsql.NpgsqlParameter() With {
			.ParameterName = strParameterName,
			.NpgsqlDbType = NpgsqlDbType.Jsonb,
			.NpgsqlValue = Newtonsoft.Json.JsonConvert.SerializeObject(oList.Select(Function(ri) New With {.Id = ri.Key, ri.Owner}))
		}
	End Function

	''' <summary>
	''' Not an override, so callers need a reference typed as this class. The byte array is bound
	''' explicitly as bytea.
	''' </summary>
	Public Function GetByteArrayParam(strParamterName As String, arr() As Byte) As Data.Common.DbParameter
		Return New Npgsql.NpgsqlParameter() With {
				.ParameterName = strParamterName,
				.NpgsqlDbType = NpgsqlDbType.Bytea,
				.NpgsqlValue = arr
			}
	End Function

	''' <summary>
	''' True only for a PostgresException whose SqlState equals the literal text "timeout"; all
	''' other exception types return False.
	''' </summary>
	Public Overrides Function IsTimeOutException(ex As System.Exception) As Boolean
		Return TypeOf ex Is Npgsql.PostgresException AndAlso DirectCast(ex, Npgsql.PostgresException).SqlState = "timeout"
	End Function

	''' <summary>
	''' Postgres has no TOP, so both TOP helpers return nothing and row limits come from SQLLimit at
	''' the end of the statement, for example SQLLimit(5) = " LIMIT 5 ".
	''' </summary>
	Public Overrides Function SQLTop(nMaxRecords As Integer) As String
		Return ""
	End Function

	Public Overrides Function SQLUpdateTop(nMaxRecords As Integer) As String
		Return ""
	End Function

	Public Overrides Function SQLLimit(nMaxRecords As Integer) As String
		Return " LIMIT " & nMaxRecords.ToString & " "
	End Function

	''' <summary>
	''' The field is cast to text so Lookup receives a text argument whatever the column's type.
	''' </summary>
	Public Overrides Function LookupParameter(strLookup As String, strRealFieldName As String) As String
		Return "Lookup('" & strLookup & "', " & strRealFieldName & "::text)"
	End Function

	''' <summary>
	''' The table alias prefix is ignored; field names are used bare.
	''' </summary>
	Public Overrides Function MakeRealFieldName(strPrefixTableAlias As String, strRealFieldName As String) As String
		Return strRealFieldName
	End Function

	Public Overrides Function FieldForSQLCalculated(strRealFieldName As String, strCalculation As String) As String
		Return "(" & strCalculation & ") AS " & strRealFieldName
	End Function

	''' <summary>
	''' The cast throws if the command is not an Npgsql command.
	''' </summary>
	Public Overrides Sub FinalizeTracerQuery(moCommand As Data.Common.DbCommand, oCallback As System.AsyncCallback, oQueryAnalyzer As ucQueryAnalyzer)
		Dim oCmd = DirectCast(moCommand, Npgsql.NpgsqlCommand)
		oQueryAnalyzer.FillTableForPostgres(oCmd)
	End Sub
	Public Overrides Function NextCounterVal(moExeclayer As clExecLayer, oParams() As Data.Common.DbParameter) As String
		NextCounterVal = MakeText(moExeclayer.ExecuteScalarThrowingErrors("SELECT CounterValueAutoCounter(@SystemChar , @TableID, @BigIncrement)", oParams, -1))
	End Function

	Public Overrides Function QueryCounterValuePattern(ByVal moExecLayer As clExecLayer, ByVal oParams() As Data.Common.DbParameter) As String

		'#3534 - Bei einem fehlerhaften Eintrag im Muster wird das entsprechende Muster gelöscht.
		Try
			Return MakeText(moExecLayer.ExecuteScalarThrowingErrors("SELECT CounterValuePattern(@Pattern, @ReservedFor, @TableID)", oParams, -1))
		Catch ex As Exception
			moExecLayer.ExecuteScalarThrowingErrors("delete from config_cc_counters where cc_counter = @TableID", oParams, -1)
			Return MakeText(moExecLayer.ExecuteScalarThrowingErrors("SELECT CounterValuePattern(@Pattern, @ReservedFor, @TableID)", oParams, -1))
		End Try
	End Function

	''' <summary>
	''' An empty template becomes SELECT NULL, so the generated block always has a statement for the
	''' INTO that follows.
	''' </summary>
	Public Overrides Function CheckTemplateStringBuilder(sbSQL As Text.StringBuilder, strTemplateSQL As String) As Text.StringBuilder
		sbSQL.AppendLine()
		sbSQL.AppendLine(If(IsNotEmpty(strTemplateSQL), strTemplateSQL, "SELECT NULL"))
		Return sbSQL
	End Function

	Public Overrides Sub AppendSQLCode(sbSQL As Text.StringBuilder, strName As String, strSQL As String)
		sbSQL.AppendLine()
		sbSQL.AppendLine(vbTab & "-- ###########################################################")
		sbSQL.AppendLine(vbTab & "-- " & strName)
		sbSQL.AppendLine(String.Format(vbTab & "IF Muster = '{0}' THEN", strName))
		sbSQL.AppendLine(vbTab & vbTab)
		sbSQL.AppendLine(strSQL.Replace("@", ""))
		sbSQL.AppendLine(vbTab & vbTab & "INTO Result;")
		sbSQL.AppendLine(vbTab & vbTab & "RETURN Result;")
		sbSQL.AppendLine(vbTab & "END IF;")
		sbSQL.AppendLine(vbTab & "-- ###########################################################")
	End Sub
	''' <summary>
	''' Adding SELECT lets strSQL be a plain expression.
	''' </summary>
	Public Overrides Sub AppendVersion(sbSQl As Text.StringBuilder, strName As String, strSQL As String)
		AppendSQLCode(sbSQl, strName, "SELECT " & strSQL)
	End Sub

	''' <summary>
	''' Holt den extrahierten Body des SQLs
	''' </summary>
	Public Overrides Function GetSQLForAddressForRow(strSQL As String) As String
		' pg_get_functiondef wraps the body in $function$ markers; 13 is the length of "AS
		' $function$". For example "… AS $function$BODY$function$" gives "BODY". Without the
		' opening marker the start stays -1 and Substring throws ArgumentOutOfRangeException.
		Dim nStartIdx As Integer = strSQL.IndexOf("AS $function$")
		If nStartIdx > -1 Then nStartIdx += 13
		Dim nEndIdx As Integer = strSQL.LastIndexOf("$function$")
		Dim strNewSQL As String = strSQL.Substring(nStartIdx, nEndIdx - nStartIdx)
		Return strNewSQL
	End Function
	''' <summary>
	''' Als Lösung wurde vereinbart, zunächst eine Postgres function getadresseprexec auf Datenbankseite anzulegen.
	''' Das geht wesentlich leichter als mit oExecLayer.Execute. 
	''' </summary>
	Public Overrides Function ExecAdressForRowQuery(ByVal oDataBlock As clDataBlock, ByVal strSQL As String, ByVal params As IEnumerable(Of Data.Common.DbParameter)) As String
		' A Static local in an instance method is kept per instance. It is set only when this code
		' creates the function, so if the function already existed, the pg_proc check runs again
		' on every call.
		Static mblnExecAdressForRowCreated As Boolean = False

		If Not mblnExecAdressForRowCreated Then
			'Get existing functions
			If Not CheckSQLFunctionExists(strGetAdressePREXECName, ExecLayer) Then
				If Settings.DBType = clDataEngine.enDBType.SQL_WebPostgres Then
					Dim strCreate As String = "CREATE OR REPLACE FUNCTION getadresseprexec"
					strCreate &= "( "
					Dim strParams As String = ""
					For Each oParam In params
						' Each argument is named from the field map entry that matches
						' case-insensitively, with AD_ turned into Funct_AD_. Without a match it
						' falls back to the parameter name without @, where only an upper-case
						' "TB0" is turned into Funct_tb0.
						Dim strUDFFieldname = MakeText(ExecLayer.ExecuteScalarThrowingErrors("SELECT FL_FieldName From Config_FL_Fieldmap Where LOWER(FL_FieldName) = LOWER('" & MakeText(oParam.ParameterName).Replace("@", "") & "')", Nothing, -1)).Replace("AD_", "Funct_AD_")
						strParams &= IIf(strUDFFieldname.Length = 0, MakeText(oParam.ParameterName).Replace("@", "").Replace("TB0", "Funct_tb0"), strUDFFieldname) & " " & GetPostgresTypeFromParamType(oParam.DbType.ToString) & ", "
					Next
					' Drops the trailing ", "; an empty params sequence makes the length negative
					' and Substring throws.
					strParams = strParams.Substring(0, strParams.Length - 2)
					strCreate &= strParams
					strCreate &= ") "
					strCreate &= "RETURNS Text" & vbCrLf
					strCreate &= "AS" & vbCrLf
					strCreate &= "$$" & vbCrLf
					strCreate &= "BEGIN" & vbCrLf
					' References to @tb0 fields in the body are renamed to Funct_tb0 so they point
					' at the function arguments.
					strCreate &= strSQL.Replace("@tb0", "Funct_tb0") & ";"
					strCreate &= "END;" & vbCrLf
					strCreate &= "$$" & vbCrLf
					strCreate &= "LANGUAGE plpgsql;" & vbCrLf
					ExecLayer.ExecuteScalarThrowingErrorsNoReplace(strCreate, Nothing, -1)
					mblnExecAdressForRowCreated = True
				ElseIf Settings.DBType = clDataEngine.enDBType.SQL_Postgres Then
					Dim strCreate As String = "CREATE OR REPLACE FUNCTION getadresseprexec"
					strCreate &= "( "
					Dim strParams As String = ""
					For Each oParam In params
						Dim realFieldName As String = MakeText(ExecLayer.ExecuteScalarThrowingErrors("SELECT FL_FieldName From Config_FL_Fieldmap Where LOWER(FL_FieldName) = LOWER('" & MakeText(oParam.ParameterName).Replace("@", "") & "')", Nothing, -1))
						' The field map name, or else the raw parameter name, loses its @ and has
						' AD_ turned into Funct_AD_: "@AD_Firma" gives "Funct_AD_Firma text".
						strParams &= IIf(realFieldName.Length = 0, MakeText(oParam.ParameterName), realFieldName).Replace("@", "").Replace("AD_", "Funct_AD_") & " " & GetPostgresTypeFromParamType(oParam.DbType.ToString) & ", "
					Next
					strParams = strParams.Substring(0, strParams.Length - 2)
					strCreate &= strParams
					strCreate &= ") "
					strCreate &= "RETURNS Text" & vbCrLf
					strCreate &= "AS" & vbCrLf
					strCreate &= "$$" & vbCrLf
					strCreate &= "BEGIN" & vbCrLf
					strCreate &= strSQL.Replace("@AD_", "AD_") & ";"
					strCreate &= "END;" & vbCrLf
					strCreate &= "$$" & vbCrLf
					strCreate &= "LANGUAGE plpgsql;" & vbCrLf
					ExecLayer.ExecuteScalarThrowingErrorsNoReplace(strCreate, Nothing, -1)
					mblnExecAdressForRowCreated = True
				End If
			End If
		End If

		Dim strTempSql As String
		If Settings.DBType = clDataEngine.enDBType.SQL_WebPostgres Then
			' The call passes 23 parameters by position. The function's arguments were created in
			' the enumeration order of params, so params must hold these names in this same order.
			' DB types other than the two Postgres ones return Nothing.
			strTempSql = MakeText(oDataBlock.ExecLayer.ExecuteScalar("SELECT public.getadresseprexec(@AD_AbwAdressfeld , @AD_Adressfeld , @AD_Firma , @AD_FirmaZusatz , @AD_Anrede , @AD_Nachname , @AD_Titel , @AD_Vorname , @AD_AbwCO , @AD_CO , @AD_Strasse , @AD_PLZ , @AD_Wohnort , @AD_Land , @AD_Briefanrede , @Muster , @ID , @Verwendung , @VerwendungOpt , @Produkt , @VertragsNr , @Reserved, @AD_ID);", params, -1, True))
		ElseIf Settings.DBType = clDataEngine.enDBType.SQL_Postgres Then
			strTempSql = MakeText(oDataBlock.ExecLayer.ExecuteScalar("SELECT public.getadresseprexec(@AD_AbwAdressfeld , @AD_Adressfeld , @AD_Firma , @AD_FirmaZusatz , @AD_Anrede , @AD_Nachname , @AD_Titel , @AD_Vorname , @AD_AbwCO , @AD_CO , @AD_Strasse , @AD_PLZ , @AD_Wohnort , @AD_Land , @AD_Briefanrede , @Muster , @ID , @Verwendung , @VerwendungOpt , @Produkt , @VertragsNr , @Reserved, @AD_ID);", params, -1, True))
		Else
			strTempSql = Nothing
		End If
		Return strTempSql
	End Function
	''' <summary>
	''' Maps DbType names to Postgres argument types: "Int32" gives int, "Boolean" gives boolean,
	''' and every other name gives text.
	''' </summary>
	Private Function GetPostgresTypeFromParamType(ByVal oDBType As String) As String
		Select Case oDBType
			Case "Object"
				Return "text"
			Case "String"
				Return "text"
			Case "Int32"
				Return "int"
			Case "Boolean"
				Return "boolean"
			Case Else
				Return "text"
		End Select
	End Function

	Public Overrides Sub TestLog(strString As String)
		Dim SW As IO.StreamWriter = IO.File.AppendText("c:\Users\devuser\Desktop\postgrestestlog.txt")
		SW.WriteLine(strString)
		SW.Close()
	End Sub

	''' <summary>
	''' SaldoList is called with only the owner set and the apostrophes in it doubled; the sum is
	''' negated before BuildForderungenTable shapes the result.
	''' </summary>
	Public Overrides Function UpdateForderungenExec(strOwner As String, vb As clVBA) As System.Data.DataTable
		Dim saldo As DataTable = vb.GetDataTableFromQuery("SELECT Saldo, -Summe AS Summe FROM public.SaldoList(NULL, '" & If(strOwner, "").Replace("'", "''") & "', NULL, NULL) ")
		Return BuildForderungenTable(saldo, vb)
	End Function

	'https://www.npgsql.org/doc/types/basic.html 
	Friend Shared Function GetClrTypeFromPostgresTypeName(typeName As String) As Type
		' Unlisted names fall back to String, so for example int8 or numeric columns are read as
		' text.
		Select Case typeName
			Case "text", "varchar" : Return GetType(String)
			Case "bool", "boolean" : Return GetType(Boolean)
			Case "int4" : Return GetType(Integer)
			Case "double precision" : Return GetType(Double)
			Case "date", "timestamp" : Return GetType(Date)
			Case "bpchar" : Return GetType(String)
			Case Else : Return GetType(String)
		End Select
	End Function

	''' <summary>
	''' The Azure SQL Server check is always False for Postgres.
	''' </summary>
	Friend Overrides Function IsAzureSqlServer(oExecLayer As clExecLayer) As Boolean
		Return False
	End Function
End Class
