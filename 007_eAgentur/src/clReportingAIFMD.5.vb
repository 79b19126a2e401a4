' Fills AIFMD report rows from configured SQL queries, fetches BaFin feedback for submitted AIFMD
' transmissions, and builds one merged PDF report for a report header row. QueryAIFValues collects
' every row change in a single clRowObjectsBulk and writes it only at the end. If the user
' cancelled, it asks before writing. GetFeedback reads reporting IDs from stored interface
' relations, asks the BaFin API for protocols and answers, and archives the answer files against
' their target transmissions. PrintAIFMDReport exports a cover PDF and one PDF per report row,
' then merges them, taking different paths for a real filesystem and for archive storage.
Imports System.Data.Common
Imports eAgentur.Core
Imports System.Security.Cryptography.Xml
Imports Veldevik.Syntax.Parsers.Common
Imports TXTextControl
Imports OutputPro.Core
Imports eAgentur.Core.clFileTransmission
Imports mimevel
Imports mimevel.BaFin
Imports eAgentur.xtbl

Partial Public Class clReportingAIFMD

  ''' <summary>
  ''' Meldungen ID abfragen
  ''' </summary>
  ''' <param name="colMeldungen"></param>
  ''' <param name="oMKRow"></param>
  ''' <param name="oProgress"></param>
  ''' <remarks></remarks>
  Public Shared Sub QueryAIFValues(colMeldungen As List(Of clRowData), oMKRow As clRowData, oDataBlock As clDataBlock, oProgress As clProgressCallback)
    ' Every queued deletion and save, across all report and configuration rows, is collected here
    ' and written in one go after the loops, so nothing reaches the database before the end.
    Dim oRowBulk As New clRowObjectsBulk
    For Each oMRRow As clRowData In colMeldungen
      If oProgress.UserTerminated Then Exit For
      ' Report rows without a Q06P0 value are skipped and get only the single progress step at the
      ' end of the outer loop.
      If Not oMRRow.FieldData("Q06P0", Nothing).Empty Then
        ' Fetches the PP configuration rows, inner-joined with PN and PL, whose P0000 equals the
        ' report row's Q06P0; each one carries a query and its field lists.
        Dim oSQL = New clSQLQueryNew(PP.Table, enSqlFlags.None)
        oSQL.From.AddTable(PN.Table, JOIN_TYPE.INNER_JOIN)
        oSQL.From.AddTable(PL.Table, JOIN_TYPE.INNER_JOIN)
        oSQL.Where.AddSimplePart("P0000", oMRRow.FieldData("Q06P0", Nothing).ValueString)

        For Each oRow As clRowData In oSQL.GetRows(oDataBlock)
          If oProgress.UserTerminated Then Exit For
          oProgress.Increment(1, oRow.Owner & " | " & oRow.FieldData("P1800", Nothing).ValueString)
          ' Only P1803 values starting with "<XML" are read as a property bag; the ML and MD
          ' FIELDS entries are comma lists of column names with empty entries dropped, so "A,,B"
          ' yields two fields.
          If oRow.FieldData("P1803", Nothing).ValueString.StartsWith("<XML") Then
            Dim oXml = New clXMLPropBag(oRow.FieldData("P1803", Nothing).ValueString)
            Dim arrMLFields = New List(Of String)(MakeText(oXml.GetXMLValue("ML", "FIELDS", Nothing)).Split(","c, StringSplitOptions.RemoveEmptyEntries))
            Dim arrMDFields = New List(Of String)(MakeText(oXml.GetXMLValue("MD", "FIELDS", Nothing)).Split(","c, StringSplitOptions.RemoveEmptyEntries))
            Dim sMDGroup = MakeText(oXml.GetXMLValue("MD", "GROUP", ""))
            'Abfrage ausführen und Daten in die Meldung eintragen und als Details
            Dim sQuery = oRow.FieldData("P1820", Nothing).ValueString
            ' Continue For moves on to the next configuration row, not to the next report row.
            If IsEmpty(sQuery) Then Continue For

            ' Only the query type "SQL" is executed; configuration rows of any other type change
            ' nothing.
            If oRow.FieldData("P1819", Nothing).ValueString = "SQL" Then
              Dim paramList As New List(Of DbParameter)
              ' The header row's period text Q3800 is parsed into a date range whose first and
              ' last dates feed @Von and @Bis, while @Produkt, @Periode and @MKID pass the product
              ' and header context to the query.
              Dim oTerms As New clCalcTerms(oMKRow.FieldData("Q3800", Nothing).ValueString, 0)
              paramList.Add(DBLayer.NewParameter("@Produkt", oRow.FieldData("P1999", Nothing).ValueString))
              paramList.Add(DBLayer.NewParameter("@Von", If(oTerms Is Nothing, Date.MaxValue, oTerms.FirstDate)))
              paramList.Add(DBLayer.NewParameter("@Bis", If(oTerms Is Nothing, Date.MaxValue, oTerms.LastDate)))
              paramList.Add(DBLayer.NewParameter("@Periode", oMKRow.FieldData("Q3800", Nothing).ValueString))
              paramList.Add(DBLayer.NewParameter("@MKID", oMKRow.FieldData("Q3000", Nothing).ValueString))
              Dim oDS = oDataBlock.ExecLayer.ExecuteDataTable(sQuery, paramList.ToArray, Nothing, True, -1)
              ' Remembers, per report key, which detail groups were already cleared for this
              ' query's results, so the old detail rows are deleted once and not again after new
              ' rows were added.
              Dim dctMDGroups = New Dictionary(Of String, List(Of String))
              Try
                For Each oTblRow As DataRow In oDS.Rows
                  If oProgress.UserTerminated Then Exit For

                  ' Each ML column is mapped to its field ID by real name and copied onto the
                  ' report row; with several result rows, the values of the last row win.
                  For Each sMLField In arrMLFields
                    sMLField = sMLField.Trim()
                    Dim oFldEntry = FieldMap(FieldMap.FieldIDbyRealName(sMLField))
                    ' The DataRow indexer throws when the result has no column of that name, and
                    ' that lands in the Catch below.
                    Dim oFieldData = oTblRow(sMLField)
                    If Not oFieldData Is Nothing Then
                      oMRRow.SetFieldData(oFldEntry.FieldID, oFieldData, False)
                    End If
                  Next

                  ' When MD fields are configured, each result row becomes one new detail row,
                  ' linked to the report row by Q46Q0 and grouped by Q4800.
                  If arrMDFields.Count > 0 Then
                    Dim oNewMD As clRowData
                    ' Example: a query returning three rows for group "G" deletes the existing
                    ' detail rows for this key and "G" once, then adds three new ones.
                    If Not dctMDGroups.ContainsKey(oMRRow.Key) OrElse Not dctMDGroups(oMRRow.Key).Contains(sMDGroup) Then
                      Dim oSQLMD = New clSQLQueryNew(MD.Table, enSqlFlags.None)
                      oSQLMD.Where.AddSimplePart("Q46Q0", oMRRow.Key)
                      oSQLMD.Where.AddSimplePart("Q4800", sMDGroup)
                      For Each oTmp In oSQLMD.GetRowDataList(oDataBlock)
                        ' Deletion is only queued in the bulk, so it takes effect together with
                        ' the saves at the end.
                        oTmp.DeleteBulk(oRowBulk)
                      Next

                      If dctMDGroups.ContainsKey(oMRRow.Key) Then
                        dctMDGroups(oMRRow.Key).Add(sMDGroup)
                      Else
                        dctMDGroups.Add(oMRRow.Key, New List(Of String) From {sMDGroup})
                      End If
                    End If

                    oNewMD = oDataBlock.GetNewRowWithAutocounter(MD.Table, Nothing)
                    oNewMD.SetFieldData("Q46Q0", oMRRow.Key, False)
                    oNewMD.SetFieldData("Q4800", sMDGroup, False)

                    For Each sMDField In arrMDFields
                      sMDField = sMDField.Trim()
                      Dim oFldEntry = FieldMap(FieldMap.FieldIDbyRealName(sMDField))
                      Dim oFieldData = oTblRow(sMDField)
                      If Not oFieldData Is Nothing Then
                        oNewMD.SetFieldData(oFldEntry.FieldID, oFieldData, False)
                      End If
                    Next
                    oNewMD.SaveBulk(oRowBulk)
                  End If
                Next

                ' The report row is queued only when the copied values actually changed it.
                If oMRRow.Changed Then oMRRow.SaveBulk(oRowBulk)

              Catch ex As Exception
                ' An error shows a message and leaves the method, so the final save is never
                ' reached and nothing queued so far is written.
                ShowError(ex, Nothing, True)
                Exit Sub
              End Try
            End If

          End If

          Next
        ' A report row with a Q06P0 value advances the progress by one per configuration row, one
        ' here, and one more after this block.
        oProgress.Increment(1, Nothing)
      End If
      oProgress.Increment(1, Nothing)
      Next

    ' Without cancellation the bulk is saved directly; after cancellation the user sees how many
    ' updates and additions are queued, and the save runs only for the "Ja" button, whose result
    ' is 1000.
    If Not oProgress.UserTerminated OrElse mdTools.ShowInfo(GetRunningMainForm(), _T("Aktion abgebrochen", Nothing), _T("Sollen die aktualisierten Werte trotz Benutzerabbruch gespeichert werden?", Nothing), _TF("Betroffene Datensätze: {0}", oRowBulk.UpdateList.Count + oRowBulk.AddNewList.Count), Nothing, {_T("Ja", Nothing) & "|1000", _T("Nein", Nothing) & "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
      oRowBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)
    End If

  End Sub


  ''' <summary>
  ''' Works with the BaFin account configuration of the given issuer; oOnComplete runs after the
  ''' protocol entries have been processed.
  ''' </summary>
  Public Shared Sub GetFeedback(ByVal DataBlock As clDataBlock, ByVal riIssuer As clRowIdentifier, Optional oOnComplete As Action = Nothing)
    Dim oConfiguration = clBafinAPI.clBafinAccountConfiguration.GetConfiguration(clFileTransmission.enTransmissionType.enAIFMD, riIssuer)
    Dim oAPI = New clBafinAPI(clFileTransmission.enTransmissionType.enAIFMD, oConfiguration, True)

    ' Selects reporting IDs (C7912) from DU joined with IR, limited to BaFin relations of this
    ' account and the AIFMD type whose C6802 is still empty and whose C7912 is set.
    Dim oSQLQuery As New clSQLQueryNew(DU.Table, enSqlFlags.None)

    oSQLQuery.Fields.Add("C7912")

    oSQLQuery.From.AddTable(IR.Table, JOIN_TYPE.INNER_JOIN)

    oSQLQuery.Where.AddSimplePart("C7803", "BaFin")
    oSQLQuery.Where.AddSimplePart("C7804", oConfiguration.Bafin_AccountID)
    oSQLQuery.Where.AddSimplePart("C6800", clFileTransmission.enTransmissionType.enAIFMD)
    oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("C6802"))
    oSQLQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("C7912"))

    'Erst alle holen für die es Rückmeldungen gibt.
    Dim oData As Object(,) = DataBlock.GetDataEngine().GetListFromQuery(oSQLQuery, False, False, Nothing, True, -1)
    'Rückmeldungen für alle Rückmeldungen holen.
    If Not oData Is Nothing Then
      ' The IDs become nullable integers because the API takes an array of them as its filter.
      Dim idLst As New List(Of Integer?)
      For Each row In oData
        idLst.Add(MakeInt(row))
      Next
      If idLst.Count > 0 Then
        ' .Result blocks the calling thread until the protocol request finishes; a failure
        ' surfaces wrapped in an AggregateException.
        Dim protList = oAPI.GetProtokollAsync(Nothing, Nothing, idLst.ToArray(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).Result
        If Not protList Is Nothing Then
          Dim oRowBuk = New clRowObjectsBulk
          For Each entry In protList
            ' Entries without a reporting ID are ignored; for the others every answer is fetched
            ' and matched to the IR relations of type "C6" with the same reporting ID and account.
            If IsNotEmpty(entry.ReportingId) Then
              Dim answers = oAPI.GetRueckMeldung(MakeInt(entry.ReportingId))

              For Each answer In answers
                Dim sql = New clSQLQueryNew(IR.Table, enSqlFlags.None)
                sql.Where.AddSimplePart("C7803", "BaFin")
                sql.Where.AddSimplePart("C7912", entry.ReportingId)
                sql.Where.AddSimplePart("C7801", "C6")
                sql.Where.AddSimplePart("C7804", oConfiguration.Bafin_AccountID)
                For Each irel In sql.GetRows(Of clInterfaceRelation)(DataBlock, Function(db, rd) New clInterfaceRelation(db, rd))
                  'Antwortdatei speichern  
                  If Not answer.Data Is Nothing AndAlso answer.Data.Length > 0 Then
                    If Not irel.Target Is Nothing AndAlso DataBlock.GetDataEngine().CheckIDExists(irel.Target) Then
                      Dim oTargetFileImport As New clFileTransmission(DataBlock, DataBlock.QueryRow(irel.Target, False))
                      If IsEmpty(oTargetFileImport.History) AndAlso IsNotEmpty(oTargetFileImport.MeldungsKopfID) Then
                        ' The new archive file takes the next FI counter value; its storage name
                        ' keeps the answer file's extension, and the designation is the file name
                        ' without that extension.
                        Dim oNewFile As New clFile(DataBlock, New clRowIdentifier(FI.Table.GetCounterValue(DataBlock), FI.Table))
                        oNewFile.File = MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oNewFile.Identifier, "", IO.Path.GetExtension(answer.FileName)))
                        oNewFile.Designation = IO.Path.GetFileNameWithoutExtension(answer.FileName)
                        oNewFile.FileType = IO.Path.GetExtension(answer.FileName)
                        clArchiveStorage.WriteAllBytes(oNewFile.File, answer.Data)
                        oNewFile.Save(DataBlock)

                        ' History links the transmission to the stored answer file through the
                        ' file's sequence ID.
                        oTargetFileImport.History = oNewFile.SequenceID
                        oTargetFileImport.Save(DataBlock)
                      End If
                    End If
                  ElseIf Not answer.Designations Is Nothing AndAlso answer.Designations.Contains("XML-Datei wurde moeglicherweise doppelt gesendet") Then
                    'Antwortdatei als Text speichern.
                    Dim oTargetFileImport As New clFileTransmission(DataBlock, DataBlock.QueryRow(irel.Target, False))
                    ' Answers without data that report a possible duplicate send store their
                    ' designation lines as UTF-8 text joined by CRLF, named after the transmission
                    ' key plus "_Duplicate"; this branch does not check History first.
                    Dim oNewFile As New clFile(DataBlock, New clRowIdentifier(FI.Table.GetCounterValue(DataBlock), FI.Table))
                    oNewFile.File = MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oNewFile.Identifier, "", IO.Path.GetExtension(answer.FileName)))
                    oNewFile.Designation = oTargetFileImport.Key & "_Duplicate"
                    oNewFile.FileType = IO.Path.GetExtension(answer.FileName)
                    clArchiveStorage.WriteAllBytes(oNewFile.File, System.Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, answer.Designations)))
                    oNewFile.Save(DataBlock)

                    oTargetFileImport.History = oNewFile.SequenceID
                    oTargetFileImport.Save(DataBlock)
                  End If

                Next
              Next
            End If
            oRowBuk.Save(DataBlock, Nothing, Nothing, True, Nothing)
          Next
          ' The callback runs only when the protocol request returned a list.
          If Not oOnComplete Is Nothing Then
            oOnComplete.Invoke()
          End If
        End If
      End If
    Else
      ' This message appears only when the ID query returns Nothing; an empty result shows
      ' nothing.
      ShowInfo(_T("Keine Rückmeldungen importiert", Nothing), _T("Es sind keine Rückmeldungen vorhanden.", Nothing))
    End If

  End Sub


  ''' <summary>
  ''' Returns the saved report file linked to the header row, or Nothing on cancellation or error;
  ''' bOpenReport decides whether the finished PDF is announced and opened.
  ''' </summary>
  Public Shared Function PrintAIFMDReport(oDataBlock As clDataBlock, oVB As clVBA, rdMK As clRowData, Optional oProgress As clProgressCallback = Nothing, Optional bOpenReport As Boolean = True) As clFile
    Try
      Dim oReportFile As New clFile(oDataBlock, New clRowIdentifier(FI.Table.GetCounterValue(oDataBlock), FI.Table))
      ' In archive storage the report file gets its final PDF path right away, and that path also
      ' serves as the output target below.
      If Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then oReportFile.File = MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oReportFile.Identifier, "", "pdf"))

      ' On a real filesystem the output directory comes from Q3804, with quotes trimmed and only
      ' the directory part kept, or else from the export path setting. A trailing backslash is
      ' added so file names can be appended, e.g. "C:\Out\x.pdf" gives "C:\Out\".
      Dim sOutputPath As String = rdMK.FieldData("Q3804", oDataBlock).ValueString
      If IsNotEmpty(sOutputPath) Then
        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
          sOutputPath = FixPath(sOutputPath)
          sOutputPath = IO.Path.GetDirectoryName(sOutputPath.Trim(""""c))
          If Not sOutputPath.EndsWith("\") Then
            sOutputPath &= "\"
          End If
        Else
          sOutputPath = oReportFile.File
        End If
      Else
        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
          sOutputPath = IO.Path.GetDirectoryName(FixPath(Settings.DBProps.ExportPath.Value))
          If Not sOutputPath.EndsWith("\") Then
            sOutputPath &= "\"
          End If
        Else
          sOutputPath = oReportFile.File
        End If
      End If

      Dim oSQL = New clSQLQueryNew(ML.Table, enSqlFlags.None)
      oSQL.Where.AddSimplePart("Q06Q3", rdMK.Key)

      ' One PDF is produced per ML row belonging to this header key.
      Dim dtMeldungen = oDataBlock.DataEngine.GetDataTableFromQuery(oSQL.GetSQL(), True, Nothing, -1)
      If oProgress Is Nothing Then oProgress = New clProgressCallback(1)
      ' Example: three report rows give four PDFs (the cover plus three) and a maximum of 8.
      oProgress.ProgressMax = (dtMeldungen.Rows.Count + 1) * 2
      oProgress.ShowDialog(Nothing)
      If Not oProgress.Running Then oProgress.Start()

      oProgress.Message = _T("Bericht erstellen", Nothing)

      If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
        If Not IO.Directory.Exists(sOutputPath) Then IO.Directory.CreateDirectory(sOutputPath)
        ' The cover report, which has no row identifier, is written first: as a temp file on disk,
        ' or straight into the report file in archive storage.
        oVB.ExportReport("AIFMD_Meldung_AIFM", sOutputPath & "AIFM_Meldung_Temp.pdf", Nothing, Nothing)
        oProgress.IncrementQuick(1)
      Else
        oReportFile.File = oVB.ExportReport("AIFMD_Meldung_AIFM", FixPath(sOutputPath), Nothing, Nothing)
        oProgress.IncrementQuick(1)
      End If
      Dim MLID As String
      ' VB array bounds are upper indices, so the array holds Count + 1 paths: slot 0 for the
      ' cover and slot i + 1 for row i.
      Dim arrPdfs(dtMeldungen.Rows.Count) As String
      If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
        arrPdfs(0) = sOutputPath & "AIFM_Meldung_Temp.pdf"
      Else
        arrPdfs(0) = sOutputPath
      End If

      For i As Integer = 0 To dtMeldungen.Rows.Count - 1
        ' On cancellation every listed PDF that exists is deleted, Q0000 of the data block is set
        ' to the header key, and the progress is closed before returning Nothing.
        If oProgress.UserTerminated Then
          For n As Integer = 0 To arrPdfs.Length - 1
            If clArchiveStorage.Exists(arrPdfs(n)) Then
              IO.File.Delete(arrPdfs(n))
            End If
          Next
          oDataBlock.SetFieldData(New clRowData.clFieldData("Q0000", rdMK.Key))
          oProgress.Done(True)
          oProgress.Dispose()
          Return Nothing
        End If

        MLID = dtMeldungen.Rows(i)("ML_ID").ToString()
        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
          oVB.ExportReport("AIFMD_Meldung_AIF", sOutputPath & "AIFMD_Report_Temp" & i & ".pdf", New clRowIdentifier(MLID, ML.Table), Nothing)
          arrPdfs(i + 1) = sOutputPath & "AIFMD_Report_Temp" & i & ".pdf"
        Else
          Dim oFileML As New clFile(oDataBlock, New clRowIdentifier(FI.Table.GetCounterValue(oDataBlock), FI.Table))
          oFileML.File = MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oFileML.Identifier, "", "pdf"))
          ' Each report row gets its own archive file, whose path becomes the one ExportReport
          ' returns.
          oFileML.File = oVB.ExportReport("AIFMD_Meldung_AIF", FixPath(oFileML.File), New clRowIdentifier(MLID, ML.Table), Nothing)
          arrPdfs(i + 1) = oFileML.File
        End If
        oProgress.IncrementQuick(1)
      Next

      If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
        ' The final name uses Q3800 and Q3000 read from the data block, not from rdMK.
        Dim sSeparateFile = sOutputPath & "AIFMD_Report_" & oDataBlock("Q3800").ValueString & "_" & oDataBlock("Q3000").ValueString 'Pfad zur PDF-Datei nur für Temp Report Dateien 

        Dim iIndex = 1
        ' A free name is found by counting up: if X.pdf and X_1.pdf exist, the result is X_2.pdf.
        If IO.File.Exists(sSeparateFile & ".pdf") Then
          Do While IO.File.Exists(sSeparateFile & "_" & iIndex & ".pdf")
            iIndex += 1
          Loop
          sSeparateFile &= "_" & iIndex & ".pdf"
        Else
          sSeparateFile &= ".pdf"
        End If
        If arrPdfs.Length > 0 Then
          ' The merge result is copied to the final name, and afterwards all temporary PDFs are
          ' deleted.
          clArchiveStorage.Copy(New clReportingExport(oDataBlock, "").MergePdfFiles(arrPdfs, sSeparateFile, "AIFMD", True, oProgress).File, sSeparateFile)
        End If
        For i As Integer = 0 To arrPdfs.Length - 1
          IO.File.Delete(arrPdfs(i))
        Next
        oReportFile.File = sSeparateFile
      Else
        ' In archive storage the merged PDF is written to the report file's own path, and the
        ' designation combines the period and the header key.
        Dim sFileDesignation = "AIFMD_Report_" & rdMK.FieldData("Q3800", oDataBlock).ValueString & "_" & rdMK.Key 'Pfad zur PDF-Datei nur für Temp Report Dateien
        oReportFile.Designation = sFileDesignation
        If arrPdfs.Length > 0 Then
          Call New clReportingExport(oDataBlock, "").MergePdfFiles(arrPdfs, oReportFile.File, "AIFMD", True, oProgress)
        End If
      End If
      ' The report file is linked to the header row before it is saved.
      oReportFile.Target = New clRowIdentifier(rdMK.Key, MK.Table)
      oReportFile.Save()
      ' The report is announced and opened only if the file exists and bOpenReport is set.
      If FileExist(oReportFile.File) Then
        If bOpenReport Then
          ShowInfo(_T("Bericht erfolgreich erstellt", Nothing), Nothing)
          ShowFile(FixPath(oReportFile.File))
        End If
      End If
      oProgress.Done(True)
      Return oReportFile
    Catch ex As Exception
      ' Errors show a message, release the progress dialog and return Nothing.
      ShowError(ex, _T("Der Bericht konnte nicht erstellt werden.", Nothing), True)
      If oProgress IsNot Nothing Then oProgress.Dispose()
      Return Nothing
    End Try
  End Function

End Class
