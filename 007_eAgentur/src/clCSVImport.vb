' Converts tabular data between DataTables and CSV, XLSX and HTML output, and reads CSV text,
' spreadsheets, bank statement files, SQL results or downloaded pages back into a DataTable.
' Export methods turn each cell into text through the ElementsToString family, using the
' instance's Delimiter, Quote, DecimalPoint, HasHeader and Encoding. For import, callers set the
' properties (or use ParseFile/ParseString) and call Parse, which tries the sources in a fixed
' order and leaves the result in Recordset. The spreadsheet and CSV readers build string-typed
' tables whose first column is HASH. CSV records come from EnumerateCSVRows, which joins quoted
' fields that span lines and passes each record to a callback that builds the table. Progress
' brackets each parse, and setting its user-terminated flag cancels CSV reading.
Imports System.Text
Imports System.Threading
Imports System.IO
Imports mimevel.common.Exceptions

Public Class clCSVImport
    ''' <summary>
    ''' Backing field for Delimiter; it holds at most one character because the setter trims the
    ''' value.
    ''' </summary>
    Dim mstrDelimiter As String
    Public Property DecimalPoint As String
    Public Property Quote As String
    Public Property HasHeader As Boolean
    ''' <summary>
    ''' Read only by the "sql " branch of Parse; the spreadsheet and CSV readers add their HASH
    ''' column regardless.
    ''' </summary>
    Public Property AddHashColumns As Boolean = True
    Public Property FileName As String
    ''' <summary>
    ''' -1 means unlimited. Otherwise the CSV path counts records including the header line, and the
    ''' spreadsheet readers treat it as the last absolute row index.
    ''' </summary>
    Public Property MaxLines As Integer
    Public Property Data As String
    Public Property ByteData As Byte()

    Public Property ByteDataFileType As String
    Public Property FetchMode As Boolean
    Public Property Recordset As DataTable
    Public Property Progress As clProgressCallback
    ''' <summary>
    ''' Only the spreadsheet readers use these offsets; they shift where the header row and the
    ''' first data column are read.
    ''' </summary>
    Public Property CellOffsetRow As Integer = 0
    Public Property CellOffsetColumn As Integer = 0
    ''' <summary>
    ''' Code page 1252 by default; used to read CSV files and byte buffers, to write CSV files, and
    ''' for the temporary file of the http branch.
    ''' </summary>
    Public Property Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
    ''' <summary>
    ''' Generated column names are this prefix plus an index, e.g. HEADER_3.
    ''' </summary>
    Private Shared HEADER_PREFIX As String = "HEADER_"

    ''' <summary>
    ''' Defaults are semicolon, comma decimal, double-quote, header row present and no line limit;
    ''' Recordset starts as an empty table.
    ''' </summary>
    Sub New()
        MaxLines = -1
        Delimiter = ";"
        DecimalPoint = ","
        Quote = """"
        HasHeader = True
        FileName = ""
        Recordset = New DataTable
        Progress = New clProgressCallback(1)
        FetchMode = False
    End Sub

    ''' <summary>
    ''' Each optional argument left as Nothing keeps the default from the parameterless constructor.
    ''' The nullable Boolean lets an explicit False be told apart from "not given".
    ''' </summary>
    Sub New(ByVal strFileName As String,
             Optional strDelimiter As String = Nothing,
             Optional strQuote As String = Nothing,
             Optional strDecimalPoint As String = Nothing,
             Optional bHasHeader As Boolean? = Nothing)
        Me.New()
        FileName = strFileName
        If strDelimiter IsNot Nothing Then
            Delimiter = strDelimiter
        End If

        If strDecimalPoint IsNot Nothing Then
            DecimalPoint = strDecimalPoint
        End If

        If strQuote IsNot Nothing Then
            Quote = strQuote
        End If

        If bHasHeader.HasValue() Then
            HasHeader = bHasHeader.Value
        End If
    End Sub

    ''' <summary>
    ''' Only the first character of any value is stored, except for the two-character text \t.
    ''' </summary>
    Public Property Delimiter() As String
        Get
            Return mstrDelimiter
        End Get
        Set(ByVal value As String)
            Select Case value
                ' Maps the escaped text \t, as typed in a setting, to a real tab character.
                Case "\t"
                    mstrDelimiter = "" + ControlChars.Tab + ""
                Case Else
                    ' For example ";;" becomes ";". All parsing code compares single characters
                    ' against the delimiter, so a longer value could not work.
                    mstrDelimiter = value.Left(1)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Writes CSV with plain ElementsToString conversion, so embedded quote characters are not
    ''' doubled, unlike GetCsvFromRecordset. Returns False after tracing any exception.
    ''' </summary>
    Public Function GetCsvFromArrays(arrHeader As Object(), rs As List(Of Object()), strFileName As String) As Boolean
        Dim strCSV As New StringBuilder

        ' The setting names line endings by the tokens CR and LF; for example "CRLF" becomes
        ' carriage return plus line feed, and "LF" a bare line feed.
        Dim strLineEndings = mdGlobals.Settings.DBProps.CSVLineEndings.Replace("CR", vbCr).Replace("LF", vbLf)

        Try
            If HasHeader Then
                ' The header line is written only when HasHeader is set; data rows follow in list
                ' order.
                strCSV.Append(Join(Array.ConvertAll(Of Object, String)(arrHeader, AddressOf ElementsToString), Delimiter))
                strCSV.Append(strLineEndings)
            End If

            For Each row As Object() In rs
                strCSV.Append(Join(Array.ConvertAll(Of Object, String)(row, AddressOf ElementsToString), Delimiter))
                strCSV.Append(strLineEndings)
            Next

            ' File.WriteAllText overwrites an existing file and writes in the configured Encoding.
            File.WriteAllText(strFileName, strCSV.ToString(), Encoding)

            Return True
        Catch ex As Exception
            Trace(ex.ToString, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole CSV in memory, ending each line with Environment.NewLine, and returns
    ''' Nothing when an exception was traced.
    ''' </summary>
    Public Function GetCsvFromRecordset(rs As DataTable) As String
        Dim strCSV As New StringBuilder

        Try
            If HasHeader Then
                ' DataColumnCollection has no ItemArray, so the columns are copied into an object
                ' array; ElementsToString then renders each as its quoted column name.
                Dim arrColumns(rs.Columns.Count - 1) As Object
                rs.Columns.CopyTo(arrColumns, 0)
                strCSV.Append(Join(Array.ConvertAll(Of Object, String)(arrColumns, AddressOf ElementsToCsvString), Delimiter))
                strCSV.Append(Environment.NewLine)
            End If

            For Each oRow As DataRow In rs.Rows
                ' Cells go through ElementsToCsvString, so quote characters inside quoted values
                ' are doubled.
                Dim aRow = Join(Array.ConvertAll(Of Object, String)(oRow.ItemArray, AddressOf ElementsToCsvString), Delimiter)

                ' Skips rows whose joined text is shorter than the column count. For example,
                ' three empty non-string cells join to ";;", which is 2 characters and fewer than
                ' 3 columns, so that row is left out.
                If aRow.Length >= rs.Columns.Count Then
                    strCSV.Append(aRow)
                    strCSV.Append(Environment.NewLine)
                End If
            Next

            Return strCSV.ToString()
        Catch ex As Exception
            Trace(ex.ToString, "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encodes the CSV with Encoding and writes it at the stream's current position. Exceptions
    ''' from the write are not caught here.
    ''' </summary>
    Public Function GetCsvFromRecordset(rs As DataTable, stm As System.IO.Stream) As Boolean
        Dim arrBytes = Encoding.GetBytes(GetCsvFromRecordset(rs))
        stm.Write(arrBytes, 0, arrBytes.Length)
        Return True
    End Function

    ''' <summary>
    ''' The file is overwritten. Any exception is traced and reported as False.
    ''' </summary>
    Public Function GetCsvFromRecordset(rs As DataTable, strFileName As String) As Boolean
        Try
            File.WriteAllText(strFileName, GetCsvFromRecordset(rs), Encoding)
            Return True
        Catch ex As Exception
            Trace(ex.ToString, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a temporary DataTable from the header and row arrays, then delegates to
    ''' GetXlsxFromDataTable. The rows must match the header in order and length, or Rows.Add throws
    ''' and False is returned.
    ''' </summary>
    Public Function GetXlsxFromArrays(arrHeader As Object(), rs As List(Of Object()), strFileName As String) As Boolean
        Try
            Dim tmp As New DataTable
            For Each objItem In arrHeader
                Dim dc = ElementsToString(objItem).Trim(""""c)
                ' A DataColumn header is named by its Caption, but its Namespace wins when that is
                ' set or when the caption is already taken. This keeps two columns with equal
                ' captions distinct.
                If TypeOf objItem Is DataColumn Then
                    Dim oDC = CType(objItem, DataColumn)
                    If Not String.IsNullOrEmpty(oDC.Namespace) OrElse
                        tmp.Columns.Contains(oDC.Caption) Then
                        tmp.Columns.Add(oDC.Namespace, oDC.DataType)
                    Else
                        tmp.Columns.Add(oDC.Caption, oDC.DataType)
                    End If
                Else
                    ' Other header items are named by their ElementsToString text with surrounding
                    ' double-quote characters trimmed. The column type is taken from the first
                    ' row's value at the same position when that value is not Nothing; otherwise
                    ' it stays String.
                    Dim newColumn = tmp.Columns.Add(dc)

                    If rs.Count > 0 AndAlso
                        rs(0)(tmp.Columns.Count - 1) IsNot Nothing Then
                        newColumn.DataType = rs(0)(tmp.Columns.Count - 1).GetType()
                    End If
                End If

            Next

            ' Each object array becomes one row. Values must convert to the column types chosen
            ' above.
            For Each row In rs
                tmp.Rows.Add(row)
            Next

            Return GetXlsxFromDataTable(tmp, strFileName, False)

        Catch ex As Exception
            Trace(ex.ToString, "", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' File.Create truncates an existing file. The Using block closes it after the stream overload
    ''' returns, whether that succeeded or not.
    ''' </summary>
    Public Function GetXlsxFromDataTable(rs As DataTable, strFileName As String, Optional bContainsSensibleData As Boolean = False) As Boolean
        Dim ret = False

        Using fs As FileStream = File.Create(strFileName)
            ret = GetXlsxFromDataTable(rs, fs, bContainsSensibleData)
        End Using
        Return ret
    End Function

    ''' <summary>
    '''  Erzeugt aus einem DataTable rs einen XLSX-Datenstrom und schreibt den strm.
    ''' </summary>
    Public Function GetXlsxFromDataTable(rs As DataTable, stream As Stream, Optional bContainsSensibleData As Boolean = False) As Boolean
        ' The writer receives HasHeader and the sensitivity flag; any exception is traced and
        ' turned into False.
        Dim writer As New ExcelDataReader.XLSXWriter()
        Try
            writer.WriteXLSX(stream, rs, HasHeader, Nothing, False, bContainsSensibleData)

            Return True
        Catch ex As Exception
            Trace(ex.ToString, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FileMode.Create replaces an existing file; the stream is closed when the overload returns.
    ''' </summary>
    Public Shared Function GetHTMLFromRecordset(rs As DataTable, strFileName As String) As Boolean
        Using fs = New FileStream(strFileName, FileMode.Create)
            Return GetHTMLFromRecordset(rs, fs)
        End Using
    End Function

    ''' <summary>
    ''' Shared, so it ignores the instance settings. A header row of column names is always written,
    ''' numbers always get a comma as the decimal separator, and the bytes are always windows-1252.
    ''' </summary>
    Public Shared Function GetHTMLFromRecordset(rs As DataTable, stm As System.IO.Stream) As Boolean
        Dim strCSV As New StringBuilder

        Try
            strCSV.AppendLine("<html><body><table>")

            Dim arrColumns(rs.Columns.Count - 1) As Object
            rs.Columns.CopyTo(arrColumns, 0)
            strCSV.Append("<tr><td>")
            ' Each cell becomes a td element; the cell texts are inserted as they are, without
            ' escaping.
            strCSV.Append(Join(Array.ConvertAll(Of Object, String)(arrColumns, AddressOf ElementsToStringHTML), "</td><td>"))
            strCSV.Append("</td></tr>")
            strCSV.Append(Environment.NewLine)

            For Each oRow As DataRow In rs.Rows
                strCSV.Append("<tr><td>")
                strCSV.Append(Join(Array.ConvertAll(Of Object, String)(oRow.ItemArray, AddressOf ElementsToStringHTML), "</td><td>"))
                strCSV.Append("</td></tr>")
                strCSV.Append(Environment.NewLine)
            Next

            strCSV.AppendLine("</table></body></html>")

            ' Writes at the stream's current position; failures are traced and return False.
            Dim arrBytes = System.Text.Encoding.GetEncoding("windows-1252").GetBytes(strCSV.ToString)
            stm.Write(arrBytes, 0, arrBytes.Length)
            Return True
        Catch ex As Exception
            Trace(ex.ToString, "", "")
            Return False
        End Try
    End Function

    Private Function ElementsToString(ByVal oOriginal As mdFieldmap.FieldMap.Entry) As String
        Return Quote & oOriginal.FriendlyName & Quote
    End Function

    ''' <summary>
    ''' Converts one cell for CSV. Nothing gives an empty string, strings are decoded and wrapped in
    ''' Quote, and dates use the current culture's short date. Numbers use the invariant format with
    ''' its separator swapped for DecimalPoint. DataColumns give their quoted name, and anything
    ''' else uses ToString.
    ''' </summary>
    Private Function ElementsToString(ByVal oOriginal As Object) As String
        If oOriginal Is Nothing Then
            Return ""
        ElseIf TypeOf oOriginal Is String Then
            Return Quote + mdDeEncode.Decode(oOriginal.ToString()) + Quote
        ElseIf TypeOf oOriginal Is Date Then
            ' The String check comes first, so a numeric-looking string such as "12.5" stays
            ' quoted text and is not reformatted as a number.
            Return CDate(oOriginal).ToShortDateString()
        ElseIf IsNumeric(oOriginal) Then
            ' For example, 1234.5 formats invariantly as "1234.5", and with the default
            ' DecimalPoint "," it becomes "1234,5".
            Return mdToolsPrivate.Replace(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}", oOriginal), System.Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator, DecimalPoint, StringComparison.InvariantCulture)
        ElseIf TypeOf oOriginal Is DataColumn Then
            Return Quote & (CType(oOriginal, DataColumn)).ColumnName & Quote
        Else
            Return oOriginal.ToString()
        End If
    End Function

    ''' <summary>
    ''' Wraps ElementsToString and doubles quote characters inside an already quoted value.
    ''' </summary>
    Private Function ElementsToCsvString(oOriginal As Object) As String
        Dim arrCsv = ElementsToString(oOriginal)
        'Wenn in einer Spalte kein Quote als Text kommt, dies auch nicht ergänzen
        If IsNotEmpty(Quote) AndAlso arrCsv.StartsWith(Quote) AndAlso arrCsv.EndsWith(Quote) AndAlso arrCsv.IndexOf(Quote, 1, arrCsv.Length - 2) > -1 Then
            arrCsv = Quote + arrCsv.Substring(1, arrCsv.Length - 2).Replace(Quote, Quote & Quote) + Quote
        End If
        Return arrCsv
    End Function

    ''' <summary>
    ''' HTML variant without quote wrapping and without date formatting; dates fall through to
    ''' ToString.
    ''' </summary>
    Private Shared Function ElementsToStringHTML(ByVal oOriginal As Object) As String
        If oOriginal Is Nothing Then
            Return ""
        ElseIf TypeOf oOriginal Is String Then
            Return mdDeEncode.Decode(oOriginal.ToString())
        ElseIf IsNumeric(oOriginal) Then
            ' The decimal separator is fixed: the invariant "." is always replaced by ",".
            Return mdToolsPrivate.Replace(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}", oOriginal), ".", ",", StringComparison.InvariantCulture)
        ElseIf TypeOf oOriginal Is DataColumn Then
            Return (CType(oOriginal, DataColumn)).ColumnName
        Else
            Return oOriginal.ToString()
        End If
    End Function

    ''' <summary>
    ''' Resets Recordset to Nothing, so if no source branch applies the result stays Nothing. Only
    ''' the "sql " branch uses DataBlock.
    ''' </summary>
    Public Sub Parse(DataBlock As clDataBlock)
        Progress.Start()
        Recordset = Nothing

        ' Inline Data has top priority. It is re-encoded as UTF-8 and read back through a
        ' StreamReader. This path skips GetRecordsetFromCsv, so the table is not named "Data.csv".
        If IsNotEmpty(Data) Then
            Dim arrBytes = System.Text.Encoding.UTF8.GetBytes(Data)
            Dim length As Integer = arrBytes.Length
            Using sr = New System.IO.StreamReader(New System.IO.MemoryStream(arrBytes), System.Text.Encoding.UTF8)
                Recordset = GetRecordsetFromStream(Progress, sr, length, HasHeader, Delimiter, Quote, MaxLines)
            End Using
        ElseIf ByteData IsNot Nothing AndAlso
                ByteData.Length > 0 AndAlso
                IsNotEmpty(ByteDataFileType) Then
            Using stm As System.IO.Stream = New System.IO.MemoryStream(ByteData)
                ' The type is compared through EqualsCI with the literals shown: "xls", "xlsx" and
                ' "xml" without a dot, ".sta" and ".camt" with one. Any other type is read as CSV.
                If ByteDataFileType.EqualsCI("xls") Then
                    Recordset = GetRecordsetFromXLS(stm)
                ElseIf ByteDataFileType.EqualsCI("xlsx") Then
                    Recordset = GetRecordsetFromXLSX(stm)
                ElseIf ByteDataFileType.EqualsCI("xml") AndAlso
                    IsFileExcel2003XML(FileName) Then
                    Recordset = GetRecordsetFromExcel2003XML(stm)
                ElseIf ByteDataFileType.EqualsCI(".sta") Then
                    Recordset = clMT940Reader.Parse(stm)
                ElseIf ByteDataFileType.EqualsCI(".camt") Then
                    Recordset = clMT940Reader.Parse(stm)
                Else
                    ' The StreamReader is not disposed on its own; the enclosing Using releases
                    ' the memory stream.
                    Recordset = GetRecordsetFromCsv(New StreamReader(stm, Encoding), ByteData.Length, HasHeader, Delimiter, Quote, MaxLines, FetchMode)
                End If
            End Using
        ElseIf FileName.ToLower.Equals("clipboard") Then
            Recordset = GetRecordsetFromClipBoard(Progress, HasHeader, Delimiter, Quote, MaxLines, FetchMode)
        ElseIf FileName.StartsWithCI("sql ") Then
            Dim rsSQL = DataBlock.GetDataEngine().GetDataTableFromQuery(FileName.Substring(4), True, Nothing, -1)
            Recordset = New DataTable
            If AddHashColumns Then
                Recordset.Columns.Add("HASH")
            End If
            For Each oColumn As DataColumn In rsSQL.Columns
                Recordset.Columns.Add(oColumn.ColumnName, GetType(String))
            Next
            For Each oRow As DataRow In rsSQL.Rows
                Dim arrRow(Recordset.Columns.Count - 1) As String
                Dim i As Integer = 0
                If AddHashColumns Then
                    ' The HASH slot gets the literal text "HASH", not a computed hash. The loop
                    ' below reads source column j - i, so each source column lands one position to
                    ' the right.
                    arrRow(IncAfter(i, 1)) = "HASH"
                End If
                For j As Integer = i To Recordset.Columns.Count - 1
                    arrRow(j) = MakeText(oRow(j - i))
                Next
                Recordset.Rows.Add(arrRow)
            Next
        ElseIf FileName.StartsWithCI("http://") OrElse FileName.StartsWithCI("https://") Then
            ' The page is saved to a temporary .csv file in Encoding and then read back with the
            ' same Encoding through the normal CSV path.
            Dim strFileName = GetTemporaryFileName("csv", True, "", "").BuildUp()
            WriteBinaryFile(strFileName, Encoding.GetBytes(clInetTransfer.GetPage(FileName, Nothing, False)))
            Recordset = GetRecordsetFromCsv(strFileName, HasHeader, Delimiter, Quote, MaxLines, FetchMode)
        ElseIf FileExist(FileName) Then
            If FileName.ToLower.EndsWith(".xls") Then
                Recordset = GetRecordsetFromXLS()
            ElseIf FileName.ToLower.EndsWith(".xlsx") Then
                Recordset = GetRecordsetFromXLSX()
            ElseIf FileName.ToLower.EndsWith(".xml") AndAlso
                IsFileExcel2003XML(FileName) Then
                Recordset = GetRecordsetFromExcel2003XML()
            ElseIf FileName.ToLower.EndsWith(".sta") Then
                Recordset = clMT940Reader.Parse(FileName)
            ElseIf FileName.ToLower.EndsWith(".camt") Then
                Recordset = clMT940Reader.Parse(FileName)
            Else
                Recordset = GetRecordsetFromCsv(FileName, HasHeader, Delimiter, Quote, MaxLines, FetchMode)
            End If
        End If

        ' Runs after every branch, including those that leave Recordset as Nothing; exceptions
        ' from this method propagate without reaching this call.
        Progress.Done(True)
    End Sub

    Private Function GetRecordsetFromXLSX() As DataTable
        Using oStream = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return GetRecordsetFromXLSX(oStream)
        End Using
    End Function

    ''' <summary>
    ''' Builds a string table from the sheet. Column 0 is HASH, followed by one column per sheet
    ''' column from CellOffsetColumn onwards. Rows whose cells are all empty are skipped, and any
    ''' exception is shown and gives Nothing.
    ''' </summary>
    Private Function GetRecordsetFromXLSX(oStream As Stream) As DataTable
        Try
            Dim workbookTable = clExcelXMLReaderWriter.ReadXLSX(oStream)
            Dim rs As New DataTable
            Dim oRow As DataRow
            ' One HASH slot plus the data columns. It is reused for every row, and every slot is
            ' overwritten before each row is added.
            Dim arrRow(workbookTable.Columns.Count - 1 - CellOffsetColumn + 1) As String
            ' The header row is CellOffsetRow, and data start one row lower when HasHeader is set.
            Dim i As Integer = CellOffsetRow
            Dim y As Integer = workbookTable.Rows.Count - 1
            ' y is an absolute sheet index. For example, with 100 sheet rows, MaxLines 10 and a
            ' header at row 0, rows 1 to 10 are read; with CellOffsetRow 2 only rows 3 to 10 are
            ' read.
            If MaxLines > 0 AndAlso y > MaxLines Then
                y = MaxLines
            End If
            Dim sum As Boolean

            If HasHeader Then
                i += 1
            End If

            ' Duplicate header texts make Columns.Add throw DuplicateNameException, which lands in
            ' the catch below.
            rs.Columns.Add("HASH", GetType(String))

            For j As Integer = CellOffsetColumn To workbookTable.Columns.Count - 1
                Dim vCell = workbookTable.Rows(CellOffsetRow)(j)
                Dim strHeader As String
                ' Without a header, or for a Nothing cell, the name is HEADER_ plus the sheet
                ' column index, e.g. HEADER_2 when CellOffsetColumn is 2.
                If HasHeader AndAlso vCell IsNot Nothing Then
                    strHeader = vCell.ToString()
                Else
                    strHeader = HEADER_PREFIX & j
                End If
                rs.Columns.Add(strHeader, GetType(String))
            Next

            For iRow As Integer = i To y
                sum = False
                For x As Integer = CellOffsetColumn To workbookTable.Columns.Count - 1
                    Dim vCell = workbookTable.Rows(iRow)(x)
                    ' Both DBNull and Nothing count as empty; sum records whether any cell in the
                    ' row had a value.
                    If IsDBNull(vCell) OrElse vCell Is Nothing Then
                        arrRow(x - CellOffsetColumn + 1) = Nothing
                    Else
                        arrRow(x - CellOffsetColumn + 1) = vCell.ToString()
                        sum = True
                    End If
                Next
                ' The hash is computed over the comma-joined array and stored in slot 0 before the
                ' array becomes the row's values.
                If sum Then
                    arrRow(0) = clCryptoAPI.CreateHash(String.Join(",", arrRow))
                    oRow = rs.NewRow
                    oRow.ItemArray = arrRow
                    rs.Rows.Add(oRow)
                End If
            Next
            rs.TableName = FileName
            Return rs
        Catch ex As Exception
            ' ShowError is called with the exception and Nothing; execution then falls through to
            ' return Nothing.
            ShowError(ex, Nothing, True)
        End Try

        Return Nothing
    End Function

    Private Shared Function IsFileExcel2003XML(strFileName As String) As Boolean
        Using fs As Stream = File.OpenRead(strFileName)
            Return IsFileExcel2003XML(fs)
        End Using
    End Function

    ''' <summary>
    ''' The check needs both lines: the first must start with "&lt;?xml " and the second must be
    ''' exactly the mso-application processing instruction for Excel.Sheet.
    ''' </summary>
    Private Shared Function IsFileExcel2003XML(stm As System.IO.Stream) As Boolean
        Dim strm = New StreamReader(stm)
        Dim strLine1 As String = strm.ReadLine
        Dim strLine2 As String = strm.ReadLine

        ' The reader is not disposed here; the file overload's Using closes the underlying stream.
        If strLine1.StartsWith("<?xml ") AndAlso strLine2 = "<?mso-application progid=""Excel.Sheet""?>" Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function GetRecordsetFromExcel2003XML() As DataTable
        Return GetRecordsetFromExcel2003XML(garveLin.Net.Tools.Excel2003XMLDocument.LoadExcelXMLDoc(FileName, 0, False))
    End Function

    Private Function GetRecordsetFromExcel2003XML(oStream As System.IO.Stream) As DataTable
        Return GetRecordsetFromExcel2003XML(garveLin.Net.Tools.Excel2003XMLDocument.LoadExcelXMLDoc(New StreamReader(oStream), 0, False))
    End Function

    ''' <summary>
    ''' Same shaping as the XLSX reader, with one difference: data rows start at index 0, or 1 with
    ''' a header, regardless of CellOffsetRow, while the header is still read from CellOffsetRow.
    ''' </summary>
    Private Function GetRecordsetFromExcel2003XML(oWS As DataTable) As DataTable
        Try
            Dim rs As New DataTable
            Dim oRow As DataRow
            Dim arrRow(oWS.Columns.Count - 1 - CellOffsetColumn + 1) As String
            Dim i As Integer = 0
            Dim y As Integer = oWS.Rows.Count - 1
            If MaxLines > 0 AndAlso y > MaxLines Then
                y = MaxLines
            End If
            Dim sum As Boolean

            If HasHeader Then
                i += 1
            End If

            rs.Columns.Add("HASH", GetType(String))

            For j As Integer = CellOffsetColumn To oWS.Columns.Count - 1
                Dim vCell = oWS.Rows(CellOffsetRow)(j)
                Dim strHeader As String
                If HasHeader AndAlso vCell IsNot Nothing Then
                    strHeader = vCell.ToString()
                Else
                    strHeader = HEADER_PREFIX & j
                End If
                rs.Columns.Add(strHeader, GetType(String))
            Next

            For iRow As Integer = i To y
                sum = False
                For x As Integer = CellOffsetColumn To oWS.Columns.Count - 1
                    Dim vCell = oWS.Rows(iRow)(x)
                    If IsDBNull(vCell) OrElse vCell Is Nothing Then
                        arrRow(x - CellOffsetColumn + 1) = Nothing
                    Else
                        arrRow(x - CellOffsetColumn + 1) = vCell.ToString()
                        sum = True
                    End If
                Next
                If sum Then
                    arrRow(0) = clCryptoAPI.CreateHash(String.Join(",", arrRow))
                    oRow = rs.NewRow
                    oRow.ItemArray = arrRow
                    rs.Rows.Add(oRow)
                End If
            Next
            rs.TableName = FileName
            Return rs
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' FileShare.Read lets other readers keep the file open; the stream overload also closes the
    ''' stream in its Finally block.
    ''' </summary>
    Private Function GetRecordsetFromXLS() As DataTable
        Using oStream = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return GetRecordsetFromXLS(oStream)
        End Using
    End Function

    ''' <summary>
    ''' Copies the workbook rows into an object-typed table and then applies the same HASH, header,
    ''' offset and MaxLines shaping as the XLSX reader. When ResultsCount is 0 it returns Nothing.
    ''' </summary>
    Private Function GetRecordsetFromXLS(oInput As System.IO.Stream) As DataTable
        Dim oExcelReader As ExcelDataReader.IExcelDataReader
        Try
            oExcelReader = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(oInput)

            If oExcelReader.ResultsCount > 0 Then
                Dim rs As New DataTable
                Dim oRow As DataRow
                Dim oWS As New DataTable
                ' Columns get default names because the name passed is Nothing; one column per
                ' FieldCount.
                For c As Integer = 1 To oExcelReader.FieldCount
                    oWS.Columns.Add(Nothing, GetType(Object))
                Next
                ' Each Read advances one worksheet row; GetValues fills an array of FieldCount
                ' values.
                While oExcelReader.Read()
                    Dim arrValues(oExcelReader.FieldCount - 1) As Object
                    oExcelReader.GetValues(arrValues)
                    oWS.Rows.Add(arrValues)
                End While
                ' Sized from the copied table, so there is one HASH slot plus the columns from
                ' CellOffsetColumn onwards.
                Dim arrRow(oWS.Columns.Count - 1 - CellOffsetColumn + 1) As String
                Dim i As Integer = CellOffsetRow
                Dim y As Integer = oWS.Rows.Count - 1
                If MaxLines > 0 AndAlso y > MaxLines Then
                    y = MaxLines
                End If
                Dim sum As Boolean

                If HasHeader Then
                    i += 1
                End If

                rs.Columns.Add("HASH", GetType(String))

                For j As Integer = CellOffsetColumn To oWS.Columns.Count - 1
                    Dim vCell = oWS.Rows(CellOffsetRow)(j)
                    Dim strHeader As String
                    If HasHeader AndAlso vCell IsNot Nothing Then
                        strHeader = vCell.ToString()
                    Else
                        strHeader = HEADER_PREFIX & j
                    End If
                    rs.Columns.Add(strHeader, GetType(String))
                Next

                For iRow As Integer = i To y
                    sum = False
                    For x As Integer = CellOffsetColumn To oWS.Columns.Count - 1
                        Dim vCell = oWS.Rows(iRow)(x)
                        If IsDBNull(vCell) OrElse vCell Is Nothing Then
                            arrRow(x - CellOffsetColumn + 1) = Nothing
                        Else
                            arrRow(x - CellOffsetColumn + 1) = vCell.ToString()
                            sum = True
                        End If
                    Next
                    ' Rows whose cells are all empty or DBNull are dropped, as in the other
                    ' spreadsheet readers.
                    If sum Then
                        arrRow(0) = clCryptoAPI.CreateHash(String.Join(",", arrRow))
                        oRow = rs.NewRow
                        oRow.ItemArray = arrRow
                        rs.Rows.Add(oRow)
                    End If
                Next
                rs.TableName = FileName
                Return rs
            End If
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        Finally
            oExcelReader = Nothing
            ' The input stream is closed whether parsing succeeded or failed.
            oInput.Close()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the file with Encoding and passes its length as lMaxBytes.
    ''' </summary>
    Private Function GetRecordsetFromCsv(psCsvFileName As String,
                                         pbHeaderExist As Boolean,
                                         strDelimiter As String,
                                         strQuote As String,
                                         lMaxLines As Integer,
                                         bFetchMode As Boolean) As DataTable
        ' The file length is converted to Integer before reading.
        Dim lFileLength As Integer = CInt(New System.IO.FileInfo(psCsvFileName).Length)

        Using oInput = New System.IO.StreamReader(psCsvFileName, Encoding)
            Return GetRecordsetFromCsv(oInput, lFileLength, pbHeaderExist, strDelimiter, strQuote, lMaxLines, bFetchMode)
        End Using
    End Function

    Private Function GetRecordsetFromCsv(oInput As System.IO.StreamReader,
                                         lMaxBytes As Integer,
                                         pbHeaderExist As Boolean,
                                         strDelimiter As String,
                                         strQuote As String,
                                         lMaxLines As Integer,
                                         bFetchMode As Boolean) As DataTable
        ' Any exception inside GetRecordsetFromStream is shown there and a partial table is
        ' returned, so result is never Nothing.
        Dim result = GetRecordsetFromStream(Progress, oInput, lMaxBytes, pbHeaderExist, strDelimiter, strQuote, lMaxLines)
        ' Every CSV read through this overload is named "Data.csv", whatever the source file was.
        result.TableName = "Data.csv"
        Return result
    End Function

    Public Delegate Sub ProcessRowHandler(lsFileLine As String, arrFields As String())

    ''' <summary>
    ''' Builds a string table from CSV records. The first record yields the columns, either from the
    ''' header or as HASH plus HEADER_1 and onwards. Later records become rows, and missing columns
    ''' are added as needed. Exceptions are shown and the rows collected so far are returned.
    ''' </summary>
    Friend Shared Function GetRecordsetFromStream(oProgress As clProgressCallback,
                                                  oStreamReader As System.IO.StreamReader,
                                                  lMaxBytes As Integer,
                                                  pbHeaderExist As Boolean,
                                                  strDelimiter As String,
                                                  strQuote As String,
                                                  lMaxLines As Integer) As DataTable
        Dim lnResultRowNumber As Integer = 0

        Dim rs As New DataTable()
        Dim r As DataRow

        Try
            Dim cts = New CancellationTokenSource
            Dim CancelToken As CancellationToken = cts.Token
            EnumerateCSVRows(oStreamReader, CancelToken, lMaxBytes, pbHeaderExist, strDelimiter, strQuote, lMaxLines,
                             Sub(lsFileLine As String, arrFields As String())
                                 ' Cancelling only stops the read loop before its next line; the
                                 ' current record is still added.
                                 If oProgress.UserTerminated Then
                                     cts.Cancel()
                                 End If

                                 lnResultRowNumber += 1

                                 ' Without a line limit, progress advances by the record's length
                                 ' plus 2 for the line break; with a limit, it advances by 1 per
                                 ' record.
                                 oProgress.Increment(mdToolsPrivate.IIf(lMaxLines = -1, lsFileLine.Length + 2, 1), Nothing)

                                 If arrFields.Length <> lsFileLine.Length + 2 Then
                                     If lnResultRowNumber = 1 Then
                                         If pbHeaderExist Then
                                             ' Slot 0 of the header fields becomes the HASH column
                                             ' name, matching the HASH column of the no-header
                                             ' case.
                                             arrFields(0) = "HASH"
                                             For Each col In arrFields
                                                 If rs.Columns.Contains(col) Then
                                                     ' A repeated name gets the current column count
                                                     ' appended. For example, header fields HASH;A;B;A
                                                     ' produce columns HASH, A, B and A(Spalte3).
                                                     ' Reassigning col does not change arrFields.
                                                     col = col + "(Spalte" + rs.Columns.Count.ToString + ")"
                                                 End If
                                                 rs.Columns.Add(col, GetType(String))
                                             Next
                                         Else
                                             ' Without a header, the first record's field count
                                             ' sets the columns: slot 0 is HASH, then HEADER_1 and
                                             ' onwards.
                                             rs.Columns.Add("HASH", GetType(String))
                                             For i As Integer = 1 To arrFields.Length - 1
                                                 rs.Columns.Add(HEADER_PREFIX & i, GetType(String))
                                             Next
                                         End If
                                     End If

                                     ' With a header the first record is only used for column
                                     ' names; without one, it is also stored as data.
                                     If lnResultRowNumber > 1 OrElse Not pbHeaderExist Then
                                         r = rs.NewRow
                                         ' A record wider than the table adds HEADER_ columns
                                         ' named by position. For example, 4 columns and 6 fields
                                         ' add HEADER_4 and HEADER_5. Narrower records need no
                                         ' change.
                                         If r.ItemArray.Length < arrFields.Length Then
                                             For i As Integer = r.ItemArray.Length To arrFields.Length - 1
                                                 rs.Columns.Add(HEADER_PREFIX & i, GetType(String))
                                             Next
                                         End If
                                         r.ItemArray = arrFields
                                         rs.Rows.Add(r)
                                     End If
                                 End If
                             End Sub)

        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

        Return rs
    End Function

    ''' <summary>
    ''' Reads physical lines and joins them into records while a quoted field is open. Each record
    ''' is split and passed to processRow. The loop stops at end of stream, when the record count
    ''' reaches lMaxLines (unless it is -1), or when cancellation is requested. lMaxBytes is not
    ''' read here.
    ''' </summary>
    Public Shared Sub EnumerateCSVRows(oStreamReader As System.IO.StreamReader,
                                       CancelToken As CancellationToken,
                                       lMaxBytes As Integer,
                                       pbHeaderExist As Boolean,
                                       strDelimiter As String,
                                       strQuote As String,
                                       lMaxLines As Integer,
                                       processRow As ProcessRowHandler)

        Dim lnResultRowNumber As Integer = 0
        Dim lsFileLine As String
        Dim lnFileLineNumber As Integer = 0
        Dim lnLastTextQuoteBegin As Integer = -1
        ' The header line counts as a record, so MaxLines 10 with a header gives the header plus 9
        ' data rows. MaxLines 0 reads nothing.
        While Not oStreamReader.EndOfStream AndAlso (lnResultRowNumber < lMaxLines OrElse lMaxLines = -1) AndAlso
        Not CancelToken.IsCancellationRequested
            lsFileLine = oStreamReader.ReadLine
            lnFileLineNumber += 1
            Dim arrFields() As String
            Dim inTextQuote As Boolean = False
            Dim i = 0
            ' current starts as the delimiter, so a quote at position 0 opens a quoted field just
            ' like a quote after a delimiter.
            Dim current As Char = CChar(strDelimiter)
            Dim last As Char = ChrW(0)
            Do
                While i < lsFileLine.Length
                    ' A quote right after a delimiter opens a field. For a line a;"x;y";b, the
                    ' quote at index 2 follows ';' and opens, and the quote at index 6 is followed
                    ' by ';' and closes. The delimiter inside stays part of the field.
                    If lsFileLine(i) = strQuote Then
                        If current = strDelimiter Then
                            'Begin TextQuote
                            If Not inTextQuote Then
                                lnLastTextQuoteBegin = lnFileLineNumber
                            End If
                            inTextQuote = True
                        Else
                            ' A quote closes the field when it ends the line without following
                            ' another quote or sitting two characters after a delimiter. It also
                            ' closes when the next character is a delimiter or the line end and
                            ' either the previous character is not a quote or the one before that
                            ' was a delimiter. This lets doubled quotes stay inside the field.
                            If ((i + 1 = lsFileLine.Length AndAlso current <> strQuote AndAlso lsFileLine(i - 2) <> strDelimiter) OrElse
                                    (current <> strQuote OrElse last = strDelimiter) AndAlso (i + 1 >= lsFileLine.Length OrElse lsFileLine(i + 1) = strDelimiter)) Then
                                'End TextQuote
                                inTextQuote = False
                                lnLastTextQuoteBegin = -1
                            End If
                        End If
                    End If
                    last = current
                    current = lsFileLine(i)
                    i += 1
                End While
                ' An open quoted field pulls in the next line with a CRLF between them. Scanning
                ' resumes at the old position, so only the appended text is examined, and current
                ' and last carry over.
                If inTextQuote Then
                    Dim lsFileLineCont As String = oStreamReader.ReadLine
                    lnFileLineNumber += 1
                    ' At end of stream with a field still open, the text gathered so far is kept
                    ' as the final record.
                    If lsFileLineCont Is Nothing Then
                        Exit Do
                    End If
                    lsFileLine &= vbCrLf & lsFileLineCont
                    ' Stops when a joined record exceeds one million characters, reporting the
                    ' line where the unclosed quote began.
                    If lsFileLine.Length > 1000000 Then
                        Throw New MimevelException("Fehler in Zeile " & lnLastTextQuoteBegin.ToString & ": Es wurde kein Quote-Ende gefunden oder die in der Spalte enthaltenen Datens sind zu groß (>1MB)")
                    End If
                End If
            Loop While inTextQuote

            ' Blank lines and lines whose first character is the null character are skipped and
            ' not counted toward MaxLines.
            If Not String.IsNullOrEmpty(lsFileLine) AndAlso lsFileLine(0) <> ChrW(0) Then
                arrFields = clStrUtil.SplitWithDelimAndQuote(lsFileLine, strDelimiter, strQuote, clCryptoAPI.CreateHash(lsFileLine))
                'Make Sure their is no JSON content, which was parsed as a record
                If arrFields.Length <> lsFileLine.Length + 2 Then
                    ' More than 4096 fields usually means a wrong delimiter or quote setting, so
                    ' the read is aborted with a message asking to check them.
                    If arrFields.Length > 4096 Then
                        Throw New MimevelException("Fehler in Textzeile " & lnFileLineNumber.ToString & "/ Datensatz #" & lnResultRowNumber.ToString & ", Textzeile " & lnResultRowNumber & ": Es wurden zu viele (>4096) Spalten erkannt: " & arrFields.Length.ToString & ". Bitte überprüfen Sie das Trennzeichen und das Quote-Zeichen")
                    End If
                    ' Counted before the callback, so the MaxLines test in the While condition
                    ' already includes this record.
                    lnResultRowNumber += 1
                    processRow(lsFileLine, arrFields)
                End If
            End If

        End While
    End Sub

    ''' <summary>
    ''' One-call import: constructs an instance with the given overrides, runs Parse without a data
    ''' block and returns Recordset, which may be Nothing when no branch applies.
    ''' </summary>
    Public Shared Function ParseFile(strFileName As String,
                                     Optional strDelimiter As String = Nothing,
                                     Optional strQuote As String = Nothing,
                                     Optional strDecimalPoint As String = Nothing,
                                     Optional bHasHeader As Boolean? = Nothing) As DataTable
        Dim oCsvImport = New clCSVImport(strFileName, strDelimiter, strQuote, strDecimalPoint, bHasHeader)
        oCsvImport.Parse(Nothing)
        Return oCsvImport.Recordset
    End Function

    Public Shared Function ParseString(strData As String,
                                       Optional strDelimiter As String = Nothing,
                                       Optional strQuote As String = Nothing,
                                       Optional strDecimalPoint As String = Nothing,
                                       Optional bHasHeader As Boolean? = Nothing) As DataTable
        ' Data is set, so Parse takes its first branch and never reads FileName while strData is
        ' non-empty.
        Dim oCsvImport = New clCSVImport(Nothing, strDelimiter, strQuote, strDecimalPoint, bHasHeader) With {
            .Data = strData
        }
        oCsvImport.Parse(Nothing)
        Return oCsvImport.Recordset
    End Function

End Class
