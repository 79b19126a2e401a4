' Checks the SQL execution layer directly: parameter passing, transaction rollback, how a failing
' statement is reported, and the rewriting of T-SQL syntax before PostgreSQL runs it. Each test
' creates the scratch table it needs if absent.
Imports Npgsql

Public Class ExecLayerTests
    Private ReadOnly moExec As clExecLayer = TestDatabase.Open().GetDataEngine().ExecLayer

    <Fact>
    Public Sub ParameterisedStatementWritesWhatItIsGiven()
        moExec.Execute("CREATE TABLE IF NOT EXISTS test_exec (id INT, name VARCHAR(50))", True)
        ' Emptying the table lets id 7 match only the row inserted below on every run.
        moExec.Execute("DELETE FROM test_exec", True)
        ' The apostrophe in the value would end a literal in plain SQL text; as a parameter it is
        ' stored unchanged.
        Dim oResult = moExec.ExecuteWithParameters("INSERT INTO test_exec (id, name) VALUES (@id, @name)",
                                                   {New NpgsqlParameter("id", 7), New NpgsqlParameter("name", "O'Neil")})
        Assert.True(oResult.IsOk)
        Assert.Equal("O'Neil", moExec.ExecuteScalar("SELECT name FROM test_exec WHERE id = @id", {New NpgsqlParameter("id", 7)}))
    End Sub

    <Fact>
    Public Sub TransactionRolledBackLeavesNothing()
        moExec.Execute("CREATE TABLE IF NOT EXISTS test_trans (id INT)", True)
        moExec.BeginTrans()
        moExec.Execute("INSERT INTO test_trans (id) VALUES (1)", True)
        moExec.RollbackTrans()
        Assert.Equal(0L, CLng(moExec.ExecuteScalar("SELECT COUNT(*) FROM test_trans")))
    End Sub

    <Fact>
    Public Sub FailingStatementIsReportedOrThrown()
        ' Execute reports the error in its result, while the ...ThrowingErrors variant throws.
        Assert.True(moExec.Execute("SELECT * FROM no_such_table").IsError)
        Assert.ThrowsAny(Of Exception)(Sub() moExec.ExecuteScalarThrowingErrors("SELECT * FROM no_such_table"))
    End Sub

    <Fact>
    Public Sub TSqlIsConvertedBeforeItRuns()
        ' TOP, IsNull, N'' literals, WITH (NOLOCK), GetDate and + for strings are all T-SQL, so
        ' "xy" comes back only if each is rewritten before execution.
        Assert.Equal("xy", moExec.ExecuteScalar("SELECT TOP 1 IsNull(NULL, N'x') + 'y' FROM config_fl_fieldmap WITH (NOLOCK) WHERE GetDate() > '2000-01-01'"))
    End Sub
End Class
