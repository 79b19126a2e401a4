Imports System.Data.Common

''' <summary>
''' Basis Klasse für alle weiteren Klasen DBLayer_* um die SQL-Laufwerke zu realisieren. 
''' Die DBLayer kapseln die gesamte SQL-Kommunikation.
''' </summary>
Public MustInherit Class clDBLayer
    Implements IDBLayer

    ''' <summary>
    ''' Both tags are SQL block comments. They can be placed inside a statement without changing
    ''' what the server executes.
    ''' </summary>
    Friend Const cstrNoAnalyzeTag As String = "/*noanalyze*/"
    ''' <summary>
    ''' In SQL Server collation naming, CI_AS means case-insensitive and accent-sensitive
    ''' comparison.
    ''' </summary>
    Friend Const cstrDefaultCollation As String = "Latin1_General_CI_AS"

    Public Const cstrNoReplace As String = "/*NO_REPLACE*/"

    ''' <summary>
    ''' The base class never assigns ExecLayer or moDataEngine. They stay Nothing until set from
    ''' outside or by a subclass.
    ''' </summary>
    Public ExecLayer As clExecLayer
    ''' <summary>
    ''' Verbindung zur Data Engine zur Verwendung der QueryLog etc
    ''' </summary>
    Public moDataEngine As clDataEngine = Nothing


#Region "Prozeduren/Tabellen"
    '---------------------------------------------------------------
    ' Alle Prozeduren sind in der Morphodb hinterlegt und können
    ' im bedarfsfall durch Query-Analyzer ersetzt werden
    '--------------------------------------------------------------

    Protected strsql_delete_log_delete_data As String = ""
    Protected strsql_get_blocking_session As String = ""
    Protected strsql_enumerate_indizes As String = ""
    Protected strsql_update_a2a As String = ""
    Protected strsql_first_field As String = ""
    Protected strsql_alter_column As String = ""
    Protected strsql_types_of_table As String = ""

    ''' <summary>
    ''' Procedur zur Verwendung zu den Änderungsprotokoll, immer aufzurufen mit
    ''' LOG_INSERT '[Parametername]', [Parameterwert],'f_change'
    ''' </summary>
    Protected strsql_insert_log As String = ""

    ''' <summary>
    ''' Funktion zur Ermittlung der SPID im jeweiligen DBMS (CurrentPID bzw. CurrentCID)
    ''' </summary>
    Protected strsql_get_spid As String = ""

    Protected strsql_find_conflictiong_record As String = ""
    Protected strsql_isnull As String = ""
    Public ReadOnly Property SQL_DELETE_LOG_DELTE_DATA() As String
        Get
            Return strsql_delete_log_delete_data
        End Get
    End Property
    Public ReadOnly Property SQL_GET_BLOCKING_SESSION() As String
        Get
            Return strsql_get_blocking_session
        End Get
    End Property
    Public ReadOnly Property SQL_ENUMERATE_INDIZES() As String
        Get
            Return strsql_enumerate_indizes
        End Get
    End Property
    Public ReadOnly Property SQL_UPDATE_A2A() As String
        Get
            Return strsql_update_a2a
        End Get
    End Property
    Public ReadOnly Property SQL_FIRST_FIELD() As String
        Get
            Return strsql_first_field
        End Get
    End Property
    Public ReadOnly Property SQL_ALTER_COLUMN() As String
        Get
            Return strsql_alter_column
        End Get
    End Property
    Public ReadOnly Property SQL_TYPES_OF_TABLE() As String
        Get
            Return strsql_types_of_table
        End Get
    End Property
    Public ReadOnly Property SQL_INSERT_LOG() As String
        Get
            Return strsql_insert_log
        End Get
    End Property
    Public ReadOnly Property SQL_GET_SPID() As String
        Get
            Return strsql_get_spid
        End Get
    End Property
    Public ReadOnly Property SQL_FIND_CONFLICTING_RECORD() As String
        Get
            Return strsql_find_conflictiong_record
        End Get
    End Property
    Public ReadOnly Property SQL_IS_NULL() As String
        Get
            Return strsql_isnull
        End Get
    End Property
    ''' <summary>
    ''' Unlike the neighbouring fields, this has no initializer. SQL_CONCAT_STRING returns Nothing,
    ''' not "", until a subclass assigns it.
    ''' </summary>
    Protected strsql_concat_string As String
    Public ReadOnly Property SQL_CONCAT_STRING() As String
        Get
            Return strsql_concat_string
        End Get
    End Property
    Protected strsql_exec_getadressepr As String = ""
    Public ReadOnly Property SQL_EXEC_GETADRESSEPR() As String
        Get
            Return strsql_exec_getadressepr
        End Get
    End Property
    Protected strsql_address_pr_stored_procedure As String = ""
    Public ReadOnly Property SQL_ADDRESSPR_STORED_PROCEDURE() As String
        Get
            Return strsql_address_pr_stored_procedure
        End Get
    End Property

    Protected strsql_check_table_schema As String = ""

    Protected strsql_check_table_collation As String = ""
    Public ReadOnly Property SQL_CHECK_TABLE_SCHEMA() As String
        Get
            Return strsql_check_table_schema
        End Get
    End Property
    Public ReadOnly Property SQL_CHECK_TABLE_COLLATION() As String
        Get
            Return strsql_check_table_collation
        End Get
    End Property

    Protected strsql_enumerate_databases As String = ""
    ''' <summary>
    ''' Bezeichnung des Feldes des Abfrageergebnisses, in dem sich die Tabellen und Views befinden bei der Abfrage
    ''' strSQL_ENUMERATE_NON_TABLES
    ''' </summary>
    Protected strsql_enumerate_tables As String = ""
    ''' <summary>
    ''' Bezeichnung des Feldes des Abfrageergebnis, in dem sich die Datenbank- Objekte, die keine Tabellen
    ''' sind befinden
    ''' </summary>
    Protected strsql_enumerate_non_tables As String = ""

    Protected strsql_create_database_stringformat As String = ""
    Protected strsql_alter_table_recovery_simple_stringformat As String = ""
    Protected strsql_alter_table_enable_broker_stringformat As String = ""
    Protected strsql_drop_database_stringformat As String = ""
    Protected strsql_create_fuzzystrmatch_extension As String = ""
    Protected strsql_check_columns_for_fieldmap_entries As String = ""
    Protected strsql_defaultschema As String = ""

    Public ReadOnly Property SQL_ENUMERATE_DATABASES() As String
        Get
            Return strsql_enumerate_databases
        End Get
    End Property
    Public ReadOnly Property SQL_ENUMERATE_TABLES() As String
        Get
            Return strsql_enumerate_tables
        End Get
    End Property
    Public ReadOnly Property SQL_ENUMERATE_NON_TABLES() As String
        Get
            Return strsql_enumerate_non_tables
        End Get
    End Property
    Public ReadOnly Property SQL_CREATE_DATABASE_STRINGFORMAT() As String
        Get
            Return strsql_create_database_stringformat
        End Get
    End Property
    Public ReadOnly Property SQL_ALTER_TABLE_RECOVERY_SIMPLE_STRINGFORMAT() As String
        Get
            Return strsql_alter_table_recovery_simple_stringformat
        End Get
    End Property
    Public ReadOnly Property SQL_ALTER_TABLE_ENABLE_BROKER_STRINGFORMAT() As String
        Get
            Return strsql_alter_table_enable_broker_stringformat
        End Get
    End Property
    Public ReadOnly Property SQL_DROP_DATABASE_STRINGFORMAT() As String
        Get
            Return strsql_drop_database_stringformat
        End Get
    End Property
    Public ReadOnly Property SQL_CREATE_FUZZYSTRMATCH_EXTENSION() As String
        Get
            Return strsql_create_fuzzystrmatch_extension
        End Get
    End Property
    Public ReadOnly Property SQL_CHECK_COLUMNS_FOR_FIELDMAP_ENTRIES() As String
        Get
            Return strsql_check_columns_for_fieldmap_entries
        End Get
    End Property


    ''' <summary>
    ''' SQLSchema returns strsql_defaultschema, which is separate from DB_SCHEMA below. The two can
    ''' differ if a subclass sets only one of them.
    ''' </summary>
    Public ReadOnly Property SQLSchema() As String
        Get
            Return strsql_defaultschema
        End Get
    End Property

    Protected strsql_spacedused_stringformat As String = ""
    Public ReadOnly Property SQL_SPACEUSED_STRINGFORMAT() As String
        Get
            Return strsql_spacedused_stringformat
        End Get
    End Property

    Protected strsql_primarykey_columns_stringformat As String = ""
    Public ReadOnly Property SQL_PRIMARYKEYCOLUMNS_STRINGFORMAT() As String
        Get
            Return strsql_primarykey_columns_stringformat
        End Get
    End Property

    Protected strsql_table_columns_stringformat As String = ""
    Public ReadOnly Property SQL_TABLECOLUMNS_STRINGFORMAT() As String
        Get
            Return strsql_table_columns_stringformat
        End Get
    End Property

    Protected strsql_tabledefaultvalues_stringformat As String = ""
    Public ReadOnly Property SQL_TABLEDEFAULTVALUES_STRINGFORMAT() As String
        Get
            Return strsql_tabledefaultvalues_stringformat
        End Get
    End Property
    Protected strsql_select_server_version As String = ""
    Public ReadOnly Property SQL_SELECT_SERVER_VERSION() As String
        Get
            Return strsql_select_server_version
        End Get
    End Property


    Protected strsql_select_database_collation As String = ""
    Public ReadOnly Property SQL_SELECT_DATABASE_COLLATION() As String
        Get
            Return strsql_select_database_collation
        End Get
    End Property

    Protected strsql_alter_database_collation As String = ""
    Public ReadOnly Property SQL_ALTER_DATABASE_COLLATION() As String
        Get
            Return strsql_alter_database_collation
        End Get
    End Property


