Imports System.Text

Partial Public Class clExecLayer

    ''' <summary>
    ''' Verwaltung auf dem Server der Verbindung: Datenbanken anlegen, prüfen und löschen, Indizes
    ''' und Tabellendefinitionen, für PostgreSQL und SQL Server.
    ''' </summary>
    Public Class clDBFunctions
        Implements IDisposable

        Public Enum enDeleteStyle
            ''' <summary> Die Datenbank wird gelöscht. </summary>
            enDropDatabase
            ''' <summary> Nur die Tabellen der verbundenen Datenbank werden gelöscht. </summary>
            enDropTable
        End Enum

        Private ReadOnly moExecLayer As clExecLayer

        Public Sub New(ByVal oExecLayer As clExecLayer)
            moExecLayer = oExecLayer
        End Sub

        Private ReadOnly Property IsPostgres As Boolean
            Get
                Return TypeOf moExecLayer.Connection Is Npgsql.NpgsqlConnection
            End Get
        End Property

        Private Function QuoteName(ByVal strName As String) As String
            If IsPostgres Then Return """" & strName.Replace("""", """""") & """"
            Return "[" & strName.Replace("]", "]]") & "]"
        End Function

        Public Function ExecuteScalar(ByVal strSQL As String) As Object
            Return moExecLayer.ExecuteScalar(strSQL, Nothing, -1, True)
        End Function

        ''' <summary> Gibt es die Datenbank? Mit bThrowErrors werden Fehler der Abfrage geworfen, sonst gilt sie als fehlend.
        ''' </summary>
        Public Function ExistsDatabase(ByVal strName As String, Optional ByVal bThrowErrors As Boolean = True) As Boolean
            ' The query is already in the server's dialect and runs on any database of the server,
            ' also one without the T-SQL conversion functions: it is sent unconverted.
            Try
                Return moExecLayer.ExecuteScalarThrowingErrorsNoReplace(mdGlobals.DBLayer.GetExistsDatabaseQuery(strName)) IsNot Nothing
            Catch ex As Exception When Not bThrowErrors
                Return False
            End Try
        End Function

        Public Sub CreateDatabase(ByVal strName As String)
            moExecLayer.Execute("CREATE DATABASE " & QuoteName(strName), True, -1, False)
        End Sub

        ''' <summary>
        ''' Löscht die Datenbank; offene Verbindungen anderer werden dafür getrennt. Mit enDropTable
        ''' werden nur die Tabellen der verbundenen Datenbank gelöscht.
        ''' </summary>
        Public Sub DeleteDatabase(ByVal strName As String, Optional ByVal eStyle As enDeleteStyle = enDeleteStyle.enDropDatabase)
            If eStyle = enDeleteStyle.enDropTable Then
                Dim dt = moExecLayer.ExecuteDataTable("SELECT table_schema, table_name FROM information_schema.tables WHERE table_type = 'BASE TABLE' AND table_schema NOT IN ('pg_catalog', 'information_schema', 'sys')", Nothing, Nothing, True, -1, True)
                For Each row As DataRow In dt.Rows
                    moExecLayer.Execute("DROP TABLE " & QuoteName(MakeText(row(0))) & "." & QuoteName(MakeText(row(1))) & If(IsPostgres, " CASCADE", ""), True, -1, False)
                Next
                Return
            End If
            If Not ExistsDatabase(strName) Then Return
            If IsPostgres Then
                moExecLayer.ExecuteScalarThrowingErrorsNoReplace("SELECT count(pg_terminate_backend(pid)) FROM pg_stat_activity WHERE datname = @db AND pid <> pg_backend_pid()",
                                                                 {mdGlobals.DBLayer.NewParameter("db", strName)})
                moExecLayer.Execute("DROP DATABASE " & QuoteName(strName), True, -1, False)
            Else
                moExecLayer.Execute("ALTER DATABASE " & QuoteName(strName) & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE", True, -1, False)
                moExecLayer.Execute("DROP DATABASE " & QuoteName(strName), True, -1, False)
            End If
        End Sub

        Public Function EnumerateDatabases() As String()
            Dim strSQL = If(IsPostgres, "SELECT datname FROM pg_database WHERE datistemplate = false ORDER BY datname", "SELECT name FROM sys.databases ORDER BY name")
            ' Runs on any database of the server, also one without the T-SQL conversion functions: sent unconverted.
            Dim dt As New DataTable
            Using oReader = moExecLayer.PrepareCommand(strSQL, Nothing, -1, False).ExecuteReader()
                dt.Load(oReader)
            End Using
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) MakeText(r(0))).ToArray
        End Function

        Public Function EnumerateIndizes() As List(Of String)
            Dim strSQL = If(IsPostgres, "SELECT indexname FROM pg_indexes WHERE schemaname NOT IN ('pg_catalog', 'information_schema')", "SELECT name FROM sys.indexes WHERE name IS NOT NULL")
            Return moExecLayer.ExecuteDataTable(strSQL, Nothing, Nothing, True, -1, True).Rows.Cast(Of DataRow).Select(Function(r) MakeText(r(0))).ToList
        End Function

        ''' <summary>
        ''' Stellt eine abweichende Collation der Datenbank auf die Standard-Collation um, soweit die
        ''' Datenbankschicht dafür eine Anweisung hat.
        ''' </summary>
        Public Sub CheckAndTryFixDataBaseCollation(ByVal strDatabase As String)
            Const cstrStandardCollation As String = "Latin1_General_CI_AS"
            If IsPostgres OrElse IsEmpty(mdGlobals.DBLayer.SQL_SELECT_DATABASE_COLLATION) OrElse IsEmpty(mdGlobals.DBLayer.SQL_ALTER_DATABASE_COLLATION) Then Return
            Dim strCollation = MakeText(moExecLayer.ExecuteScalar(String.Format(mdGlobals.DBLayer.SQL_SELECT_DATABASE_COLLATION, strDatabase)))
            If IsEmpty(strCollation) OrElse strCollation = cstrStandardCollation Then Return
            moExecLayer.Execute(String.Format(mdGlobals.DBLayer.SQL_ALTER_DATABASE_COLLATION, strDatabase, cstrStandardCollation), False, -1, False)
        End Sub

        ''' <summary>
        ''' CREATE TABLE-Anweisung einer Tabelle aus dem Schema der Datenbank; mit bAddComments steht
        ''' hinter jeder Spalte ihr Name aus der Feldliste. lstColumns beschränkt die Spalten.
        ''' </summary>
        Public Function GetCreateTableStatement(ByVal strTableName As String, ByVal bAddComments As Boolean, ByVal lstColumns As IEnumerable(Of String)) As String
            Dim dt = moExecLayer.ExecuteDataTable("SELECT column_name, data_type, character_maximum_length, is_nullable FROM information_schema.columns WHERE lower(table_name) = lower(@table) ORDER BY ordinal_position",
                                                  {mdGlobals.DBLayer.NewParameter("table", strTableName)}, Nothing, True, -1, True)
            Dim lstLines As New List(Of String)
            For Each row As DataRow In dt.Rows
                Dim strColumn = MakeText(row(0))
                If lstColumns IsNot Nothing AndAlso Not lstColumns.Contains(strColumn, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim strLine = "  " & strColumn & " " & MakeText(row(1)) & If(IsDBNull(row(2)), "", "(" & If(MakeInt(row(2)) = -1, "max", MakeText(row(2))) & ")") &
                              If(MakeText(row(3)) = "NO", " NOT NULL", "")
                If bAddComments Then
                    Dim strFieldID = mdGlobals.FieldMap.FieldIDbyRealName(strColumn)
                    If IsNotEmpty(strFieldID) Then strLine &= " -- " & mdGlobals.FieldMap.FriendlyName(strFieldID)
                End If
                lstLines.Add(strLine)
            Next
            Dim sb As New StringBuilder
            sb.AppendLine("CREATE TABLE " & strTableName & " (")
            For i = 0 To lstLines.Count - 1
                Dim strLine = lstLines(i)
                Dim nComment = strLine.IndexOf(" -- ")
                Dim strComma = If(i < lstLines.Count - 1, ",", "")
                sb.AppendLine(If(nComment < 0, strLine & strComma, strLine.Insert(nComment, strComma)))
            Next
            sb.Append(")")
            Return sb.ToString
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            moExecLayer.Dispose()
        End Sub

        ''' <summary>
        ''' Beschreibung eines Index: Spalten für Gleichheits- und Bereichsvergleiche sowie
        ''' mitgeführte Spalten (INCLUDE). Die ...String-Eigenschaften liefern sie kommagetrennt.
        ''' </summary>
        Public Class clIndex
            Public Property Name As String
            Public Property Table As String
            Public ReadOnly FieldsEquality As New List(Of String)
            Public ReadOnly FieldsInequality As New List(Of String)
            Public ReadOnly Include As New List(Of String)

            Public ReadOnly Property FieldsEqualityString As String
                Get
                    Return String.Join(", ", FieldsEquality)
                End Get
            End Property

            Public ReadOnly Property FieldsInequalityString As String
                Get
                    Return String.Join(", ", FieldsInequality)
                End Get
            End Property

            Public ReadOnly Property FieldsIncludeString As String
                Get
                    Return String.Join(", ", Include)
                End Get
            End Property
        End Class
    End Class

End Class
