' Holds a series of one-off database upgrade steps, grouped by patch regions. Each step is a
' parameterless routine that opens its own data engine and data block, both tagged with the patch
' name, then reads rows or settings, rewrites field values and saves them. Several steps run their
' body only while a named global database setting is empty, and they write "1" to it afterwards
' whether or not the body ran, so a later call skips the work. The copy steps fill only empty
' target fields. When a target already holds a different value, they set a local flag and show a
' single hint after the data block is closed. The nested class pc carries one string that its
' constructor copies from another instance.
Partial Public Class clDBPatches
    Partial Friend NotInheritable Class pa

        ''' <summary>
        ''' Shared string-to-string delegate: it belongs to the type, so a single assigned value is
        ''' seen by every caller.
        ''' </summary>
        Public Shared gjy As System.Func(Of String, String)

#Region "Patch_1.30.0479"

        ''' <summary>
        ''' For every AF row, finds the MN row with the same key, or prepares a new one, and copies
        ''' the mapped AF fields into any MN field that is still empty.
        ''' </summary>
        Friend Sub gnl()
            ' Collects conflicts across all rows so that only one hint is shown, after the data
            ' block and engine are disposed.
            Dim blnShowHint As Boolean = False

            ' The Using blocks dispose the block and the engine even when a save throws.
            Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.30.0479")
                Using dat As New clDataBlock(DB, New clCache, "Patch_1.30.0479")

                    Dim sqlAF As New clSQLQueryNew(xtbl.AF.Table)
                    ' The query has no conditions, so every AF row is visited.
                    For Each rowAF As clRowData In DB.GetRowDataList(sqlAF.GetSQL)
                        Dim rowMn As clRowData = Nothing

                        ' The MN row is paired 1:1 with the AF row by reusing rowAF.Key against
                        ' the MN table.
                        Dim rowiD As New clRowIdentifier(rowAF.Key, xtbl.MN.Table)
                        ' QueryRow is only called for ids that exist; otherwise rowMn stays
                        ' Nothing and a new row is built below.
                        If DB.CheckIDExists(rowiD) Then rowMn = dat.QueryRow(rowiD, False)

                        If rowMn Is Nothing Then
                            ' The new row takes the same key, and its status marks it for adding,
                            ' so Save inserts it instead of updating it.
                            rowMn = New clRowData(New clRowIdentifier(rowAF.Key, xtbl.MN.Table))
                            rowMn.Status = clRowData.enRowStatus.enPreparedForAdding
                        End If

                        ' In each pair the Key is the MN target field and the Value is the AF
                        ' source field.
                        For Each pa As KeyValuePair(Of String, String) In mdFieldmap.DistributorAccountingFieldMapping
                            ' Pairs are skipped when the source code is unknown to the global
                            ' field map or absent from the fetched AF row, so FieldData is only
                            ' read for fields that exist.
                            If mdGlobals.FieldMap.ContainsKey(pa.Value) Then
                                If rowAF.ContainsField(pa.Value) Then

                                    ' Existing MN values are never overwritten. Example: MN empty
                                    ' and AF "abc" gives MN "abc"; MN "abc" and AF "abd" keeps
                                    ' "abc" and sets the hint flag; equal values change nothing.
                                    If rowMn.FieldData(pa.Key).Empty Then
                                        rowMn.SetFieldData(New clRowData.clFieldData(pa.Key, rowAF.FieldData(pa.Value).Value))
                                    ElseIf rowMn.FieldData(pa.Key).ValueString <> rowAF.FieldData(pa.Value).ValueString Then
                                        blnShowHint = True
                                    End If

                                End If
                            End If
                        Next

                        ' Runs for every AF row even when no field changed, which also stores the
                        ' rows prepared for adding above.
                        rowMn.Save(dat, , "Patch_1.30.0479")
                    Next
                End Using
            End Using

            ' The hint is shown once, after both Using blocks have closed.
            If blnShowHint Then mdTools.ShowHint(_T("Die Verteilervorbelegung aus der Verteiler- und Abrechnungsadresse konnte nicht auf einem oder mehreren Verteilern/Mandanten vorgenommen werden, da auf Ziel Feldern bereits abweichende Daten hinterlegt sind!"))


        End Sub