#End Region

#Region "Enumerations als Konstant, damit man sie aus der DB einlesen kann"

    ''' <summary>
    ''' Every property in this region decides on each read through WebPostgres(), which reads
    ''' mdGlobals.Settings.DBType. A name fetched earlier does not follow a later change of DBType.
    ''' The WebPostgres names and the other names must stay pairwise in step: a new column needs
    ''' both branches.
    ''' </summary>
    Public ReadOnly Property dblayer_enPM_tName As String
        Get
            If WebPostgres() Then
                Return "t93"
            Else
                Return "Config_PM_Parameters"
            End If
        End Get
    End Property

    Public ReadOnly Property dblayer_enPM_tPM_FID_Key As String
        Get
            If WebPostgres() Then
                Return "t93id"
            Else
                Return "PM_Key"
            End If
        End Get
    End Property
    Public ReadOnly Property dblayer_enPM_tPM_FID_Value As String
        Get
            If WebPostgres() Then
                Return "t93value"
            Else
                Return "PM_Value"
            End If
        End Get
    End Property
    Public ReadOnly Property dblayer_enPM_tPM_FID_Category As String
        Get
            If WebPostgres() Then
                Return "t93category"
            Else
                Return "PM_Category"
            End If
        End Get
    End Property
    Public ReadOnly Property dblayer_enPM_tPM_FID_Owner As String
        Get
            If WebPostgres() Then
                Return "t93owner"
            Else
                Return "PM_Owner"
            End If
        End Get
    End Property
    ''' <summary>
    ''' WebPostgres has no such column, so this returns an expression instead of a name: a block
    ''' comment, the literal false, and the alias "PM_Changed" (the doubled quotes in the VB literal
    ''' become single double quotes in SQL). A result set then still has a PM_Changed column that is
    ''' always false. It only fits where an aliased expression is valid, such as a select list. Used
    ''' as a column in SET, an INSERT column list or a WHERE comparison target, it produces invalid
    ''' SQL.
    ''' </summary>
    Public ReadOnly Property dblayer_enPM_tPM_FID_Changed As String
        Get
            If WebPostgres() Then
                Return "/*webfielddoesnotexist*/false as ""PM_Changed"""
            Else
                Return "PM_Changed"
            End If
        End Get
    End Property

