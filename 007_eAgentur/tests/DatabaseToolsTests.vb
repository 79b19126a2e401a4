Imports Npgsql

Public Class DatabaseToolsTests
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>
    ''' The database that TestDatabase created new (Init with CheckDB on an empty database) is opened
    ''' again with the schema check that Boot runs on a changed database, and every table of the field map stands in it.
    ''' </summary>
    <Fact>
    Public Sub NewDatabaseIsReopenedWithEveryTableOfTheFieldMap()
        Dim oReopened = clSystemBoot.OpenDatabase(True)
        Assert.NotNull(oReopened)
        Dim lstTables = oReopened.ExecLayer.ExecuteDataTable("SELECT lower(table_name) FROM information_schema.tables WHERE table_catalog = @db",
                                                             {New NpgsqlParameter("db", TestDatabase.DatabaseName)}).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
        Assert.Empty(TableMap.Values.Except({mdFieldmap.DummyTable()}).Select(Function(t) t.SQLTableName.ToLower()).Where(Function(t) Not lstTables.Contains(t)))
    End Sub

    ''' <summary>An address written through clRowData is read back with its values.</summary>
    <Fact>
    Public Sub RecordIsWrittenAndReadBack()
        Dim oRow = moDataBlock.GetNewRowWithAutocounter(xtbl.AD.Table, Nothing)
        oRow.SetFieldData("B0870", "Muster & Söhne 'GmbH'", False)
        oRow.Save(moDataBlock, Nothing, Nothing)

        Dim oRead = moDataBlock.QueryRow(oRow.Identifier)
        Assert.Equal(clRowData.enRowStatus.enReady, oRead.Status)
        Assert.Equal("Muster & Söhne 'GmbH'", oRead.FieldData("B0870").ValueString)
    End Sub

    ''' <summary>A backup of the currencies, as frmBackupDB writes and restores it, brings a deleted row back.</summary>
    <Fact>
    Public Sub BackupIsRestored()
        Dim strFile = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & "_backup.zip")
        File.Delete(strFile)
        Using oProgress As New clProgressCallback(1)
            Dim oParts = clBackupRestore.CreateBackupList(moDataBlock, oProgress, True)
            For Each oPart In oParts
                oPart.Checked = oPart.TableID = "64"
            Next
            clBackupRestore.Backup(moDataBlock, "Test", clBackupRestore.enBackupType.enEncrypted, strFile, oParts, False, "secret", oProgress)
        End Using
        Dim strTable = xtbl.CU.Table.SQLTableName
        Dim nCount = CLng(moDataBlock.ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM " & strTable))
        moDataBlock.ExecLayer.ExecuteWithParameters("DELETE FROM " & strTable & " WHERE CU_CurrencyName = @name", {New NpgsqlParameter("name", "GBP")}, True)

        Dim oRestore = clBackupRestore.GetBackupInfoFromFile(strFile)
        oRestore.Password = "secret"
        Assert.Equal(nCount, clBackupRestore.RestoreBackup(moDataBlock.ExecLayer, Nothing, oRestore, Nothing))
        Assert.Equal(1L, CLng(moDataBlock.ExecLayer.ExecuteScalar("SELECT COUNT(*) FROM " & strTable & " WHERE CU_CurrencyName = @name", {New NpgsqlParameter("name", "GBP")})))
    End Sub
End Class