#End Region

#Region "Patch_1.30.0509"
        ''' <summary>
        ''' One-time step: for each PR row that references an AD row through 216B0, copies PR field
        ''' 21850 into AD field B0830 when B0830 is empty.
        ''' </summary>
        Friend Sub gnm()
            ' An empty setting means the step has not run yet.
            If Settings.LoadDBSetting("PR_FinanzamtMappedToAD_Finanzamt", String.Empty, True, clSettings.enSettingType.enGlobalSetting) = String.Empty Then

                Dim blnShowHint As Boolean = False

                Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.30.0509")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.30.0509")
                        Dim sqlPr As New clSQLQueryNew(xtbl.PR.Table)
                        For Each rowPR As clRowData In DB.GetRowDataList(sqlPr.GetSQL)
                            Dim rowAD As clRowData = Nothing

                            ' PR rows with no reference are skipped, and the referenced id must
                            ' exist before it is loaded.
                            If Not rowPR.FieldData("216B0").Empty Then
                                Dim rowiD As New clRowIdentifier(rowPR.FieldData("216B0").ValueString, xtbl.AD.Table)
                                If DB.CheckIDExists(rowiD) Then
                                    rowAD = dat.QueryRow(rowiD, False)

                                    If mdGlobals.FieldMap.ContainsKey("21850") Then
                                        If rowPR.ContainsField("21850") Then

                                            ' Same fill-only-empty rule as gnl, but the address is
                                            ' saved only when a value was actually written.
                                            If rowAD.FieldData("B0830").Empty Then
                                                rowAD.SetFieldData(New clRowData.clFieldData("B0830", rowPR.FieldData("21850").Value))
                                                rowAD.Save(dat, , "Patch1.30.0509")
                                            ElseIf rowAD.FieldData("B0830").ValueString <> rowPR.FieldData("21850").ValueString Then
                                                blnShowHint = True
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End Using
                End Using

                If blnShowHint Then mdTools.ShowHint(_T("Die bisherige Finanzamtszuordnung zum Mandanten konnte nicht in die Adresse des Finanzamts übernommen werden, da bei der Zuordnung bereits unterschiedliche Finanzämter am Adressdaten eingetragen sind!"))

            End If

            ' Written outside the If, so the step counts as done after any run, including one that
            ' ended with the conflict hint.
            Settings.SaveDBSetting("PR_FinanzamtMappedToAD_Finanzamt", "1", True, True, clSettings.enSettingType.enGlobalSetting, "Interner Status")
        End Sub

        'hierbei handelt es sich um einen vorzeitigen Hotfix. Die Migration des Patches findet in einem früheren Patch statt
        Friend Sub gnn()
            ' TOP 1 returns at most one row, so a single call deletes at most one matching lookup
            ' entry.
            Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.30.0510")
                Using dat As New clDataBlock(DB, New clCache, "Patch_1.30.0510")
                    Dim row As clRowData = DB.GetRowDataFromQuery("SELECT TOP 1 * FROM crm_LL_LookupListen WHERE LL_Group = 'PostenDatenQuelle' AND LL_Key = 'Saldo'")

                    ' When no entry matches, nothing happens.
                    If row IsNot Nothing Then row.Delete(dat)
                End Using
            End Using
        End Sub

#End Region

