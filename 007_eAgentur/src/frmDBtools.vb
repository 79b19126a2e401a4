''' <summary>
''' Datenbank-Optimierer: aktualisiert die Statistiken und baut die Indizes der Tabellen neu auf
''' (PostgreSQL VACUUM ANALYZE und REINDEX, SQL Server sp_updatestats und ALTER INDEX ... REBUILD),
''' und prüft die Datenbank mit den Patches wie beim Start.
''' </summary>
Public Class frmDBtools

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, True)
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Datenbank-Optimierung", Nothing)
        Initialized = True
    End Sub

    Private Sub Log(strLine As String)
        txtLog.AppendText(Now.ToString("T") & "  " & strLine & vbNewLine)
        Application.DoEvents()
    End Sub

    Private Sub btnOptimize_Click(sender As Object, e As EventArgs) Handles btnOptimize.Click
        Dim oExec = DataBlock.ExecLayer
        Cursor = Cursors.WaitCursor
        Try
            Log(_T("Statistiken werden aktualisiert", Nothing))
            If DBLayer.Postgres Then
                oExec.Execute(clDBLayer.cstrNoReplace & "VACUUM ANALYZE", True, 0)
            Else
                oExec.Execute("EXEC sp_updatestats", True, 0)
            End If
            For Each oTable In TableMap.Values.ToList
                ' Eine Tabelle, die es in dieser Datenbank nicht gibt, wird übergangen.
                If oExec.Execute(If(DBLayer.Postgres, clDBLayer.cstrNoReplace & "REINDEX TABLE " & oTable.SQLTableName, "ALTER INDEX ALL ON " & oTable.SQLTableName & " REBUILD"), False, 0).IsOk Then
                    Log(_TF("Indizes von {0} neu aufgebaut", oTable.SQLTableName))
                End If
            Next
            Log(_T("Optimierung abgeschlossen", Nothing))
        Catch ex As Exception
            Log(ex.Message)
            ShowError(ex, _T("Die Optimierung der Datenbank ist fehlgeschlagen.", Nothing), True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnCheckDB_Click(sender As Object, e As EventArgs) Handles btnCheckDB.Click
        Cursor = Cursors.WaitCursor
        Try
            Log(_T("Datenbank wird geprüft", Nothing))
            Log(If(clDBPatches.CheckDB(DataBlock.GetDataEngine), _T("Prüfung ohne Fehler abgeschlossen", Nothing), _T("Bei der Prüfung sind Fehler aufgetreten", Nothing)))
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
