' Changes owner values across the data tables and maintains the table schema: primary keys,
' indexes, constraints, statistics and column types. ChangeOwner first gathers the owner fields
' from TableMap and the join maps. It then updates each of them, and the triple-join tables,
' inside a single ExecLayer transaction. _ChangeFieldType runs the schema helpers in a fixed
' order: it saves the field's indexes, drops the key and indexes, alters the column, and then
' rebuilds the key and indexes. Option Compare Text makes every string "=" and Select Case
' comparison here case-insensitive, so "UniqueIDENTIFIER" matches "UNIQUEIDENTIFIER" and "no"
' matches "NO".
Option Compare Text

Imports eAgentur
Imports System.Transactions
Imports mimevel.enums

Imports garveLin.mdFieldmap
Imports System.Runtime.InteropServices
Imports mimevel.common
Imports Newtonsoft.Json

Namespace Global.eAgentur
Partial Public Class clDataEngine
    Implements IDisposable


    ''' <summary>
    ''' Replaces the old owner value with the new one in every owner field whose table has the given
    ''' owner type. Returns True only after a commit, and False on user cancel or on any error,
    ''' which is shown through ShowError.
    ''' </summary>
    Public Function ChangeOwner(ByVal strOldOwner As String, ByVal strNewOwner As String, ByVal lOwnerType As enOwnerType, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean

        ' Holds distinct FieldMap entries, so a field shared by several tables is updated only
        ' once.
        Dim vOwnerFields As New List(Of FieldMap.Entry)

        If oProgress IsNot Nothing Then
            ' The first phase ticks once per table, and ProgressMax is raised later by the number
            ' of collected fields for the second phase.
            oProgress.ProgressMax = TableMap.Count
        End If

        'Zunächst mal die Liste der Owner-Felder ermitteln
        For Each oTableMapEntry As TableMap.Entry In TableMap.Values

            If oProgress IsNot Nothing Then oProgress.Increment(1, _TF("Überprüfe Tabelle {0}", oTableMapEntry.SQLTableName))
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                Return False
            End If

            'Falls Besitzrecht:
            If oTableMapEntry.OwnerType = lOwnerType Then
                If Not vOwnerFields.Contains(oTableMapEntry.OwnerField) Then
                    vOwnerFields.Add(oTableMapEntry.OwnerField)
                End If
            End If

            'auch die SubJoins berücksichtigen:
            For Each oJoin As JoinMapEntry In oTableMapEntry.JoinMap
                ' For a join whose Owner2 is the owner field of the joined table, and that table
                ' has the requested owner type, the local Owner1 column is updated too, so the
                ' join still matches after the change.
                If FieldMap.ContainsKey(oJoin.Owner1) AndAlso FieldMap.ContainsKey(oJoin.Owner2) Then
                    Dim oFieldMap As FieldMap.Entry = FieldMap(oJoin.Owner1)
                    Dim oFieldMap2 As FieldMap.Entry = FieldMap(oJoin.Owner2)
                    Dim oTableMapEntry2 As TableMap.Entry = TableMap(oJoin.Table2)
                    If oFieldMap2 Is oTableMapEntry2.OwnerField Then
                        If oTableMapEntry2.OwnerType = lOwnerType AndAlso Not vOwnerFields.Contains(oFieldMap) Then
                            vOwnerFields.Add(oFieldMap)
                        End If
                    End If
                End If
            Next
        Next

        ' Only the fields collected so far are counted here, which excludes the three product date
        ' fields added below.
        If oProgress IsNot Nothing Then oProgress.ProgressMax += vOwnerFields.Count

        'Jetzt die vorhandenen Sätze ändern:
        If lOwnerType = enOwnerType.enOwnerProdukt Then
            'Sonderfall Datum von/bis müssen ebenfalls geändert werden:
            vOwnerFields.Add(FieldMap("21000"))
            ' These fixed field IDs are added without a duplicate check, and only when changing
            ' product owners.
            vOwnerFields.Add(FieldMap("20003"))
            vOwnerFields.Add(FieldMap("60007"))
        End If

        Try
            ' The transaction starts before the length check, so a too-long owner goes through
            ' Catch, which rolls back and returns False.
            ExecLayer.BeginTrans(System.Data.IsolationLevel.Unspecified)
            ' For example, a 51-character owner throws before any update runs.
            If strNewOwner.Length > 50 Then
                Throw New Exceptions.MimevelException(String.Format("Der Owner darf nur maximal {0} Zeichen lang sein!", 50))
            End If
            For Each oFields As FieldMap.Entry In vOwnerFields

                ' A cancel between fields rolls back everything updated so far in this call.
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                    ExecLayer.RollbackTrans()
                    Return False
                End If
                If oProgress IsNot Nothing Then oProgress.Increment(1, _TF("Setze Owner in Feld {0} (Tabelle {1})", oFields.RealFieldName, oFields.Table.SQLTableName))

                Dim oSQL As New clSQLQuery(Me)
                oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                ' Each updated row also gets its table's changed flag set to True in the same
                ' statement.
                oSQL.AddFieldAndValue(oFields.Table.ChangedField, True)
                oSQL.AddFieldAndValue(oFields, strNewOwner)
                ' Only rows whose owner column currently equals the old owner are touched.
                oSQL.AddSimpleWhereClause(oFields, strOldOwner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                If oSQL.Execute().IsError Then
                    Throw New Exceptions.MimevelException("Fehler beim aktualisieren der Owner" & vbCrLf & oSQL.SQL)
                End If

                ' For each Tripplejoins entry whose table ID (index 0) exists, its column at index
                ' 3 is set to the new owner. This applies to rows that hold the old owner and
                ' whose column at index 1 equals the current field's table ID. It runs once per
                ' owner field, so a second field from the same table finds nothing left to change.
                For Each vEntry As String() In mdGlobals.FieldMap.Tripplejoins
                    If mdGlobals.TableMap.ContainsKey(vEntry(0)) = True Then
                        Dim oTable As TableMap.Entry = mdGlobals.TableMap.Item(vEntry(0))
                        Dim oSQL2 As New clSQLQuery(Me)
                        oSQL2.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                        oSQL2.AddFieldAndValue(oTable.ChangedField, True)
                        oSQL2.AddFieldAndValue(vEntry(3), strNewOwner, clSQLQuery.enExpressionType.NormalField)
                        oSQL2.AddSimpleWhereClause(vEntry(3), strOldOwner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                        oSQL2.AddSimpleWhereClause(vEntry(1), oFields.Table.TableID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                        If oSQL2.Execute().IsError Then
                            Throw New Exceptions.MimevelException("Fehler beim aktualisieren der Owner" & vbCrLf & oSQL2.SQL)
                        End If
                    End If
                Next
            Next
            ' Commit happens only when every update and triple-join update succeeded, because each
            ' failed statement throws into Catch.
            ExecLayer.CommitTrans()
            Return True
        Catch ex As Exception
            ExecLayer.RollbackTrans()
            ShowError(ex, Nothing, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the drop inside its own clAlterTablesTransaction, which the Using block disposes when
    ''' it finishes.
    ''' </summary>
    Friend Sub DeletePrimaryKey(ByVal strTable As String)
        Using oAlterTableTransaction As New clAlterTablesTransaction(Me)
            _DeletePrimaryKey(oAlterTableTransaction, strTable)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the current primary key constraint name from information_schema, with single quotes in
    ''' the table name doubled for the literal.
    ''' </summary>
    Private Sub _DeletePrimaryKey(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTable As String)
        'Der Name der Constraint ist nicht mehr statisch!
        'Es gibt keine Alternative
        Dim strPK As Object = GetValueFromQuery("SELECT constraint_name FROM information_schema.table_constraints WHERE (constraint_type = 'primary key' and table_name = '" & strTable?.Replace("'", "''") & "')", False, Nothing, True)

        ' If the query finds nothing, the name comes from DBLayer.SQLPimaryKey instead.
        Dim strPKToDelete As String = If(strPK Is Nothing, mdGlobals.DBLayer.SQLPimaryKey(strTable), MakeText(strPK))

        ' SetModified is called only when a drop was actually issued.
        If IsNotEmpty(strPKToDelete) Then
            ExecLayer.Execute("ALTER TABLE " & strTable & " DROP Constraint " & strPKToDelete, True, -1, True)
            oAlterTableTransaction.SetModified()
        End If
    End Sub

    ''' <summary>
    ''' Runs the add inside its own clAlterTablesTransaction, disposed by the Using block.
    ''' </summary>
    Friend Sub AddPrimaryKey(ByVal strTable As String, ByVal vFields() As String)
        Using oAlterTableTransaction As New clAlterTablesTransaction(Me)
            _AddPrimaryKey(oAlterTableTransaction, strTable, vFields)
        End Using
    End Sub

    Private Sub _AddPrimaryKey(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTable As String, ByVal ParamArray vFields() As String)
        Dim strCluster As String = ""
        strCluster = "CLUSTERED"
        ' For table "KUNDE" and fields {"ID", "OWNER"}, this gives "ALTER TABLE KUNDE ADD
        ' CONSTRAINT PK_KUNDE PRIMARY KEY CLUSTERED (ID, OWNER)". The constraint name is always
        ' PK_ plus the table name.
        Dim strSQL As String = "/*noanalyze*/ALTER TABLE " & strTable & " ADD CONSTRAINT PK_" & strTable & " PRIMARY KEY " & strCluster & " (" & Join(vFields, ", ") & ")"

        Trace("AddPrimaryKey", strSQL, "")

        ExecLayer.Execute(strSQL, True, -1, True)
    End Sub

    Public Sub _AddIndex(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTableID As String, ByVal vFields As ArrayList, Optional ByVal bUsesFieldIDs As Boolean = True)
        Dim strSQL As String

        If bUsesFieldIDs Then
            ' The index name is IX_ plus the table name plus the result of RightNow().
            strSQL = "/*noanalyze*/CREATE NONCLUSTERED INDEX IX_" & TableMap(strTableID).SQLTableName & RightNow() & " ON " & TableMap(strTableID).SQLTableName & " ("
        Else
            strSQL = "/*noanalyze*/CREATE NONCLUSTERED INDEX IX_" & strTableID & RightNow() & " ON " & strTableID & " ("
        End If

        For Each strFieldID As String In vFields
            strFieldID = MakeText(strFieldID)

            ' With field IDs, only IDs whose first two characters equal the table ID become
            ' columns. For example, table "21" with {"21001", "30002"} indexes only the column of
            ' 21001. Without field IDs, every entry is used as a column name.
            If strTableID = Left(strFieldID, 2) OrElse bUsesFieldIDs = False Then
                If bUsesFieldIDs Then
                    strSQL = strSQL & FieldMap(strFieldID).RealFieldName & ","
                Else
                    strSQL = strSQL & strFieldID & ","
                End If
            End If
        Next

        ' Removes the trailing comma and closes the list. If no field qualified, the removed
        ' character is the "(" instead.
        strSQL = Left(strSQL, Len(strSQL) - 1) & ")"

        Trace("AddIndex", strSQL, "")

        ExecLayer.Execute(strSQL, True, -1, True)
    End Sub

    Public Sub _DropIndex(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTableID As String, ByVal strIndexName As String)
        Dim strSQL As String

        ' SQL Server uses the table.[index] form, Postgres uses IF EXISTS without a table, and any
        ' other database type drops nothing.
        If DBLayer.SQLServer() Then
            strSQL = "/*noanalyze*/DROP INDEX " & TableMap(strTableID).SQLTableName & ".[" & strIndexName & "]"
        ElseIf DBLayer.Postgres() Then
            strSQL = "/*noanalyze*/DROP INDEX IF EXISTS " & strIndexName
        Else
            Return
        End If

        Trace("DropIndex", strSQL, "")
        ExecLayer.Execute(strSQL, True, -1, True)
    End Sub

    Public Sub _DropConstraint(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTable As String, ByVal strConstraint As String)
        Dim strSQL As String = "/*noanalyze*/ALTER TABLE " & strTable & " DROP CONSTRAINT " & strConstraint

        Trace("DropConstraint", strSQL, "")
        ExecLayer.Execute(strSQL, True, -1, True)
    End Sub

    Friend Sub _DropStatistics(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTable As String, ByVal strStatName As String)
        Dim strSQL As String = "/*noanalyze*/DROP STATISTICS " & strTable & "." & strStatName

        Trace("DropStatistics", strSQL, "")
        ExecLayer.Execute(strSQL, True, -1, True)
    End Sub

    ''' <summary>
    ''' Compares the actual SQL Server column type of table.field with the target type. On other
    ''' database types no row is found, so the result is enFieldNotFound. The nSize parameter is not
    ''' used.
    ''' </summary>
    Private Function CheckFieldType(ByVal strTable As String, ByVal strField As String, ByVal lTargetType As enFieldType, ByVal nSize As Integer) As enCheckFieldTypeStatus
        Dim oRS As System.Data.DataRow = Nothing

        If DBInfo.DBType = enDBType.SQL_SQLSERVER Then
            Dim strSQL As String = "SELECT DISTINCT TABLE_NAME + '.' + COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, IS_NULLABLE FROM information_schema.COLUMNS WHERE table_schema='dbo'"
            ' A Static local keeps this dictionary across calls on the same instance. It is keyed
            ' by upper-cased "TABLE.COLUMN" from the dbo schema, so it is loaded once and reused.
            Static dlt As Dictionary(Of String, DataRow) = GetDataTableFromQuery(strSQL, True, Nothing, -1).Rows.Cast(Of Object).ToDictionary(Function(dr) mdTypes.MakeText(CType(dr, DataRow)(0)).ToUpper, Function(dr) CType(dr, DataRow))

            'als key nehmen wir table.Field:
            If dlt.ContainsKey((strTable & "." & strField).ToUpper) Then
                oRS = dlt.Item((strTable & "." & strField).ToUpper)
            End If

            'Ein einmaliger Refresh, falls nicht gefunden:
            If oRS Is Nothing Then
                ' A miss triggers exactly one reload that replaces the cache, which picks up
                ' columns created after the first load.
                dlt = GetDataTableFromQuery(strSQL, True, Nothing, -1).Rows _
                    .Cast(Of Object).ToDictionary(Function(dr) mdTypes.MakeText(CType(dr, DataRow)(0)).ToUpper, Function(dr) CType(dr, DataRow))
                If dlt.ContainsKey((strTable & "." & strField).ToUpper) Then
                    oRS = dlt.Item((strTable & "." & strField).ToUpper)
                End If
            End If
        End If

        If oRS Is Nothing Then
            Return enCheckFieldTypeStatus.enFieldNotFound

        Else
            Dim lType As enFieldType
            ' Types with no Case label leave lType at its default enum value.
            Select Case UCase(MakeText(oRS("DATA_TYPE")))

                Case "VARCHAR", "VARCHAR(50)", "VARCHAR(250)", "NVARCHAR", "UniqueIDENTIFIER"
                    ' A length of -1 (a max type) maps to memo and a length of 9 to
                    ' enAutoCounterXP. Any other length maps to string, so a changed string length
                    ' alone still counts as OK.
                    Select Case MakeLong(oRS("CHARACTER_MAXIMUM_LENGTH"))
                        Case -1
                            lType = enFieldType.enMemo
                        Case 9
                            lType = enFieldType.enAutoCounterXP
                        Case Else
                            lType = enFieldType.enString
                    End Select

                Case "INT"
                    ' A non-nullable INT is taken as an auto counter, and a nullable INT as a
                    ' plain int.
                    If LCase(Trim(MakeText(oRS("IS_NULLABLE")))) = "no" Then
                        lType = enFieldType.enAutoCounterInt
                    Else
                        lType = enFieldType.enInt
                    End If

                Case "Boolean", "BIT"
                    lType = enFieldType.enBool

                Case "TIMESTAMP(0)", "DATETIME", "TIMESTAMP", "SMALLDATETIME", "DATETIME2", "DATETIMEOFFSET"
                    ' Date/time columns satisfy a timestamp target at once. For any other target
                    ' they are compared as enDate, so an enDate target also passes.
                    If lTargetType = enFieldType.enTimeStamp Then
                        Return enCheckFieldTypeStatus.enFieldTypeOK
                    Else
                        lType = enFieldType.enDate
                    End If
                Case "FLOAT", "MONEY", "Decimal"
                    lType = enFieldType.enFloat

                Case "VARBINARY"
                    lType = enFieldType.enBLOB

                Case "TEXT", "NTEXT"

                    lType = enFieldType.enMemo

                Case "BYTEa", "IMAGE"
                    lType = enFieldType.enBLOB

            End Select

            'Datentyp geändert ??
            If lType = lTargetType Then
                Return enCheckFieldTypeStatus.enFieldTypeOK

            Else
                Return enCheckFieldTypeStatus.enFieldTypeNOK

            End If

        End If
    End Function

    ''' <summary>
    ''' Maps an information_schema type name, nullability and length to enFieldType, using the same
    ''' rules as CheckFieldType. The differences: the datetime family gives enTimeStamp, DATE gives
    ''' enDate, and unknown types (DATETIMEOFFSET included) fall back to enString.
    ''' </summary>
    Public Shared Function GetMimevelFieldType(ByVal strFieldType As String, ByVal strNullable As String, ByVal nLength As Integer) As enFieldType

        Select Case strFieldType
            Case "VARCHAR",
                    "VARCHAR(50)",
                    "VARCHAR(250)",
                    "NVARCHAR",
                    "UniqueIDENTIFIER"

                Select Case nLength
                    Case -1
                        Return enFieldType.enMemo
                    Case 9
                        Return enFieldType.enAutoCounterXP
                    Case Else
                        Return enFieldType.enString
                End Select

            Case "INT"
                If strNullable = "no" Then
                    Return enFieldType.enAutoCounterInt
                Else
                    Return enFieldType.enInt
                End If

            Case "Boolean", "BIT"
                Return enFieldType.enBool

            Case "TIMESTAMP(0)", "DATETIME", "TIMESTAMP", "SMALLDATETIME", "DATETIME2"
                Return enFieldType.enTimeStamp

            Case "DATE"
                Return enFieldType.enDate
            Case "FLOAT", "MONEY", "Decimal"
                Return enFieldType.enFloat

            Case "VARBINARY"
                Return enFieldType.enBLOB

            Case "TEXT", "NTEXT"
                Return enFieldType.enMemo

            Case "BYTEa", "IMAGE"
                Return enFieldType.enBLOB

            Case Else
                'Hätte es hier schon immer gegeben, so könnten Typen wie "bigint" genutzt werden
                ' nur können umgekehrt beliebige Datentypen nicht angepasst werden
                Return enFieldType.enString
        End Select
    End Function

    ''' <summary>
    ''' nSize is not passed on, because DBLayer always receives -1.
    ''' </summary>
    Private Function GetSQLFieldType(ByVal lType As enFieldType, ByVal bIsOwner As Boolean, Optional ByVal nSize As Integer = -1) As String
        Return DBLayer.GetSQLFieldType(lType, bIsOwner, -1)
    End Function

    ''' <summary>
    ''' Changes the type of one column in a fixed order. It saves the field's indexes, drops the
    ''' primary key (for key fields) and those indexes, then alters the column. On failure it drops
    ''' the field's constraints and retries once. After a successful alter it rebuilds the key and
    ''' recreates the saved indexes.
    ''' </summary>
    Private Sub _ChangeFieldType(ByVal oAlterTableTransaction As clAlterTablesTransaction,
                                 ByVal strTable As String,
                                 ByVal strField As String,
                                 ByVal strFieldID As String,
                                 ByVal lNewType As enFieldType,
                                 ByVal bUsesFieldIDs As Boolean,
                                 ByVal bIsOwner As Boolean,
                                 ByVal nSize As Integer)

        Dim strSQL As String
        Dim strNULLorNOTNULL As String = ""
        Dim strDEFAULT As String = ""
        ' A field ID ending in "000" is the table's key field, and its first two characters are
        ' the table ID. For example, "21000" is the key of table "21".
        Dim bIsKey As Boolean = Right(strFieldID, 3) = "000"
        Dim strTableID As String = Left(strFieldID, 2)

        'Zunächst mal alle Feld-indizien auf dem Feld löschen,
        'falls vorhanden:

        Dim oIndexList As Dictionary(Of String, ArrayList) = GetIndizesFromTable(strTableID, strFieldID, False, bUsesFieldIDs)

        ' This check runs after the index list is read but before any schema change.
        RequiresFieldmapChangeRight()

        'Zunächst mal den Primary-Key löschen:
        If bIsKey Then
            _DeletePrimaryKey(oAlterTableTransaction, strTable)
        End If

        For Each kvpIndex As KeyValuePair(Of String, ArrayList) In oIndexList
            _DropIndex(oAlterTableTransaction, strTableID, kvpIndex.Key)
        Next

        'if the field was marked as NOTNULL we need to fix the values
        GetSQLFieldTypeExtension(strTable, strField, strFieldID, lNewType, strNULLorNOTNULL, strDEFAULT)

        strSQL = "ALTER TABLE " & strTable & " ALTER COLUMN " & strField & " " & GetSQLFieldType(lNewType, bIsOwner, nSize) & " " & strNULLorNOTNULL
        If IsNotEmpty(strDEFAULT) Then
            ' When a default exists, one batch runs three steps. It first fills NULLs with the
            ' default value, with the 9 characters of " DEFAULT " stripped. It then alters the
            ' column to NOT NULL and adds DF_<field>_Auto. For example, " DEFAULT '' " yields
            ' "UPDATE T SET F = '' WHERE F IS NULL" first.
            strSQL = "UPDATE " & strTable & " SET " & strField & " = " & strDEFAULT.Substring(" DEFAULT ".Length) & " WHERE " & strField & " IS NULL" & vbCrLf &
                     strSQL & vbCrLf &
                     "ALTER TABLE " & strTable & " ADD CONSTRAINT DF_" & strField & "_Auto " & strDEFAULT & " FOR " & strField

        End If
        ' The returned clError is inspected here instead of stopping the method.
        Dim oRingError As clError = ExecLayer.Execute(strSQL, False, -1, True)
        If oRingError.IsError Then
            'Mögliche Ursache: die Spalte hat einen UNIQUE CONSTRAINT:
            Dim bNoProblemsWithConstraints As Boolean = True
            ' Drops every constraint listed for the field, but the first failed drop stops the
            ' loop and skips the retry.
            For Each strConstraint As String In GetConstraintsFromField(strFieldID)
                If ExecLayer.Execute("ALTER TABLE " & strTable & " DROP CONSTRAINT " & strConstraint, False, -1, True).IsError Then
                    bNoProblemsWithConstraints = False
                    Exit For
                End If
            Next
            'Nach Constraints löschen noch mal versuchen:
            If bNoProblemsWithConstraints Then
                oRingError = ExecLayer.Execute(strSQL, False, -1, True)

            End If
        End If
        ' On this path the method returns before the primary key and indexes dropped above are
        ' recreated.
        If oRingError.IsError Then
            MsgBox(_TF("Der Datentyp des Datenbank-Feldes '{0}' ({1}) kann nicht geändert werden: {2}",
                       strField, strFieldID, oRingError.Description),
                   MsgBoxStyle.Critical)
            Exit Sub
        End If

        If bIsKey Then
            Try
                ' Re-adds the key on the column alone. If that fails, the key is spread over the
                ' column plus Key2 and the owner field, or the column plus the owner field. A
                ' table without an owner field gets no key and no error here.
                _AddPrimaryKey(oAlterTableTransaction, strTable, {strField})

            Catch ex1 As Exception
                'wenn dies mißlang, versuchen wir den Key auf mehrere  Felder zu
                'verteilen:
                Try

                    Dim oTable As TableMap.Entry = mdGlobals.FieldMap(strFieldID).Table
                    If oTable.OwnerField IsNot Nothing Then
                        If oTable.Key2Field IsNot Nothing AndAlso IsNotEmpty(oTable.Key2Field.RealFieldName) Then
                            _AddPrimaryKey(oAlterTableTransaction, strTable, {strField, oTable.Key2Field.RealFieldName, oTable.OwnerField.RealFieldName})

                        Else
                            _AddPrimaryKey(oAlterTableTransaction, strTable, {strField, oTable.OwnerField.RealFieldName})

                        End If
                    End If

                Catch ex2 As Exception
                    'wenn hiernach noch nicht: Willkür:
                    Try
                        ' The last attempt pairs the column with its first three characters plus
                        ' "OWNER", for example "KUNNR" and "KUNOWNER". If this also fails, the
                        ' first error, ex1, is the one shown.
                        _AddPrimaryKey(oAlterTableTransaction, strTable, {strField, strField.Substring(0, 3) & "OWNER"})
                    Catch ex As Exception
                        ShowError(ex1, _TF("Fehler beim erstellen des PrimaryKey für die Tabelle {0}", strTable), True)
                    End Try

                End Try
            End Try
        End If

        'ALTE Feldindizien wieder aktivieren
        For Each kvpIndex As KeyValuePair(Of String, ArrayList) In oIndexList
            ' Each saved index is recreated from its field-ID list through _AddIndex, so it gets a
            ' new IX_ name instead of the one it had before.
            _AddIndex(oAlterTableTransaction, strTableID, kvpIndex.Value, True)
        Next
    End Sub

    ''' <summary>
    ''' Returns the nullability and default clauses through the ByRef parameters. Booleans and IDs
    ''' ending "900" get NOT NULL and a default built by GetSQLPart, "999" gets NOT NULL with
    ''' default '', and "000" gets NOT NULL with no default. Everything else stays NULL. The boolean
    ''' check comes first, so a boolean key field also gets a default.
    ''' </summary>
    Private Sub GetSQLFieldTypeExtension(strTable As String, strField As String, strFieldID As String, lType As enFieldType, ByRef strReturnNULL As String, ByRef strReturnDefault As String)
        strReturnNULL = " NULL "
        strReturnDefault = ""

        'Diese Annahme funktioniert nur, wenn das Datenbankfeld in mimevel richtig konfiguriert ist.
        If lType = enFieldType.enBool OrElse Right(strFieldID, 3) = "900" Then
            strReturnNULL = " NOT NULL"
            strReturnDefault = " DEFAULT " & GetSQLPart(strFieldID, False, True, mdPublicEnums.enClause_Operator.Clause_NotEqual, 3)
        ElseIf Right(strFieldID, 3) = "999" Then
            strReturnNULL = " NOT NULL"
            strReturnDefault = " DEFAULT '' "
        ElseIf Right(strFieldID, 3) = "000" Then
            strReturnNULL = " NOT NULL"
        End If
    End Sub

    Public Sub RunSpeedTest()
        Dim oSpeedTest As New clSpeedTest(Me)
        ' The speed test runs on this engine's ExecLayer, so it uses the same connection layer.
        oSpeedTest.ExecLayer = Me.ExecLayer
        oSpeedTest.RunTest()
    End Sub

    ''' <summary>
    ''' Formats DBLayer.SQL_TYPES_OF_TABLE with the SQL table name, or with strTableID itself when
    ''' bUsesFieldIDs is False. The result is True only when the trimmed result is "U", SQL Server's
    ''' type code for a user table, compared case-insensitively.
    ''' </summary>
    Public Function GetIfTypeIsTable(ByVal strTableID As String, Optional ByVal bUsesFieldIDs As Boolean = True) As Boolean
        Dim strSQL As String
        Dim strTable As String = If(bUsesFieldIDs, TableMap(strTableID).SQLTableName, strTableID)

        'für MSSQLServer
        strSQL = String.Format(DBLayer.SQL_TYPES_OF_TABLE, strTable)

        Return GetStrFromQuery(strSQL, False, Nothing).Trim() = "U"

    End Function
End Class
End Namespace