#Region "Patch_1.31.0514"

        ''' <summary>
        ''' One-time step that settles duplicate report names in two passes. Pass one deletes
        ''' duplicates that share name and 90003, keeping rows with a non-empty 90916. Pass two
        ''' renames the remaining same-name duplicates instead of deleting them.
        ''' </summary>
        Friend Sub gno()
            If Settings.LoadDBSetting("PackageManagement_RemovedDuplicateReports", String.Empty, True, clSettings.enSettingType.enGlobalSetting) = String.Empty Then
                Dim blnHintDPs As Boolean = False

                Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.31.0514")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.31.0514")
                        ' Names handled in pass one are recorded here so pass two can exclude them
                        ' with NOT IN.
                        Dim reportNamesSolved As New List(Of String)

                        ' Subquery of report names (90001) joined to the XX table, restricted to
                        ' 9W805 = "90" and a non-empty 90916; both passes use it as an IN list.
                        Dim sqlYs As New clSQLQueryNew(xtbl.RE.Table)
                        sqlYs.Fields.Add("90001")
                        sqlYs.From.AddTable(xtbl.XX.Table, JOIN_TYPE.INNER_JOIN,
                                            New mdFieldmap.JoinMapEntry("90", "9W", "90000", "9W803", "90999", "9W804",
                                                                        "9W805", True, False, True, False, False, False))
                        sqlYs.Where.AddSimplePart("9W805", "90")
                        sqlYs.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90916"))

                        Dim sqlF As New clSQLQueryNew(xtbl.RE.Table)
                        sqlF.Fields.Add("90001")
                        sqlF.Fields.Add("90003")
                        ' OR filter: 90801 equals the query report type or is null. It is reused
                        ' in every query, so only these reports are counted, deleted or renamed.
                        Dim flt As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)

                        flt.AddSimplePart("90801", enReportType.enRT_Query)
                        flt.AddSimplePart("90801", Nothing, enClause_Operator.Clause_IS)

                        sqlF.Where.Parts.Add(flt)
                        sqlF.Where.AddSimpleInPart("90001", sqlYs)
                        sqlF.GroupBy.Add("90001")
                        sqlF.GroupBy.Add("90003")

                        ' HAVING is appended as text after the generated SQL, which works only if
                        ' GetSQL ends with the GROUP BY; the real column name comes from the field
                        ' map. Example: three rows named "A" with the same 90003 give a count of
                        ' 3, so "A" is returned.
                        Dim strBerichteMultiple As String = sqlF.GetSQL & " HAVING (COUNT(" & mdGlobals.FieldMap("90001").RealFieldName & ") >1)"
                        For Each row As DataRow In dat.GetDataEngine().GetDataTableFromQuery(strBerichteMultiple).Rows
                            ' Column 0 is 90001, the first field added to sqlF.
                            Dim reportName As String = MakeText(row.ItemArray(0))
                            reportNamesSolved.Add(reportName)

                            Dim sql As New clSQLQueryNew(xtbl.RE.Table)
                            ' The rows are selected by name and filter only, not by 90003, so rows
                            ' with this name and any 90003 value are considered.
                            sql.Where.AddSimplePart("90001", reportName)
                            sql.Where.Parts.Add(flt)

                            Dim reportsToDelete As New List(Of clRowData)
                            Dim reportToKeep As clRowData = Nothing
                            ' Rows with a non-empty 90916 are kept (the variable ends up holding
                            ' the last one), and only rows with an empty 90916 are queued for
                            ' deletion.
                            For Each repo As clRowData In sql.GetRowDataList(dat)
                                Dim f90916 As clRowData.clFieldData = repo.FieldData("90916")
                                If Not f90916.Empty Then
                                    reportToKeep = repo

                                Else
                                    reportsToDelete.Add(repo)
                                End If
                            Next


                            ' If no row has 90916 set, nothing is deleted for this name, but the
                            ' name is already in reportNamesSolved, so pass two skips it too.
                            If reportToKeep IsNot Nothing Then
                                'delete other reports
                                Try
                                    ' Deletions are queued in a bulk object and written in one
                                    ' Save. A failure is logged with its stack trace, the hint
                                    ' flag is set, and the loop moves on to the next name.
                                    Dim rxb As New clRowObjectsBulk
                                    For Each r As clRowData In reportsToDelete
                                        r.DeleteBulk(rxb)
                                    Next
                                    rxb.Save(dat, "Patch_1.31.0514", , True)
                                Catch ex As Exception
                                    mdLogger.LogError("clDBPatches.Patch_1.31.0514", "Doppelte Berichte mit dem Namen " & reportName & " konnte nicht gelöscht werden.", ex.StackTrace)
                                    blnHintDPs = True
                                End Try

                            End If
                        Next

                        'now the filtered list
                        Dim sqlAlle As New clSQLQueryNew(xtbl.RE.Table)
                        sqlAlle.Fields.Add("90001")

                        ' Excludes the names that pass one already handled.
                        sqlAlle.Where.Parts.Add(New clSQLQueryNew.clConditionNotIn("90001", reportNamesSolved))
                        sqlAlle.Where.Parts.Add(flt)
                        sqlAlle.Where.AddSimpleInPart("90001", sqlYs)
                        ' Grouping by name only catches names that repeat with differing 90003.
                        ' Example: "A" with 90003 values x and y gives a count of 2.
                        sqlAlle.GroupBy.Add("90001")

                        Dim strBerichteMultiple2 As String = sqlAlle.GetSQL & " HAVING (COUNT(" & mdGlobals.FieldMap("90001").RealFieldName & ") >1)"
                        For Each row As DataRow In dat.GetDataEngine().GetDataTableFromQuery(strBerichteMultiple2).Rows
                            Dim reportName As String = MakeText(row.ItemArray(0))

                            Dim sql As New clSQLQueryNew(xtbl.RE.Table)
                            sql.Where.AddSimplePart("90001", reportName)
                            sql.Where.Parts.Add(flt)

                            Dim reportsToDelete As New List(Of clRowData)
                            Dim reportToKeep As clRowData = Nothing
                            For Each repo As clRowData In sql.GetRowDataList(dat)
                                Dim f90916 As clRowData.clFieldData = repo.FieldData("90916")
                                If Not f90916.Empty Then
                                    reportToKeep = repo

                                Else
                                    reportsToDelete.Add(repo)
                                End If
                            Next

                            If reportToKeep IsNot Nothing Then
                                Dim rxb As New clRowObjectsBulk

                                Try
                                    For Each repo As clRowData In reportsToDelete 'these reports will get a special report name so that the user knows
                                        ' Rows are kept but renamed. Example: "Report" becomes
                                        ' "Report_marked_different_by_patch", and the row with
                                        ' 90916 keeps its name.
                                        repo.SetFieldData("90001", repo.FieldData("90001").ValueString & "_marked_different_by_patch")
                                        repo.SaveBulk(rxb)
                                    Next
                                Catch ex As Exception
                                    mdLogger.LogError("clDBPatches.Patch_1.31.0514", "Der Bericht mit dem Namen " & reportName & " konnte nicht unbenannt werden.", ex.StackTrace)
                                    blnHintDPs = True
                                End Try

                                rxb.Save(dat, "Patch_1.31.0514", , True)
                            End If

                        Next
                    End Using
                End Using

                ' One hint covers failures from either pass.
                If blnHintDPs Then mdTools.ShowHint(_T("In den Berichten gibt es doppelte Datenpunkte, weswegen Aktionen, Berichte und Buchungtypen nicht entfernt wurden und vermutlich auch nicht funktionieren werden."))
            End If

            ' Marks the step as done, so later calls skip both passes.
            Settings.SaveDBSetting("PackageManagement_RemovedDuplicateReports", "1", True, True, clSettings.enSettingType.enGlobalSetting, "Interner Status")
        End Sub

#End Region

#Region "Patch_1.31.0515"
        'performs public data download in order to fix a catch 22 problem
        Friend Sub gnp()
            Try
                Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.31.0515")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.31.0515")
                        ' Any exception is only logged, so the calling upgrade continues when the
                        ' download fails.
                        mdEService.DownloadPublicDataFromMimevelServer(dat, "08")
                    End Using

                End Using
            Catch ex As Exception
                LogException("Patch_1.31.0515", ex)
            End Try
        End Sub
#End Region

#Region "Patch_1.31.0516"

        ''' <summary>
        ''' For each GS row whose 2A6B0 link is empty, reuses an AD row that matches every mapped
        ''' issuer field plus B0904, or creates one from the GS data. It then stores that address
        ''' key in 2A6B0.
        ''' </summary>
        Friend Sub gnq()
            ' Used below as the B0904 value that a reusable address must carry.
            Dim strAutor As String = "Patch_1.28.0403"
            Dim blnShowHint As Boolean = False

            Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.31.0516")
                Using dat As New clDataBlock(DB, New clCache(), "Patch_1.31.0516")
                    Dim sqlVZ As New clSQLQueryNew(xtbl.GS.Table, enSqlFlags.None)
                    ' Only unlinked rows are processed, so linked rows are skipped when this runs
                    ' again.
                    sqlVZ.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("2A6B0"))

                    For Each rowVZ As clRowData In DB.GetRowDataList(sqlVZ.GetSQL)
                        ' The address query is rebuilt for each row because its conditions depend
                        ' on that row's values.
                        Dim sqlAD As New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
                        sqlAD.Where.AddSimplePart("B0904", strAutor)

                        For Each pa As KeyValuePair(Of String, String) In mdFieldmap.IssuerAddressFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(pa.Value) Then
                                If rowVZ.ContainsField(pa.Value) Then

                                    ' An empty source adds an empty-or-null condition, otherwise
                                    ' an equality. Example: street empty and city "X" requires an
                                    ' address with an empty street and city "X".
                                    If rowVZ.FieldData(pa.Value).Empty Then
                                        sqlAD.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(pa.Key))
                                    Else
                                        sqlAD.Where.AddSimplePart(New clRowData.clFieldData(pa.Key, rowVZ.FieldData(pa.Value).Value))
                                    End If
                                End If
                            End If
                        Next

                        ' The first matching address is reused, so GS rows with identical data end
                        ' up sharing one address.
                        Dim rowAD As clRowData = sqlAD.GetFirstRowData(dat)

                        If rowAD Is Nothing Then
                            rowAD = dat.GetNewRowWithAutocounter(xtbl.AD.Table)

                            ' Defaults are applied only to empty fields; the values 63 and
                            ' enCompany are set as given.
                            If rowAD.FieldData("B0892").Empty Then rowAD.SetFieldData("B0892", 63)
                            If rowAD.FieldData("B0891").Empty Then rowAD.SetFieldData("B0891", clAddress.enAddressType.enCompany)

                            For Each pa As KeyValuePair(Of String, String) In mdFieldmap.IssuerAddressFieldMapping
                                If mdGlobals.FieldMap.ContainsKey(pa.Value) Then
                                    If rowVZ.ContainsField(pa.Value) Then

                                        ' Mapped values fill only empty fields, and a differing
                                        ' existing value sets the hint flag.
                                        If rowAD.FieldData(pa.Key).Empty Then
                                            rowAD.SetFieldData(New clRowData.clFieldData(pa.Key, rowVZ.FieldData(pa.Value).Value))
                                        Else
                                            If rowAD.FieldData(pa.Key).ValueString <> rowVZ.FieldData(pa.Value).ValueString Then blnShowHint = True
                                        End If
                                    End If
                                End If
                            Next

                            ' The B0890 value is computed after mapping, so GetSuchname sees the
                            ' copied fields.
                            rowAD.SetFieldData("B0890", clAddress.GetSuchname(dat, rowAD))
                            rowAD.Save(dat, , "Patch_1.31.0516")
                        End If

                        ' The link is set and saved whether the address was found or created; a
                        ' found address is not modified.
                        rowVZ.SetFieldData("2A6B0", rowAD.Key)
                        rowVZ.Save(dat, , "Patch_1.31.0516")
                    Next
                End Using
            End Using

            If blnShowHint Then mdTools.ShowHint(_T("Die Vorbelegung der Ausgebende Stelle Adresse konnte bei einem oder mehreren Leistungszeiträumen nicht auf die Ausgebende Stelle Adresse gemapped werden, da die Felder bereits Abweichende Daten eingetragen hatten."))

        End Sub

        ''' <summary>
        ''' For every MO row, loads the AD row referenced by H06B0 or creates one, fills defaults
        ''' and mapped fields from MO, saves it and writes its key back into H06B0. Unlike gnq it
        ''' does not search for a matching address, and it updates existing addresses as well.
        ''' </summary>
        Friend Sub gnr()
            Dim blnShowHint As Boolean = False

            Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.31.0517")
                Using dat As New clDataBlock(DB, New clCache(), "Patch_1.31.0517")
                    Dim rowAD As clRowData
                    Dim fi As clRowData.clFieldData

                    Dim sqlII As New clSQLQueryNew(xtbl.MO.Table, enSqlFlags.None)

                    For Each rowMO As clRowData In DB.GetRowDataList(sqlII.GetSQL)
                        rowAD = Nothing

                        fi = rowMO.FieldData("H06B0")
                        If Not fi.Empty Then
                            fi = rowMO.FieldData("H06B0")
                            Dim adiD As New clRowIdentifier(fi.ValueString, xtbl.AD.Table)
                            ' A reference to a missing address leaves rowAD Nothing, so a new
                            ' address is created and H06B0 is overwritten with the new key.
                            If DB.CheckIDExists(adiD) Then rowAD = dat.QueryRow(adiD, False)
                        End If

                        If rowAD Is Nothing Then
                            rowAD = dat.GetNewRowWithAutocounter(xtbl.AD.Table)
                        End If

                        ' Defaults fill only empty fields; existing values stay.
                        fi = rowAD.FieldData("B0892")
                        If fi.Empty Then rowAD.SetFieldData("B0892", 63)
                        fi = rowAD.FieldData("B0891")
                        If fi.Empty Then rowAD.SetFieldData("B0891", clAddress.enAddressType.enCompany)

                        For Each pa As KeyValuePair(Of String, String) In mdFieldmap.MandatorAddressFieldMapping
                            If mdGlobals.FieldMap.ContainsKey(pa.Value) Then
                                If rowMO.ContainsField(pa.Value) Then

                                    ' Fill-only-empty: differing existing address values are kept
                                    ' and only raise the hint flag.
                                    fi = rowAD.FieldData(pa.Key)
                                    If fi.Empty Then
                                        rowAD.SetFieldData(New clRowData.clFieldData(pa.Key, rowMO.FieldData(pa.Value).Value))
                                    Else
                                        If rowAD.FieldData(pa.Key).ValueString <> rowMO.FieldData(pa.Value).ValueString Then blnShowHint = True
                                    End If
                                End If
                            End If
                        Next

                        ' B0890 is recomputed and overwritten on every address, including ones
                        ' that already existed.
                        rowAD.SetFieldData("B0890", clAddress.GetSuchname(dat, rowAD))
                        rowAD.Save(dat, , "Patch_1.31.0517")

                        rowMO.SetFieldData("H06B0", rowAD.Key)
                        ' Saved even when the key did not change.
                        rowMO.Save(dat, , "Patch_1.31.0517")
                    Next

                End Using
            End Using

            If blnShowHint Then mdTools.ShowHint(_T("Die Vorbelegung der Mandant Adresse konnte bei einem oder mehreren Leistungszeiträumen nicht auf die Mandant Adresse gemapped werden, da die Felder bereits Abweichende Daten eingetragen hatten."))
        End Sub
#End Region

#Region "Patch_1.32.0534"

        ''' <summary>
        ''' Reads the API configuration XML, switches on the investment-progress display with a
        ''' threshold of 0 and writes the XML back. No setting guards it, so each call reapplies
        ''' both values.
        ''' </summary>
        Friend Sub gns()
            Dim xcoCfg As clMimevelOnlineAPIConfiguration = clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.Value)
            xcoCfg.ProductSettings.ShowInvestmentProgress = True
            xcoCfg.ProductSettings.InvestmentProgressDisplayAfter = 0

            Settings.DBProps.MimevelOnlineAPIConfiguration.Value = clMimevelOnlineAPIConfiguration.ToXML(xcoCfg)
        End Sub

