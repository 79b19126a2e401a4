''' <summary>
''' Packages the data of one report header into a zip archive of XBRL-CSV files and records that
''' archive as a saved file transmission. The constructor stores the data block and the header, and
''' reads the mandator ID from the header. GetFiles looks up the mandator and its address, then
''' builds one CSV per template from the submission table, plus filing indicators, parameters and
''' two JSON descriptors. Everything is collected in memory under a common base name, zipped under
''' the target path, and then registered. The global CSV output settings are switched for the export
''' and set back to semicolon, comma and double quote afterwards.
''' </summary>
Public Class clReportingInfoReg

   Private Mandator As String
   Private DataBlock As clDataBlock
   Private ReferenceDate As Date?
   Private MeldungsKopf As clRowData

   Public Sub New(oDataBlock As clDataBlock, oMeldungsKopf As clRowData)
      Me.DataBlock = oDataBlock
      Me.MeldungsKopf = oMeldungsKopf
      ' The mandator ID is read once here and later serves both as the H0000 filter for the
      ' mandator lookup and, with its quotes doubled, as @MeldeMO in the parameters query.
      Me.Mandator = Me.MeldungsKopf.FieldData("Q332A", Nothing).ValueString
   End Sub

   Public Function GetFiles(strFilePath As String) As List(Of clFileTransmission)
      ' The last date of the period term in Q3800 gives the reference date, and its string form
      ' feeds both the file name and the refPeriod parameter.
      Dim date1 As Date = New clCalcTerms(Me.MeldungsKopf.FieldData("Q3800", Nothing).ValueString, 0).LastDate
      Dim datestring As String = date1.ToString
      Dim csvImportWithEncoding1 As New clCSVImport()
      ' The transmission row is created before any export step, but it is only filled and saved
      ' once the zip has been written.
      Dim fileTransmission As New clFileTransmission(Me.DataBlock, clRowData.GetRowForAddNew(Me.DataBlock, xtbl.DU.Table, xtbl.DU.Table.DefaultOwner()))
      ' These settings apply to every CSV built below: comma delimiter, dot as decimal point and
      ' no quoting.
      mdGlobals.Settings.DBProps.CSvOutputDelimiter.Value = ","
      mdGlobals.Settings.DBProps.CSvOutputDecimalPoint.Value = "."
      mdGlobals.Settings.DBProps.CSvOutputQuote.Value = ""
      Dim dictionary1 As New Dictionary(Of String, Byte())
      Dim sqlQueryNew1 As New clSQLQueryNew(xtbl.MO.Table, enSqlFlags.None)
      sqlQueryNew1.From.AddTable(xtbl.AD.Table, JOIN_TYPE.LEFT_JOIN)
      sqlQueryNew1.Where.AddSimplePart("H0000", Me.Mandator)
      Dim rowData1 As clRowData = sqlQueryNew1.GetFirstRowData(Me.DataBlock)

      ' A missing mandator stops the export with an exception before any file content is built.
      If rowData1 Is Nothing Then
         Throw New ArgumentNullException(mdGlobals._TF("Der Mandant {0} wurde nicht gefunden. Bitte prüfen Sie den ausgewählten Mandant im Meldungskopf.", New [Object]() {Me.Mandator}))
      End If

      Dim fieldData1 As String = rowData1.FieldData("B0860", Nothing).ValueString
      Dim fieldData2 As String = rowData1.FieldData("B0808", Nothing).ValueString
      ' This base name is used three ways: as the top folder inside the archive, as the zip file
      ' name and as the stored FileName. Its timestamp part is today's yyyyMMdd followed by the
      ' current HHmmss and a fixed "000".
      Dim str2 As String = fieldData1 & ".CON_" & fieldData2 & "_DORA010100_DORA_" & datestring & "_" & Today.ToString("yyyyMMdd") & TimeOfDay.ToString("HHmmss") & "000"
      Dim sqlQueryNew2 As New clSQLQueryNew(xtbl.[IS].Table, enSqlFlags.None)
      sqlQueryNew2.Where.AddSimplePart("Q96Q3", Me.DataBlock("Q3000").ValueString)
      Dim rowData2 As clRowData = sqlQueryNew2.GetFirstRowData(Me.DataBlock)

      ' Without any submission row for this header key, the method returns Nothing and writes no
      ' archive.
      If rowData2 Is Nothing Then
         mdTools.ShowError(mdGlobals._T("", Nothing))
         Return Nothing
      End If

      ' Each template ID maps to the number of value columns exported for that template.
      Dim dictionary2 As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)() From {
          {"b_01.01", 6},
          {"b_01.02", 11},
          {"b_01.03", 4},
          {"b_02.01", 5},
          {"b_02.02", 18},
          {"b_02.03", 3},
          {"b_03.01", 3},
          {"b_03.02", 3},
          {"b_03.03", 3},
          {"b_04.01", 4},
          {"b_05.01", 12},
          {"b_05.02", 7},
          {"b_06.01", 10},
          {"b_07.01", 12},
          {"b_99.01", 19}
      }

      For Each current As KeyValuePair(Of String, Integer) In dictionary2
         Dim key As String = current.Key
         Dim num As Integer = current.Value
         Dim list As New List(Of String)()

         ' The column list runs from IS_C0010 up to the count. For b_01.01 with 6, it is IS_C0010
         ' AS c0010 through IS_C0060 AS c0060.
         For num2 As Integer = 1 To num
            Dim text2 As String = num2.ToString("00")

            ' For template b_03.03 only, the third column is exported under the alias c0031
            ' instead of c0030.
            If key = "b_03.03" And num2 = 3 Then
               list.Add($"IS_C0{text2}0 AS c0031")
            Else
               list.Add($"IS_C0{text2}0 AS c0{text2}0")
            End If
         Next

         ' The header key has its quotes doubled. The template ID comes from the fixed table
         ' above.
         Dim strSQL As String = "SELECT " & Join(list.ToArray(), ", ") & " FROM AIFM_IS_InfoRegSubmission WHERE IS_MeldungsKopfID = '" & Replace(Me.DataBlock("Q3000").ValueString, "'", "''") & "' AND IS_TemplateID= '" & key & "'"
         Dim bytes1 As Byte() = System.Text.Encoding.Default.GetBytes(csvImportWithEncoding1.GetCsvFromRecordset(Me.DataBlock.DataEngine.GetDataTableFromQuery(strSQL, True, Nothing, -1)))
         ' Entries land at base\reports\<template>.csv. The keys in the fixed table are distinct,
         ' so Dictionary.Add does not hit a duplicate.
         dictionary1.Add(str2 & "\reports\" & key & ".csv", bytes1)
      Next

      Dim s2 As String = "{" & ControlChars.CrLf &
         "    ""documentInfo"": {" & ControlChars.CrLf &
         "        ""documentType"": ""https://xbrl.org/2021/xbrl-csv""," & ControlChars.CrLf &
         "        ""extends"": [" & ControlChars.CrLf &
         "            ""http://www.eba.europa.eu/eu/fr/xbrl/crr/fws/dora/4.0/mod/dora.json""" & ControlChars.CrLf &
         "        ]" & ControlChars.CrLf &
         "    }" & ControlChars.CrLf &
         "}"
      Dim bytes2 As Byte() = System.Text.Encoding.Default.GetBytes(s2)
      dictionary1.Add(str2 & "\reports\report.json", bytes2)
      ' Each configured report whose name starts with the given prefix yields one indicator row:
      ' 'B' plus the last six characters of its name, marked as reported.
      Dim strSQL1 As String = "SELECT [templateID] = 'B' + RIGHT(RE_ReportName, 6)" & ControlChars.CrLf &
         ControlChars.Tab & ", [reported] = 'true'" & ControlChars.CrLf &
         "FROM Config_RE_Reports" & ControlChars.CrLf &
         "WHERE RE_ReportName LIKE 'Informationsregister_Meldung_%'"
      Dim bytes3 As Byte() = System.Text.Encoding.Default.GetBytes(csvImportWithEncoding1.GetCsvFromRecordset(Me.DataBlock.DataEngine.GetDataTableFromQuery(strSQL1, True, Nothing, -1)))
      dictionary1.Add(str2 & "\reports\FilingIndicators.csv", bytes3)
      ' This query returns name/value rows for the entity ID (the address LEI with a ".CON"
      ' suffix), the reference period, the base currency and zero decimals.
      Dim strSQL2 As String = "DECLARE @Temp TABLE (name VARCHAR(MAX), value VARCHAR(MAX));" & ControlChars.CrLf &
         "DECLARE @MeldeMO VARCHAR(MAX) = '" & Replace(Me.Mandator, "'", "''") & "';" & ControlChars.CrLf &
         "INSERT INTO @Temp" & ControlChars.CrLf &
         "SELECT DISTINCT name='entityID', 'rs:' + AD_LEI + '.CON' FROM Agentur_MO_Mandator LEFT JOIN Agentur_AD_Adressen ON AD_ID = MO_AddressID AND AD_Owner = MO_Vertrieb WHERE MO_ID = @MeldeMO" & ControlChars.CrLf &
         "INSERT INTO @Temp" & ControlChars.CrLf &
         "VALUES" & ControlChars.CrLf &
         "('refPeriod', '" & Replace(datestring, "'", "''") & "')," & ControlChars.CrLf &
         "('baseCurrency', 'iso4217:EUR')," & ControlChars.CrLf &
         "('decimalsInteger', '0')," & ControlChars.CrLf &
         "('decimalsMonetary', '0');" & ControlChars.CrLf &
         "SELECT * FROM @Temp"
      Dim bytes4 As Byte() = System.Text.Encoding.Default.GetBytes(csvImportWithEncoding1.GetCsvFromRecordset(Me.DataBlock.DataEngine.GetDataTableFromQuery(strSQL2, True, Nothing, -1)))
      dictionary1.Add(str2 & "\reports\parameters.csv", bytes4)
      Dim s As String = "{" & ControlChars.CrLf &
         "  ""documentInfo"": {" & ControlChars.CrLf &
         "   ""documentType"": ""https://xbrl.org/report-package/2023""" & ControlChars.CrLf &
         "  }" & ControlChars.CrLf &
         "}"
      Dim bytes5 As Byte() = System.Text.Encoding.Default.GetBytes(s)
      dictionary1.Add(str2 & "\META-INF\reportPackage.json", bytes5)
      ' The zip path is a plain concatenation, so strFilePath must already end with a path
      ' separator.
      mdZipUnZip.SimpleZip(strFilePath & str2 & ".zip", dictionary1, Nothing)
      ' These values restore the CSV settings to semicolon, comma and double quote.
      mdGlobals.Settings.DBProps.CSvOutputDelimiter.Value = ";"
      mdGlobals.Settings.DBProps.CSvOutputDecimalPoint.Value = ","
      mdGlobals.Settings.DBProps.CSvOutputQuote.Value = """"
      fileTransmission.Type = clFileTransmission.enTransmissionType.enBaFinInfoReg
      fileTransmission.FilePath = strFilePath & str2 & ".zip"
      fileTransmission.FileName = str2 & ".zip"
      fileTransmission.FileType = "zip"
      fileTransmission.MeldungsKopfID = Me.MeldungsKopf.Key
      fileTransmission.SubmissionType = clReporting.GetSubMissionType(Me.MeldungsKopf, Nothing)
      fileTransmission.Save(Me.DataBlock)
      ' On success the result always holds exactly this one saved transmission.
      Dim fileTransmissionList1 = New List(Of clFileTransmission) From {fileTransmission}
      Return fileTransmissionList1
   End Function
End Class
