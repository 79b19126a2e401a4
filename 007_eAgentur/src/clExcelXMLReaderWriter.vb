' Reads an .xlsx workbook into a DataSet by unzipping it into a temporary folder and parsing the
' extracted XML parts. ReadXLSX drives the process. It loads the shared string list and the style
' list first, because worksheet cells refer to both by index. It then resolves sheet names and
' paths through workbook.xml and its relationships file, or falls back to worksheets\sheet1.xml.
' ReadWorksheet turns each sheet into a DataTable and uses TranslateFormatString to render styled
' numeric cells with their Excel number format. Exceptions are reported through ShowError, and the
' Finally block deletes the temporary folder.
Imports System.IO
Imports System.Xml

Public Class clExcelXMLReaderWriter

	''' <summary>
	''' Reads only the first sheet and returns the first table of the resulting DataSet.
	''' </summary>
	Public Shared Function ReadXLSX(fileName As String) As DataTable
		Return ReadXLSX(fileName, False).Tables(0)
	End Function

	Public Shared Function ReadXLSX(fileName As String, bAllWorkSheets As Boolean) As DataSet
		' FileShare.ReadWrite lets the file be opened while another process still has it open for
		' writing.
		Using fs As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
			Return ReadXLSX(fs, bAllWorkSheets)
		End Using
	End Function

	Public Shared Function ReadXLSX(oStream As Stream) As DataTable
		Return ReadXLSX(oStream, False).Tables(0)
	End Function

	Public Shared Function ReadXLSX(oStream As Stream, bAllWorkSheets As Boolean) As DataSet
		Dim result As DataSet = New DataSet()
		' A unique temporary name is turned into a folder path ending in the separator, so part
		' paths below can be appended directly.
		Dim strTempDir As String = mdTemporaryFiles.GetTemporaryFileName("xlsx", True, "", "").BuildUp() & IO.Path.DirectorySeparatorChar
		Try
			Dim stringTable As New List(Of String)
			Dim styleTable As New List(Of StyleInfo)

			Directory.CreateDirectory(strTempDir)
			' The whole archive is extracted before any part is read, and the paths below assume
			' the xl\ layout of the package.
			SimpleUnZip(oStream, strTempDir, Nothing, Nothing, False, False)


			Dim fileTarget = strTempDir & "xl\sharedStrings.xml"
			' Shared strings and styles are optional parts; when a part is absent, its list stays
			' empty.
			If FileExist(fileTarget) Then
				Using fs As FileStream = New FileStream(fileTarget, FileMode.Open, FileAccess.Read)
					stringTable = ReadStringTable(fs)
				End Using
			End If

			fileTarget = strTempDir & "xl\styles.xml"
			If FileExist(fileTarget) Then
				Using fs As FileStream = New FileStream(fileTarget, FileMode.Open, FileAccess.Read)
					styleTable = ReadStyleTable(fs)
				End Using
			End If

			Dim lstWorksheets = New List(Of clExcelWorksheetInfo)
			If bAllWorkSheets Then
				Dim rels As Dictionary(Of String, String) = Nothing

				fileTarget = strTempDir & "xl\_rels\workbook.xml.rels"
				If FileExist(fileTarget) Then
					Using fs As FileStream = New FileStream(fileTarget, FileMode.Open, FileAccess.Read)
						rels = ReadRels(fs)
					End Using
				End If

				fileTarget = strTempDir & "xl\workbook.xml"
				' The sheet list needs the relationships, because workbook.xml names each sheet
				' only by relationship id; without the rels file no sheets are listed.
				If Not rels Is Nothing AndAlso FileExist(fileTarget) Then
					Using fs As FileStream = New FileStream(fileTarget, FileMode.Open, FileAccess.Read)
						lstWorksheets = ReadSheetsList(fs, rels)
					End Using
				End If
			End If
			' When sheets were not requested or could not be resolved, the first worksheet part is
			' read under an empty table name.
			If lstWorksheets.Count = 0 Then
				lstWorksheets.Add(New clExcelWorksheetInfo With {.worksheetPath = "worksheets\sheet1.xml",
								  .Name = ""})
			End If

			For Each worksheet In lstWorksheets
				Dim data As New DataTable
				' Relationship targets are relative to the xl folder and use forward slashes, e.g.
				' worksheets/sheet2.xml becomes xl\worksheets\sheet2.xml under the temporary
				' folder.
				fileTarget = strTempDir & "xl\" & worksheet.worksheetPath.Replace("/", "\")
				data.TableName = worksheet.Name
				' Parts that resolve outside the temporary folder or do not exist are skipped, so
				' the DataSet can hold fewer tables than there are listed sheets.
				If IsInsideFolder(fileTarget, strTempDir) AndAlso FileExist(fileTarget) Then
					Using fs As FileStream = New FileStream(fileTarget, FileMode.Open, FileAccess.Read)
						ReadWorksheet(fs, stringTable, styleTable, data)
					End Using
					result.Tables.Add(data)
				End If
			Next
		Catch ex As Exception
			' Errors are reported, not rethrown; the caller receives whatever tables were added
			' before the failure.
			ShowError(ex, Nothing, True)
		Finally
			' Runs after both success and failure, so the extracted files are removed in either
			' case.
			Directory.Delete(strTempDir, True)
		End Try

		Return result
	End Function


	''' <summary>
	''' Resolves both paths to absolute form and checks a case-insensitive prefix. The appended
	''' separator stops a sibling folder such as abc2 from matching folder abc. A target like
	''' ..\..\x.xml resolves above the folder and returns False.
	''' </summary>
	Private Shared Function IsInsideFolder(strPath As String, strFolder As String) As Boolean
		Dim strFullFolder As String = Path.GetFullPath(strFolder)
		If Not strFullFolder.EndsWith(Path.DirectorySeparatorChar) Then
			strFullFolder &= Path.DirectorySeparatorChar
		End If
		Return Path.GetFullPath(strPath).StartsWith(strFullFolder, StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>
	''' Describes one sheet: its display name, its relationship id and its part path relative to the
	''' xl folder.
	''' </summary>
	Public Class clExcelWorksheetInfo
		Public Name As String
		Public rid As String
		Public worksheetPath As String
	End Class

	''' <summary>
	''' Maps each relationship Id to its Target path; a duplicate Id makes Dictionary.Add throw.
	''' </summary>
	Private Shared Function ReadRels(oFS As FileStream) As Dictionary(Of String, String)
		Dim rels As New Dictionary(Of String, String)
		Dim doc As New XmlDocument()

		doc.Load(oFS)

		Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
		nsmgr.AddNamespace("r", "http://schemas.openxmlformats.org/package/2006/relationships")

		For Each r As XmlNode In doc.SelectNodes("/r:Relationships/r:Relationship", nsmgr)
			rels.Add(r.Attributes("Id").Value, r.Attributes("Target").Value)
		Next

		Return rels
	End Function

	Private Shared Function ReadSheetsList(oFS As FileStream, rels As Dictionary(Of String, String)) As List(Of clExcelWorksheetInfo)
		Dim worksheets As New List(Of clExcelWorksheetInfo)
		Dim doc As New XmlDocument()

		doc.Load(oFS)
		Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
		nsmgr.AddNamespace("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships")
		nsmgr.AddNamespace("xl", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")

		' Sheets are returned in workbook order, which becomes the order of tables in the DataSet.
		' An r:id missing from rels throws KeyNotFoundException, which ReadXLSX catches.
		For Each sheet As XmlNode In doc.SelectNodes("/xl:workbook/xl:sheets/xl:sheet", nsmgr)
			worksheets.Add(New clExcelWorksheetInfo With {
				   .rid = sheet.Attributes("r:id").Value,
				   .Name = sheet.Attributes("name").Value,
				   .worksheetPath = rels(.rid)
				   })
		Next

		Return worksheets
	End Function

	''' <summary>
	''' Builds the shared string list in document order, so each entry's position equals the index
	''' that cells of type s store.
	''' </summary>
	Private Shared Function ReadStringTable(input As Stream) As List(Of String)
		Dim stringTable = New List(Of String)

		Using reader As XmlTextReader = New XmlTextReader(input)
			reader.DtdProcessing = DtdProcessing.Prohibit
			Dim iIndex = -1
			Dim strValue As String

			reader.MoveToContent()
			Do While (reader.Read())
				If reader.NodeType = XmlNodeType.Element Then
					Select Case (reader.Name)
						' Each si starts a new entry; resetting the counter to 0 makes its first t
						' add a new item.
						Case "si"
							iIndex = 0
						Case "t"
							strValue = reader.ReadElementString()
							' A nonzero counter converts to True, so the second and later t
							' elements inside one si are appended to the last item; e.g. runs
							' Hello and World give the single entry HelloWorld.
							If (iIndex) Then
								stringTable(stringTable.Count - 1) = stringTable(stringTable.Count - 1) & strValue
							Else
								stringTable.Add(strValue)
							End If
							iIndex += 1
					End Select
				End If
			Loop
		End Using

		Return stringTable
	End Function

	Friend Enum enFormatType
		enDate
		enString
		enDouble
	End Enum

	''' <summary>
	''' Pairs the value category used by ReadWorksheet with the Excel format code that
	''' TranslateFormatString converts.
	''' </summary>
	Public Class StyleInfo
		Friend FormatType As enFormatType
		Friend FormatString As String

		Friend Sub New(FormatType As enFormatType, formatString As String)
			Me.FormatType = FormatType
			Me.FormatString = formatString
		End Sub
	End Class


	''' <summary>
	''' Builds StyleInfo entries in the order of the xf elements of cellXfs, because a cell's s
	''' attribute is an index into that list.
	''' </summary>
	Private Shared Function ReadStyleTable(input As Stream) As List(Of StyleInfo)
		Dim styleTable = New List(Of StyleInfo)
		Dim doc As New XmlDocument()


		doc.Load(input)

		Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
		nsmgr.AddNamespace("nm", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")

		For Each r As XmlNode In doc.SelectNodes("/nm:styleSheet/nm:cellXfs/nm:xf", nsmgr)
			' Built-in number format ids have no numFmt entry in the file, so their format codes
			' are supplied here.
			Select Case CInt(r.Attributes("numFmtId").Value)
				Case 0
					' Id 0 is read as text unless applyNumberFormat is nonzero; a missing
					' attribute gives Nothing, which CInt turns into 0.
					If CInt(r.Attributes("applyNumberFormat")?.GetValueOrDefault("0")) = 0 Then
						styleTable.Add(New StyleInfo(enFormatType.enString, Nothing))
					Else
						' Flag 0 ist auch für Ganzzahl reserviert mit weiteren Zahlen, die nicht angewendet werden
						styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0.00"))
					End If
				Case 1
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "0"))
				Case 2
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "0.00"))
				Case 3
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0"))
				Case 4
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0.00"))
				Case 9
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "0%"))
				Case 10
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "0.00%"))
				Case 11
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "0.00E+00"))
				Case 12
					styleTable.Add(New StyleInfo(enFormatType.enString, "# ?/?"))
				Case 13
					styleTable.Add(New StyleInfo(enFormatType.enString, "# ??/??"))
				Case 14
					styleTable.Add(New StyleInfo(enFormatType.enDate, "mm-dd-yy"))
				Case 15
					styleTable.Add(New StyleInfo(enFormatType.enDate, "d-mm-yy"))
				Case 16
					styleTable.Add(New StyleInfo(enFormatType.enDate, "d-mm"))
				Case 17
					styleTable.Add(New StyleInfo(enFormatType.enDate, "mm-yy"))
				Case 18
					styleTable.Add(New StyleInfo(enFormatType.enDate, "h:mm AM/PM"))
				Case 19
					styleTable.Add(New StyleInfo(enFormatType.enDate, "h:mm:ss AM/PM"))
				Case 20
					styleTable.Add(New StyleInfo(enFormatType.enDate, "h:mm"))
				Case 21
					styleTable.Add(New StyleInfo(enFormatType.enDate, "h:mm:ss"))
				Case 22
					styleTable.Add(New StyleInfo(enFormatType.enDate, "m/d/yy h:mm"))

				Case 37
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0 ;(#,##0)"))
				Case 38
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0 ;[Red](#,##0)"))
				Case 39
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0.00;(#,##0.00)"))
				Case 40
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "#,##0.00;[Red](#,##0.00)"))
				Case 45
					styleTable.Add(New StyleInfo(enFormatType.enDate, "mm:ss"))
				Case 46
					styleTable.Add(New StyleInfo(enFormatType.enDate, "[h]:mm:ss"))
				Case 47
					styleTable.Add(New StyleInfo(enFormatType.enDate, "mmss.0"))
				Case 48
					styleTable.Add(New StyleInfo(enFormatType.enDouble, "##0.0E+0"))
				Case 49
					styleTable.Add(New StyleInfo(enFormatType.enString, "@"))
				Case Else
					' Custom ids are looked up in numFmts; if no element matches, no StyleInfo is
					' added for this xf.
					Dim numberingFormat = doc.SelectSingleNode("/nm:styleSheet/nm:numFmts/nm:numFmt[@numFmtId='" + r.Attributes("numFmtId").Value + "']", nsmgr)

					If TypeOf numberingFormat Is XmlElement Then
						Dim formatString As String = DirectCast(numberingFormat, XmlElement).GetAttribute("formatCode")
						' Codes containing # or 0 but neither yy nor mm count as numbers, e.g.
						' 0.0%; a code such as dd.mm.yyyy has neither # nor 0 and falls through to
						' the date test.
						If formatString.Contains("#") OrElse formatString.Contains("0") Then
							If Not formatString.Contains("yy") AndAlso Not formatString.Contains("mm") Then
								styleTable.Add(New StyleInfo(enFormatType.enDouble, formatString))
								Continue For
							End If
						End If

						' Remaining codes containing d, m, y or h in either case are dates, e.g.
						' hh:mm; all other codes are numeric.
						If formatString.ContainsCI("d") OrElse formatString.ContainsCI("m") OrElse formatString.ContainsCI("y") OrElse formatString.ContainsCI("h") Then
							styleTable.Add(New StyleInfo(enFormatType.enDate, formatString))
						Else
							styleTable.Add(New StyleInfo(enFormatType.enDouble, formatString))
						End If
					End If
			End Select
		Next
		doc = Nothing

		Return styleTable
	End Function


	''' <summary>
	''' Streams the sheet XML and fills data, creating rows and String columns on demand. Positions
	''' come from the r attributes, so gaps in the sheet become empty rows and columns. Column, type
	''' and style of the current c element are kept in locals until its v element is read.
	''' </summary>
	Private Shared Sub ReadWorksheet(input As Stream, stringTable As List(Of String), styleTable As List(Of StyleInfo), data As DataTable)
		Using reader As XmlTextReader = New XmlTextReader(input)
			reader.DtdProcessing = DtdProcessing.Prohibit
			Dim newRow As DataRow = Nothing
			Dim col = 0
			Dim strCellType As String = Nothing
			Dim style As Integer = 0
			Dim strColumnValue As String = Nothing
			Dim strRowValue As String = Nothing
			Dim rowNo = 0

			reader.MoveToContent()
			Do While (reader.Read())
				If reader.NodeType = XmlNodeType.Element Then
					Select Case (reader.Name)
						Case "row"
							strRowValue = reader.GetAttribute("r")
							If Not String.IsNullOrEmpty(strRowValue) Then
								rowNo = Integer.Parse(strRowValue)
							End If
							' Rows are appended until the count equals the one-based row number,
							' e.g. r=5 on an empty table adds five rows and newRow is the fifth,
							' at index 4.
							Do While (data.Rows.Count < rowNo)
								newRow = data.NewRow()
								data.Rows.Add(newRow)
							Loop

							' Reset so that a c element without r lands in column 0, and later
							' ones follow in sequence.
							col = -1
						Case "c"
							col += 1
							strColumnValue = reader.GetAttribute("r")
							If Not String.IsNullOrEmpty(strColumnValue) Then
								Dim iColumn As Integer = 0

								' Decodes the column letters as base 26 with A=1 and stops at the
								' first non-letter, e.g. AB12: A gives 1, then B gives 1*26+2=28,
								' so col is 27 zero-based.
								For i As Integer = 0 To strColumnValue.Length - 1

									If strColumnValue(i) < "A"c OrElse strColumnValue(i) > "Z"c Then
										Exit For
									Else
										iColumn = iColumn * 26 + (Asc(strColumnValue(i)) - Asc("A") + 1)
									End If
								Next

								col = iColumn - 1
							End If
							' Columns are named by their index and typed String; all columns up to
							' the current one are added, so earlier rows hold DBNull there.
							Do While col >= data.Columns.Count
								data.Columns.Add(data.Columns.Count.ToString, Type.GetType("System.String"))
							Loop
							strCellType = reader.GetAttribute("t")
							style = MakeInt(reader.GetAttribute("s"))
						' Formula text is ignored; only the cached result in v is stored.
						Case "f"
						Case "v"
							Dim value As String = reader.ReadElementString()
							If Not String.IsNullOrEmpty(value) Then
								' Type s stores an index into the shared string list.
								If (strCellType = "s") Then
									newRow(col) = stringTable(Integer.Parse(value))
								ElseIf (strCellType = "str") Then
									newRow(col) = MakeText(value)
								Else
									' Style index 0 is not looked up in the style table; such
									' cells take the numeric path below.
									If (style > 0) Then
										Select Case (styleTable(style).FormatType)
											Case enFormatType.enDate
												If Not String.IsNullOrEmpty(value) Then
													' The value is an OLE Automation date serial whose
													' fraction is the time of day, e.g. .5 is 12:00; the
													' time is kept only when the format contains h:mm.
													Dim dblDate As Double = Double.Parse(value, Globalization.NumberFormatInfo.InvariantInfo)
													If styleTable(style).FormatString.Contains("h:mm") Then
														newRow(col) = DateTime.FromOADate(dblDate).ToShortDateString & " " & DateTime.FromOADate(dblDate).ToShortTimeString
													Else
														newRow(col) = DateTime.FromOADate(dblDate).ToShortDateString
													End If
												Else
													newRow(col) = Nothing
												End If
											Case enFormatType.enDouble
												Dim dblValue As Double = Double.Parse(value, Globalization.NumberFormatInfo.InvariantInfo)
												' ToString applies the translated custom format
												' using the current culture.
												Dim strDotnetFormatString = TranslateFormatString(styleTable(style).FormatString, dblValue)
												newRow(col) = dblValue.ToString(strDotnetFormatString)
											Case enFormatType.enString
												newRow(col) = value
										End Select
									ElseIf (strCellType = "n" OrElse String.IsNullOrEmpty(strCellType)) Then
										Dim dblValue As Double = Double.NaN
										' Unstyled values are stored as Double when they parse
										' with the invariant culture; otherwise the raw text is
										' kept.
										If Double.TryParse(MakeText(value), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, dblValue) Then
											newRow(col) = dblValue
										Else
											newRow(col) = value
										End If
									Else
										newRow(col) = value
									End If
								End If
							End If
					End Select
				End If
			Loop
		End Using
	End Sub


	''' <summary>
	''' Converts an Excel number format code into a .NET format string. Only the section before the
	''' first ; is used, e.g. #,##0.00;[Red](#,##0.00) becomes #,##0.00. A null code gives an empty
	''' string, which ToString treats as the general format.
	''' </summary>
	Private Shared Function TranslateFormatString(FormatString As String, dblValue As Double) As String
		If CStr(FormatString) Is Nothing Then
			Return ""
		End If
		FormatString = FormatString.Split(";"c)(0)
		FormatString = FormatString.Replace("[$€-407]", "€")

		' Date-like codes are returned unchanged when the value is greater than 0 and at most
		' 100000.
		If CStr(FormatString).Contains("dd") OrElse CStr(FormatString).Contains("mm") OrElse CStr(FormatString).Contains("yy") Then
			If dblValue > 0 AndAlso dblValue <= 100000 Then
				If FormatString = "GENERAL" Then
					FormatString = "D"
					FormatString = FormatString.Replace("mm", "MM")
				End If
				Return FormatString
			End If
		End If

		If FormatString = "GENERAL" Then
			FormatString = "G"
		Else
			' The accounting euro format is mapped to a plain pattern before the dash removal
			' below.
			If FormatString = "_-* #,##0.00\ ""€""_-" Then
				FormatString = "#,##0.00 €"
			End If

			' Dashes are dropped first; codes that still contain _, @, [, * or a quote then fall
			' back to G, e.g. _* #,##0.00_ becomes G.
			FormatString = FormatString.Replace("-", "")

			If FormatString.Contains("_"c) OrElse FormatString.Contains("@") OrElse FormatString.Contains("[") OrElse FormatString.Contains("*") OrElse FormatString.Contains("""") Then
				FormatString = "G"
			End If
		End If

		Return FormatString
	End Function
End Class