#End Region

#Region "Patch_1.32.0551"

        Friend Sub gnt()
            ' The step runs only when both tables are known to the table map.
            If mdGlobals.TableMap.ContainsKey("C6") AndAlso mdGlobals.TableMap.ContainsKey("7Q") Then

                ' Returns file rows whose FI_Designation ends with "." plus FI_DataType, or that
                ' have no data type but contain a dot, joined to the transfer configuration by
                ' document path.
                Dim SQL As String = "SELECT FI_ID, FI_Designation, FI_DataType, FI_Owner
FROM crm_FI_Files
INNER JOIN Config_DU_DateiUebertragung ON DU_DocumentPath = FI_Sequence
WHERE FI_Designation LIKE '%.' + FI_DataType OR (IsNull(FI_DataType, '') = '' AND FI_Designation LIKE '%.%')"

                Using DB As clDataEngine = mdGlobals.DataEngineFactory("ConfigPatch_1.32.0551")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.32.0551")

                        Dim rxb As New clRowObjectsBulk

                        For Each row As clRowData In clDataEngine.GetRowDataList(dat, SQL)
                            ' The data type is set only when empty and a designation exists.
                            If IsEmpty(row.FieldData("7Q802").ValueString) Then
                                If IsNotEmpty(row.FieldData("7Q800").ValueString) Then
                                    ' GetExtension keeps the leading dot. Example: "report.pdf"
                                    ' gives ".pdf".
                                    row.SetFieldData("7Q802", System.IO.Path.GetExtension(row.FieldData("7Q800").ValueString))
                                End If
                            End If

                            ' Strips only the last extension on every returned row. Example:
                            ' "a.b.pdf" gives "a.b", and a name without a dot stays unchanged.
                            row.SetFieldData("7Q800", System.IO.Path.GetFileNameWithoutExtension(row.FieldData("7Q800").ValueString))
                            row.SaveBulk(rxb)
                        Next

                        ' All changes are written in one bulk save.
                        rxb.Save(dat, "Patch_1.32.0551", , True)
                    End Using
                End Using
            End If
        End Sub

