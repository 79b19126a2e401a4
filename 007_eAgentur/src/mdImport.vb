' Imports data into the data block from CSV text, downloadable Excel templates, reporting-value
' workbooks and zip archives. In most paths a DataTable is prepared and then handed to
' clImport.ImportData, together with per-table import rights and a column-to-field mapping.
' ImportCSV builds the table from raw bytes and derives the mapping from the field map.
' ImportTemplate parses an uploaded template and dispatches by template name to helpers that add
' derived columns. ImportValues runs a fixed pipeline that fills aliased columns, derives types,
' resolves or creates plans, their links to the report header and their plan parts, fills constant
' columns, imports, and then offers to delete earlier booking data.
Imports System.IO
Imports System.Net
Imports eAgentur.Net.Tools

Public Module mdImport

#Region "Constants"

    ''' <summary>
    ''' Template base names. ImportTemplate has a case only for the issuer and product names; any
    ''' other name reaches the not-importable message there.
    ''' </summary>
    Public Const FileName_IssuerTemplate As String = "Import_Gesellschaft_Stammdaten"

    Public Const FileName_ProductTemplate As String = "Import_Produkt_Stammdaten"

    Public Const FileName_CRS_Accounts_Template As String = "Import_CRS_Anleger"

    Public Const FileName_FATCA_Accounts_Template As String = "Import_FATCA_Anleger"

    Public Const FileName_AWZEL_Values_Template As String = "Import_AWZEL_Werte"

    Public Const FileName_AUSWI_Values_Template As String = "Import_AUSWI_Werte"

    Public Const FileName_InvV_Values_Template As String = "Import_InvV_Werte"

    Friend Const GermanDateFormat As String = "dd.MM.yyyy"

    ''' <summary>
    ''' Relative path of the single zip holding every template. OpenTemplateFile appends it to the
    ''' update base address.
    ''' </summary>
    Private Const mstrBaseProcesssURL As String = "import/Templates/index.zip"

