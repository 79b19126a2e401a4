' Shows the follow-up history of one sequence, or of one target record, as a vertical process
' diagram that the user can inspect, trace and print. Show gets a data block and calls
' CreateDiagram. CreateDiagram queries the crm_WV_Wiedervorlage rows joined to process states,
' processes and actions, wraps each row in a clHistoryEntrys dictionary, and turns the rows into
' stacked ProcessState nodes linked by Connection objects. Each node and connection carries its
' row's clHistoryEntrys as eAgenturObject, which the selection handler reads back to fill the
' property grid. CreateDiagram also sets mstrSequence, which the tracer and print handlers reuse,
' so both handlers depend on Show having run first.
Imports Mimevel.WinForms.DiagramDesigner
Imports System.ComponentModel
Imports System.Globalization
Imports OutputPro.Core
Imports mimevel.interfaces

Public Class frmWiedervorlageHistoryViewer
	Inherits frmManagedForm

	''' <summary>
	''' Opens a new viewer with no owner and no target row, so the history is filtered by sequence
	''' ID only.
	''' </summary>
	Public Shared Sub ShowSequence(SequenceID As String)
		Dim frm As New frmWiedervorlageHistoryViewer
		frm.Show(Nothing, Nothing, SequenceID)
	End Sub

	''' <summary>
	''' Vertical distance between consecutive nodes in designer units: node i sits at y = i * 130,
	''' so the fourth row (i = 3) lands at 390.
	''' </summary>
	Private Const ITEM_SPACING As Single = 130.0F

	''' <summary>
	''' Created in Show on first use, shared by the query, the field-map lookups and printing, and
	''' disposed in OnClosed.
	''' </summary>
	Private mDataBlock As clDataBlock
	''' <summary>
	''' Result of the history query; its row order is the top-to-bottom node order in the diagram.
	''' </summary>
	Private mdtWV As DataTable = Nothing
	Private mstrSequence As String = Nothing

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Initialized = True
	End Sub

#Region "overrides"

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)

		mdLocalizer.TranslateControl(Me)

		SetTitle(_T("Historie der Wiedervorlage", Nothing))

		btnPrintHistory.Image = IconStore.GetImage("print", 16, clIconStore.enIconState.NormalIcon)
	End Sub

	Public Overloads Sub Show(parent As IWin32Window, riTarget As clRowIdentifier, strSequenceID As String)
		' Reuses the existing block if Show is called again on the same form, so a second call
		' only rebuilds the diagram and title.
		If mDataBlock Is Nothing Then mDataBlock = clDataEngine.GetNewDataBlock("frmWiedervorlageHistoryViewer")

		CreateDiagram(mDataBlock, riTarget, strSequenceID)

		If riTarget IsNot Nothing Then
			SetTitle(_TF("Wiedervorlage-Historie - {0} - Datensatz {1}", riTarget.Table.FriendlyName, riTarget.Key))
		Else
			SetTitle(_TF("Wiedervorlage-Historie - {0}", strSequenceID))
		End If

		' Only the first call positions and shows the window; later calls refresh the window that
		' is already visible.
		If Not Visible Then ShowWithPos(Nothing)
	End Sub

	Protected Overrides Sub OnClosed(e As EventArgs)
		MyBase.OnClosed(e)

		If mDataBlock IsNot Nothing Then mDataBlock.Dispose()
		mDataBlock = Nothing
	End Sub

#End Region

#Region "private stuff"

	''' <summary>
	''' Rebuilds the whole diagram from the query result and remembers the sequence ID for the
	''' tracer and print handlers.
	''' </summary>
	Private Sub CreateDiagram(DataBlock As clDataBlock, riTarget As clRowIdentifier, strSequenceID As String)
		mstrSequence = strSequenceID

		' {0} receives the column list and {1} the filter plus ORDER BY. {1} appears twice, so the
		' TOP 1 in the DECLARE reads the oldest matching row. If that row has a closed action,
		' every row joins its action through WV_ClosedAction; otherwise every row joins through
		' WV_ActionID.
		Dim strSql = (<sql>
					DECLARE @UseClosedAction VARCHAR(MAX) = (SELECT TOP 1 IsNull(WV_ClosedAction, '') FROM crm_WV_Wiedervorlage {1})
					
					SELECT 
						{0}
					FROM crm_WV_Wiedervorlage
					INNER JOIN Agentur_ZU_ProzessZustaende ON ZU_ID = WV_ZUID AND ZU_Owner = WV_Owner
					INNER JOIN Agentur_PZ_Prozesse ON PZ_ID = ZU_PZID AND PZ_Owner = ZU_Owner
					LEFT OUTER JOIN Agentur_PA_ProzessAktionen ON PA_Owner = ZU_Owner AND PA_ID = (CASE WHEN @UseClosedAction = '' THEN WV_ActionID ELSE WV_ClosedAction END)
					{1}
				</sql>.Value)

		' Starting with "1 = 1" lets each optional filter be appended as "AND ..."; with neither a
		' sequence nor a target, no rows are filtered out.
		Dim strWhere As String = "WHERE 1 = 1"
		If IsNotEmpty(strSequenceID) Then
			' Doubling quotes keeps the value inside the SQL literal, e.g. O'Neil becomes
			' 'O''Neil'.
			strWhere &= vbCrLf & "AND WV_Sequence = '" & Replace(strSequenceID, "'", "''") & "'"
		End If
		If riTarget IsNot Nothing Then
			strWhere &= "AND (WV_TargetTable = '" & Replace(CStr(riTarget.TableID), "'", "''") & "'  AND WV_TargetID = '" & Replace(CStr(riTarget.Key), "'", "''") & "'  AND WV_TargetOwner = '" & Replace(CStr(riTarget.Owner), "'", "''") & "')"
		End If
		' WV_ID breaks ties between rows with the same creation time, which keeps the node order
		' stable.
		strWhere &= vbCrLf & "ORDER BY WV_Created ASC, WV_ID ASC"

		mdtWV = DataBlock.GetDataEngine.GetDataTableFromQuery(String.Format(strSql, clHistoryEntrys.HistoryFieldsSQL, strWhere), True, Nothing, -1)

		Dim diagram As New Process
		diagram.DesignerHints = "v1;zoom=1.0"
		Dim ok As Boolean = True
		Dim prevState As ProcessState = Nothing
		Dim prevConnection As Connection = Nothing
		' With no rows, an empty diagram is still loaded below.
		If mdtWV IsNot Nothing AndAlso mdtWV.Rows.Count > 0 Then
			For i = 0 To mdtWV.Rows.Count - 1
				Dim oEntry As New clHistoryEntrys(DataBlock, mdtWV.Rows(i))

				' The first row fixes the mode for every row: if its field 78817 is empty, ok
				' turns False and connections are built from field 786A2 instead.
				If i = 0 Then
					If String.IsNullOrEmpty(oEntry.GetField("78817").ValueString) Then ok = False
				End If

				Dim state As New ProcessState
				state.Key = oEntry.GetField("78000").ValueString
				' The first node is always labelled "Start" and flagged as the start node,
				' whatever its own text field holds.
				state.Text = If(i = 0, "Start", oEntry.GetField("A1000").ValueString)
				state.IsStartNode = (i = 0)
				state.UserName = oEntry.GetField("78698").ValueString
				state.SpecialForm = oEntry.GetField("A1802").ValueString
				' The invariant culture keeps a dot as decimal separator, giving hints such as
				' "v1;130;260" for i = 2.
				state.DesignerHints = String.Format(NumberFormatInfo.InvariantInfo, "v1;{0};{1}", ITEM_SPACING, i * ITEM_SPACING)

				state.eAgenturObject = oEntry

				diagram.ProcessStates.Add(state)

				' Each connection is created pending and completed by the next row, which sets the
				' target to its own key. With rows A, B and C: A opens a connection, B targets it
				' at B, adds it and opens its own, and C completes B to C and closes toward the
				' terminator.
				If ok Then
					If prevConnection IsNot Nothing Then
						prevConnection.TargetStateID = state.Key
						diagram.Connections.Add(prevConnection)
					End If
					' Only rows with a non-empty 78817 open a new connection.
					If IsNotEmpty(oEntry.GetField("78817").ValueString) Then
						prevConnection = New Connection
						prevConnection.Type = oEntry.GetField("A2800").ValueString
						prevConnection.Value = oEntry.GetField("A2801").ValueString
						prevConnection.Parameter = oEntry.GetField("A2804").ValueString
						prevConnection.Sort = oEntry.GetField("A2816").ValueIntegerNullable
						prevConnection.Key = state.Key
						prevConnection.eAgenturObject = oEntry
						' The last row's connection has no target state. Its hints point to
						' Terminator1, placed one spacing below the last node; with 3 rows that is
						' y = 390.
						If i = mdtWV.Rows.Count - 1 Then
							prevConnection.DesignerHints = String.Format("v1;cn2_1;cn0_1@Terminator1@{0}#{1}", ITEM_SPACING, mdtWV.Rows.Count * ITEM_SPACING)
							prevConnection.TargetStateID = Nothing
							diagram.Connections.Add(prevConnection)
						Else
							prevConnection.DesignerHints = String.Format(NumberFormatInfo.InvariantInfo, "v1;cn2_1;cn0_1")
						End If
					End If
				Else
					' Dazwischen liegende Aktion
					If IsNotEmpty(oEntry.GetField("786A2").ValueString) Then
						' Each row with a non-empty 786A2 links the previous node to this node
						' right away. On the first row prevState is Nothing, so the source key is
						' Nothing.
						Dim dummyConnection = New Connection
						dummyConnection.Type = oEntry.GetField("A2800").ValueString
						dummyConnection.Value = oEntry.GetField("A2801").ValueString
						dummyConnection.Parameter = oEntry.GetField("A2804").ValueString
						dummyConnection.Key = prevState?.Key
						dummyConnection.TargetStateID = state.Key
						dummyConnection.eAgenturObject = oEntry
						dummyConnection.Sort = oEntry.GetField("A2816").ValueIntegerNullable
						dummyConnection.DesignerHints = String.Format(NumberFormatInfo.InvariantInfo, "v1;cn2_1;cn0_1")
						diagram.Connections.Add(dummyConnection)

						' A final "immediate" connection to the terminator is added only when the
						' last row holds a valid date in 78811.
						If i = mdtWV.Rows.Count - 1 Then
							If IsValidDate(oEntry.GetField("78811").ValueString) Then
								Dim endConnection = New Connection
								endConnection.Type = "immediate"
								endConnection.Key = state.Key
								endConnection.TargetStateID = Nothing
								endConnection.eAgenturObject = oEntry
								endConnection.DesignerHints = String.Format("v1;cn2_1;cn0_1@Terminator1@{0}#{1}", ITEM_SPACING, mdtWV.Rows.Count * ITEM_SPACING)
								diagram.Connections.Add(endConnection)
							End If
						End If
					End If
				End If

				' Kept as the source node for the next row's connection.
				prevState = state
			Next
		End If

		' The diagram is loaded once, after all nodes and connections have been collected.
		diagramDesigner.LoadProcessDiagram(diagram, Nothing)
	End Sub

#End Region


	''' <summary>
	''' Wraps one query row as field data keyed by field ID, which is the key used by GetField and
	''' the selection handler.
	''' </summary>
	Public Class clHistoryEntrys
		Inherits Dictionary(Of String, clRowData.clFieldData)

		Public ReadOnly Property ID As String
			Get
				Return "dummy"
			End Get
		End Property

		''' <summary>
		''' The query's SELECT list and the constructor both use this one column list, so a column
		''' added here is both selected and wrapped.
		''' </summary>
		Public Shared ReadOnly Property HistoryFieldsSQL As String
			Get
				Return (<sql>
							PZ_ID, PZ_Name
							, ZU_ID, ZU_Name, ZU_SpecialForm, ZU_IsStarter
							, WV_ID, WV_Date, WV_AlarmDate, WV_Assigned, WV_Reason, WV_Text, WV_Sequence, WV_Creator, WV_Created, WV_ClosedUser, WV_ClosedDate, WV_Attributes, WV_ClosedAction, WV_ActionID
							, PA_ID, PA_Type, PA_Value, PA_AllowedAttributes, PA_Parameter, PA_Sort
					   </sql>.Value)
			End Get
		End Property

		Public Sub New(oDataBlock As clDataBlock, dr As DataRow)
			' Splitting on commas and trimming removes the line breaks and indentation. Each
			' column name is mapped to its field ID, and Add throws if two columns map to the same
			' ID.
			Dim recFields = HistoryFieldsSQL.Split(","c, StringSplitOptions.RemoveEmptyEntries)
			For Each fldID In recFields
				fldID = fldID.Trim
				Dim realFldID = oDataBlock.FieldMap.FieldIDbyRealName(fldID)
				Me.Add(realFldID, New clRowData.clFieldData(realFldID, dr(fldID)))
			Next
		End Sub

		Public Function GetField(strFieldID As String) As clRowData.clFieldData
			' The indexer throws for any ID that the constructor did not add.
			Return Me(strFieldID)
		End Function
	End Class

	''' <summary>
	''' Requires the fnShowtracer right. The Static variable keeps one tracer window across clicks
	''' and recreates it only after it has been disposed; the query runs again on every
	''' double-click.
	''' </summary>
	Private Sub dgvProperties_DoubleClick(sender As Object, e As EventArgs) Handles dgvProperties.DoubleClick
		Static frm As frmTracerQueryAnalyzer = Nothing

		If RightsManager.CheckRight("fnShowtracer", "") Then
			If frm Is Nothing OrElse frm.IsDisposed Then
				frm = New frmTracerQueryAnalyzer(clDataEngine.GetNewDataBlock("frmWiedervorlageHistoryViewer: dgvProperties_DoubleClick"))
				frm.ShowWithPos(Nothing)
			End If
			frm.RunQuery("SELECT *" & vbCrLf &
				"FROM crm_WV_Wiedervorlage" & vbCrLf &
				"WHERE WV_Sequence = '" & Replace(mstrSequence, "'", "''") & "'" & vbCrLf &
				"ORDER BY WV_Created")
		End If
	End Sub

	Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
		Close()
	End Sub

	Private Sub btnPrintHistory_Click(sender As Object, e As EventArgs) Handles btnPrintHistory.Click
		' Loads the first row of the current sequence and makes it the data block's unique ID,
		' then prints the report as a PDF export.
		Dim vba As New clVBA(mDataBlock, "frmWiedervorlageHistoryViewer:PrintHistory")
		Dim sql = New clSQLQueryNew(xtbl.WV.Table, enSqlFlags.None)

		sql.Where.AddSimplePart("78810", mstrSequence)

		sql.MaxRecords = 1

		Dim rd As clRowData = sql.GetFirstRowData(mDataBlock)

		mDataBlock.SetUniqueID(rd.Identifier)

		Dim ReportName = "AuswertungProzessHistorie"

		Dim riReport = GetReportIdentifierFromName(mDataBlock, ReportName)

		' If the report is missing locally, it is imported from the "Allgemein" download list,
		' matching entries whose field 90001 equals the report name.
		If riReport Is Nothing Then
			Dim frm As New frmNewReport(mDataBlock)

			frm.DownloadList(New List(Of String) From {"Allgemein"})

			For Each dgvr As DataGridViewRow In frm.gridReports.Rows
				Dim crd = DirectCast(dgvr.Tag, clRowData)
				If crd.FieldData("90001", Nothing).ValueString = ReportName Then
					frmNewReport.ImportForeignReport(mDataBlock, crd)
				End If
			Next

		End If

		vba.PrintReport(ReportName, "Datei: PDF Export", False, Nothing, Nothing, Nothing, False, "", True, Nothing)

	End Sub

	''' <summary>
	''' Clearing the grid first leaves it blank when the selection is empty or holds more than one
	''' item.
	''' </summary>
	Private Sub diagramDesigner_SelectedItemChanged(newSelectionKeys As IList(Of ixbeRencessDesignerWinFormsUserControl.SelectedElementInfo)) Handles diagramDesigner.SelectedItemChanged
		dgvProperties.Rows.Clear()

		If newSelectionKeys.Count = 0 Then Return

		If newSelectionKeys.Count > 1 Then Return

		' DirectCast throws if eaObject is another type; Nothing passes through and is handled on
		' the next line.
		Dim entry As clHistoryEntrys = DirectCast(newSelectionKeys(0).eaObject, clHistoryEntrys)

		If entry Is Nothing Then Return

		If newSelectionKeys(0).IsConnection Then
			dgvProperties.Rows.Add("Aktion", entry.GetField("A2800").ValueString)
			Select Case entry.GetField("A2800").ValueString
				Case "immediate"
					dgvProperties.Rows.Add("Reihenfolge", entry.GetField("A2816").ValueIntegerNullable)
				Case "timeout"
					' Treats A2801 as a number of seconds added to a fixed base date, then turns
					' that date string into an interval text through
					' clBatchJob.FullDateStringToInterval.
					dgvProperties.Rows.Add("Timeout", clBatchJob.FullDateStringToInterval((New DateTime(599266080000000000L).AddSeconds(entry.GetField("A2801").ValueDouble)).ToString))
				Case Else
					dgvProperties.Rows.Add("Bezeichnung", entry.GetField("A2801").ValueString)
			End Select
		Else
			' knoten
			dgvProperties.Rows.Add("Zustand", entry.GetField("A1801").ValueString)
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78807").FriendlyName, entry.GetField("78807").ValueString)
		End If

		dgvProperties.Rows.Add(mDataBlock.FieldMap("78810").FriendlyName, entry.GetField("78810").ValueString)
		dgvProperties.Rows.Add(mDataBlock.FieldMap("78698").FriendlyName, entry.GetField("78698").ValueString)
		dgvProperties.Rows.Add(mDataBlock.FieldMap("78811").FriendlyName, entry.GetField("78811").ValueString)

		If newSelectionKeys(0).IsConnection Then
			dgvProperties.Rows.Add(mDataBlock.FieldMap("A2806").FriendlyName, entry.GetField("A2806").ValueString)
		Else
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78816").FriendlyName, entry.GetField("78816").ValueString)
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78803").FriendlyName, entry.GetField("78803").ValueString)
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78813").FriendlyName, entry.GetField("78813").ValueDate)
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78805").FriendlyName, entry.GetField("78805").ValueDate)
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78806").FriendlyName, entry.GetField("78806").ValueDate)
			dgvProperties.Rows.Add(mDataBlock.FieldMap("78804").FriendlyName, entry.GetField("78804").ValueString)
			' Rows.Add returns the new row's index. This row wraps its value cell and is sized to
			' its preferred height, so long text is shown in full.
			With dgvProperties.Rows(dgvProperties.Rows.Add(mDataBlock.FieldMap("78808").FriendlyName, entry.GetField("78808").ValueString))
				.Cells(1).Style.WrapMode = DataGridViewTriState.True
				.Height = .GetPreferredHeight(.Index, DataGridViewAutoSizeRowMode.AllCells, False)
			End With

		End If

	End Sub

End Class
