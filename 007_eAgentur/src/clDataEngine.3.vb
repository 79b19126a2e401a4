' Database maintenance and permission helpers for the data engine. FillMissingAddressField fills
' empty address columns in batches, and CheckDefaults gives a false or 0 default to non-nullable
' boolean columns on SQL Server or Postgres. Both rely on the RequiresDatabaseChangeRight
' overloads, which throw a localized exception when RightsManager denies 'DatabaseChanges' for a
' table. The row-based overload still lets users change records that point to themselves. Option
' Compare Text makes every = and <> string comparison here case-insensitive, including the user id
' checks.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports eAgentur.Descriptions
Imports eAgentur.xtbl
Imports mdTools
Imports RB = eAgentur.mdLanguages.RequestBoolean
Imports RI = eAgentur.mdLanguages.RequestInteger
Imports RS = eAgentur.mdLanguages.RequestString
Imports mimevel

Partial Public Class clDataEngine
    Implements IDisposable

    ''' <summary>
    ''' Counts rows whose mapped address column is null or empty, then repeatedly updates up to 100
    ''' of them and sets AD_Changed = 1. The loop stops when a batch updates nothing, on the first
    ''' error, or after 5000 passes, which caps the work at 500,000 rows.
    ''' </summary>
    Private Sub FillMissingAddressField(oProgress As clProgressCallback, strFriendlyName As String, strAddressFieldId As String, strAddressTemplateName As String, Optional strFilter As String = Nothing)
        Dim strAddressFieldName As String = FieldMap(strAddressFieldId).RealFieldName
        ' This count ignores strFilter, so it can be higher than the number of rows the filtered
        ' updates reach, and the progress total may never be reached.
        Dim nMissingAddressFields As Integer = MakeInt(ExecLayer.ExecuteScalar("SELECT count(*) FROM Agentur_AD_Adressen WHERE IsNull(" & strAddressFieldName & ", '') = ''", Nothing, -1, True))

        TraceInfo("CheckDB nMissingAddressFields=" & nMissingAddressFields)
        If nMissingAddressFields > 0 Then
            oProgress.SetProgress(60, _TF("Ergänze fehlende {0}", strFriendlyName))

            Dim nProgressBound As Integer = 0
            Dim nProgress As Integer = 0
            ' Runs before the Try, so a missing right propagates to the caller before any row is
            ' touched.
            RequiresDatabaseChangeRight("B0", "die Adresstabelle (B0) zu aktualisieren")
            Do
                Try
                    Dim nUpdatedRows As Integer = 0
                    ' Rows whose template result is itself empty are excluded. Without that test
                    ' they would stay empty, be chosen again in every batch, and keep the loop
                    ' busy until the 5000-pass cap. Single quotes in the template name are
                    ' doubled, so O'Neil becomes 'O''Neil'. strFilter is appended as raw SQL after
                    ' AND.
                    ExecLayer.Execute("UPDATE TOP (100) Agentur_AD_Adressen SET AD_Changed = 1, " & strAddressFieldName & " = dbo.GetAdressePR('" & Replace(strAddressTemplateName, "'", "''") & "', AD_ID, -1, -1, NULL, NULL) WHERE IsNull(" & strAddressFieldName & ", '') = '' " & If(strFilter Is Nothing, "", "AND " & strFilter) & " AND dbo.GetAdressePR('" & Replace(strAddressTemplateName, "'", "''") & "', AD_ID, -1, -1, NULL, NULL) !=''", True, nUpdatedRows, True)
                    If nUpdatedRows = 0 Then
                        Exit Do
                    End If
                    ' Pairs the progress counter, advanced by this batch's row count, with the
                    ' initial count. After three full batches of a 1,250-row job this shows
                    ' (300/1,250).
                    StartupProgress.SubMessage = $"({Inc(nProgress, nUpdatedRows):N0}/{nMissingAddressFields:N0})"
                Catch ex As Exception
                    ' Batches that already ran stay committed. Only the remaining rows are left
                    ' empty.
                    ShowError(ex, _TF("Fehler beim aktualisieren der {0}", strFriendlyName), True)
                    Exit Do
                End Try
            Loop While Inc(nProgressBound) < 5000
        End If
    End Sub

    ''' <summary>
    ''' Statements are gathered while the reader is open and executed only after it has been
    ''' disposed.
    ''' </summary>
    Private Sub CheckDefaults()
        Dim result As New List(Of String)
        Try
            If DBLayer.SQLServer Then

                ' Finds non-nullable bit columns without a default in dbo base tables of the
                ' configured database, so views are skipped. Quotes in the database name are
                ' doubled.
                Dim sql As String = $"SELECT col.TABLE_SCHEMA, col.TABLE_NAME , col.COLUMN_NAME
FROM
INFORMATION_SCHEMA.COLUMNS col
INNER Join INFORMATION_SCHEMA.TABLES tbl On col.TABLE_CATALOG = tbl.TABLE_CATALOG And col.TABLE_SCHEMA = tbl.TABLE_SCHEMA And col.TABLE_NAME = tbl.TABLE_NAME
WHERE
col.TABLE_SCHEMA = 'dbo'
AND col.TABLE_CATALOG = '{Replace(Settings.Database, "'", "''")}'
And col.DATA_TYPE = 'bit'
AND col.IS_NULLABLE = 'NO'
And IsNull(col.COLUMN_DEFAULT, '') = ''
AND tbl.TABLE_TYPE = 'BASE TABLE';"
                Using drRes As DbDataReader = ExecLayer.ExecuteDataReader(sql, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
                    Do While drRes.Read
                        ' The row (dbo, T, Flag) yields ALTER TABLE [dbo].[T] ADD  DEFAULT ((0))
                        ' FOR [Flag];
                        result.Add("ALTER TABLE [" & drRes.GetString(0) & "].[" & drRes.GetString(1) & "] ADD  DEFAULT ((0)) FOR [" & drRes.GetString(2) & "];")
                    Loop
                End Using
                For Each s As String In result
                    ExecLayer.Execute(s, True, -1, True)
                Next
            ElseIf DBLayer.Postgres Then

                ' Postgres equivalent: lower-case catalog views, the public schema and the boolean
                ' type.
                Dim sql As String = $"SELECT col.table_schema, col.table_name, col.column_name
FROM
information_schema.columns col
INNER Join information_schema.tables tbl On col.table_catalog = tbl.table_catalog And col.table_schema = tbl.table_schema And col.table_name = tbl.table_name
WHERE
col.table_schema = 'public'
AND col.table_catalog = '{Replace(Settings.Database, "'", "''")}'
And col.data_type = 'boolean'
AND col.is_nullable = 'NO'
And coalesce(col.column_default, '') = ''
AND tbl.table_type = 'BASE TABLE';"
                Using drRes As DbDataReader = ExecLayer.ExecuteDataReader(sql, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
                    Do While drRes.Read
                        ' Identifiers are written unquoted, unlike the bracketed SQL Server form.
                        result.Add("alter table " & drRes.GetString(0) & "." & drRes.GetString(1) & " alter column " & drRes.GetString(2) & " set default false;")
                    Loop
                End Using
                For Each s As String In result
                    ExecLayer.Execute(s, True, -1, True)
                Next
            End If
        Catch ex As Exception
            ' If statements were collected, they are written as UTF-16 text to a temporary file
            ' and opened through the shell. When the temporary directory is missing, they are
            ' shown as a hint instead, and they are logged in either case. Statements that ran
            ' before the failure remain applied. A failure before anything was collected only
            ' shows the error.
            If result.Count > 0 Then
                Dim strSQL As String = String.Join(vbNewLine, result.ToArray())
                Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(strSQL)
                Dim oFile As clFileName = GetTemporaryFileName("txt", True, "", "")
                Dim strMessage As String = _T("", Nothing)
                If IO.Directory.Exists(oFile.Path) Then
                    WriteBinaryFile(oFile.BuildUp, bytes)
                    ShellExecute("OPEN", oFile.BuildUp(), Nothing)
                Else
                    ShowHint(strMessage & vbNewLine & String.Join(vbNewLine, {strSQL}))
                End If
                LogError("clDataEngine:CheckDefaults", strMessage, strSQL)
            Else
                ShowError(ex, ex.Message, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a RightsManager or when the right is granted. Otherwise it returns
    ''' silently for a few self-edits and throws for everything else. Those self-edits are: table 98
    ''' when the key is the logged-on user; table 9I rows owned by the user; table 7M rows that
    ''' point to the user's own US record.
    ''' </summary>
    Friend Shared Sub RequiresDatabaseChangeRight(oDataBlock As clDataBlock, oRi As clRowIdentifier, strAktionsbeschreibung As String)
        If RightsManager IsNot Nothing Then
            If Not RightsManager.CheckRight("DatabaseChanges", oRi.TableID) Then
                Dim oRD As clRowData = TryCast(oRi, clRowData)
                If oRD IsNot Nothing Then
                    If oRD.TableID = "98" Then
                        If oRD.Key = User.LogonUserID Then
                            Return
                        End If
                    ElseIf oRD.TableID = "9I" Then
                        ' A new 9I row passes only if its 9I698 field is present and equals the
                        ' logged-on user.
                        If oRD.Status = clRowData.enRowStatus.enPreparedForAdding Then
                            ' ist hingefügt worden
                            If oRD.ContainsField("9I698") Then
                                If oRD.FieldData("9I698", Nothing).ValueString = User.LogonUserID Then
                                    Return
                                End If
                            End If
                        Else
                            ' ich selbst darf nur sich selbst ändern
                            Dim oSql As New clSQLQueryNew(xtbl.UP.Table, enSqlFlags.None)
                            oSql.Fields.Add("9I698")
                            oSql.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRD.Identifier))
                            ' Reads the stored 9I698 of the existing row from the database.
                            ' Setting the field in the pending change alone therefore cannot take
                            ' over someone else's row. If the change also sets 9I698, both values
                            ' must equal the user.
                            Dim strUP As String = oDataBlock.GetDataEngine().GetStrFromQuery(oSql, False, Nothing)
                            If oRD.ContainsField("9I698") Then
                                If oRD.FieldData("9I698", Nothing).ValueString = User.LogonUserID AndAlso strUP = User.LogonUserID Then
                                    Return
                                End If
                            Else
                                If strUP = User.LogonUserID Then
                                    Return
                                End If
                            End If
                        End If
                    ElseIf oRD.TableID = "7M" Then
                        ' A new 7M row passes only when all three reference fields are present.
                        ' They must name table 98, the user's key and the US table's default
                        ' owner.
                        If oRD.Status = clRowData.enRowStatus.enPreparedForAdding Then
                            ' ist hingefügt worden
                            If oRD.ContainsField("7M800") Then
                                If oRD.FieldData("7M800", Nothing).ValueString = "98" Then
                                    If oRD.ContainsField("7M801") Then
                                        If oRD.FieldData("7M801", Nothing).ValueString = User.LogonUserID Then
                                            If oRD.ContainsField("7M802") Then
                                                If oRD.FieldData("7M802", Nothing).ValueString = xtbl.US.Table.DefaultOwner() Then
                                                    Return
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' For an existing 7M row, the stored reference (7M801 key, 7M802
                            ' owner, 7M800 table) must equal the user's own US identifier.
                            Dim ri_self As New clRowIdentifier(User.LogonUserID, xtbl.US.Table)
                            Dim rd As clRowData = oDataBlock.QueryRow(oRD.Identifier, False)
                            Dim ri_rd As New clRowIdentifier(rd.FieldData("7M801", Nothing).ValueString, rd.FieldData("7M802", Nothing).ValueString, rd.FieldData("7M800", Nothing).ValueString)
                            If ri_self.Equals(ri_rd) Then
                                ' Any reference field included in the change must keep its stored
                                ' value. Pointing the row at another record therefore still
                                ' requires the right.
                                Dim sollUeberschreiben As Boolean = True
                                If oRD.ContainsField("7M800") Then
                                    If oRD.FieldData("7M800", Nothing).ValueString <> ri_rd.TableID Then
                                        sollUeberschreiben = False
                                    End If
                                End If
                                If oRD.ContainsField("7M801") Then
                                    If oRD.FieldData("7M801", Nothing).ValueString <> ri_rd.Key Then
                                        sollUeberschreiben = False
                                    End If
                                End If
                                If oRD.ContainsField("7M802") Then
                                    If oRD.FieldData("7M802", Nothing).ValueString <> ri_rd.Owner Then
                                        sollUeberschreiben = False
                                    End If
                                End If
                                If sollUeberschreiben Then
                                    Return
                                End If
                            End If
                        End If
                    End If
                End If
                ' _TF fills the description's {0} with the table id before it is placed in the
                ' message.
                Throw New clLocalizedException("Sie sind nicht berechtigt {0} (Fehlende Berechtigung 'DatabaseChanges')", _TF(strAktionsbeschreibung, oRi.TableID))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Table-level check with no self-edit exceptions, used for bulk updates such as the address
    ''' back-fill.
    ''' </summary>
    Friend Shared Sub RequiresDatabaseChangeRight(strTableID As String, strAktionsbeschreibung As String)
        If RightsManager IsNot Nothing Then
            If Not RightsManager.CheckRight("DatabaseChanges", strTableID) Then
                Throw New clLocalizedException("Sie sind nicht berechtigt {0} (Fehlende Berechtigung 'DatabaseChanges')", _TF(strAktionsbeschreibung, strTableID))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The default description becomes, for example, "Tabelle B0 zu aktualisieren".
    ''' </summary>
    Friend Shared Sub RequiresDatabaseChangeRight(strTableID As String)
        RequiresDatabaseChangeRight(strTableID, "Tabelle {0} zu aktualisieren")
    End Sub

    ''' <summary>
    ''' The fieldmap is checked under table id "00".
    ''' </summary>
    Friend Shared Sub RequiresFieldmapChangeRight()
        RequiresDatabaseChangeRight("00", "die Fieldmap-Tabelle zu aktualisieren")
    End Sub

    ''' <summary>
    ''' Acts only on timeout exceptions and ignores any other exception. A timeout is logged through
    ''' ExecLayer, then shown with the SQL text and the full exception text.
    ''' </summary>
    Friend Sub CheckAndShowTimeoutException(ex As Exception, strDescription As String, strSql As String)
        If IsTimeoutException(ex) Then
            ExecLayer.CheckAndLogTimeoutException(ex, strSql)
            ShowError(Nothing, "sql:" & strSql & vbNewLine & vbNewLine & ex.ToString(), _TF("Timeout bei {0}", strDescription), Nothing, Nothing)
        End If
    End Sub

End Class