#End Region

#Region "Patch_1.32.0561"

        ''' <summary>
        ''' Adds the default search index entries; a failure shows an error with a message and does
        ''' not rethrow.
        ''' </summary>
        Friend Sub gnu()
            Try
                Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.32.0561")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.32.0561")
                        'Add default searchindexes
                        clDefaultEntries.SaveFullElement(dat, "Searchindexes")
                    End Using
                End Using
            Catch ex As Exception
                ShowError(ex, _TF("Die Standardeinträge für Searchindexes (wikipage, wikispace) konnten nicht hinzugefügt werden"), True)
            End Try
        End Sub

        Friend Function gnv(row As clRowData) As String
            ' Returns the string form of field 73802 of the given row.
            Return row.FieldData("73802").ValueString
        End Function

        Friend Sub gnw()
            With Settings.DBProps
                ' Each entry has "A0000,A1000,A0800" replaced by "A0000,A0000,A0800", entries
                ' without it stay as they are, and the resulting array is assigned back. Example:
                ' "X,A0000,A1000,A0800" becomes "X,A0000,A0000,A0800".
                .DefaultComboBoxLists = .DefaultComboBoxLists.Select(Function(strFields) strFields.Replace("A0000,A1000,A0800", "A0000,A0000,A0800")).ToArray
            End With
        End Sub

