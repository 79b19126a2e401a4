' Runs configuration consistency checks against the database and records each problem found as a
' clConfigError in the shared oCheckData collector. Every check takes the same three arguments and
' returns False as soon as it has recorded at least one error, but it keeps scanning so that all
' problems are collected. Where a check reports progress, it first adds its expected workload to
' ProgressMax, so several checks can share one callback. Most checks poll UserTerminated and
' return the result gathered so far when the user cancels. Queries are built with clSQLQueryNew,
' and in some places raw SQL text is appended to the generated statement.
Imports eAgentur
Imports System.Text.RegularExpressions
Imports eAgentur.xtbl

Namespace Global.eAgentur
Partial Public Module mdConfigurationManagement


#Region "Dokumente und Dateisequenzen"
    ''' <summary>
    ''' Checks CMS records that reference files in three passes: each CMS record's file row (path,
    ''' archive presence, web availability), file sequences shared by several CMS records, and CMS
    ''' records whose file is an XML file. The result is True only if none of the passes records an
    ''' error.
    ''' </summary>
    Private Function CheckCMSData(ByVal oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        Dim bRet As Boolean = True
        Dim oQuery As New clSQLQueryNew(xtbl.CS.Table)

        ' An inner join, so CMS records without a matching file row never reach the first pass.
        oQuery.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

        oQuery.Fields.AddRange({"9S000", "9S67Q", "9S907", "9S908",
                                "9S903", "9S904", "9S999",
                                "7Q000", "7Q801", "7Q813", "7Q901", "7Q907", "7Q908", "7Q903", "7Q904", "7Q999"})
        ' Restricts the pass to CMS records that have a file sequence and to non-obsolete file
        ' rows that have a sequence; the same three conditions are repeated for the XML pass
        ' below.
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.CS.FileSequence))
        oQuery.Where.AddSimplePart(xtbl.FI.Obsolete, False)
        oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.FI.Sequence))

        ' Each hierarchical entry is a CMS row whose joined file rows are its SubRows.
        Dim oFIList = oQuery.GetHierarchicalRowDataList(oDataBlock)
        If oProgress IsNot Nothing Then
            ' Adds to ProgressMax rather than setting it, so work already announced by earlier
            ' checks on the same callback is kept.
            oProgress.ProgressMax += oFIList.Count
        End If

        For Each oEntry In oFIList
            ' Progress is advanced before the cancel test, so a cancelled entry is still counted
            ' as processed.
            If oProgress IsNot Nothing Then oProgress.Increment()
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet

            ' Only the first file row of each CMS entry is examined.
            Dim oFI As clRowData = oEntry.SubRows.First

            ' One outcome per entry: an empty path is an error; a path present in the archive may
            ' go on to the web check; any other path is reported as a missing file.
            If oFI.FieldData(xtbl.FI.File).Empty Then
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingFilePathForCMSFile, _TF("Im Dateidatensatz {0} fehlt der Dateipfad zum CMS Dokument ({1})", oFI.Key, oFI.WebFullID), oFI.Identifier))
                bRet = False

            ElseIf clArchiveStorage.Exists(oFI.FieldData(xtbl.FI.File).ValueString) Then
                'Prüfen, ob die Datei am Webserver verfügbar ist (Erst bei Zugriff wird die Datei vom ARchiveServer heruntergeladen)
                If Not oFI.FieldData(xtbl.FI.Public).Empty AndAlso LicenseCheckPositive(enLicenseTask.StartMimevelOnline) Then
                    ' The web download is only attempted for file rows whose Public field is set
                    ' and when the online license task is granted; otherwise an archived file
                    ' counts as valid.
                    If oProgress IsNot Nothing Then
                        oProgress.Message = _TF("Prüfe Verfügbarkeit des Dokuments {0} am Webserver", oFI.FieldData(xtbl.FI.File).ValueString)
                    End If
                    ' A False result from the download is the only thing that marks the file as
                    ' unavailable on the web server; the file is fetched from the archive server
                    ' on first access.
                    If Not mdEService.DownloadWebDocument(oDataBlock, oFI.Identifier, Nothing, Nothing) Then
                        oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.DownloadErrorCMSFile, _TF("Die CMS Datei {0}({1}) kann nicht nicht vom WebServer heruntergeladen werden ({2})", oFI.FieldData(xtbl.FI.File).ValueString, oFI.Key, oFI.WebFullID), oFI.Identifier))
                        bRet = False
                    End If
                End If
            Else
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.NonExistingCMSFile, _TF("Die CMS Datei {0}(1) existiert nicht ({2})", oFI.FieldData(xtbl.FI.File).ValueString, oFI.Key, oFI.WebFullID), oFI.Identifier))
                bRet = False
            End If

            If oProgress IsNot Nothing Then
                If oProgress.UserTerminated Then Exit For
            End If
        Next

        '(Nicht betrachtet wird an dieser Stelle die Deckblattdatei. Die Existenz der Datei wird überprückt, wenn EntwürfeLesen oder Freigabeerteilung eingelesen wird (siehe Prüfung oben).

        Dim oQuery2 As New clSQLQueryNew(eAgentur.xtbl.CS.Table)

        'Prüfen, ob Dateisequenzen in mehr als einem CMS Datensatz hinterlegt sind
        oQuery2.Fields.Add(eAgentur.xtbl.CS.FileSequence)
        ' Groups CMS rows by file sequence and counts them; together with the HAVING clause
        ' appended below, only sequences used more than once come back.
        oQuery2.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(eAgentur.xtbl.CS.FileSequence))
        oQuery2.Fields.Add(New clSQLQueryNew.clGroupFunctionField(eAgentur.xtbl.CS.FileSequence, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        oQuery2.GroupBy.Add(eAgentur.xtbl.CS.FileSequence)

        Dim oFileSequences As New List(Of String)
        ' The HAVING clause is appended as text, so the generated SQL must end with its GROUP BY.
        ' It uses the real column name from FieldMap, not the field ID. Example: a sequence held
        ' by 3 CMS rows is returned, one held by a single row is not.
        Using oReader = oDataBlock.GetDataEngine.GetDataReaderFromQuery(oQuery2.GetSQL & " HAVING COUNT(" & FieldMap(eAgentur.xtbl.CS.FileSequence).RealFieldName & ") > 1")
            Do While oReader.Read
                ' Column 0 is the file sequence, the first field added to the query.
                oFileSequences.Add(oReader.GetString(0))
            Loop
        End Using
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet

        ' Re-reads every CMS row holding each duplicated sequence, so a sequence shared by 3 rows
        ' produces 3 error records, one per row.
        For Each sSeq In oFileSequences
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit For

            Dim oQuery3 As New clSQLQueryNew(eAgentur.xtbl.CS.Table)

            oQuery3.Fields.AddRange({eAgentur.xtbl.CS.ID, eAgentur.xtbl.CS.FileSequence,
                                     eAgentur.xtbl.CS.ModifiedBy, eAgentur.xtbl.CS.CreatedBy,
                                     eAgentur.xtbl.CS.Created,
                                     eAgentur.xtbl.CS.Modified, "9S999"})
            oQuery3.Where.AddSimplePart(eAgentur.xtbl.CS.FileSequence, sSeq)

            For Each oData In oQuery3.GetRowDataList(oDataBlock)
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.FileSequenceInMultipleCMSData, _TF("Die Dateisequenz {0} ist in mehr als einem CMS Datensatz hinterlegt (Beispiel: {1})", oData.FieldData(eAgentur.xtbl.CS.FileSequence).ValueString, oData.WebFullID), oData.Identifier))
                bRet = False
            Next
        Next
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet


        'Prüfen, ob ein XML File in einem CMS hinterlegt ist
        Dim oQuery4 As New clSQLQueryNew(eAgentur.xtbl.CS.Table)

        ' Same join and filters as the first pass, narrowed to file paths ending in ".xml"; every
        ' row returned is an error.
        oQuery4.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oQuery4.Fields.AddRange({xtbl.CS.ID, xtbl.CS.Key, xtbl.CS.TargetID, xtbl.CS.TargetTable, "9S804",
                                 xtbl.CS.FileSequence, "9S999",
                                 xtbl.FI.ID, xtbl.FI.File, "7Q999"})
        oQuery4.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.CS.FileSequence))
        oQuery4.Where.AddSimplePart(xtbl.FI.Obsolete, False)
        oQuery4.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.FI.Sequence))
        oQuery4.Where.AddSimplePart(xtbl.FI.File, ".xml", mdPublicEnums.enClause_Operator.Clause_EndsWith)

        For Each Row In oQuery4.GetHierarchicalRowDataList(oDataBlock)
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Exit For

            ' An empty TargetID marks a global CMS record and gets the shorter message. Otherwise
            ' the target ID and the target table's friendly name are added, falling back to
            ' "unbekannte Tabelle" when TargetTable is empty or not in TableMap.
            If Row.FieldData(xtbl.CS.TargetID).Empty Then
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.XMLFileASCMSFile, _TF("Im globalen CMS Datensatz {0} mit dem Key {1} ist eine XML Datei hinterlegt ({2})(Dateisequenz: {3}). XML-Dateien sind nicht erlaubt. ({4})", Row.Key, Row.FieldData(xtbl.CS.Key).ValueString, FixPath(Row.SubRows(0).FieldData(xtbl.FI.File).ValueString), Row.FieldData(xtbl.CS.FileSequence).ValueString, Row.WebFullID), Row.Identifier))
            Else
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.XMLFileASCMSFile, _TF("Im CMS Datensatz {0} mit dem Key {1} für {5} ({6}) ist eine XML Datei hinterlegt ({2}) (Dateisequenz: {3}). XML-Dateien sind nicht erlaubt. ({4})", Row.Key, Row.FieldData(xtbl.CS.Key).ValueString, FixPath(Row.SubRows(0).FieldData(xtbl.FI.File).ValueString), Row.FieldData(xtbl.CS.FileSequence).ValueString, Row.WebFullID, Row.FieldData(xtbl.CS.TargetID).ValueString, If(Not Row.FieldData(xtbl.CS.TargetTable).Empty AndAlso TableMap.ContainsKey(Row.FieldData(xtbl.CS.TargetTable).ValueString), TableMap.Item(Row.FieldData(xtbl.CS.TargetTable).ValueString).FriendlyName, "unbekannte Tabelle")), Row.Identifier))
            End If
            bRet = False
        Next
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet

        Return bRet
    End Function
