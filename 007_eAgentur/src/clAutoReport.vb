' Builds an ActiveReports section report from a DataTable. ReportFromRecordset sorts the columns
' into group fields (names starting with an underscore) and displayed fields, then hands the table
' to CreateReportDesigner. CreateReportDesigner puts a header label and a detail text box for each
' displayed field side by side, with widths from CalcFieldWidth. CalcFieldWidth measures formatted
' values with GetTextWidth. Each group field becomes a nested group header, and a non-empty Title
' adds a report header. GetFormatString supplies the same format for measuring and for output, so
' column widths fit the printed text.
Imports System.Diagnostics.CodeAnalysis
Public Class clAutoReport
	Inherits clManagedClass
	Public Title As String
	Private Structure typLayoutStyle
		Dim iLineColor As Integer
		Dim sLineStyle As Short
		Dim sLineWeight As Short
		Dim strName As String
		Dim styDetFields As typStyle
		Dim styDetLabels As typStyle
		Dim styTitle As typStyle
	End Structure
	Private Structure typStyle
		Dim bFontBold As Boolean
		Dim bFontItalic As Boolean
		Dim bFontUnderline As Boolean
		Dim iBackColor As Integer
		Dim iFontColor As Integer
		Dim iLineColor As Integer
		Dim sFontSize As Short
		Dim sLineStyle As Short
		Dim sLineWeight As Short
		Dim strFontName As String
	End Structure
	Private Structure SelectedTable
		Dim TableName As String
	End Structure
	Private Structure SelectedField
		Dim FieldName As String
		Dim TableName As String
		Dim FieldType As Short
		Dim FieldWidth As Short
		Dim DisplayAs As String
	End Structure

	''' <summary>
	''' Point size shared by the measuring in CalcFieldWidth and the fonts of the generated
	''' controls, so measured widths match what is drawn.
	''' </summary>
	Private mlFontSize As Short = 8
	Private strTitle As String
	Private mstrSQL As String
	Private moDataSource As DataTable

	''' <summary>
	''' Filled by ReportFromRecordset and read by CreateReportDesigner, so they must be populated
	''' before the layout runs; group names keep their leading underscore.
	''' </summary>
	Private moSelectedFields As New clSCollection
	Private moGroupFields As New clSCollection

	Public Sub New(oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	''' <summary>
	''' With bFitOnPage set, a field that would cross PrintWidth moves to a new row;
	''' ReportFromRecordset uses the default False, so there PrintWidth instead grows until every
	''' field fits on one row.
	''' </summary>
	Private Function CreateReportDesigner(ors As DataTable, Optional bFitOnPage As Boolean = False) As clActiveReport
		Dim sbFont As New GrapeCity.ActiveReports.Document.Drawing.Font("Segoe UI", mlFontSize, GrapeCity.ActiveReports.Document.Drawing.FontStyle.Regular, GrapeCity.ActiveReports.Document.Drawing.GraphicsUnit.Point)
		Dim rptdsg As New clActiveReport(DataBlock)
		Dim secReport As GrapeCity.ActiveReports.SectionReport
		secReport = rptdsg.SectionReport

		' Layout works in inches, so the 0.5 cm row height is converted once and reused for
		' fields, group indents and the title.
		Dim fFieldHeight As Single = GrapeCity.ActiveReports.SectionReport.CmToInch(0.5F)
		Dim fFieldPadding As Single = 0
		Dim dctFieldWidths As Dictionary(Of String, Single) = CalcFieldWidth(ors)
		Dim secDetail As GrapeCity.ActiveReports.SectionReportModel.Section
		Dim secHeader As GrapeCity.ActiveReports.SectionReportModel.GroupHeader
		' The report's first section is kept as the detail before InsertGroupHF adds the main
		' group header, which the code then reads back from index 0.
		secDetail = secReport.Sections(0)
		' Insert Group Main Header and Footer
		secReport.Sections.InsertGroupHF("Group_Main", "Group_Main_Footer")
		secHeader = secReport.Sections(0)

		' Calculate Height of Header and Detail
		secDetail.Height = 0
		secHeader.Height = 0
		Dim dLocationX As New PointF(0, 0)
		Dim lFieldCount As Integer = 0
		' The lFieldCount suffix keeps control names unique when FixControlName maps two columns
		' to the same text, e.g. "A-B" and "AB" both become "AB".
		For Each strColumnName As String In moSelectedFields
			Dim strControlColumnName As String = FixControlName(strColumnName)
			Dim n As New GrapeCity.ActiveReports.SectionReportModel.TextBox
			secDetail.Controls.Add(n)
			n.Name = "txt" & strControlColumnName & "_" & lFieldCount
			n.Text = strColumnName
			n.DataField = strColumnName
			n.CanGrow = True
			n.WrapMode = GrapeCity.ActiveReports.Document.Section.WrapMode.WordWrap
			n.MultiLine = False
			n.Font = sbFont

			Dim m As New GrapeCity.ActiveReports.SectionReportModel.Label
			secHeader.Controls.Add(m)
			m.Name = "lbl" & strControlColumnName & "_" & lFieldCount

			' The header shows the field map's friendly name, while the text box binds to the real
			' column name.
			m.Text = DataBlock.FieldMap.FriendlyNamebyRealName(strColumnName)
			n.CanGrow = True
			m.WrapMode = GrapeCity.ActiveReports.Document.Section.WrapMode.WordWrap
			m.MultiLine = False
			m.Font = sbFont

			' Only dates and numbers get a format string, so only they are right-aligned, both
			' value and label; text columns keep the default alignment.
			If GetFormatString(ors.Columns(strColumnName)) <> "" Then
				n.Alignment = GrapeCity.ActiveReports.Document.Section.TextAlignment.Right
				n.OutputFormat = GetFormatString(ors.Columns(strColumnName))
				m.Alignment = GrapeCity.ActiveReports.Document.Section.TextAlignment.Right
			End If

			' Width comes from CalcFieldWidth by column name; that dictionary only gets keys while
			' rows are scanned, so a table without rows makes this lookup fail.
			n.Size = New SizeF(dctFieldWidths(strColumnName), fFieldHeight)
			n.Location = dLocationX

			' test if fits on page and if not
			If bFitOnPage AndAlso n.Bounds.Right > secReport.PrintWidth Then
				' reset Left, and go down one row
				dLocationX.X = 0
				dLocationX.Y = dLocationX.Y + (fFieldHeight + fFieldPadding)
				n.Location = dLocationX
			Else
				dLocationX.X = n.Left + n.Width
			End If

			' The label copies the text box's size and position so each header caption sits
			' exactly above its column.
			m.Size = n.Size
			m.Location = n.Location

			' PrintWidth and both section heights only ever grow to the widest right edge and
			' lowest bottom seen so far.
			secReport.PrintWidth = Max(n.Bounds.Right, secReport.PrintWidth)
			secDetail.Height = Max(n.Bounds.Bottom + fFieldPadding, secDetail.Height)
			secHeader.Height = Max(m.Bounds.Bottom + fFieldPadding, secHeader.Height)
			lFieldCount += 1
		Next
		' Add Group Fields
		Dim lGroupHeadercount As Single = 1
		If moGroupFields.Count > 0 Then
			For Each strColumnName As String In moGroupFields
				' Mid drops the leading underscore, e.g. "_Region" gives section "Region", while
				' the header's DataField keeps the full column name for grouping.
				Dim myGroupBase As String = FixControlName(Mid(strColumnName, 2))
				secReport.Sections.InsertGroupHF(myGroupBase, myGroupBase & "_Footer")

				secHeader = secReport.Sections(CInt(lGroupHeadercount))

				Dim txt As New GrapeCity.ActiveReports.SectionReportModel.TextBox
				secHeader.Controls.Add(txt)
				secHeader.DataField = strColumnName
				txt.Name = "txt" & FixControlName(strColumnName)
				txt.Text = DataBlock.FieldMap.FriendlyNamebyRealName(Mid(strColumnName, 2))
				' Group captions use the control's default font name, bold and 2 points larger.
				txt.Font = New GrapeCity.ActiveReports.Document.Drawing.Font(txt.Font.OriginalFontName, txt.Font.Size + 2, GrapeCity.ActiveReports.Document.Drawing.FontStyle.Bold, GrapeCity.ActiveReports.Document.Drawing.GraphicsUnit.Point)
				txt.DataField = strColumnName

				txt.CanGrow = False
				txt.WrapMode = GrapeCity.ActiveReports.Document.Section.WrapMode.WordWrap
				txt.MultiLine = False

				txt.Left = lGroupHeadercount * fFieldHeight
				' Each level spans from its indent to the print width, so deeper levels are
				' narrower.
				txt.Width = secReport.PrintWidth - txt.Left
				txt.Height = fFieldHeight
				secHeader.Height = txt.Height + fFieldPadding
				lGroupHeadercount += 1
			Next
		End If
		If Not String.IsNullOrEmpty(Title) Then
			' The inserted report header takes index 0 and is held in secDetail; the title label
			' is two rows high, its section three.
			secReport.Sections.InsertReportHF()
			secDetail = secReport.Sections(0)

			Dim lblTitle As New GrapeCity.ActiveReports.SectionReportModel.Label
			secDetail.Controls.Add(lblTitle)
			lblTitle.Name = "lblReportTitle"
			lblTitle.Text = Title
			lblTitle.Height = fFieldHeight + fFieldHeight
			lblTitle.Width = secReport.PrintWidth
			lblTitle.Font = New GrapeCity.ActiveReports.Document.Drawing.Font(lblTitle.Font.OriginalFontName, 18, GrapeCity.ActiveReports.Document.Drawing.FontStyle.Bold, GrapeCity.ActiveReports.Document.Drawing.GraphicsUnit.Point)
			lblTitle.Alignment = GrapeCity.ActiveReports.Document.Section.TextAlignment.Center

			secDetail.Height = fFieldHeight + fFieldHeight + fFieldHeight
		End If
		Return rptdsg
	End Function
	''' <summary>
	''' Each column's width is its running maximum measured text, capped at 10 cm, rounded up to a
	''' multiple of 0.25 cm and never below 0.5 cm; e.g. 0.9 cm measured becomes ceiling(3.6) = 4
	''' steps, 1.0 cm. All columns, group fields included, get an entry.
	''' </summary>
	Private Function CalcFieldWidth(ors As DataTable) As Dictionary(Of String, Single)
		' test all fields of all records
		' to figured out which width they are at the moment.
		Dim drwTest As DataRow
		Dim dctReturn As New Dictionary(Of String, Single)
		Dim fMinFieldWidth As Single = GrapeCity.ActiveReports.SectionReport.CmToInch(0.25F)
		Dim fMaxFieldWidth As Single = GrapeCity.ActiveReports.SectionReport.CmToInch(10)
		Dim dCounter As Single = 0

		For Each drwTest In ors.Rows
			For Each colTest As DataColumn In ors.Columns
				If Not dctReturn.ContainsKey(colTest.ColumnName) Then dctReturn.Add(colTest.ColumnName, 0)
				Dim fThisFieldWidth As Single = Min(Max(dctReturn(colTest.ColumnName), GetTextWidth(Format(drwTest(colTest), GetFormatString(colTest)), "Segoe UI", mlFontSize, False, False)), fMaxFieldWidth)
				fThisFieldWidth = CShort(Math.Ceiling(fThisFieldWidth / fMinFieldWidth)) * fMinFieldWidth
				dctReturn(colTest.ColumnName) = Max(fThisFieldWidth, 2 * fMinFieldWidth)
			Next
			' The counter is checked after each row, so the scan stops after the 101st row and
			' later rows never widen a column.
			dCounter += 1
			If dCounter > 100 Then Exit For
		Next
		Return dctReturn
	End Function

	''' <summary>
	''' Keeps letters of either case, underscores and characters IsNumeric accepts, such as digits,
	''' dropping everything else, e.g. "Net Amount (1)" becomes "NetAmount1"; empty input returns
	''' "".
	''' </summary>
	Private Function FixControlName(strIn As String) As String
		Dim Index As Integer
		Dim strOK As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ_"
		Dim strTest As String
		Dim strReturn As String
		strReturn = ""
		For Index = 1 To Len(strIn)
			strTest = Mid(strIn, Index, 1)
			If IsNumeric(strTest) OrElse InStr(strOK, UCase(strTest)) > 0 Then
				strReturn = strReturn & strTest
			End If
		Next
		Return strReturn
	End Function

	''' <summary>
	''' Measures with a throwaway Page whose font is set to the requested one; the result is
	''' compared directly with the inch limits in CalcFieldWidth.
	''' </summary>
	Private Function GetTextWidth(strText As String, strFontName As String, sFontSize As Short, bFontBold As Boolean, bFontItalic As Boolean) As Single
		Dim secReport As New GrapeCity.ActiveReports.Document.Section.Page
		Dim myInternalSize As SizeF
		Dim myStyle As GrapeCity.ActiveReports.Document.Drawing.FontStyle
		myStyle = GrapeCity.ActiveReports.Document.Drawing.FontStyle.Regular

		If bFontBold Then myStyle = myStyle Or GrapeCity.ActiveReports.Document.Drawing.FontStyle.Bold
		If bFontItalic Then myStyle = myStyle Or GrapeCity.ActiveReports.Document.Drawing.FontStyle.Bold

		secReport.Font = New GrapeCity.ActiveReports.Document.Drawing.Font(strFontName, sFontSize, myStyle)
		myInternalSize = secReport.MeasureText(strText)
		Return myInternalSize.Width
	End Function

	''' <summary>
	''' Columns are sorted in table order, so the order of underscore columns sets the nesting of
	''' group headers.
	''' </summary>
	Public Function ReportFromRecordset(oRS As DataTable, strTitle As String) As clActiveReport
		Title = MakeText(strTitle)
		For Each oColumn As DataColumn In oRS.Columns
			If oColumn.ColumnName Like "_*" Then
				moGroupFields.Add(oColumn.ColumnName, Nothing)
			Else
				moSelectedFields.Add(oColumn.ColumnName, Nothing)
			End If
		Next
		Return CreateReportDesigner(oRS)
	End Function

	''' <summary>
	''' Other types such as strings or booleans get "", which means no output format and left
	''' alignment in CreateReportDesigner.
	''' </summary>
	Private Function GetFormatString(oField As DataColumn) As String
		Dim strReturn As String = ""
		Select Case oField.DataType.ToString
			Case "System.DateTime"
				strReturn = "dd.MM.yyyy"
			Case "System.Single", "System.Double", "System.Decimal"
				strReturn = "#,##0.00"
			Case "System.SByte", "System.Int16", "System.Int32", "System.Int64", "System.UInt16", "System.UInt32", "System.UInt64"
				strReturn = "#,##0"
		End Select
		Return strReturn
	End Function
End Class