#End Region

#Region "Patch_1.33.0576"
        ''' <summary>
        ''' One-time step: moves the stored StyleHeaderBackcolor value of owner "System" into the
        ''' header back colour of the current colour scheme.
        ''' </summary>
        Friend Sub gny()
            If Settings.LoadDBSetting("PM_StyleHeaderBackcolorToDefaultScheme", String.Empty, True, clSettings.enSettingType.enGlobalSetting) = String.Empty Then
                Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.33.0576")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.33.0576")
                        ' If settings are not ready, nothing changes, but the step is still marked
                        ' as done below.
                        If Settings.DBSettingsReady Then
                            Dim sql As New clSQLQueryNew(xtbl.PM.Table)
                            sql.Fields.Add("93001")
                            sql.Where.AddSimplePart("93000", "StyleHeaderBackcolor")
                            sql.Where.AddSimplePart("93999", "System")

                            Dim strvalue As String = DB.GetStrFromQuery(sql)
                            ' Skips empty values, zero and -8355712, which leaves the scheme
                            ' unchanged.
                            If IsNotEmpty(strvalue) AndAlso MakeInt(strvalue) <> 0 AndAlso MakeInt(strvalue) <> -8355712 Then
                                ' FromArgb reads the integer as packed ARGB, alpha included.
                                Dim col As Color = Color.FromArgb(MakeInt(strvalue))

                                Dim scheme As clSettings.clColorScheme = clTheme.ColorScheme
                                ' ToHtml drops the alpha channel. Example: -65536 (FFFF0000) gives
                                ' "#FF0000".
                                scheme.HeaderBackColor = ColorTranslator.ToHtml(col)

                                clTheme.ColorScheme = scheme

                                ' The scheme is assigned to both ColorScheme and CurrentSettings
                                ' before PrimaryColor.Init runs, so Init runs with the new scheme
                                ' in place.
                                clTheme.CurrentSettings = scheme
                                PrimaryColor.Init()
                            End If
                        End If
                    End Using
                End Using
            End If

            Settings.SaveDBSetting("PM_StyleHeaderBackcolorToDefaultScheme", "1", True, True, clSettings.enSettingType.enGlobalSetting, "Interner Status")
        End Sub