#End Region

#Region "Prüfung auf Encode-Fehler in den Daten"
    ''' <summary>
    ''' Only runs when XML encoding of database fields is enabled; with the setting off it returns
    ''' True without touching the database. For each configuration table whose key is a string or
    ''' memo field, it runs two key checks.
    ''' </summary>
    Private Function CheckKeys(ByVal oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        Dim bRet As Boolean = True

        If Settings.DBProps.XmlEncodeDatabaseFields Then
            If oProgress IsNot Nothing Then
                oProgress.ProgressMax += AllConfigTableIDs.Count
            End If

            For Each sTableID In AllConfigTableIDs

                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                    oProgress.Increment(, _T(""))
                End If

                Dim oTableMapEntry = TableMap.Item(sTableID)
                ' Progress advances once per table before the skip test below, so skipped tables
                ' still count toward ProgressMax.
                If oProgress IsNot Nothing Then oProgress.Increment(, _TF("Überprüfe ID's der Tabelle {0} ({1})", oTableMapEntry.FriendlyName, oTableMapEntry.SQLTableName))

                ' Table "46" and tables with non-text keys are excluded from both key checks.
                If sTableID = "46" OrElse Not oTableMapEntry.KeyField.FieldType.IsAnyOf(enFieldType.enString, enFieldType.enMemo) Then Continue For

                Dim oQuery As New clSQLQueryNew(oTableMapEntry)

                oQuery.Fields.AddRange(New String() {oTableMapEntry.KeyField.FieldID, oTableMapEntry.OwnerField.FieldID})
                ' Done in SQL: selects rows whose key changes when passed through the schema's
                ' UnHtml and then EncodeHtml functions, i.e. keys that do not survive a
                ' decode/encode round trip unchanged.
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oTableMapEntry.KeyField.RealFieldName & " != " & DBLayer.DB_SCHEMA & ".EncodeHtml(" & DBLayer.DB_SCHEMA & ".UnHtml(" & oTableMapEntry.KeyField.RealFieldName & "))"))

                For Each oRowIdent In oQuery.GetRowDataList(oDataBlock)
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.WrongXMLEncodedKey, _TF("Die ID {0} des Datensatzes kann nicht korrekt XML encodiert und codiert werden ({1})", oRowIdent.Key, oRowIdent.WebFullID), oRowIdent.Identifier))
                    bRet = False
                Next

                'Fehlerhaftes ID entpricht nicht der Erlaubten Zeichena (siehe clCounter.ValidateKey)
                Dim oQuery2 As clSQLQueryNew = New clSQLQueryNew(oTableMapEntry)
                ' Has no WHERE clause: every key and owner of the table is loaded and validated in
                ' memory with clCounter.ValidateKey, which also receives the table ID.
                oQuery2.Fields.AddRange(New String() {oTableMapEntry.KeyField.FieldID, oTableMapEntry.OwnerField.FieldID})

                For Each oRowIdent In oQuery2.GetRowDataList(oDataBlock)
                    If Not clCounter.ValidateKey(oRowIdent.Key, oRowIdent.TableID) Then
                        oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.KeyWithUnallowedChars, _TF("Die ID {0} des Datensatzes enthält unerlaubte Zeichen ({1})", oRowIdent.Key, oRowIdent.WebFullID), oRowIdent.Identifier))
                        bRet = False
                    End If
                Next

            Next
        End If

        Return bRet
    End Function
#End Region

#Region "Check Owner and Config Path"
    ''' <summary>
    ''' For each configuration table owned by a product, Mandant or Mandator, joins the owning main
    ''' table on the owner field. It reports rows whose owner differs from the main record's value
    ''' under a case-sensitive comparison. Tables with any other owner type are not queried.
    ''' </summary>
    Private Function CheckOwner(ByVal oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        Dim bRet As Boolean = True

        If oProgress IsNot Nothing Then
            oProgress.ProgressMax += AllConfigTableIDs.Count
        End If

        For Each sTableID In AllConfigTableIDs

            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                oProgress.Increment(, _T(""))
            End If

            Dim oTableMapEntry = TableMap.Item(sTableID)

            Dim oQuery As clSQLQueryNew = Nothing
            If oTableMapEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then

                ' The product table itself is skipped; it would otherwise be joined to itself.
                If oTableMapEntry.TableID = "21" Then Continue For

                oQuery = New clSQLQueryNew(xtbl.PR.Table)
                oQuery.From.AddTable(oTableMapEntry, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("21", oTableMapEntry.TableID, "21999", oTableMapEntry.OwnerField.FieldID, "21999", oTableMapEntry.OwnerField.FieldID, Nothing, False, False, False, False, False, False))
                oQuery.Fields.AddRange({"21999", oTableMapEntry.KeyField.FieldID, oTableMapEntry.OwnerField.FieldID})
                ' The case-sensitive collation makes the comparison exact, so owners that match
                ' the main record except for letter case are returned. The product branch compares
                ' against the PR owner field, while the other branches compare against the main
                ' table's key field.
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oTableMapEntry.OwnerField.RealFieldName & " != " & xtbl.PR.Table.OwnerField.RealFieldName & " COLLATE SQL_Latin1_General_CP1_CS_AS "))

            ElseIf oTableMapEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then

                ' The Mandant main table itself is skipped for the same reason.
                If oTableMapEntry.TableID = "24" Then Continue For

                oQuery = New clSQLQueryNew(xtbl.MN.Table)
                oQuery.From.AddTable(oTableMapEntry, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("24", oTableMapEntry.TableID, "24000", oTableMapEntry.OwnerField.FieldID, "24000", oTableMapEntry.OwnerField.FieldID, Nothing, False, False, False, False, False, False))
                oQuery.Fields.AddRange({"24000", oTableMapEntry.KeyField.FieldID, oTableMapEntry.OwnerField.FieldID})
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oTableMapEntry.OwnerField.RealFieldName & " != " & xtbl.MN.Table.KeyField.RealFieldName & " COLLATE SQL_Latin1_General_CP1_CS_AS "))

            ElseIf oTableMapEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator Then

                oQuery = New clSQLQueryNew(xtbl.MO.Table)
                oQuery.From.AddTable(oTableMapEntry, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("H0", oTableMapEntry.TableID, "H0000", oTableMapEntry.OwnerField.FieldID, "H0000", oTableMapEntry.OwnerField.FieldID, Nothing, False, False, False, False, False, False))
                oQuery.Fields.AddRange({"H0000", oTableMapEntry.KeyField.FieldID, oTableMapEntry.OwnerField.FieldID})
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oTableMapEntry.OwnerField.RealFieldName & " != " & xtbl.MO.Table.KeyField.RealFieldName & " COLLATE SQL_Latin1_General_CP1_CS_AS "))

            End If

            If oQuery IsNot Nothing Then
                ' Only rows with a non-empty configuration hash field are checked, for all three
                ' owner types.
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(oTableMapEntry.ConfigHashField))

                Using oReader = oDataBlock.GetDataEngine.GetDataReaderFromQuery(oQuery)
                    Do While oReader.Read
                        ' bRet is set before the owner type is tested, so Mandant rows reach
                        ' Continue Do without an error record but still make the result False.
                        bRet = False
                        ' Column 0 is the main table's key, the first field of each branch's field
                        ' list.
                        Dim sKeyOwner As String = oReader.GetString(0)
                        Dim oRowIdent As clRowIdentifier = Nothing
                        If oTableMapEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                            ' For products, the key is passed as both key and owner of the
                            ' identifier.
                            oRowIdent = New clRowIdentifier(sKeyOwner, sKeyOwner, xtbl.PR.Table)
                        ElseIf oTableMapEntry.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator Then
                            oRowIdent = New clRowIdentifier(sKeyOwner, xtbl.MO.Table)
                        Else
                            Continue Do
                        End If

                        ' Columns 1 and 2 are the configuration row's key and owner. The error is
                        ' attached to the main record's identifier, not to this row.
                        Dim oClientRowIdent As New clRowIdentifier(oReader.GetString(1), oReader.GetString(2), oTableMapEntry)

                        oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.WrongCaseInOwner, _TF("Der Owner {0} der Tabelle {1} des Datensatzes {2}({3}) entspricht nicht der Großkleinschreibung des zugehörigen Hauptdatensatzes {4} der Tabelle {5} ({6})", oClientRowIdent.Owner, oClientRowIdent.Table.FriendlyName, oClientRowIdent.Key, oClientRowIdent.WebFullID, oRowIdent.Key, oRowIdent.Table.FriendlyName, oRowIdent.WebFullID), oRowIdent))
                        bRet = False
                    Loop
                End Using
                oQuery = Nothing
            End If

        Next
        Return bRet
    End Function

    ''' <summary>
    ''' Finds configuration paths in each table that occur in more than one letter case. It groups
    ''' the path once with a case-sensitive collation and once with the column's own collation, then
    ''' compares the counts. One error is recorded per spelling, without a row identifier.
    ''' </summary>
    Private Function CheckConfigPath(oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        Dim bRet As Boolean = True

        If oProgress IsNot Nothing Then
            oProgress.ProgressMax += AllConfigTableIDs.Count
        End If

        For Each sTableID In AllConfigTableIDs
            ' Unlike the other checks, table IDs missing from TableMap are skipped instead of
            ' raising a lookup error.
            If Not TableMap.ContainsKey(sTableID) Then Continue For

            Dim oTableMapEntry As mdFieldmap.TableMap.Entry = TableMap.Item(sTableID)

            ' temp1 counts each exact spelling, temp2 counts per path under the column collation,
            ' joined on the path. When that collation ignores case, "A/b" twice and "a/B" once
            ' give temp1 rows (2) and (1) against a temp2 count of 3, so both spellings differ and
            ' are reported. AND binds tighter than OR, so the null branch only applies to
            ' non-empty paths.
            Dim sSQL As String =
                "SELECT * FROM (" & vbCrLf &
                "SELECT PathCS = " & oTableMapEntry.ConfigPathField.RealFieldName & " Collate SQL_Latin1_General_CP1_CS_AS, CountCS =  COUNT(" & oTableMapEntry.ConfigPathField.RealFieldName & " Collate SQL_Latin1_General_CP1_CS_AS)" & vbCrLf &
                "FROM " & oTableMapEntry.SQLTableName & " " & vbCrLf &
                "GROUP BY " & oTableMapEntry.ConfigPathField.RealFieldName & " Collate SQL_Latin1_General_CP1_CS_AS" & vbCrLf &
                ") temp1 " & vbCrLf &
                "LEFT JOIN " & vbCrLf &
                "(" & vbCrLf &
                "SELECT PathCI =  " & oTableMapEntry.ConfigPathField.RealFieldName & " , CountCI = COUNT(" & oTableMapEntry.ConfigPathField.RealFieldName & ")" & vbCrLf &
                "FROM " & oTableMapEntry.SQLTableName & " " & vbCrLf &
                "GROUP BY " & oTableMapEntry.ConfigPathField.RealFieldName & " ) temp2" & vbCrLf &
                "ON temp1.PathCS = temp2.PathCI" & vbCrLf &
                "WHERE CountCS <> CountCI OR CountCI IS Null AND IsNull(temp1.PathCS, '') != ''"

            Using oReader = oDataBlock.GetDataEngine.GetDataReaderFromQuery(sSQL)
                Do While oReader.Read
                    ' Column 0 is PathCS, the exact spelling of the path.
                    Dim sPath As String = oReader.GetString(0)
                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.WrongCaseInConfigPath, _TF("In der Tabelle {0} ({1}) gibt es für den Konfigurationspfad {2} zwei unterschiedlichen Case Schreibweisen.", oTableMapEntry.FriendlyName, oTableMapEntry.TableID, sPath), Nothing))
                    bRet = False
                Loop
            End Using

        Next

        Return bRet
    End Function
#End Region

#Region "Check Reports"
    ''' <summary>
    ''' Reports report names used by more than one report record, one error per affected record,
    ''' then adds the result of CheckReportReferences.
    ''' </summary>
    Private Function CheckReports(ByVal oDataBlock As clDataBlock, oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        Dim bRet As Boolean = True

        Dim oQuery As New clSQLQueryNew(xtbl.RE.Table)

        'Prüft, ob RE_Name in mehr als 1 Datensatz verwendet wird
        oQuery.Fields.Add(xtbl.RE.ReportName)
        oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.RE.ReportName, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        oQuery.GroupBy.Add(xtbl.RE.ReportName)

        Dim oTagNames As New List(Of String)

        ' Same HAVING-by-text pattern as the file sequence check: only names counted more than
        ' once are read.
        Using oReader = oDataBlock.GetDataEngine.GetDataReaderFromQuery(oQuery.GetSQL & " HAVING COUNT(" & FieldMap(xtbl.RE.ReportName).RealFieldName & ") > 1")
            Do While oReader.Read
                oTagNames.Add(oReader.GetString(0))
            Loop
        End Using
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet

        For Each sTagName In oTagNames

            Dim oQuery2 As New clSQLQueryNew(xtbl.RE.Table)

            oQuery2.Fields.AddRange({xtbl.RE.ID, xtbl.RE.ReportName,
                                     xtbl.RE.ModifiedBy, xtbl.RE.CreatedBy,
                                     xtbl.RE.Created, xtbl.RE.Modified, "90999"})
            oQuery2.Where.AddSimplePart(xtbl.RE.ReportName, sTagName)
            For Each oData In oQuery2.GetRowDataList(oDataBlock)
                ' Cancelling here returns before CheckReportReferences runs.
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return bRet
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.ReportNameMultipleUse, _TF("Der Berichtsname {0} wird öfter als einmal verwendet (Beispiel: {1})", oData.FieldData(xtbl.RE.ReportName).ValueString, oData.WebFullID), oData.Identifier))
                bRet = False
            Next
        Next

        ' CheckReportReferences is placed before AndAlso so it runs even when duplicates have
        ' already made bRet False; swapping the operands would skip it in that case.
        bRet = CheckReportReferences(oDataBlock, oCheckData, oProgress) AndAlso bRet

        Return bRet
    End Function


#End Region

End Module
End Namespace