#End Region

    ''' <summary>
    ''' Cache of plan rows per report header key. It is recreated at the start of ImportValues and
    ''' is Nothing before that, so the helpers that read it depend on running inside that pipeline.
    ''' LinkPlan and CreateNewPlanForReport append to the cached list, so later rows of the same
    ''' import find plans that earlier rows linked or created.
    ''' </summary>
    Private mDictPlans As Dictionary(Of String, List(Of clRowData))

    ''' <summary>
    ''' Maps a list of field IDs to a report type name; CreatePosten looks a list up by its type to
    ''' know which columns a plan part must match. Keys are list instances compared by reference, so
    ''' each AddFields call adds new entries rather than replacing earlier ones.
    ''' </summary>
    Private colFieldsPP As New Dictionary(Of List(Of String), String)

#Region "CSV"

    ''' <summary>
    ''' Reads the whole file into memory and delegates to the byte-array overload with every option
    ''' unchanged.
    ''' </summary>
    Public Function ImportCSV(oDataBlock As clDataBlock,
                              strTableID As String,
                              strFilePath As String,
                              Optional bContainsProductColumn As Boolean = False,
                              Optional strDelimiter As Char = ";"c,
                              Optional oColMapping As Dictionary(Of String, String) = Nothing,
                              Optional oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights) = Nothing,
                              Optional strProduct As String = Nothing,
                              Optional oProgressCallback As clProgressCallback = Nothing,
                              Optional strEncoding As String = "UTF-8") As Boolean

        Return ImportCSV(oDataBlock, strTableID, File.ReadAllBytes(strFilePath), bContainsProductColumn, strDelimiter, oColMapping, oRights, strProduct, oProgressCallback, strEncoding)
    End Function

    Public Function ImportCSV(oDataBlock As clDataBlock,
                              strTableID As String,
                              arrData As Byte(),
                              Optional bContainsProductColumn As Boolean = False,
                              Optional strDelimiter As Char = ";"c,
                              Optional oColMapping As Dictionary(Of String, String) = Nothing,
                              Optional oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights) = Nothing,
                              Optional strProduct As String = Nothing,
                              Optional oProgressCallback As clProgressCallback = Nothing,
                              Optional strEncoding As String = "UTF-8") As Boolean

        ' The text is decoded with the named encoding and then split on CR and LF with empty
        ' entries dropped, so CRLF, LF and CR endings each yield one entry per line and blank
        ' lines vanish. Splitting is literal: a delimiter or line break inside quotes still
        ' splits.
        Dim oFile() As String = Text.Encoding.GetEncoding(strEncoding).GetString(arrData).Split(New Char() {ControlChars.Cr, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        Dim oDt As New DataTable()

        ' iNumCols is the last column index taken from the header line; for example, the header
        ' "A;B;C" gives 2, and the loop adds columns 0 to 2. Header texts become column names, so
        ' a repeated header name makes Columns.Add throw.
        Dim iNumCols As Integer = oFile.First.Split(strDelimiter).Length - 1
        For iColumnIndex As Integer = 0 To iNumCols
            oDt.Columns.Add(New DataColumn(oFile.First.Split(strDelimiter)(iColumnIndex), GetType(String)))
        Next

        For Each strRow As String In oFile
            ' Any line whose text equals the header is skipped, including a data line that happens
            ' to repeat the header.
            If strRow <> oFile.First Then
                Dim strValues As IEnumerable(Of String) = strRow.Split(strDelimiter).Select(Function(strField) strField)
                Dim dtr As DataRow = oDt.Rows.Add()
                ' Assigning ItemArray throws when a line has more fields than the header. Columns
                ' beyond a shorter line's field count keep their default value.
                dtr.ItemArray = strValues.ToArray
            End If
        Next

        ' Without explicit rights, only the target table is granted rights, with both flags of
        ' clImportRights set.
        If oRights Is Nothing Then
            oRights = New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
            oRights.Add(oDataBlock.TableMap(strTableID), New clImport.clImportRights(True, True))
        End If

        ' Builds the mapping by looking up each header in Config_FL_Fieldmap under the name
        ' "<table>_<header>". For example, table "AD" with the header "Name" is looked up as
        ' "AD_Name". Quotes are doubled for the SQL literal, and headers without a match stay
        ' unmapped, so ImportData ignores those columns.
        If oColMapping Is Nothing Then
            oColMapping = New Dictionary(Of String, String)
            For Each strColumnname As String In oFile.First.Split(strDelimiter)
                Dim strFieldID As String = oDataBlock.GetDataEngine.GetStrFromQuery("SELECT FL_FieldID FROM Config_FL_Fieldmap WHERE FL_TableID = '" & strTableID.Replace("'", "''") & "' AND FL_FieldName = '" & (strTableID & "_" & strColumnname).Replace("'", "''") & "'")
                If Not String.IsNullOrEmpty(strFieldID) Then
                    oColMapping.Add(strColumnname, strFieldID)
                End If
            Next
        End If

        If oProgressCallback Is Nothing Then
            oProgressCallback = New clProgressCallback(1)
        End If

        ' The result is whatever ImportData reports. strProduct and the product-column flag pass
        ' through untouched.
        Return clImport.ImportData(oDataBlock, oRights, oDt, oColMapping, oProgressCallback, strProduct, bContainsProductColumn)
    End Function

#End Region

#Region "Templates"

    ''' <summary>
    ''' Downloads the whole template zip on each call, unpacks it in memory, writes the entry
    ''' "&lt;name&gt;.xlsx" to a temporary file and opens it with the shell's default handler.
    ''' Download failures propagate from DownloadData; only a missing entry leads to the error
    ''' message.
    ''' </summary>
    Public Sub OpenTemplateFile(strFilename As String)
        Dim strFilenameFixed As String = strFilename & ".xlsx"

        Dim strUrlMimevel As String = $"https://updates.example/update/{mstrBaseProcesssURL}"
        Dim oClient As WebClient = mdEService.CreateWebClient
        Dim strdata As Byte() = oClient.DownloadData(strUrlMimevel)
        Dim strStream As New MemoryStream(strdata)

        Dim oFiles As Generic.Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(strStream)
        If oFiles.ContainsKey(strFilenameFixed) Then
            Dim strTemporaryFileName As String = mdTemporaryFiles.GetTemporaryFileName("xlsx", False, strFilename, "").BuildUp
            File.WriteAllBytes(strTemporaryFileName, oFiles(strFilenameFixed))
            mdTools.ShellExecute("OPEN", strTemporaryFileName)
        Else
            mdTools.ShowError(mdGlobals._TF("Die Vorlage {0} konnte nicht heruntergeladen werden.", strFilenameFixed))
        End If
    End Sub

    ''' <summary>
    ''' The upload is parsed as semicolon-separated text with a header and a row offset of 3.
    ''' Parsing runs before the template name is checked and sits outside the Try, so parse errors
    ''' propagate to the caller even for names that would not be importable.
    ''' </summary>
    Public Sub ImportTemplate(oDatablock As clDataBlock,
                              strTemplateName As String,
                              strFilePath As String)

        Dim oImportEngine As New clCSVImport With {
            .Delimiter = ";",
            .Quote = """",
            .HasHeader = True,
            .FileName = strFilePath,
            .CellOffsetColumn = 0,
            .CellOffsetRow = 3
        }
        oImportEngine.Parse(oDatablock)

        Dim oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        Dim oReceivedData As DataTable = oImportEngine.Recordset

        Try
            ' Each helper adds its own derived columns, imports, and returns the rights it used.
            ' The success message needs those rights, so the unknown-name case exits before
            ' reaching it.
            Select Case strTemplateName
                Case FileName_IssuerTemplate
                    oRights = ImportIssuerTemplate(oDatablock, oReceivedData)

                Case FileName_ProductTemplate
                    oRights = ImportProductTemplate(oDatablock, oReceivedData)

                Case Else
                    mdTools.ShowInfo(mdGlobals._T("Aktion nicht möglich"), mdGlobals._TF("Die Importvorlage ""{0}"" kann nicht importiert werden.", strTemplateName))
                    Exit Sub
            End Select

            frmImport.ShowImportMessageSuccess(oRights, oReceivedData)
        Catch ex As Exception
            mdTools.ShowError(ex, ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures the address-type column for B0891 exists. When the sheet lacks it, every row gets
    ''' the company type as an integer; an existing column is left untouched, blanks included. It
    ''' then imports into the AD and GS tables with full rights, no progress callback and no
    ''' product, and returns those rights for the success message.
    ''' </summary>
    Private Function ImportIssuerTemplate(oDataBlock As clDataBlock,
                                          dtData As DataTable) As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)

        'Get table layout
        If dtData.Columns(mdGlobals.FieldMap("B0891").RealFieldName) Is Nothing Then
            dtData.Columns.Add(New DataColumn(mdGlobals.FieldMap("B0891").RealFieldName, GetType(Integer)))
            For Each dtr As DataRow In dtData.Rows
                dtr.Item(mdGlobals.FieldMap("B0891").RealFieldName) = mdTypes.MakeInt(clAddress.enAddressType.enCompany)
            Next
        End If

        Dim dictColumnMapping As New Dictionary(Of String, String)
        ' The mapping is always empty at this point, so auto-assignment always supplies it.
        If dictColumnMapping.Count = 0 Then
            dictColumnMapping = clImport.AutoAssignColumns(oDataBlock, dtData)
        End If

        Dim dictRights As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        dictRights.Add(xtbl.AD.Table, New clImport.clImportRights(True, True))
        dictRights.Add(xtbl.GS.Table, New clImport.clImportRights(True, True))

        clImport.ImportData(oDataBlock, dictRights, dtData, dictColumnMapping, Nothing, "", False)

        Return dictRights
    End Function

    ''' <summary>
    ''' When the sheet lacks them, adds derived columns: B0870 is copied from 21001 (only if the
    ''' field map knows B0870), 21999 is copied from 21000, and 24000 is copied from 21000 together
    ''' with 24999 set to the MN table's default owner. It then imports into PR, AD and MN with the
    ''' product-column flag set. The 24999 column is only ever created alongside 24000.
    ''' </summary>
    Private Function ImportProductTemplate(oDataBlock As clDataBlock,
                                           dtData As DataTable) As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)

        'Get table Layout
        If mdGlobals.FieldMap.ContainsKey("B0870") Then
            If dtData.Columns(mdGlobals.FieldMap("B0870").RealFieldName) Is Nothing Then
                dtData.Columns.Add(New DataColumn(mdGlobals.FieldMap("B0870").RealFieldName, GetType(String)))
                For Each dtr As DataRow In dtData.Rows
                    ' The source column for 21001 must exist in the sheet, or the Item lookup
                    ' throws.
                    dtr.Item(mdGlobals.FieldMap("B0870").RealFieldName) = dtr.Item(mdGlobals.FieldMap("21001").RealFieldName)
                Next
            End If
        End If

        If dtData.Columns(mdGlobals.FieldMap("21999").RealFieldName) Is Nothing Then
            dtData.Columns.Add(New DataColumn(mdGlobals.FieldMap("21999").RealFieldName, GetType(String)))
            For Each dtr As DataRow In dtData.Rows
                dtr.Item(mdGlobals.FieldMap("21999").RealFieldName) = dtr.Item(mdGlobals.FieldMap("21000").RealFieldName)
            Next
        End If

        If dtData.Columns(mdGlobals.FieldMap("24000").RealFieldName) Is Nothing Then
            dtData.Columns.Add(New DataColumn(mdGlobals.FieldMap("24000").RealFieldName, GetType(String)))
            dtData.Columns.Add(New DataColumn(mdGlobals.FieldMap("24999").RealFieldName, GetType(String)))
            For Each dtr As DataRow In dtData.Rows
                dtr.Item(mdGlobals.FieldMap("24000").RealFieldName) = dtr.Item(mdGlobals.FieldMap("21000").RealFieldName)
                dtr.Item(mdGlobals.FieldMap("24999").RealFieldName) = xtbl.MN.Table.DefaultOwner
            Next
        End If

        Dim dictColumnMapping As New Dictionary(Of String, String)
        If dictColumnMapping.Count = 0 Then
            dictColumnMapping = clImport.AutoAssignColumns(oDataBlock, dtData)
        End If

        Dim dictRights As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        dictRights.Add(xtbl.PR.Table, New clImport.clImportRights(True, True))
        dictRights.Add(xtbl.AD.Table, New clImport.clImportRights(True, True))
        dictRights.Add(xtbl.MN.Table, New clImport.clImportRights(True, True))

        ' Unlike the issuer import, this passes True for the product-column flag.
        clImport.ImportData(oDataBlock, dictRights, dtData, dictColumnMapping, Nothing, "", True)

        Return dictRights
    End Function

#End Region

#Region "Templatewerte"

    ''' <summary>
    ''' The pipeline order matters. The type column P06Q2 must be filled before plans are looked up,
    ''' because plan matching uses owner and type. Plan columns must be resolved before plan parts
    ''' are created, so that plans created earlier are in the cache. The deletion bulk is built
    ''' before ImportData runs, so newly imported bookings are never queued for deletion.
    ''' </summary>
    Public Sub ImportValues(strType As String, oStream As Stream, strFileName As String, strOwnerField As String, Datablock As clDataBlock)
        ' The progress window is disposed by Using on every exit, including the early Exit Sub
        ' paths.
        Using frmIndeterminatedProgress.ShowProgress(mdForm.GetRunningMainForm)
            ' AddFields runs before the cache is reset, so CreatePosten can find key lists for
            ' strType.
            AddFields()
            mDictPlans = New Dictionary(Of String, List(Of clRowData))

            Dim rdMK As clRowData = Datablock.GetRow(xtbl.MK.Table)
            ' The stream bytes are parsed as xlsx with a row offset of 3. The file name is only
            ' used after FixPath.
            Dim oImportEngine As New clCSVImport With {
                .FileName = mdTools.FixPath(strFileName),
                .ByteData = mdGlobals.ReadAllBytes(oStream),
                .ByteDataFileType = "xlsx",
                .CellOffsetRow = 3
            }
            oImportEngine.Parse(Datablock)
            'Read Excel
            Dim oColumnMapping As Dictionary(Of String, String)
            Dim oReceivedData As DataTable = oImportEngine.Recordset

            ' A report header with a period in Q3800 is required. This is checked after parsing,
            ' so the workbook is still read when the import is then cancelled.
            If mdTools.IsEmpty(rdMK.FieldData("Q3800").ValueString) Then
                mdTools.ShowInfo(mdGlobals._T("Import abgebrochen"), mdGlobals._T("Es muss ein Meldungskopf mit gültiger Meldungsperiode ausgewählt werden"))
                Exit Sub
            End If

            ' A Nothing recordset means the parser produced no table.
            If oReceivedData Is Nothing Then
                mdTools.ShowError(mdGlobals._T("Fehler in den angegebenen Daten"))
                Exit Sub
            End If

            'Fill empty rows
            FillEmptyRows(oReceivedData, GetAliases(strOwnerField), True)

            'Create Name column
            Dim bNameMissing As Boolean = CreateMissingColumn(oReceivedData, GetRealFieldName("P0800"))

            ' Just above, alias columns were copied from existing sheet columns (60999, P1999,
            ' 8A999 and P2999 from the owner column, and 60664 from P1808), and P0800 was created
            ' empty if it was missing. GetTypes only runs when the type column had to be created;
            ' when the name was missing too, it also builds names from the type and the owner.
            If CreateMissingColumn(oReceivedData, GetRealFieldName("P06Q2")) Then
                GetTypes(oReceivedData, strType, bNameMissing, Datablock, strOwnerField)
            End If

            'Get Key
            AssignExistingColumn(oReceivedData, rdMK, "Q0000", strOwnerField, Datablock)
            ' Q0000 is resolved before P0000. That pass may link plans to the header or create
            ' them, and both steps add them to the cache, so the P0000 pass finds them. Each pass
            ' only fills a column the sheet did not already contain.
            AssignExistingColumn(oReceivedData, rdMK, "P0000", strOwnerField, Datablock)

            'Get Posten
            If CreateMissingColumn(oReceivedData, GetRealFieldName("P1000")) Then
                ' Plan parts are resolved only when the sheet has no P1000 column.
                CreatePosten(oReceivedData, strType, rdMK, strOwnerField, Datablock)
            End If

            'Fill empty rows
            FillEmptyRows(oReceivedData, GetAssignedValues(New clCalcTerms(rdMK.FieldData("Q3800").ValueString, 0), rdMK))

            'Create Matchcolumns
            Dim dictColumns As New Dictionary(Of String, String)
            ' Just above, the constant columns from GetAssignedValues were added, each only if
            ' missing. The mapping starts empty, so auto-assignment always supplies it.
            If dictColumns.Count = 0 Then
                dictColumns = clImport.AutoAssignColumns(Datablock, oReceivedData)
            End If

            'Delete previous data
            oColumnMapping = dictColumns
            ' Rights cover each table that a mapped field belongs to. The deletion bulk is only
            ' queued here; FinishImport saves it only after a successful import and the user's
            ' choice.
            FinishImport(Datablock, GetImportRights(oColumnMapping), oReceivedData, oColumnMapping, DeleteCurrentBookingData(rdMK, oReceivedData, Datablock))
        End Using
    End Sub

    ''' <summary>
    ''' For each zip entry whose file name starts with "b_", the CSV is parsed, and every record
    ''' becomes a new IS row tied to the header's Q3000 and named after the file without ".csv". All
    ''' rows go into one bulk that is saved at the end, so an unparsable entry exits before
    ''' anything, including rows from earlier entries, is stored.
    ''' </summary>
    Public Sub ImportInfoRegValues(oStream As Stream, strFilePath As String, Datablock As clDataBlock)
        Dim rdMK As clRowData = Datablock.GetRow(xtbl.MK.Table)

        Dim oFiles As Generic.Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContentStreamEntries(oStream)

        Dim oBulk As New clRowObjectsBulk
        For Each pair As KeyValuePair(Of String, Byte()) In oFiles
            Dim strFileName As String = pair.Key
            Dim arrContent As Byte() = pair.Value

            If clArchiveStoragePath.GetFileName(strFileName).StartsWith("b_") Then 'This is a file with Bookings
                Dim Import As New clCSVImport With {
                    .FileName = mdTools.FixPath(strFileName),
                    .ByteData = arrContent,
                    .ByteDataFileType = "csv"
                }
                Import.Parse(Datablock)
                Dim dtData As DataTable = Import.Recordset

                If dtData Is Nothing Then
                    mdTools.ShowError(mdGlobals._T("Fehler in den angegebenen Daten"))
                    Exit Sub
                End If

                For Each drData As DataRow In dtData.Rows
                    Dim rdInfoReg As clRowData = clRowData.GetRowForAddNew(Datablock, xtbl.IS.Table)
                    rdInfoReg.SetFieldData("Q96Q3", rdMK.FieldData("Q3000"))
                    rdInfoReg.SetFieldData("Q9800", clArchiveStoragePath.GetFileName(strFileName).Replace(".csv", ""))

                    ' Column 0 is not stored. Column i goes to "Q98" plus i as two digits; for
                    ' example, four columns fill Q9801 to Q9803, and column 10 would fill Q9810.
                    For i As Integer = 1 To drData.Table.Columns.Count - 1
                        rdInfoReg.SetFieldData("Q98" & i.ToString("00"), drData.Item(i))
                    Next

                    rdInfoReg.SaveBulk(oBulk)
                Next
            End If
        Next

        oBulk.Save(Datablock)
    End Sub

    ''' <summary>
    ''' Keys are target columns and values are source column names. FillEmptyRows uses these in
    ''' Excel mode to copy cell values, so each source column must exist in the sheet.
    ''' </summary>
    Private Function GetAliases(strOwnerField As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {GetRealFieldName("60999"), GetRealFieldName(strOwnerField)},
            {GetRealFieldName("P1999"), GetRealFieldName(strOwnerField)},
            {GetRealFieldName("8A999"), GetRealFieldName(strOwnerField)},
            {GetRealFieldName("60664"), GetRealFieldName("P1808")},
            {GetRealFieldName("P2999"), GetRealFieldName(strOwnerField)}
        }
    End Function

    ''' <summary>
    ''' Constant values for columns the sheet may lack. Both date fields get the last date of the
    ''' header's period, and Q06Q3 gets the header's Q3000.
    ''' </summary>
    Private Function GetAssignedValues(oPeriode As clCalcTerms,
                                       rdMK As clRowData) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {GetRealFieldName("P1724"), mdGlobals.Settings.UID},
            {GetRealFieldName("P1819"), "Eingabe"},
            {GetRealFieldName("60005"), oPeriode.LastDate},
            {GetRealFieldName("60008"), mdGlobals.Settings.DBProps.CounterStartPlanType.Value},
            {GetRealFieldName("60003"), "Import"},
            {GetRealFieldName("60800"), oPeriode.LastDate},
            {GetRealFieldName("Q06Q3"), rdMK.FieldData("Q3000").ValueString},
            {GetRealFieldName("H0999"), "System"}
        }
    End Function

    ''' <summary>
    ''' For BBk_InvV, the type depends on the P16P5 prefix: "011_A3" starts with "011_A" and gets
    ''' InvV_10390, "011_B" gets InvV_10391, and "010_x" gets 10390. Other report types take the
    ''' first type row. First throws if the named type is absent, and lisTypes(0) throws when the
    ''' query returned no rows.
    ''' </summary>
    Private Sub GetTypes(dtData As DataTable, strType As String, bMissingName As Boolean, Datablock As clDataBlock, strOwnerField As String)
        Dim oTypes As New clSQLQueryNew(xtbl.MT.Table, enSqlFlags.None)
        oTypes.Where.AddSimplePart("Q2803", strType)
        Dim lisTypes As List(Of clRowData) = oTypes.GetRowDataList(Datablock)

        Dim oPYQuery As New clSQLQueryNew(xtbl.PY.Table, enSqlFlags.None)
        Dim lisPY As List(Of clRowData) = oPYQuery.GetRowDataList(Datablock)

        For Each drData As DataRow In dtData.Rows
            Dim rdType As clRowData
            If strType = "BBk_InvV" Then
                If mdTypes.MakeText(drData.Item(GetRealFieldName("P16P5"))).StartsWith("010_") OrElse mdTypes.MakeText(drData.Item(GetRealFieldName("P16P5"))).StartsWith("011_A") Then
                    rdType = lisTypes.First(Function(rdMT As clRowData) rdMT.FieldData("Q2000").ValueString = "InvV_10390")
                Else
                    rdType = lisTypes.First(Function(rdMT As clRowData) rdMT.FieldData("Q2000").ValueString = "InvV_10391")
                End If
            Else
                rdType = lisTypes(0)
            End If

            ' P16P5 is rewritten to the matching PY key only after the type was chosen, so the
            ' prefix test above sees the original sheet value.
            Dim rdPY As clRowData = lisPY.FirstOrDefault(Function(row As clRowData) row.FieldData("P5800").ValueString = mdTypes.MakeText(drData.Item(GetRealFieldName("P16P5"))))
            If Not rdPY Is Nothing Then
                drData.Item(GetRealFieldName("P16P5")) = rdPY.FieldData("P5000").ValueString
            End If
            drData.Item(GetRealFieldName("P06Q2")) = rdType.FieldData("Q2000").ValueString

            If bMissingName Then
                ' The name is the type code, a space and the owner value, for example "InvV_10391
                ' 4711" for the owner 4711.
                drData.Item(GetRealFieldName("P0800")) = rdType.FieldData("Q2000").ValueString & " " & mdTypes.MakeText(drData.Item(GetRealFieldName(strOwnerField)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects the distinct tables of all mapped field IDs and grants each full rights; for
    ''' example, fields from PP and BD give two entries. Every mapped ID must be known to FieldMap.
    ''' </summary>
    Private Function GetImportRights(oColumns As Dictionary(Of String, String)) As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        Dim lstValues As New List(Of String)(oColumns.Values)
        Dim oTables As New List(Of mdFieldmap.TableMap.Entry)

        lstValues.ForEach(Sub(strFieldID) oTables.Add(mdGlobals.FieldMap(strFieldID).Table))
        oTables = oTables.Distinct.ToList

        Dim oResult As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        oTables.ForEach(Sub(oTable) oResult.Add(oTable, New clImport.clImportRights(True, True)))
        Return oResult
    End Function

    ''' <summary>
    ''' Creates the five plan-part columns, then resolves a plan part per row. It matches on each
    ''' key field of the report type, and a stored blank or null value counts as a match, so a plan
    ''' part with empty criteria fits any row. On a hit, the part's keys and the next sort value are
    ''' copied. Otherwise new PP and PN keys and the next account type are assigned, with the sort
    ''' value taken from the row's plan or set to 10000.
    ''' </summary>
    Private Sub CreatePosten(dtData As DataTable, strType As String, rdMK As clRowData, strOwnerField As String, Datablock As clDataBlock)
        Call (New List(Of String) From {"P2000", "P1000", "P1802", "P1810", "60661"}).ForEach(Sub(strColumn) CreateMissingColumn(dtData, GetRealFieldName(strColumn)))

        Dim rdPlans As List(Of clRowData)
        ' Loads the header's plans once per import. AssignExistingColumn normally filled this
        ' entry already.
        If Not mDictPlans.ContainsKey(rdMK.Key) Then
            Dim oPLQuery As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
            oPLQuery.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
            oPLQuery.Where.AddSimplePart("Q06Q3", rdMK.Key)

            mDictPlans.AddOrSet(rdMK.Key, oPLQuery.GetRowDataList(Datablock))
        End If
        rdPlans = mDictPlans(rdMK.Key)

        For Each drData As DataRow In dtData.Rows
            Dim strKeys As List(Of String) = colFieldsPP.GetKeyByValue(strType)

            Dim oPPQuery As clSQLQueryNew = QueryPlanForReport(drData, strOwnerField, rdMK, True)
            oPPQuery.From.AddTable(xtbl.PN.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oPPQuery.From.AddTable(xtbl.PP.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

            For Each strKey As String In strKeys
                ' Each key field adds its own OR group (equal to the row value, or empty/null),
                ' and the groups are combined with the query's other conditions.
                Dim oWhere As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                ' The sheet must contain a column for every key field of the type, or the row
                ' lookup throws.
                oWhere.AddSimplePart(mdGlobals.FieldMap(strKey), drData(GetRealFieldName(strKey)), mdPublicEnums.enClause_Operator.Clause_Equals)
                oWhere.AddSimplePart(mdGlobals.FieldMap(strKey), "", mdPublicEnums.enClause_Operator.Clause_EqualOrNull)
                oPPQuery.Where.Parts.Add(oWhere)
            Next

            Dim rdPP As clRowData = oPPQuery.GetFirstRowData(Datablock)

            If Not rdPP Is Nothing Then
                drData.Item(GetRealFieldName("P1000")) = rdPP.FieldData("P1000").ValueString
                drData.Item(GetRealFieldName("P2000")) = rdPP.FieldData("P2000").ValueString
                drData.Item(GetRealFieldName("P1802")) = rdPP.FieldData("P1802").ValueString
                drData.Item(GetRealFieldName("P1810")) = clPlanPart.GetNextSortValue(Datablock, "P1", rdPP.FieldData("P1000").ValueString)
                drData.Item(GetRealFieldName("60661")) = rdPP.FieldData("P1802").ValueString

            Else
                ' Only the keys of these new PP and PN rows are used here; neither row is saved in
                ' this method.
                rdPP = clRowData.GetRowForAddNew(Datablock, xtbl.PP.Table, mdTypes.MakeText(drData.Item(GetRealFieldName(strOwnerField))))
                Dim intAcctType As Integer = clPlanPart.GetNextAcctType(Datablock, mdGlobals.Settings.DBProps.CounterStartPlanType.Value, "P1", mdTypes.MakeText(drData.Item(GetRealFieldName(strOwnerField))))

                Dim rdPN As clRowData = clRowData.GetRowForAddNew(Datablock, xtbl.PN.Table, mdGlobals.Settings.UID)
                Dim rdPL As clRowData = FetchPlanForReport(Datablock, dtData, drData, rdPlans, rdMK, strOwnerField)
                If Not rdPL Is Nothing Then
                    Dim intSortValue As Integer? = clPlanPart.GetNextSortValue(Datablock, "P1", rdPL.Key)
                    ' When no next sort value exists, the P1810 cell stays empty.
                    If intSortValue.HasValue = True Then
                        drData.Item(GetRealFieldName("P1810")) = intSortValue.Value
                    End If
                Else
                    drData.Item(GetRealFieldName("P1810")) = 10000
                End If

                drData.Item(GetRealFieldName("P2000")) = rdPN.Key
                drData.Item(GetRealFieldName("P1000")) = rdPP.Key
                drData.Item(GetRealFieldName("P1802")) = intAcctType
                drData.Item(GetRealFieldName("60661")) = intAcctType
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queues deletions, without performing them, for the booking rows tied to this header whose
    ''' date 60005 lies inside the header's period. Only owners listed in the sheet's 60999 column
    ''' are included. PP is joined through the field pairs of the explicit join entry, then PN, PL
    ''' and ML with their default joins.
    ''' </summary>
    Private Function DeleteCurrentBookingData(rdMK As clRowData, dtData As DataTable, Datablock As clDataBlock) As clRowObjectsBulk
        Dim oBDQuery As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
        oBDQuery.Fields.AddRange(xtbl.BD.Table.Fields)
        oBDQuery.From.AddTable(xtbl.PP.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry(
            "P1", "60", "P1802", "60661", "P1999", "60999", Nothing, True, False, True, True, True, True))
        oBDQuery.From.AddTable(xtbl.PN.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oBDQuery.From.AddTable(xtbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oBDQuery.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oBDQuery.Where.AddSimplePart("Q06Q3", rdMK.FieldData("Q3000").ValueString)

        Dim oCalcTerms As New clCalcTerms(rdMK.FieldData("Q3800").ValueString, 0)
        Dim oConditionBetween As New clSQLQueryNew.clConditionBetween("60005", oCalcTerms.FirstDate, oCalcTerms.LastDate)
        oBDQuery.Where.Parts.Add(oConditionBetween)

        ' Field(Of String) needs 60999 to be a String column. Duplicate owners are reduced, so the
        ' IN list holds each owner once.
        Dim arrPlans As String() = (From row As DataRow In dtData.AsEnumerable Select row.Field(Of String)(GetRealFieldName("60999"))).Distinct.ToArray

        Dim oInQuery As New clSQLQueryNew.clConditionIn("P0621", arrPlans)
        oBDQuery.Where.Parts.Add(oInQuery)

        Dim rdBDs As List(Of clRowData) = oBDQuery.GetRowDataList(Datablock)
        Dim oBulk As New clRowObjectsBulk
        ' A query result of Nothing leaves the bulk empty, and FinishImport then asks no question.
        If Not rdBDs Is Nothing Then rdBDs.ForEach(Sub(rdBD As clRowData) rdBD.DeleteBulk(oBulk))

        Return oBulk
    End Function

    ''' <summary>
    ''' After a failed import, nothing is deleted and the explorer is not refreshed. After a success
    ''' with queued deletions, the user is asked, and only a dialog result of 1000 saves the
    ''' deletion bulk.
    ''' </summary>
    Private Sub FinishImport(Datablock As clDataBlock, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), dtData As DataTable, oColumns As Dictionary(Of String, String), oBulk As clRowObjectsBulk)

        If clImport.ImportData(Datablock, oRights, dtData, oColumns, Nothing, "", True) Then
            If oBulk Is Nothing OrElse oBulk.DeleteList.Count = 0 Then
                mdTools.ShowInfo(mdGlobals._T("Import abgeschlossen"), mdGlobals._T("Der Import wurde ohne Fehler abgeschlossen"))
            ElseIf mdTools.ShowInfo(mdForm.GetRunningMainForm, mdGlobals._T("Import abgeschlossen"), mdGlobals._T("Der Import wurde ohne Fehler abgeschlossen. Vorherige Buchungsdaten der importierten Produkte löschen?"), , , {mdGlobals._T("Ja"), mdGlobals._T("Nein")}, TaskDialog.TaskDialogIcon.Information) = 1000 Then
                oBulk.Save(Datablock)
                mdTools.ShowInfo(mdGlobals._T("Löschung abgeschlossen"), mdGlobals._T("Vorherige Buchungsdatensätze erfolgreich gelöscht."))
            Else
                mdTools.ShowInfo(mdGlobals._T("Import abgeschlossen"), mdGlobals._T("Bestehende Daten wurden nicht gelöscht."))
            End If

            mdForm.GetRunningMainForm().DataExplorer.ReselectItem(True)
        Else
            mdTools.ShowInfo(mdGlobals._T("Fehler"), mdGlobals._T("Der Import wurde aufgrund eines Fehlers abgebrochen"))
        End If
    End Sub

    Private Function GetRealFieldName(strFieldID As String) As String
        Return mdGlobals.FieldMap(strFieldID).RealFieldName
    End Function

    ''' <summary>
    ''' Returns True only when it added a new String column. Callers fill values only in that case,
    ''' so columns already present in the sheet are never overwritten.
    ''' </summary>
    Private Function CreateMissingColumn(dtData As DataTable, strColumnName As String) As Boolean
        If dtData.Columns(strColumnName) Is Nothing Then
            dtData.Columns.Add(strColumnName, GetType(String))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' In Excel mode, each value is a source column name and the new column copies that column row
    ''' by row. Otherwise the value itself is written to every row. Keys whose column already exists
    ''' are skipped entirely.
    ''' </summary>
    Private Sub FillEmptyRows(dtData As DataTable, colData As Dictionary(Of String, Object), Optional bUseExcel As Boolean = False)
        For Each pair As KeyValuePair(Of String, Object) In colData
            If CreateMissingColumn(dtData, pair.Key) Then
                For Each drData As DataRow In dtData.Rows
                    If Not bUseExcel Then drData.Item(pair.Key) = pair.Value
                    If bUseExcel Then drData.Item(pair.Key) = drData.Item(mdTypes.MakeText(pair.Value))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills a missing plan column per row. A found plan is first linked to the header, so its
    ''' Q0000 holds the link key before being read. When no plan is found, one is created together
    ''' with its link.
    ''' </summary>
    Private Sub AssignExistingColumn(dtData As DataTable,
                                     rdMK As clRowData,
                                     strFieldID As String,
                                     strOwnerField As String,
                                     Datablock As clDataBlock)
        Dim rdPlans As List(Of clRowData)

        If Not mDictPlans.ContainsKey(rdMK.Key) Then
            Dim oPLQuery As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
            oPLQuery.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
            oPLQuery.Where.AddSimplePart("Q06Q3", rdMK.Key)

            mDictPlans.AddOrSet(rdMK.Key, oPLQuery.GetRowDataList(Datablock))
        End If

        rdPlans = mDictPlans(rdMK.Key)

        If CreateMissingColumn(dtData, GetRealFieldName(strFieldID)) Then
            For Each drData As DataRow In dtData.Rows
                Dim rdPL As clRowData = FetchPlanForReport(Datablock, dtData, drData, rdPlans, rdMK, strOwnerField)
                If Not rdPL Is Nothing Then
                    LinkPlan(Datablock, rdPL, rdMK)
                    drData.Item(GetRealFieldName(strFieldID)) = rdPL.FieldData(strFieldID).ValueString
                Else
                    drData.Item(GetRealFieldName(strFieldID)) = CreateNewPlanForReport(Datablock, rdMK, drData, strOwnerField).FieldData(strFieldID).ValueString
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' If the sheet has a P0621 column, the cached plans are searched by that value and by type;
    ''' failing that, the database is queried for any plan with this owner and type, linked to the
    ''' header or not. Without the column, only plans already linked to this header are queried. The
    ''' result may be Nothing.
    ''' </summary>
    Private Function FetchPlanForReport(DataBlock As clDataBlock,
                                        dtData As DataTable,
                                        oDataRow As DataRow,
                                        lstPlans As List(Of clRowData),
                                        rdMK As clRowData,
                                        strOwnerField As String) As clRowData
        Dim rdPlan As New clRowData
        If dtData.Columns.Contains(GetRealFieldName("P0621")) Then
            rdPlan = lstPlans.FirstOrDefault(Function(rdPL As clRowData) rdPL.FieldData("P0621").ValueString = mdTypes.MakeText(oDataRow.Item(GetRealFieldName("P0621"))) AndAlso
                                                                        rdPL.FieldData("P06Q2").ValueString = mdTypes.MakeText(oDataRow.Item(GetRealFieldName("P06Q2"))))


            If rdPlan Is Nothing Then
                rdPlan = QueryPlanForReport(oDataRow, strOwnerField, rdMK, False).GetFirstRowData(DataBlock)
            End If
        Else
            rdPlan = QueryPlanForReport(oDataRow, strOwnerField, rdMK, True).GetFirstRowData(DataBlock)
        End If

        Return rdPlan
    End Function

    ''' <summary>
    ''' Selects PL rows with a left join to ML, filtered by the row's owner value and type, and
    ''' optionally restricted to links with this header's key.
    ''' </summary>
    Private Function QueryPlanForReport(drData As DataRow,
                                        strOwnerField As String,
                                        rdMK As clRowData,
                                        bQueryLink As Boolean) As clSQLQueryNew
        Dim oQuery As New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
        oQuery.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)

        oQuery.Where.AddSimplePart("P0621", mdTypes.MakeText(drData.Item(GetRealFieldName(strOwnerField))))
        oQuery.Where.AddSimplePart("P06Q2", mdTypes.MakeText(drData.Item(GetRealFieldName("P06Q2"))))
        If bQueryLink Then oQuery.Where.AddSimplePart("Q06Q3", rdMK.Key)

        Return oQuery
    End Function

    ''' <summary>
    ''' A cached plan with the same P0000 serves as the link row. Otherwise ML is queried by plan
    ''' key, P0999 and header. When no link exists, a new ML row is saved and its key is set on the
    ''' plan in memory only. The plan is then added to the cache unless it is already there.
    ''' </summary>
    Private Sub LinkPlan(DataBlock As clDataBlock, rdPlan As clRowData, rdMK As clRowData)
        Dim rdML As clRowData
        If mDictPlans.ContainsKey(rdMK.Key) AndAlso
            mDictPlans(rdMK.Key).Any(Function(rdPL As clRowData) rdPL.FieldData("P0000").ValueString = rdPlan.FieldData("P0000").ValueString) Then
            rdML = mDictPlans(rdMK.Key).First(Function(rdPL As clRowData) rdPL.FieldData("P0000").ValueString = rdPlan.FieldData("P0000").ValueString)
        Else
            Dim oQuery As New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)
            oQuery.From.AddTable(xtbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oQuery.Where.AddSimplePart("P0000", rdPlan.FieldData("P0000").ValueString)
            oQuery.Where.AddSimplePart("P0999", rdPlan.FieldData("P0999").ValueString)
            oQuery.Where.AddSimplePart("Q06Q3", rdMK.Key)
            rdML = oQuery.GetFirstRowData(DataBlock)
        End If

        If rdML Is Nothing Then
            rdML = clRowData.GetRowForAddNew(DataBlock, xtbl.ML.Table)
            rdML.SetFieldData("Q06Q3", rdMK.FieldData("Q3000").ValueString)
            rdML.SetFieldData("Q06P0", rdPlan.Key)
            rdML.Save(DataBlock)
            rdPlan.SetFieldData("Q0000", rdML.Key)
        End If

        If mDictPlans.ContainsKey(rdMK.Key) AndAlso Not mDictPlans(rdMK.Key).Contains(rdPlan) Then mDictPlans(rdMK.Key).Add(rdPlan)
    End Sub

    ''' <summary>
    ''' Saves a new plan with type and owner, then saves an ML row linking it to the header. The
    ''' plan is then queried again with the link filter, so the returned row carries the joined link
    ''' fields such as Q0000. If that query finds nothing, the caller's FieldData access throws.
    ''' </summary>
    Private Function CreateNewPlanForReport(DataBlock As clDataBlock,
                                            rdMK As clRowData,
                                            drData As DataRow,
                                            strOwnerField As String) As clRowData
        Dim rdPlan As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.PL.Table)
        rdPlan.SetFieldData("P06Q2", mdTypes.MakeText(drData.Item(GetRealFieldName("P06Q2"))))
        rdPlan.SetFieldData("P0621", mdTypes.MakeText(drData.Item(GetRealFieldName(strOwnerField))))
        rdPlan.Save(DataBlock)

        Dim rdML As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.ML.Table)
        rdML.SetFieldData("Q06Q3", rdMK.FieldData("Q3000").ValueString)
        rdML.SetFieldData("Q06P0", rdPlan.Key)
        rdML.Save(DataBlock)

        rdPlan = QueryPlanForReport(drData, strOwnerField, rdMK, True).GetFirstRowData(DataBlock)
        If mDictPlans.ContainsKey(rdMK.Key) AndAlso Not mDictPlans(rdMK.Key).Contains(rdPlan) Then mDictPlans(rdMK.Key).Add(rdPlan)

        Return rdPlan
    End Function

    ''' <summary>
    ''' All three report types share the first four key fields; the remaining fields are specific to
    ''' each type.
    ''' </summary>
    Private Sub AddFields()
        colFieldsPP.Add(New List(Of String) From {"P1800", "P16P5", "P1808", "P1608", "P1814", "P1815", "P1816", "P1817", "P1830", "P1826", "P1821", "P1822", "P1823", "P1824", "P1825", "P1835"}, "BBk_InvV")
        colFieldsPP.Add(New List(Of String) From {"P1800", "P16P5", "P1808", "P1608", "P1831", "P1832", "P1833", "P1834", "P1836", "P1826"}, "BBk_AWZEL")
        colFieldsPP.Add(New List(Of String) From {"P1800", "P16P5", "P1808", "P1608", "P1838"}, "BBk_AUSWI")
    End Sub

#End Region

End Module