#End Region

#Region "Patch_1.33.0583"
        ''' <summary>
        ''' One-time step: copies the default archive storage into the receipt, payment and CMS
        ''' storages. Each copy can be overridden by its own non-empty debug flag.
        ''' </summary>
        Friend Sub gnz()
            If Settings.LoadDBSetting("PM_DefaultArchiveStorageProviderCopied", String.Empty, True, clSettings.enSettingType.enGlobalSetting) = String.Empty Then
                ' When settings are not ready nothing is copied, yet the step is still marked as
                ' done.
                If Settings.DBSettingsReady Then
                    'set all Archive Infrastructures to Default
                    Settings.DBProps.ReceiptArchiveStorage.Value = Settings.DBProps.DefaultArchiveStorage.Value
                    ' The default is written first, so an empty debug flag leaves the default in
                    ' place.
                    If IsNotEmpty(mdTools.GetDebugFlag("ArchiveStorageReceiptStorageProvider")) Then Settings.DBProps.ReceiptArchiveStorage.Value = mdTools.GetDebugFlag("ArchiveStorageReceiptStorageProvider")
                    Settings.DBProps.PaymentArchiveStorage.Value = Settings.DBProps.DefaultArchiveStorage.Value
                    If IsNotEmpty(mdTools.GetDebugFlag("ArchiveStoragePaymentStorageProvider")) Then Settings.DBProps.PaymentArchiveStorage.Value = mdTools.GetDebugFlag("ArchiveStoragePaymentStorageProvider")
                    Settings.DBProps.CMSArchiveStorage.Value = Settings.DBProps.DefaultArchiveStorage.Value
                    If IsNotEmpty(mdTools.GetDebugFlag("ArchiveStorageCMSStorageProvider")) Then Settings.DBProps.CMSArchiveStorage.Value = mdTools.GetDebugFlag("ArchiveStorageCMSStorageProvider")
                End If
            End If

            ' Written regardless of the outcome, so the copy never repeats.
            Settings.SaveDBSetting("PM_DefaultArchiveStorageProviderCopied", "1", True, True, clSettings.enSettingType.enGlobalSetting, "Interner Status")
        End Sub
#End Region

#Region "Patch_1.33.0585"
        'performs public data download in order to fix a Add-ins missing problem
        Friend Sub goa()
            Try
                Using DB As clDataEngine = mdGlobals.DataEngineFactory("Patch_1.33.0585")
                    Using dat As New clDataBlock(DB, New clCache, "Patch_1.33.0585")
                        ' Same download as gnp; failures are only logged.
                        mdEService.DownloadPublicDataFromMimevelServer(dat, "08")
                    End Using

                End Using
            Catch ex As Exception
                LogException("Patch_1.33.0585", ex)
            End Try
        End Sub
#End Region


    End Class

    Partial Friend NotInheritable Class pc
        ''' <summary>
        ''' The single string that the copy constructor transfers.
        ''' </summary>
        Public gom As String

        ''' <summary>
        ''' Copy constructor: a Nothing source leaves gom at its default of Nothing.
        ''' </summary>
        Public Sub New(source As pc)
            If source IsNot Nothing Then
                gom = source.gom
            End If
        End Sub
    End Class
End Class