#End Region


#Region "Fremdverbindung über ODBC, nicht in allen DBMS's sinnvoll realisierbar"
    ''' <summary>
    ''' The base returns "" for engines that do not provide this query. Callers must check for ""
    ''' before executing it.
    ''' </summary>
    Public Overridable ReadOnly Property SQL_QUERY_OPOS() As String
        Get
            Return ""

        End Get
    End Property
    ''' <summary>
    ''' Stellt das Präfix des entsprechende DBMS da, z.B. bei SQL ist das Präfix für die 
    ''' Datenbank des Adresstamms "ADDRESSES."
    ''' </summary>
    Public Overridable ReadOnly Property ADDRESS_FIELD_PREFIX() As String
        Get
            ' "" here means no prefix, so field names are used unqualified unless a subclass
            ' overrides this.
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' "dbo" is only the base default. An engine layer overrides it where its schema differs.
    ''' </summary>
    Public Overridable ReadOnly Property DB_SCHEMA() As String
        Get
            Return "dbo"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Liefert einen Konstanten String zurück, der als Name der Datenquelle für die entsprechende Datenbank
    ''' oder eine Server-Datenquelle stehen kann. Hierbei ist vorgesehen, dass für verschieden Instanzen 
    ''' unter Umständen verschiedene DSNs vorliegen.
    ''' </summary>
    Public MustOverride Function GetDSN() As String Implements IDBLayer.GetDSN
    ''' <summary>
    ''' Speichert den Namen der zu verwendenden  Datenquelle in der Initialisierungsdatei "Setup.INI",
    ''' gekapselt in der Umgebungsklasse clEnvironment
    ''' </summary>
    Public MustOverride Sub SaveDSN(ByVal strDSN As String) Implements IDBLayer.SaveDSN
    ''' <summary>
    ''' Gibt den Namen der Datenbank, auf die eine Verbindung besteht, zurück.
    ''' </summary>
    ''' <returns>In diesem String steht der Name des verbundenen Datenbank. 
    ''' </returns>
    Public MustOverride Function ConnectedDB() As String Implements IDBLayer.ConnectedDB
    ''' <summary>
    ''' Gibt die Liste der zu verbindenen Datenbanken als Collection zurück, die Liste beinhaltet alle verfügbaren
    ''' Datenbanken.
    ''' </summary>
    Public MustOverride Function DataBaseList() As List(Of String) Implements IDBLayer.DataBaseList
    ''' <summary>
    ''' Max erlaubte Poolgröße bei SQL-Server
    ''' </summary>
    Public MustOverride ReadOnly Property CONNECTIONSTRING_MAXPOOLSIZE() As String
    ''' <summary>
    ''' Anfangskatalog (Datenbank) bei SQL DBMS
    ''' </summary>
    Public MustOverride ReadOnly Property CONNECTIONSTRING_INITIAL_CATALOG() As String

    Public MustOverride ReadOnly Property SQL_GETADRESSEPR() As String
    Public MustOverride ReadOnly Property SQL_GETADRESSE() As String

#Region "Haupfunktionen, die in der DBSchicht freizugeben sind"

    ''' <summary>
    ''' The factories return the ADO.NET base types, so callers stay independent of the concrete
    ''' provider that each engine layer creates.
    ''' </summary>
    Public MustOverride Function NewConnection(ByVal strConnection As String) As DbConnection Implements IDBLayer.NewConnection
    Public MustOverride Function NewQueryAnalyzerConnection(strConnection As String) As DbConnection Implements IDBLayer.NewQueryAnalyzerConnection
    Public MustOverride Function NewCommand() As DbCommand Implements IDBLayer.NewCommand
    Public MustOverride Function NewCommand(strSQL As String, oConn As DbConnection) As DbCommand Implements IDBLayer.NewCommand
    Public MustOverride Function NewDataAdapter() As DbDataAdapter Implements IDBLayer.NewDataAdapter
    Public MustOverride Function NewParameter() As DbParameter Implements IDBLayer.NewParameter
    ''' <summary>
    ''' This overload pairs a parameter name with a value. The DbType is left to the engine layer,
    ''' which GetSQLFieldTypeForParam can supply.
    ''' </summary>
    Public MustOverride Function NewParameter(ByVal strParameterName As String, ByVal oObj As Object) As DbParameter Implements IDBLayer.NewParameter


#End Region


#Region "Verarbeitung der diversen CONNECTIONSTRING"
    ''' <summary>
    ''' Verwendungsname der Datenbankverbindung (OLE-DB oder ODBC)
    ''' </summary>
    Public MustOverride Function DSNDesc() As String Implements IDBLayer.DSNDesc

    ''' <summary>
    ''' installiert PL/Java Prozdedure zur Verwendung Großem Adressstamm
    ''' </summary>
    Public MustOverride Sub InstallPLJava() Implements IDBLayer.InstallPLJava
#End Region


    ''' <summary>
    ''' liefert den Verbindungsstring zur entsprechende Datenbank zurück, um direkt über ADO auf die
    ''' Datenbank zuzugreifen
    ''' </summary>
    ''' <param name="oDataBlock">Datenblock, über den die Instanz identifiziert wird</param>
    ''' <returns>Verbindungsstring für eine ADO-Verbindung oder schlimmstenfalls ""</returns>
    Public MustOverride Function GetConnectionString(ByVal oDataBlock As clDataBlock) As String Implements IDBLayer.GetConnectionString

    ''' <summary>
    ''' liefert den Commandotext einer Suchfunktion sowie die zugehörigen Parameter als formatierten
    ''' String zurück, der bei der Anmeldung der Datenbank verwendet werden kann
    ''' </summary>
    ''' <param name="strSQL">Die zuseende Query</param>
    ''' <param name="oParams">die Liste der zu setzenden Parameter</param>
    ''' <returns>Der formatierten SQL-Query, Execute SQL Statement in An- und Abmeldeparametern</returns>
    Public MustOverride Function GetSqlStringFromCommandAndParameters(ByVal strSQL As String, ByVal oParams() As DbParameter) As String Implements IDBLayer.GetSqlStringFromCommandAndParameters

    ''' <summary>
    ''' Legt einen SQL-Index in der jeweils benötigten Syntax an
    ''' </summary>
    Public MustOverride Function getAddIndexSQL(ByVal oIndex As clExecLayer.clDBFunctions.clIndex) As String Implements IDBLayer.getAddIndexSQL

    ''' <summary>
    ''' Durchläuft alle defininieten Tabellen und überprüft auf Vorhandensein, wenn nicht vorhanden wird die Tabelle 
    ''' angelegt unter Berücksichtigung der DB-Schemata
    ''' Es wird der Exec-Layer der Data Engine verwendet
    ''' </summary>
    ''' <param name="oDataEngine">Data Engine</param>
    Public MustOverride Sub CheckDBSchema(ByVal oDataEngine As clDataEngine) Implements IDBLayer.CheckDBSchema

    ''' <summary>
    '''Verwendet die DB-Klassen zur Bestimmung des Abfragetextes zum Abfragen eventuell
    '''vorhandenener Tabellen mit dem angegebenen Namen strDBName
    ''' </summary>
    Public MustOverride Function GetExistsDatabaseQuery(ByVal strDBName As String) As String Implements IDBLayer.GetExistsDatabaseQuery


    ''' <summary>
    ''' benötigte Funktionen werden zentral in die Datenbank geladen
    ''' </summary>
    Public MustOverride Sub StoreSQLFunctions(ByVal moDataEngine As clDataEngine) Implements IDBLayer.StoreSQLFunctions
    ''' <summary>
    ''' alle benötigen Rechte im SQL-Dml werden hier gesetzt
    ''' </summary>
    Public MustOverride Sub SetSQLRights(ByVal moDataEngine As clDataEngine) Implements IDBLayer.SetSQLRights
    Public MustOverride Sub CreateDefaultIndizes(ByVal moDataEngine As clDataEngine) Implements IDBLayer.CreateDefaultIndizes
    ''' <summary>
    ''' Für alle Blockfelder, deren Bedingung eine EXISTS-Klausel ist, wird eine Index angelegt
    ''' </summary>
    Public MustOverride Sub CreateMisssingIndizes(ByVal moDataEngine As clDataEngine) Implements IDBLayer.CreateMisssingIndizes
    ''' <summary>
    ''' Lädt in der Datenbank geänderter Module neu
    ''' </summary>
    Public MustOverride Sub RefreshModules(ByVal oDataEngine As clDataEngine) Implements IDBLayer.RefreshModules
    Public MustOverride Sub RefreshViews(ByVal oDataEngine As clDataEngine) Implements IDBLayer.RefreshViews

    ''' <summary>
    ''' Each of these existence checks takes the exec layer as a parameter instead of using the
    ''' ExecLayer field, so the caller decides which connection is queried.
    ''' </summary>
    Public MustOverride Function CheckSQLObjectExists(ByVal strName As String, ExecLayer As clExecLayer) As Boolean Implements IDBLayer.CheckSQLObjectExists
    Public MustOverride Function CheckSQLFunctionExists(ByVal strName As String, ExecLayer As clExecLayer) As Boolean Implements IDBLayer.CheckSQLFunctionExists
    Public MustOverride Function GetSQLFunctionDefinition(ByVal strName As String, ExecLayer As clExecLayer) As Object Implements IDBLayer.GetSQLFunctionDefinition

    ''' <summary>
    ''' Führt die SQL-Prozedur mit bestimmten Namen mit den angegebenden Parametern aus, falls die Funktion
    ''' mit der angegebenen Parameterliste vorhanden ist. Ansonsten wird sie verworfen
    ''' </summary>
    ''' <param name="strSpName">Name der Funktion, die ausgeführt werden soll</param>
    ''' <param name="params">Parameter, die der Funktion übergeben werden sollen</param>
    Public MustOverride Sub ExecuteStoredProcedureIfAvailable(ByVal moDataEngine As clDataEngine, ByVal strSpName As String, ByVal ParamArray params() As String) Implements IDBLayer.ExecuteStoredProcedureIfAvailable


    ''' <summary>
    ''' nSize defaults to -1 when the caller passes no size.
    ''' </summary>
    Public MustOverride Function GetSQLFieldType(ByVal lType As mdFieldmap.enFieldType, bIsOwner As Boolean, Optional ByVal nSize As Integer = -1) As String Implements IDBLayer.GetSQLFieldType
    ''' <summary>
    ''' Benennt eine Tabellen- bzw. View-Spalte auf Datenbankebene um
    ''' </summary>
    ''' <param name="strTable">Name der Tabelle bzw. des Views</param>
    ''' <param name="strOldName">bisheriger Name der Spalte</param>
    ''' <param name="strNewName">neuer Name der Spalte</param>
    Public MustOverride Sub RenameDbColumn(ByVal strTable As String, ByVal strOldName As String, ByVal strNewName As String) Implements IDBLayer.RenameDbColumn
    ''' <summary>
    ''' Benennt eine Tabelle bzw. einen View um
    ''' </summary>
    ''' <param name="strOldname">Name der Tabelle bzw. des Views</param>
    Public MustOverride Sub RenameDbTable(ByVal strOldname As String, ByVal strNewName As String) Implements IDBLayer.RenameDbTable
    ''' <summary>
    ''' Konvertiert einen String in den SQL-Server-Typformat
    ''' </summary>
    ''' <param name="strType">Zieltyp</param>
    ''' <param name="strValue">Wert bzw. Wertangabe als String</param>
    ''' <returns>als Text anzuhängende Zeichenkette</returns>
    Public MustOverride Function SQLConvert(ByVal strType As String, ByVal strValue As String) As String Implements IDBLayer.SQLConvert

    ''' <summary>
    ''' Wird eine Funktion über Maplink registriert, so wird das angeführte P_ abgetrennt und 
    ''' falls vorauhanden der Owner einer neuen Variable zugewiesen. Der verbleibende String wird zurück gegeben
    ''' </summary>
    Public MustOverride Function TrimSQLFunctionName(ByVal strName As String) As String Implements IDBLayer.TrimSQLFunctionName

    ''' <summary>
    ''' Ermittelt für einen echten Feldnamen, ob es ich um ein Blobfeld in der DB handelt und
    ''' ersetzt das Systeminterne Blobfeld durch die für die Datenbank benötigte Tabelle
    ''' Hängt auch Query-Killer bei SQL-Server
    ''' </summary>
    Public MustOverride Function CheckRealFieldName(ByVal strRealFieldName As String, ByVal oExecLayer As clExecLayer) As String Implements IDBLayer.CheckRealFieldName
    Public MustOverride Function GetServername(ByVal moDataEngine As clDataEngine) As Object Implements IDBLayer.GetServername

    ''' <summary>
    ''' Takes the exec layer, not a raw connection, despite the parameter name oADOConn.
    ''' </summary>
    Public MustOverride Sub CheckKompatibilityLevel(ByVal oADOConn As clExecLayer) Implements IDBLayer.CheckKompatibilityLevel

    ''' <summary>
    ''' Speichert einen Datenableinhalt als DB-Tabelle. Die einzelnen Spaltentypen werden
    ''' ok möglich geprüft um die Tabelle passend anzulegen. Schlimmstenfalls sind alle
    ''' Daten als Text-Felder zu speichern.
    ''' </summary>
    ''' <param name="oADOConn">DB-Verbindung</param>
    Public MustOverride Sub SaveDataTableToNewTextDataTableInDataBase(oADOConn As clExecLayer, oDt As DataTable, strTableName As String) Implements IDBLayer.SaveDataTableToNewTextDataTableInDataBase

    Public MustOverride Function SQLASSELECT(ByVal strColumn As String, ByVal strAlias As String) As String Implements IDBLayer.SQLASSELECT
    Public MustOverride Function SQLTrueValue() As String Implements IDBLayer.SQLTrueValue
    Public MustOverride Function SQLFalseValue() As String Implements IDBLayer.SQLFalseValue
    Public MustOverride Function SQLDateValue(ByVal strDate As Object) As String Implements IDBLayer.SQLDateValue

    ''' <summary>
    ''' Gibt den SQL-Feldnamen des Primärschlüssel für die angegebene Tabelle zurück
    ''' </summary>
    ''' <param name="strTable">Tabelle,für die der Primärschlüssel ermittelt werden soll</param>
    Public MustOverride Function SQLPimaryKey(ByVal strTable As String) As String Implements IDBLayer.SQLPimaryKey
    ''' <summary>
    ''' Entfernt in einem SQL-Befehl alle potentiellen Blockfelder und ersetzt sie durch NOT DEFINED wenn die Suchbedingung
    ''' vorher verglichen wird bzw. 1 wenn vor der Suchbedingung nicht definiert steht und belässt lediglich den Wert, sofern
    ''' die Lookupanweisung möglich ist, der im nachfolgenden Klammerausdruck/Feldliste steht
    ''' </summary>
    ''' <param name="strSQL">Der zu bearbeitende SQL-Befehlsstring</param>
    ''' <param name="oExecLayer">Execlayer zur Abfrage der Realfieldnames</param>
    ''' <param name="nRounds">Punzensatz, der anzeigt, wie oft die Funktion bereits rekursiv aufgerufen wurde um nicht in Endlosschleife zu geraten</param>
    Public MustOverride Function ReplaceSQL(ByVal strSQL As String, ByVal oExecLayer As clExecLayer, Optional ByVal nRounds As Integer = 0) As String Implements IDBLayer.ReplaceSQL
    ''' <summary>
    ''' These return SQL text, not DbParameter objects, so the resulting date literal is embedded in
    ''' the statement by the caller.
    ''' </summary>
    Public MustOverride Function SQLDateParameterObject(ByVal dDate As Date) As String Implements IDBLayer.SQLDateParameterObject
    Public MustOverride Function SQLDateTimeParameterObject(ByVal dDate As Date) As String Implements IDBLayer.SQLDateTimeParameterObject
    Public MustOverride Function SQLTIMESTAMP(ByVal dDate As DateTime) As String Implements IDBLayer.SQLTIMESTAMP

    Public MustOverride Function GetDeclareForParameter(ByVal oDBParam As DbParameter) As String Implements IDBLayer.GetDeclareForParameter

    ''' <summary>
    ''' Dient zur Erzeugung des Table extended type im SQL Server. Dieser kann (noch) 
    ''' nicht über ADO angebunden werden. Das Dictionary muss unique sein!!!.
    ''' </summary>
    Public MustOverride Function CreateKeyValuePairSqlDataRecord(ByVal strParameterName As String, ByVal oDict As Dictionary(Of String, String)) As DbParameter Implements IDBLayer.CreateKeyValuePairSqlDataRecord

    ''' <summary>
    ''' Wandelt eine String Liste in einen Table extended type um. Jeder Eintrag muss unique sein!
    ''' </summary>
    Public MustOverride Function CreateIdListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of String)) As DbParameter Implements IDBLayer.CreateIdListSqlDataRecord

    ''' <summary>
    ''' Wandelt eine RowIdentifier Liste in einen Table extended type um. Jeder Eintrag muss unique sein!
    ''' </summary>
    Public MustOverride Function CreateIdOwnerListSqlDataRecord(strParameterName As String, oList As IEnumerable(Of clRowIdentifier)) As DbParameter Implements IDBLayer.CreateIdOwnerListSqlDataRecord

    ''' <summary>
    ''' Prüft, ob es sich um einen Timeout bei den SQL Abfragen handelt
    ''' </summary>
    Public MustOverride Function IsTimeOutException(ex As Exception) As Boolean Implements IDBLayer.IsTimeOutException


    ''' <summary>
    ''' Row limiting is split into three pieces because the limit sits at different places in the
    ''' statement depending on the dialect: before the column list, in an UPDATE, or at the end.
    ''' </summary>
    Public MustOverride Function SQLTop(nMaxRecords As Integer) As String Implements IDBLayer.SQLTop
    Public MustOverride Function SQLUpdateTop(ByVal nMaxRecords As Integer) As String Implements IDBLayer.SQLUpdateTop
    Public MustOverride Function SQLLimit(nMaxRecords As Integer) As String Implements IDBLayer.SQLLimit

    ''' <summary>
    ''' Ermittelt den Wert, der für Feldnamen in einer Datenbank gültig ist, in einer Datenbank gültig ist
    ''' Dabei kann auch die tatsächlich notwendige, zusammengesetzte FeldIdentifikation dieser mdFieldmap geliefert werden
    ''' </summary>
    ''' <param name="strLookup">Feldnamen, der in eine Datenbank übertragen werden muss</param>
    ''' <param name="strRealFieldName">Feldname, wie er in einer Datenbank vorhanden ist.</param>
    Public MustOverride Function LookupParameter(ByVal strLookup As String, ByVal strRealFieldName As String) As String Implements IDBLayer.LookupParameter
    ''' <summary>
    ''' fügt Präfixe anhand des Vorzeichens in ein Realfieldname ein
    ''' </summary>
    ''' <param name="strPrefixTableAlias">Zeichenkette, die an den tabellennamen anzuhängen ist, aber vor diesen gehört</param>
    Public MustOverride Function MakeRealFieldName(ByVal strPrefixTableAlias As String, ByVal strRealFieldName As String) As String Implements IDBLayer.MakeRealFieldName


    ''' <summary>
    ''' Diese Funktion fügt an den Fieldnamen das clientspezifische Postfix für Berechnungen an, z.B.: _KDNR.
    ''' Teilweise sind Berechnungen auch gleich mit ID_BR gekennzeichnet, dann wird kein Postfix angebracht.
    ''' </summary>
    ''' <param name="strRealFieldName">Feldname</param>
    ''' <param name="strCalculation">Berechnungspostfix</param>
    Public MustOverride Function FieldForSQLCalculated(ByVal strRealFieldName As String, ByVal strCalculation As String) As String Implements IDBLayer.FieldForSQLCalculated

    ''' <summary>
    ''' durchläuft die Ergebnisliste etc. und befüllt den Query-Analyzer mit den Daten
    ''' </summary>
    ''' <param name="moCommand">betroffner Command, der gecallbacked wird</param>
    ''' <param name="oCallback">Meldung, ob fertig abgearbeitet wurde</param>
    Public MustOverride Sub FinalizeTracerQuery(ByVal moCommand As System.Data.Common.DbCommand, ByVal oCallback As System.AsyncCallback, ByVal oQueryAnalyzer As ucQueryAnalyzer) Implements IDBLayer.FinalizeTracerQuery


    ''' <summary>
    ''' Both counter functions take the parameters as an array and return the value as a string,
    ''' whatever the underlying column type.
    ''' </summary>
    Public MustOverride Function NextCounterVal(ByVal moExecLayer As clExecLayer, ByVal oParams() As System.Data.Common.DbParameter) As String Implements IDBLayer.NextCounterVal
    Public MustOverride Function QueryCounterValuePattern(ByVal moExecLayer As clExecLayer, ByVal oParams() As System.Data.Common.DbParameter) As String Implements IDBLayer.QueryCounterValuePattern


    ''' <summary>
    ''' The StringBuilder passed in may be the one returned, or a different one. Callers must
    ''' continue with the return value.
    ''' </summary>
    Public MustOverride Function CheckTemplateStringBuilder(ByVal sbSQL As System.Text.StringBuilder, ByVal strTemplateSQL As String) As System.Text.StringBuilder Implements IDBLayer.CheckTemplateStringBuilder
    Public MustOverride Sub AppendSQLCode(ByVal sbSQL As System.Text.StringBuilder, ByVal strName As String, ByVal strSQL As String) Implements IDBLayer.AppendSQLCode
    Public MustOverride Sub AppendVersion(ByVal sbSQl As System.Text.StringBuilder, ByVal strName As String, ByVal strSQL As String) Implements IDBLayer.AppendVersion

    ''' <summary>
    ''' Gibt die Bedingung zurück, um Adresssätze für den aktuellen Benutzer zu filtern und
    ''' zwar unter Verwendung der gegebenen Query zur Adresseauswahl. Die Query darf weder Update/Insert noch Delete-Statement
    ''' enthalten!
    ''' </summary>
    ''' <param name="strSQL">Auswahlquery zur Bestimmung der passenden Adressdaten</param>
    Public MustOverride Function GetSQLForAddressForRow(ByVal strSQL As String) As String Implements IDBLayer.GetSQLForAddressForRow
    ''' <summary>
    ''' gibt die Formatierte Query zur Ermittleung des Realfieldnames in Abfrhängigkeit der 
    ''' im eigentlichen strsql definierten Verbindung
    ''' </summary>
    ''' <param name="params">Oracle benötigt alle Parameter auf Primärebene, sonst wird der Lookup mit Ausrufezeichen direkt durch den Wert ersetzt</param>
    Public MustOverride Function ExecAdressForRowQuery(ByVal oDataBlock As clDataBlock, ByVal strSQL As String, params As IEnumerable(Of DbParameter)) As String Implements IDBLayer.ExecAdressForRowQuery


    ''' <summary>
    ''' Friend and not part of IDBLayer, so this check is only reachable from within this assembly
    ''' through a clDBLayer reference.
    ''' </summary>
    Friend MustOverride Function IsAzureSqlServer(oExecLayer As clExecLayer) As Boolean

    Public MustOverride Sub TestLog(ByVal strString As String) Implements IDBLayer.TestLog
    Public MustOverride Function UpdateForderungenExec(ByVal strOwner As String, vb As clVBA) As DataTable Implements IDBLayer.UpdateForderungenExec

    ''' <summary>
    ''' The claims overview of UpdateForderungenExec from the rows (saldo type, sum) of SaldoList.
    ''' </summary>
    Protected Shared Function BuildForderungenTable(saldo As DataTable, vb As clVBA) As DataTable
        Dim Res As New DataTable
        Res.Columns.Add("Typ", GetType(String))
        Res.Columns.Add("gesamt", GetType(Double))
        Res.Columns.Add("nicht eingef.", GetType(Double))
        Res.Columns.Add("eingefordert", GetType(Double))
        Res.Columns.Add("bezahlt", GetType(Double))
        Res.Columns.Add("offen", GetType(Double))

        ' "nicht eingef." is always 0, and "eingefordert" repeats "gesamt". The open amount is
        ' negated once more.
        Res.Rows.Add("Einlage Gesamt", getSaldo(saldo, "22"), 0, getSaldo(saldo, "22"), getSaldo(saldo, "10"), -vb.ToDouble(getSaldo(saldo, "15"), Nothing))
        Res.Rows.Add("Einlage Einmal", getSaldo(saldo, "20"), 0, getSaldo(saldo, "20"), getSaldo(saldo, "18"), -vb.ToDouble(getSaldo(saldo, "13"), Nothing))
        Res.Rows.Add("Einlage Rate", getSaldo(saldo, "21"), 0, getSaldo(saldo, "21"), getSaldo(saldo, "19"), -vb.ToDouble(getSaldo(saldo, "14"), Nothing))
        Res.Rows.Add("Agio", getSaldo(saldo, "23"), 0, getSaldo(saldo, "23"), getSaldo(saldo, "12"), -vb.ToDouble(getSaldo(saldo, "16"), Nothing))
        Return Res
    End Function
    ''' <summary>
    ''' Returns the first row whose code matches case-insensitively, or Nothing if none does.
    ''' </summary>
    Private Shared Function getSaldo(oSalden As DataTable, strSaldotype As String) As Object
        For Each oRow As DataRow In oSalden.Rows
            If oRow(0).ToString.EqualsCI(strSaldotype) Then
                Return oRow(1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports whether the character at nIndex lies inside a single-quoted SQL literal by scanning
    ''' from the start and flipping a flag at every quote. A doubled quote flips the flag twice, so
    ''' in 'it''s' the s still counts as inside. For "a='x' AND b", index 3 (the x) gives True and
    ''' index 6 (the A) gives False. A Nothing strSQL throws, because strSQL.Length is read.
    ''' </summary>
    Public Function IndexIsInValue(ByVal nIndex As Integer, ByVal strSQL As String) As Boolean Implements IDBLayer.IndexIsInValue
        Dim bInValue As Boolean = False
        For i As Integer = 0 To strSQL.Length - 1
            If strSQL(i).Equals("'"c) Then
                bInValue = Not bInValue
            ElseIf i = nIndex Then
                Return bInValue
            End If
        Next
        ' Reached when nIndex is negative, not less than strSQL.Length, or sits on a quote
        ' character.
        Return False
    End Function

    ''' <summary>
    ''' These four engine checks compare the global mdGlobals.Settings.DBType with exactly one enum
    ''' value. They do not look at which subclass is running. Postgres() is therefore False when
    ''' DBType is SQL_WebPostgres, and at most one of the four is True at a time.
    ''' </summary>
    Public Overridable Function SQLServer() As Boolean Implements IDBLayer.SQLServer
        Return mdGlobals.Settings.DBType = clDataEngine.enDBType.SQL_SQLSERVER
    End Function

    Public Overridable Function Postgres() As Boolean Implements IDBLayer.Postgres
        Return mdGlobals.Settings.DBType = clDataEngine.enDBType.SQL_Postgres
    End Function

    Public Overridable Function WebPostgres() As Boolean Implements IDBLayer.WebPostgres
        Return mdGlobals.Settings.DBType = clDataEngine.enDBType.SQL_WebPostgres
    End Function

    Public Overridable Function MimevelLiveRemoteDb() As Boolean Implements IDBLayer.MimevelLiveRemoteDb
        Return mdGlobals.Settings.DBType = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb
    End Function

    ''' <summary>
    ''' Maps a field map entry to the DbType used for a command parameter. Overridable, so an engine
    ''' layer can supply its own mapping.
    ''' </summary>
    Public Overridable Function GetSQLFieldTypeForParam(ByVal strFieldID As String) As DbType
        Dim lType As DbType = DbType.Object
        Dim oEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(strFieldID)
        ' An unknown field ID is not an error here. The caller gets DbType.Object and the provider
        ' infers the type from the value.
        If oEntry Is Nothing Then
            Return lType
        End If
        ' A field type not listed below also leaves lType at DbType.Object. A new enFieldType
        ' member needs a case here, or it silently becomes Object.
        Select Case oEntry.FieldType
            Case mdFieldmap.enFieldType.enString
                ' Plain strings map to fixed-length text, while enMemo below maps to
                ' variable-length DbType.String.
                lType = DbType.StringFixedLength
            Case mdFieldmap.enFieldType.enInt
                lType = DbType.Int32
            Case mdFieldmap.enFieldType.enBool
                lType = DbType.Boolean
            Case mdFieldmap.enFieldType.enAutoCounterInt
                lType = DbType.Int32
            ' enDate and enTimeStamp both become DbType.DateTime, so the parameter type makes no
            ' distinction between date-only and timestamp fields.
            Case mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enTimeStamp
                lType = DbType.DateTime
            Case mdFieldmap.enFieldType.enFloat
                ' enFloat maps to Decimal, not Double, so values are passed as exact decimals.
                lType = DbType.Decimal
            Case mdFieldmap.enFieldType.enAutoCounterXP
                ' enAutoCounterXP is passed as fixed-length text like enString, not as an integer
                ' like enAutoCounterInt.
                lType = DbType.StringFixedLength
            Case mdFieldmap.enFieldType.enMemo
                lType = DbType.String
            Case mdFieldmap.enFieldType.enBLOB
                lType = DbType.Binary
        End Select
        Return lType
    End Function

    ''' <summary>
    ''' Builds a SQL string literal by wrapping the text in single quotes and doubling every
    ''' embedded single quote. For O'Neil the result is 'O''Neil'. Only the single quote is
    ''' rewritten. Every other character goes into the statement unchanged.
    ''' </summary>
    Public Overridable Function SQLStringValue(ByVal strText As String) As String Implements IDBLayer.SQLStringValue

        If mdTools.IsNotEmpty(strText) Then
            ' Replace runs before the outer quotes are added, so only the quotes in strText are
            ' doubled and the wrapping quotes stay single.
            Return "'" & strText.Replace("'", "''") & "'"
        Else
            ' Whatever mdTools.IsNotEmpty rejects yields the empty literal '' rather than NULL. So
            ' an empty input and a missing input look the same in the SQL.
            Return "''"
        End If

    End Function

End Class
