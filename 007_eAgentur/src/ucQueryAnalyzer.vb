' Provides an interactive SQL window: a code editor for the query, a data grid for the result, and
' buttons for export, campaigns and writing grid edits back. RunQuery turns the editor text (or
' short shortcuts such as a table code, "FL" or a Dom statement) into SQL, and ExecuteQuery checks
' statement rights, opens the shared connection and hands the command to the DB layer for
' asynchronous execution. HandleCallback, or FillTableForPostgres on the synchronous path, loads
' the reader into a table and moves it onto the UI thread through Invoke into the Data property.
' Edits in the grid stay as DataTable row states until btnSQL or BeforeClosing turn them into SQL
' with GetChangesSQL or save them as row objects with ProcessChangesWithChangeLogging. The
' moConnection and moCommand fields are shared between ExecuteQuery and the callback, mbIsRunning
' blocks a second run, and the connection is closed at the end of each run so the next run opens a
' fresh one.
Option Explicit On
Option Strict On

Imports System.Data.Common
Imports mimevel
Imports eAgentur.clSQLQueryNew
Imports Newtonsoft.Json
Imports eAgentur.Db
Imports eAgentur.Net.Tools

''' <summary>
''' Built on ucManagedControl around a clDataBlock; through IQueryAnalyzerWindow the host can save
''' and restore the query text as XML with GetDefinition and SetDefinition.
''' </summary>
Public Class ucQueryAnalyzer
	Inherits ucManagedControl
	Implements IQueryAnalyzerWindow

	''' <summary>
	''' Raised by ExecuteQuery after the rights and busy checks pass and before the connection is
	''' opened; the text has been through ReplaceSQL but the trace parameters are not yet prepended.
	''' </summary>
	Public Event QueryFired(ByVal strSQL As String)
	''' <summary>
	''' Raised for both Ctrl+T and Ctrl+Shift+T in the editor; the host decides what a new window
	''' is.
	''' </summary>
	Public Event NewWindow()
	''' <summary>
	''' Raised for Ctrl+W in the editor; closing is left to the host, which can call BeforeClosing
	''' first.
	''' </summary>
	Public Event CloseWindow()
	''' <summary>
	''' Raised on every column header click with the column's DataPropertyName, not its header text.
	''' </summary>
	Public Event SortClicked(strField As String)

	''' <summary>
	''' When True and the new result has the same column count as the grid, the Data setter carries
	''' the column widths over by position.
	''' </summary>
	Public bRestoreOldColumnValuesOnUpdate As Boolean = True

	' Database Connection
	Private moConnection As DbConnection
	''' <summary>
	''' Only DisplayStatus writes this flag: True when the status first switches to running, False
	''' on idle or error. ExecuteQuery refuses to start while it is True, and the run button stops
	''' instead of running.
	''' </summary>
	Private mbIsRunning As Boolean

	' Connection Member
	Private mstrConnectionString As String

	''' <summary>
	''' Status passed to DisplayStatus; enErrorAndIdle resets the UI like enIdle and also shows the
	''' status text in a message box.
	''' </summary>
	Public Enum enTracerStatus
		enIdle
		enRunning
		enErrorAndIdle
	End Enum

	''' <summary>
	''' Start value from RightNow, set when a run begins; Timer_Tick divides the difference by 1000
	''' and shows it as seconds.
	''' </summary>
	Private mStartTime As Integer

	''' <summary>
	''' Command of the current asynchronous run; StopQuery cancels it, and it stays Nothing until
	''' the first run.
	''' </summary>
	Private moCommand As DbCommand

	''' <summary>
	''' Used with Invoke so the callback, which does not run on the UI thread, updates the status
	''' bar and run button on the thread that owns them.
	''' </summary>
	Private Delegate Sub DisplayStatusDelegate(Text As String, Status As enTracerStatus)
	''' <summary>
	''' Used with Invoke to set the Data property with the loaded table on the UI thread.
	''' </summary>
	Private Delegate Sub FillGridDelegate(table As DataTable)


	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock)

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		' Without fnQueryDesignerShowSql the editor is hidden completely; with it but without
		' fnShowtracer the editor stays visible but read-only.
		If Not mdGlobals.RightsManager.CheckRight("fnQueryDesignerShowSql", "") Then
			HideSqlEditor()
		ElseIf Not mdGlobals.RightsManager.CheckRight("fnShowtracer", "") Then
			ctrCodeEditor.ctrCodeEditor.ReadOnly = True
		End If

		Me.Initialized = True

		' Read once here; each later connection from GetNewConnection and the exec layer in
		' ExecuteQuery use this cached value.
		mstrConnectionString = mdGlobals.DBLayer.GetConnectionString(DataBlock)

		ctrCodeEditor.SetFocus()

		' Hooks the filter text box into the grid so typing filters the shown rows, which in turn
		' raises FilterChanged below.
		ctrDataGrid.SearchTextBoxControl = searchTextBoxWithClearAndTimout

		' Campaigns need the TabMainKampagnen right; without it the button is shown but disabled.
		btnCampaign.Enabled = mdGlobals.RightsManager.CheckRight("TabMainKampagnen", "")
	End Sub

	''' <summary>
	''' Hides the editor and moves the splitter to zero so the grid takes the full height.
	''' </summary>
	Friend Sub HideSqlEditor()
		Me.ctrCodeEditor.Visible = False
		SplitContainer.SplitterDistance = 0
	End Sub

	Public Function GetQuery() As String
		Return ctrCodeEditor.Text
	End Function

	''' <summary>
	''' Replaces the editor text only; nothing is run.
	''' </summary>
	Public Sub SetQuery(strSQL As String)
		ctrCodeEditor.DoReplace(strSQL)
	End Sub

	''' <summary>
	''' With no configuration the grid creates its columns from the data; with one, the XML decides
	''' which columns appear.
	''' </summary>
	Public Sub SetColumnConfiguration(columnConfiguration As XElement)
		Me.ctrDataGrid.AutoGenerateColumns = columnConfiguration Is Nothing
		Me.ctrDataGrid.ColumnConfiguration = columnConfiguration
	End Sub

	''' <summary>
	''' CType throws when the grid's DataSource is some other type, unlike the Data getter, which
	''' uses TryCast and returns Nothing; with no DataSource both return Nothing.
	''' </summary>
	Public Function GetDataTable() As DataTable
		Return CType(ctrDataGrid.DataSource, DataTable)
	End Function

	''' <summary>
	''' Picks the SQL in this order: an explicit argument, which is also written into the editor;
	''' else the editor's selection; else the whole editor text. The selection is ignored when it is
	''' empty, exactly "1=1", or two characters long while the editor holds more than six, so a
	''' stray two-letter selection inside a longer query runs the full query.
	''' </summary>
	Public Sub RunQuery(Optional strSQL As String = "")
		Try
			If IsNotEmpty(strSQL) Then
				ctrCodeEditor.DoReplace(strSQL)
			Else
				strSQL = ctrCodeEditor.GetSelectedText()

				If strSQL.Length = 0 OrElse strSQL = "1=1" OrElse (strSQL.Length = 2 AndAlso ctrCodeEditor.Text.Length > 6) Then
					strSQL = ctrCodeEditor.Text
				End If
			End If

			' Nothing to run, so the call ends without a message.
			If IsEmpty(strSQL) Then
				Exit Sub
			End If

			' Selection to place in the editor after a shortcut has been expanded; line -1 means
			' no selection.
			Dim CaretLineIndex As Integer = -1
			Dim CaretCharStart As Integer = 0
			Dim CaretCharLength As Integer = 0

			' Splitting on CR and LF separately with RemoveEmptyEntries lets a shortcut followed
			' by a line break still count as one line.
			Dim caretLines As String() = strSQL.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

			' One line without spaces is treated as a shortcut and expanded into SQL before it
			' runs; any other text skips the expansion and only clears the table label.
			If caretLines.Length = 1 AndAlso Not caretLines(0).Trim.Contains(" ") Then
				strSQL = caretLines(0).Trim
				StatusLabel3.Text = ""
				StatusLabel3.Tag = ""

				' "FL" in any case expands to the full fieldmap listing from GetFieldmapQuery.
				If strSQL.Equals("FL", StringComparison.CurrentCultureIgnoreCase) Then
					' Special behavior. Fetch real pieces of fieldmap
					strSQL = GetFieldmapQuery()
				ElseIf strSQL.Length >= 2 Then
					Dim TableID As String

					' The first two characters, in upper case, are taken as the table ID; when
					' they are not a known ID they are resolved as a table shortcut, and field
					' names in the text are replaced by field IDs so the parsers below can read
					' them.
					TableID = strSQL.Left(2).ToUpper
					If Not TableMap.ContainsKey(TableID) Then
						TableID = TableMap.TableIDbyShortCut(TableID)
						strSQL = Me.DataBlock.GetDataEngine().ReplaceFieldNamesWithFieldIDs(strSQL)
					End If

					If strSQL.Length >= 5 Then
						Dim FieldID As String = strSQL.Left(5)
					End If
					' The label shows the table with a "t" prefix, and its Tag keeps the bare ID
					' so a double-click can run the fieldmap query for that table.
					StatusLabel3.Text = "t" & TableID
					StatusLabel3.Tag = TableID

					' Row context for the parsers: the main form's data block when a main form
					' instance exists; otherwise the rows selected in MainForm are set as unique
					' IDs on this control's own data block, which is then used.
					Dim rDataBlock As clDataBlock = Me.DataBlock
					If frmMain.GetInstance IsNot Nothing Then
						rDataBlock = frmMain.GetInstance.DataBlock
					ElseIf MainForm IsNot Nothing Then
						For Each uid As clRowIdentifier In MainForm.GetSelectedRIDs()
							Me.DataBlock.SetUniqueID(uid)
						Next
					End If

					' A shortcut starting with "Dom" is parsed by ParseDomStatement, and its
					' trimmed result becomes the SQL.
					If strSQL.StartsWith("Dom", StringComparison.CurrentCultureIgnoreCase) Then
						Dim strReturn As String
						strReturn = clDataEngine.ParseDomStatement(rDataBlock, strSQL, True)

						strSQL = strReturn.Trim
					Else
						Dim strReturn As String
						' Anything else is parsed as a where clause; an empty result means the
						' shortcut was a bare table code and a default SELECT is built, a
						' non-empty result becomes the WHERE of a plain SELECT.
						strReturn = clDataEngine.ParseWhereClause(rDataBlock, strSQL, Nothing, Nothing)

						strReturn = strReturn.Trim
						If IsEmpty(strReturn) Then
							' The row limit is 10 for the five listed table IDs and 100 for all
							' others; it is passed to both SQLTop and SQLLimit.
							Dim RowLimit As Integer = If(TableID.IsAnyOf("91", "90", "55", "28", "27"), 10, 100)
							strSQL = "SELECT " & DBLayer.SQLTop(RowLimit) & " *" & vbCrLf
							strSQL &= "FROM " & TableMap(TableID).SQLTableName & vbCrLf

							' In debug mode or for the four listed tables an ORDER BY ... DESC is
							' added, on the created field when the table has created columns and
							' is not 9F or 9C, otherwise on the key field.
							If DebugMode(True) OrElse TableID.IsAnyOf("9F", "9C", "78", "C8") Then
								Dim SortField As String = If(Not TableID.IsAnyOf("9F", "9C") AndAlso TableMap(TableID).ContainsCreatedColumns, TableMap(TableID).CreatedField.RealFieldName, TableMap(TableID).KeyField.RealFieldName)
								' For 78 the "-- " prefix lands on the same line as ORDER BY, so
								' the sort is commented out; for the others a "WHERE 1=1" line
								' comes first.
								strSQL &= vbCrLf & If(TableID.IsAnyOf("78"), "-- ", "WHERE 1=1" & vbCrLf)
								strSQL &= "ORDER BY " & SortField & " DESC"
								If TableID.IsAnyOf("78") Then
									CaretLineIndex = 2
								Else
									CaretLineIndex = 3
									CaretCharStart = 6
									CaretCharLength = 3
								End If
							Else
								CaretLineIndex = 2
							End If
							strSQL &= vbCrLf & DBLayer.SQLLimit(RowLimit)

						Else
							' Table-name prefixes are removed from the parsed clause, so
							' "Tbl.Field = 1" becomes "Field = 1" under a FROM on that same table.
							strSQL = "SELECT *" & vbCrLf
							strSQL &= "FROM " & TableMap(TableID).SQLTableName & vbCrLf
							strSQL &= "WHERE " & strReturn.Replace(TableMap(TableID).SQLTableName & ".", "")
						End If
					End If
				End If

				' The expanded SQL replaces the shortcut in the editor, so the user sees and can
				' edit what was built.
				ctrCodeEditor.DoReplace(strSQL)

				If CaretLineIndex > -1 Then
					ctrCodeEditor.SelectLine(CaretLineIndex, CaretCharStart, CaretCharLength)
				End If
			Else
				StatusLabel3.Text = ""
			End If

			' Every path, shortcut or not, resolves field and table IDs here without extra flags
			' before the @@ check and execution.
			strSQL = Me.DataBlock.GetDataEngine().ReplaceFieldAndTableIDs(strSQL, enSqlFlags.None)

			' SQL still containing @@ expressions asks how to treat them; the three buttons return
			' 1000, 2000 and 3000 in order. 1000 and any other result run the SQL unchanged, 2000
			' runs it after ParseUserParameters, and 3000 writes the processed SQL into the editor
			' without running it.
			If strSQL.Contains("@@") Then
				Select Case ShowInfo(Me.ParentForm,
									   _T("SQL enthält Code", Nothing),
										_T("Ihre Abfrage enthält @@-Ausdrücke. Möchten Sie diese Ausdrücke vorher abarbeiten?", Nothing),
										Nothing,
										Nothing,
										New String() {
												_T("SQL direkt ohne Änderung ausführen", Nothing),
												_T("Felder abarbeiten und SQL ausführen", Nothing),
												_T("Felder abarbeiten und SQL verändern (keine Ausführung)", Nothing)},
												TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield,
												False, -1, -1)

					Case 1000
						' Nothing

					Case 2000
						strSQL = ParseUserParameters(Me.DataBlock, New clVBA(Me.DataBlock, "ucQueryAnalyzer.RunQuery"), strSQL, False, Nothing)
					Case 3000
						ctrCodeEditor.DoReplace(ParseUserParameters(Me.DataBlock, New clVBA(Me.DataBlock, "ucQueryAnalyzer.RunQuery"), strSQL, False, Nothing))
						Exit Sub

					Case Else

				End Select
			End If

			' Rights, busy state and connection handling all happen in ExecuteQuery.
			ExecuteQuery(strSQL)


		Catch ex As Exception
			' Errors during expansion or parsing end the run here, before anything reaches the
			' database.
			ShowError(ex, Nothing, True)
		End Try

	End Sub

	''' <summary>
	''' Cancels the running command; only reached from the run button while mbIsRunning is True, so
	''' moCommand has been set by then.
	''' </summary>
	Private Sub StopQuery()
		moCommand.Cancel()
	End Sub

	Private Sub ExecuteQuery(strSQL As String)
		' ReplaceSQL runs first, with a temporary exec layer on the cached connection string, so
		' the rights check below sees the final statement text.
		strSQL = DBLayer.ReplaceSQL(strSQL, New clExecLayer(mstrConnectionString, Settings.DSN, 30, False), 0)

		' Without fnTracerAllStatements only plain reads run: clSQLSplit must find a SELECT part
		' and no INSERT INTO, UPDATE or DELETE part, otherwise a hint is shown and nothing runs.
		If Not RightsManager.CheckRight("fnTracerAllStatements", "") Then
			Dim oSplitSQL As New clSQLSplit(strSQL)
			If IsEmpty(oSplitSQL.SQLSelect) OrElse
			 IsNotEmpty(oSplitSQL.SQLInsertInto) OrElse
			 IsNotEmpty(oSplitSQL.SQLUpdate) OrElse
			 IsNotEmpty(oSplitSQL.SQLDelete) Then
				ShowHint(_T("Sie besitzen keine Rechte zum Ausführen von diesem SQL Statement.", Nothing))
				Exit Sub
			End If
		End If

		' A second run is refused until DisplayStatus has set the status back to idle.
		If mbIsRunning Then
			MessageBox.Show(Me, _T("Already executing. Please wait until the current query has completed.", Nothing))
			Exit Sub
		End If

		Try

			RaiseEvent QueryFired(strSQL)
			' Clears the data engine cache for every table the SQL names before it runs.
			Me.DataBlock.GetDataEngine().EmptyCache(Me.DataBlock.GetDataEngine().RetrieveTablesOutOfSQL(strSQL))

			' Switching to running here starts the timer and sets mbIsRunning, so the busy check
			' above holds from this point on.
			DisplayStatus(_T("Verbinden...", Nothing), enTracerStatus.enRunning)

			' Reuses the shared connection or opens a new one; CloseConnection at the end of each
			' run means this usually opens a fresh connection.
			Me.RenewConnection()

			If moConnection Is Nothing Then
				Exit Sub
			End If

			' Parameter declarations taken from the trace, if any, are put on their own lines
			' ahead of the statement.
			Dim paramsString As String = GetParamsFromTrace(strSQL)
			If IsNotEmpty(paramsString) Then
				strSQL = paramsString & vbCrLf & strSQL
			End If

			moCommand = DBLayer.NewCommand(strSQL, moConnection)
			' CommandTimeout is in seconds, so 60000 allows about 16.7 hours.
			moCommand.CommandTimeout = 60000

			DisplayStatus(_T("Abfrage gestartet...", Nothing), enTracerStatus.enRunning)

			' The DB layer starts the command asynchronously and calls HandleCallback when it
			' completes; HandleCallback reads the command back from AsyncState, so the command
			' itself has to be passed as the state.
			Dim andHandleCallback As New AsyncCallback(AddressOf HandleCallback)
			mdGlobals.DBLayer.FinalizeTracerQuery(moCommand, andHandleCallback, Me)


		Catch ex As Exception
			' Failures before the hand-off are shown as a plain message and the shared connection
			' is closed.
			MsgBox(mdGlobals._TF("Error: {0}", ex.Message))
			CloseConnection()
		End Try
	End Sub


	Private Function GetNewConnection() As DbConnection
		Return mdGlobals.DBLayer.NewQueryAnalyzerConnection(mstrConnectionString)
	End Function

	''' <summary>
	''' Creates the shared connection on first use and opens it only when its state is Closed; any
	''' other state is left as it is.
	''' </summary>
	Private Sub RenewConnection()
		If moConnection Is Nothing Then
			moConnection = Me.GetNewConnection
		End If
		If moConnection.State = ConnectionState.Closed Then
			moConnection.Open()
		End If
	End Sub

	''' <summary>
	''' Drops the shared connection after closing it so the next RenewConnection builds a new one;
	''' errors from Close are swallowed.
	''' </summary>
	Private Sub CloseConnection()
		If moConnection IsNot Nothing Then
			Try
				moConnection.Close()
				moConnection = Nothing
			Catch ex As System.Exception
				mdLogger.SilentlyIgnoreException(ex)
			End Try
		End If
	End Sub

	''' <summary>
	''' Runs a statement without a result set on its own connection, synchronously on the calling
	''' thread, leaving moConnection untouched; used for the change SQL from GetChangesSQL. The
	''' status always returns to "Fertig" and idle in Finally, even after an error.
	''' </summary>
	Private Sub ExecuteQuery_Direct(ByVal strSQL As String)
		Dim oConnection As DbConnection = Nothing

		Try

			Me.DataBlock.GetDataEngine().EmptyCache(Me.DataBlock.GetDataEngine().RetrieveTablesOutOfSQL(strSQL))

			DisplayStatus(_T("Verbinden...", Nothing), enTracerStatus.enRunning)

			oConnection = Me.GetNewConnection
			oConnection.Open()


			Using oCommand As DbCommand = DBLayer.NewCommand(strSQL, oConnection)
				oCommand.CommandTimeout = 60000

				DisplayStatus(_T("Abfrage gestartet", Nothing), enTracerStatus.enRunning)

				oCommand.ExecuteNonQuery()
			End Using

		Catch ex As Exception
			ShowError(ex, Nothing, True)
		Finally
			DisplayStatus(_T("Fertig", Nothing), enTracerStatus.enIdle)
			If oConnection IsNot Nothing Then
				oConnection.Close()
			End If
		End Try

	End Sub

	''' <summary>
	''' Same cache clearing as in ExecuteQuery, plus a trace entry listing the tables; Mid from
	''' position 3 drops the leading ", ", so tables A and B give "A, B".
	''' </summary>
	Private Sub EmptyCache(strSQL As String)
		Dim moTempCol As List(Of String)
		Dim strTempResult As String = "", moTempElement As Object

		moTempCol = Me.DataBlock.GetDataEngine().RetrieveTablesOutOfSQL(strSQL)
		Me.DataBlock.GetDataEngine().EmptyCache(moTempCol)
		For Each moTempElement In moTempCol
			strTempResult &= ", " & moTempElement.ToString
		Next
		Trace("EmptyCache", Mid(strTempResult, 3, Integer.MaxValue), "")
	End Sub

	''' <summary>
	''' In debug mode a Yes to "XML?" puts each row's XML, indented by two tabs and one row per
	''' line, on the clipboard; every other case exports CSV.
	''' </summary>
	Private Sub btnCSV_Click(sender As Object, e As EventArgs) Handles btnCSV.Click
		If (mdTools.DebugMode(True)) AndAlso MsgBox("XML?", vbYesNo) = vbYes Then
			Dim strText As String = ""
			For Each oDR As DataRow In Me.GetDataTable.Rows
				Dim oRD As New clRowData(oDR)
				strText &= vbTab & vbTab & oRD.ToXML(False, False, False, False, False, False, Nothing, True, False) & vbCrLf
			Next
			Clipboard.SetText(strText)
			MsgBox("xml set to clipboard")
		Else
			mdTools.ExportDataTableToCSV(Me.GetDataTable())
		End If

	End Sub

	Private Sub btnExcel_Click(sender As Object, e As EventArgs) Handles btnExcel.Click
		' The setting chooses the XLSX export only for exactly "XLSX"; any other value uses the
		' other Excel export.
		If Settings.DBProps.DefaultDataTableExportFormat = "XLSX" Then
			ExportDataTableToExcelXLSX(Me.GetDataTable)
		Else
			ExportDataTableToExcel(Me.GetDataTable)
		End If
	End Sub

	''' <summary>
	''' The same button stops a running query; DisplayStatus changes its caption to "Stop !" while a
	''' run is active.
	''' </summary>
	Private Sub btnRunQuery_Click(sender As Object, e As EventArgs) Handles btnRunQuery.Click
		If mbIsRunning Then
			StopQuery()
		Else
			RunQuery()
		End If
	End Sub

	''' <summary>
	''' Builds DELETE, INSERT and UPDATE statements from the row states of the grid table. dtWork is
	''' a copy that keeps the states and edited values; mdCurrentRows has its changes rejected to
	''' give the original values. With bRevertChanges True the rejection is done on the live table,
	''' so the grid loses its edits; with False it is done on a copy.
	''' </summary>
	Public Function GetChangesSQL(ByVal bRevertChanges As Boolean, Optional oMapping As clDataTableFieldIdInfos = Nothing) As String
		Dim strSQL As New Text.StringBuilder
		Dim oSQL As clSQLQuery = Nothing

		Try

			If oMapping Is Nothing Then
				oMapping = New clDataTableFieldIdInfos(Me.GetDataTable)
			End If

			' Rows in dtWork and in the rejected table are matched by position. Rejecting removes
			' added rows, so the position advances for every row except added ones: for rows
			' Unchanged, Added, Modified the rejected table holds Unchanged, Modified, and the
			' modified row reads index 1.
			Dim iRowpos As Integer = 0

			' Make a copy of the datatable. Because we are going the rejectchanges. 
			Dim dtWork As DataTable = Me.GetDataTable.Copy

			Dim mdCurrentRows As DataTable
			If bRevertChanges Then
				mdCurrentRows = Me.GetDataTable
			Else
				mdCurrentRows = Me.GetDataTable.Copy
			End If
			mdCurrentRows.RejectChanges()


			Dim newLine As String
			' Statements end with ";" except on SQL Server, where only the blank lines separate
			' them.
			If Not DBLayer.SQLServer Then
				newLine = ";"
			Else
				newLine = ""
			End If

			For Each dr As DataRow In dtWork.Rows
				Select Case dr.RowState
					' A deleted row's values cannot be read from dtWork, so the key and owner come
					' from the restored original row.
					Case DataRowState.Deleted
						Dim drorg As DataRow = mdCurrentRows.Rows(iRowpos)
						iRowpos += 1

						oSQL = New clSQLQuery(Me.DataBlock)
						oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_DELETE
						oSQL.AddTable(oMapping.moTable.TableID, "")
						' DELETE matches the key field and the owner field with AND, using the
						' original values.
						oSQL.AddSimpleWhereClause(oMapping.moTable.KeyField, drorg(oMapping.mstrKeyField), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
						oSQL.AddSimpleWhereClause(oMapping.moTable.OwnerField, drorg(oMapping.mstrOwnerField), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

						strSQL.Append(oSQL.SQL & newLine & vbCrLf & vbCrLf)

					' INSERT takes every column that has a field ID in the mapping; columns
					' without one are left out.
					Case DataRowState.Added
						oSQL = New clSQLQuery(Me.DataBlock)
						oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT

						For Each curcol As DataColumn In mdCurrentRows.Columns
							Dim strFieldID As String = Nothing
							If oMapping.moTranslateColumnNameToFieldId.TryGetValue(curcol.ColumnName, strFieldID) AndAlso strFieldID IsNot Nothing Then
								oSQL.AddFieldAndValue(strFieldID, dr(curcol.ColumnName), clSQLQuery.enExpressionType.NormalField)
							End If
						Next

						strSQL.Append(oSQL.SQL & newLine & vbCrLf & vbCrLf)

					' UPDATE is keyed on the original key and owner values and sets only the
					' columns whose values changed.
					Case DataRowState.Modified
						Dim drorg As DataRow = mdCurrentRows.Rows(iRowpos)
						iRowpos += 1

						oSQL = New clSQLQuery(Me.DataBlock)
						oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
						oSQL.AddSimpleWhereClause(oMapping.moTable.KeyField, drorg(oMapping.mstrKeyField), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
						oSQL.AddSimpleWhereClause(oMapping.moTable.OwnerField, drorg(oMapping.mstrOwnerField), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

						For Each curcol As DataColumn In mdCurrentRows.Columns
							' Values are compared as strings; DBNull gives an empty string, so a
							' change from DBNull to "" does not count as a change.
							Dim strReadOnly As String = drorg(curcol.ColumnName)?.ToString
							Dim strModified As String = dr(curcol.ColumnName)?.ToString

							If Not strReadOnly = strModified Then

								Dim strFieldID As String = Nothing
								If oMapping.moTranslateColumnNameToFieldId.TryGetValue(curcol.ColumnName, strFieldID) AndAlso strFieldID IsNot Nothing Then
									oSQL.AddFieldAndValue(strFieldID, dr(curcol.ColumnName), clSQLQuery.enExpressionType.NormalField)
								End If
							End If
						Next

						' A modified row where no mapped column changed produces no statement.
						If oSQL.Fields.Count > 0 Then
							strSQL.Append(oSQL.SQL & newLine & vbCrLf & vbCrLf)
						End If
					' Unchanged rows also exist in the rejected table, so they move the position
					' on.
					Case Else
						iRowpos += 1
				End Select
			Next
		Catch ex As Exception

			' On an error the statements built so far are still returned.
			ShowError(ex, Nothing, True)

		End Try

		Return strSQL.ToString
	End Function

	''' <summary>
	''' Builds one INSERT per row of the current result. If the editor's SQL names known tables,
	''' column names are mapped to field IDs (cached per name in oDict) and unmapped or calculated
	''' fields are skipped. If no table is found, the FROM part of the SQL is used as the table,
	''' column names are used as they are, and values go in as PreparedData.
	''' </summary>
	Public Function GetInsertSQL() As String
		Dim strReturn As String
		Dim strSQL As New Text.StringBuilder
		Dim lstSourceTable As List(Of String)
		Dim oSQL As clSQLQuery
		Dim Constant As clSQLQuery.enExpressionType = clSQLQuery.enExpressionType.NormalField

		Dim oDict As New Dictionary(Of String, String)

		If GetDataTable() Is Nothing Then
			MsgBox(_T("Kein Ergebnis vorhanden! Es muss erst eine Abfrage ausgeführt werden.", Nothing))
			strReturn = ""
		Else

			lstSourceTable = Me.DataBlock.GetDataEngine().RetrieveTablesOutOfSQL(ctrCodeEditor.Text)
			' More than one table only warns; the statements are still built.
			If lstSourceTable.Count > 1 Then
				MsgBox(_T("Bitte überprüfen Sie das Ergebnis, es könnte evtl. falsch sein. (mehrere Tabellen enthalten)", Nothing))
			End If

			If lstSourceTable.Count = 0 Then
				' Keine Tabelle gefunden -> Dann Feldnamen auf RealFieldname umstellen
				Dim oSplit As New clSQLSplit
				oSplit.SQLInputString = ctrCodeEditor.Text
				If oSplit.SQLFrom = "" Then
					MsgBox(_T("In der Abfrage ist keine Tabelle enthalten oder die Tabelle konnte nicht gefunden werden!", Nothing))
					Return ""
				End If
				lstSourceTable.Add(oSplit.SQLFrom)
				Constant = clSQLQuery.enExpressionType.PreparedData
			End If

			For Each moDR As DataRow In Me.GetDataTable.Rows
				oSQL = New clSQLQuery(Me.DataBlock)
				oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT

				' Only in the PreparedData case is the table added explicitly; otherwise the table
				' follows from the field IDs.
				If Constant = clSQLQuery.enExpressionType.PreparedData Then
					For Each strTable As String In lstSourceTable
						oSQL.AddTable(strTable, "")
					Next
				End If

				For Each col As DataColumn In Me.GetDataTable.Columns
					Dim strFieldID As String

					If Constant = clSQLQuery.enExpressionType.PreparedData Then
						strFieldID = col.ColumnName
					Else
						If oDict.ContainsKey(col.ColumnName) Then
							strFieldID = oDict(col.ColumnName)
						Else
							strFieldID = mdGlobals.FieldMap.FieldIDbyRealName(col.ColumnName)
							oDict.Add(col.ColumnName, strFieldID)
						End If

						If String.IsNullOrEmpty(strFieldID) OrElse mdGlobals.FieldMap(strFieldID).IsCalculatedField Then
							Continue For
						End If
					End If

					' Retrieve the value and quote it if necessary
					Dim oValue As Object = moDR(col)
					' In the normal case string values become N'...' constants with single quotes
					' doubled, so it's becomes N'it''s'.
					If Constant = clSQLQuery.enExpressionType.NormalField AndAlso TypeOf moDR.Item(col) Is String Then
						oValue = New clConstantField("N'" & moDR.Item(col).ToString.Replace("'", "''") & "'", Nothing)
					End If

					oSQL.AddFieldAndValue(strFieldID, oValue, Constant)

				Next
				' Unlike GetChangesSQL, no ";" is appended; statements are separated by line
				' breaks only.
				strSQL.Append(oSQL.SQL & vbCrLf)
			Next

			strReturn = strSQL.ToString
		End If

		Return strReturn
	End Function

	''' <summary>
	''' Handles both writing back grid edits and exporting or restoring data. A missing
	''' fnTracerButtonSql right disables the button on first use.
	''' </summary>
	Private Sub btnSQL_Click(sender As Object, e As EventArgs) Handles btnSQL.Click
		Try
			If Not RightsManager.CheckRight("fnTracerButtonSql", "") Then
				ShowHint(_T("Sie besitzen nicht das Recht diese Funktion zu nutzen.", Nothing))
				Me.btnSQL.Enabled = False
				Exit Sub
			End If

			' GetChanges is not Nothing when at least one row was added, modified or deleted; the
			' preview SQL is built on a copy, so the grid keeps its edits.
			If Me.GetDataTable IsNot Nothing AndAlso Me.GetDataTable.GetChanges IsNot Nothing Then
				Dim oMapping As clDataTableFieldIdInfos = New clDataTableFieldIdInfos(Me.GetDataTable)
				Dim strSQL As String = GetChangesSQL(False, oMapping)

				If IsNotEmpty(strSQL) Then
					Dim lstButtons As List(Of String) = New List(Of String)
					Dim lstResults As List(Of Integer) = New List(Of Integer)
					' Buttons and result codes are kept as parallel lists so the Select Case below
					' matches by position even when the first button is removed.
					lstButtons.AddRange(New String() {_T("Ja, mit Änderungsverfolgung", Nothing), _T("Ja, OHNE Änderungsverfolgung (SQL Statement)", Nothing), _T("Nein, nur SQL generieren", Nothing), _T("Zurück", Nothing)})
					lstResults.AddRange(New Integer() {1000, 2000, 3000, 4000})

					' Contains works on the comma-separated text, so it is a substring test. When
					' the table matches these conditions and is not "00", not mandator-owned and
					' has LogType 0, the change-tracking button is dropped and -1 is put at the
					' front of the results: the first remaining button returns 1000 and matches
					' lstResults(1), still meaning "without tracking".
					If IsOneOf(oMapping.moTable.TableID, "94", "9C", "9T", "C8") OrElse
					  Not "01, 02, 04, 07, 06, 05, 08, 24, 21, 2B, 46, 59, 33, 54, 23, B1, B9, B0, H0, 45, 44, 2A, 18, 35, 58, 50, 12, 9G, 9H, 13, 10, 22, 26, 29, 6P, 6B, 6C, 6D, B2, 61, B4, B5, 2D, 80, 20, 74, 72, 15, 14, 25, 2E, 2C, 79, 73, 98, 9I, 2G, 2F, 30, 31, 36, 37, 38, 64, 6W, 66, 67, 19, 6G, 65, 68, 76, 70, 7K, 7S, 7R, 7Q, 7L, 60, 6M, 69, 62, 6A, 6E, 6F, 6H, G1, G0, 6U, 6V, 6L, 8C, G2, 6Q, 6I, 6N, 6S, 6T, 8B, 8A, 8E, 8F, 8G, 32, 34, 57, 56, 55, 27, 28, 5A, 52, 53, 51, 5B, 5C, 5D, 75, 71, B3, 7B, 7A, 7C, 7D, 7E, 7F, 7G, 7H, 7I, 81, 82, 97, 90, 63, 91, 93, 96, 99, 9A, 9D, 9E, 9R, 9S, 9U, A0, A1, A2, 77, 78, 6K, C0, C1, D0, D1, D2, D3, D4, D5, D6, D7, D8, D9, E0, E1, E2, E3, E4, E5, E6, E7, E8, E9, 39, Q2, P0, P5, P7, P1, P2, P3, P4, P6, Q3, Q0, Q1, Q4, Q5, Q6, C6, C7, C8, 9B, 6J, 7J, 7N, 7M, 7P, 7T, 7U, C4, C5, H2, 11, 2H, 2I".Contains(oMapping.moTable.TableID) Then
						If oMapping.moTable.TableID.IsAnyOf("00") = False AndAlso
						  oMapping.moTable.OwnerType <> enOwnerType.enOwnerMandator AndAlso
						  oMapping.moTable.LogType = 0 Then
							lstButtons.RemoveAt(0)
							lstResults.Insert(0, -1)
						End If
					End If

					Select Case ShowInfo(Me.ParentForm,
									   _T("Änderungen übernehmen?", Nothing),
										_T("Wollen Sie die Änderungen in die Tabelle übernehmen?", Nothing),
										Nothing,
										strSQL,
										lstButtons.ToArray,
										TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield,
										True, -1, -1)
						' Saves through row objects with change logging, then runs the query again
						' to show the stored state.
						Case lstResults(0)
							ProcessChangesWithChangeLogging(oMapping)
							RunQuery()
						' Rebuilds the SQL with bRevertChanges True, which rejects the edits in
						' the live table, runs it directly and then reloads the grid.
						Case lstResults(1)
							strSQL = GetChangesSQL(True, oMapping)
							ExecuteQuery_Direct(strSQL)
							RunQuery()
						' Also rejects the grid edits, then only writes the SQL to a text file and
						' opens it.
						Case lstResults(2)
							strSQL = GetChangesSQL(True, oMapping)
							WriteSQL(strSQL)
						Case lstResults(3)
							Exit Sub
					End Select

				End If
			Else
				Dim dt As DataTable = GetDataTable()
				If dt Is Nothing Then Exit Sub


				' Each option carries its result code, which the Select Case below matches.
				Dim options As String() = {_Option("Insert Statements erstellen", 1000), _Option("Daten in Importdialog laden", 2000), _Option("Aktion abbrechen", 3000)}

				' A DL_ID/DL_Owner pair adds the restore option and an LO_ID/LO_Owner pair adds
				' the rollback option, both in the same fourth slot, so when both pairs exist only
				' the rollback is offered.
				If dt.Columns.Contains("DL_ID") AndAlso dt.Columns.Contains("DL_Owner") Then
					ReDim Preserve options(3)
					options(3) = _Option("gelöschte Datensätze wiederherstellen", 4000)
				End If

				If dt.Columns.Contains("LO_ID") AndAlso dt.Columns.Contains("LO_Owner") Then
					ReDim Preserve options(3)
					options(3) = _Option("Änderungen zurückrollen (Achtung die Werte der Datensätze werden hart auf die Werte in LO_DataOld zurückgesetzt.)", 5000)
				End If


				Select Case ShowInfo(Me.ParentForm,
										   _T("Export der Daten in SQL oder Importdialog", Nothing),
										   _T("Möchten Sie:", Nothing),
										   Nothing,
										   Nothing,
										   options,
										   TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield,
										   False, -1, -1)
					Case 1000
						WriteSQL(GetInsertSQL())
					Case 2000
						' The import dialog gets a new data block from the engine and the current
						' result table.
						Dim od = frmImport.GetInstance(Me.DataBlock.GetDataEngine().GetNewDataBlock("ucQueryAnalyzer:btnSQL_Click", True))
						od.ShowImport(Me.ParentForm, Me.GetDataTable, True)
					Case 3000
						' Nothing
					Case 4000

						' Each row is read as a table 94 record and turned into the record it
						' describes. For tables 23, 21 and 2A it is added through
						' AddNewData_ApplyConfig; all other tables are saved directly.
						For Each drEntry As DataRow In GetDataTable.Rows
							Dim oDeletedRd As clRowData = clRowData.ConvertDeletedRecord(New clRowData("94", drEntry))
							If oDeletedRd.TableID.IsAnyOf("23", "21", "2A") Then
								clDataEngine.AddNewData_ApplyConfig(DataBlock, Nothing, {oDeletedRd}, Nothing, Nothing)


								' Field ID is the table ID plus "6B0", e.g. "236B0" for table 23;
								' when that field is set, its value names a row of xtbl.AD that is
								' touched if it exists.
								Dim rfBApp As String = oDeletedRd.TableID & "6B0"
								If oDeletedRd.ContainsField(rfBApp) Then
									Dim oBApp As clRowData.clFieldData
									oBApp = oDeletedRd.FieldData(rfBApp, Nothing)
									If Not oBApp.Empty Then
										oBApp = oDeletedRd.FieldData(rfBApp, Nothing)

										Dim oTerminID As New clRowIdentifier(oBApp.ValueString, xtbl.AD.Table)

										If DataBlock.GetDataEngine().CheckIDExists(oTerminID) Then
											clDataEngine.Touch(Me.DataBlock, oTerminID, Nothing)
										End If

										clDataEngine.Touch(Me.DataBlock, oDeletedRd.Identifier, Nothing)
									End If
								End If

								clDataEngine.Touch(Me.DataBlock, oDeletedRd.Identifier, Nothing)
							Else
								oDeletedRd.Save(Me.DataBlock, Nothing, Nothing)
							End If
						Next
						ShowInfo(Me.ParentForm, _T("Datenwiederherstellung", Nothing), _T("Wiederherstellung abgeschlossen", Nothing), Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield, False, -1, -1)

					Case 5000
						' Checks all rows with each other
						Dim oBulk = New clRowObjectsBulk

						Using oProgress As New clProgressCallback(GetDataTable.Rows.Count, Me.ParentForm)
							Dim i As Integer = 1

							For Each drEntry As DataRow In GetDataTable.Rows
								oProgress.Increment(1, _TF("Stelle Datenstand {0}/{1} wieder her.", i, oProgress.ProgressMax))

								Dim oChanges = clLogReader.LogRowToChangedSet(New clRowData("9C", drEntry))

								If oChanges.GetChangedRowIdentifier IsNot Nothing Then

									Dim oRow As clRowData = Me.DataBlock.QueryRow(oChanges.GetChangedRowIdentifier, False)

									' Only rows that currently report enReady get their old
									' values back. Others are skipped without a message.
									If oRow.Status = clRowData.enRowStatus.enReady Then

										For Each rfPair In oChanges
											oRow.SetFieldData(rfPair.Key, rfPair.Value.AlterWert)
										Next

										oRow.SaveBulk(oBulk)
									End If
								End If
								i += 1
								' Cancelling leaves the method before oBulk.Save, so none of the
								' collected rows is stored.
								If oProgress.UserTerminated Then Exit Sub
							Next
						End Using

						oBulk.Save(Me.DataBlock, Nothing, Nothing, True, Nothing)
						ShowInfo(Me.ParentForm, _T("Datenwiederherstellung", Nothing), _T("Wiederherstellung abgeschlossen", Nothing), Nothing, Nothing, Nothing, TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield, False, -1, -1)
					Case Else
						'Nothing
				End Select
			End If

		Catch ex As Exception
			ShowError(ex, Nothing, True)
		End Try
	End Sub

	''' <summary>
	''' Writes the SQL as UTF-16 (Encoding.Unicode) to a new temporary .txt file and opens it with
	''' the shell; empty SQL writes nothing.
	''' </summary>
	Private Sub WriteSQL(strSQL As String)
		If IsNotEmpty(strSQL) Then
			Dim btSQL As Byte() = System.Text.Encoding.Unicode.GetBytes(strSQL)
			Dim strFileName As clFileName = GetTemporaryFileName("txt", False, "", "")
			WriteBinaryFile(strFileName.BuildUp, btSQL)
			ShellExecute("OPEN", strFileName.BuildUp, Nothing)
		End If
	End Sub

	''' <summary>
	''' Needs a loaded result. Dynamic campaigns store the whole editor text as the recipient query,
	''' not the selection; static campaigns store the current table. The campaign always prints a
	''' report and is named with the time in "G" format and the user ID.
	''' </summary>
	Private Sub btnCampaign_Click(sender As Object, e As EventArgs) Handles btnCampaign.Click
		' Start new campaign with this query

		Dim oCampaign As New clCampaign(Me.DataBlock)

		If Me.Data Is Nothing Then
			ShowError(_T("Keine Daten - Es muss erst eine Abfrage durchgeführt werden", Nothing))
			Exit Sub
		End If

		Dim iSelected As Integer

		iSelected = ShowInfo(Me.ParentForm,
							 _T("Art der Kampagne", Nothing),
							 _T("Art der Kampagne festlegen", Nothing),
							 Nothing,
							 Nothing,
							 New String() {_T("Dynamische Daten (Abfrage speichern)|1000", Nothing), _T("Statische Daten (Aktuelle Liste speichern)|2000", Nothing), _T("Abbrechen|-1", Nothing)},
							 TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield,
							 False, -1, -1)

		Select Case iSelected
			Case -1
				Exit Sub
			Case 1000
				oCampaign.RecipientQuery = ctrCodeEditor.Text
				oCampaign.RecipientSource = clCampaign.enRecipientSource.SQL
			Case 2000
				oCampaign.SetRecipientDataTable(Me.Data)
				oCampaign.RecipientSource = clCampaign.enRecipientSource.List
		End Select

		oCampaign.Action = clCampaign.enCampaignAction.enPrintReport
		oCampaign.Name = "Kampagne " & Now.ToString("G") & " " & mdGlobals.User.UserID

		frmFrameCampaign.StartCampaign(oCampaign)
	End Sub


	Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
		' Shows the time since the run started; a difference of 2500 is shown as "2.50 s".
		StatusLabel2.Text = Format((RightNow() - mStartTime) / 1000, "0.00 ", Nothing) & "s"
	End Sub


	''' <summary>
	''' Must run on the UI thread; the callbacks reach it through Invoke. The Static last status
	''' lets the running setup happen only on the switch into running, so the second running call
	''' ("Abfrage gestartet") keeps the start time and timer set by "Verbinden". Idle and error
	''' always reset the button, cursor, timer and mbIsRunning and return focus to the editor.
	''' </summary>
	Private Sub DisplayStatus(Text As String, Status As enTracerStatus)
		Static mstrLastStatus As enTracerStatus = enTracerStatus.enIdle

		Select Case Status

			Case enTracerStatus.enRunning
				If Not (mstrLastStatus = enTracerStatus.enRunning) Then
					btnRunQuery.Text = "Stop !"
					Cursor = Cursors.WaitCursor
					mStartTime = RightNow()
					Timer.Enabled = True
					mbIsRunning = True
				End If

			Case enTracerStatus.enIdle, enTracerStatus.enErrorAndIdle
				btnRunQuery.Text = "..."
				Cursor = Cursors.Default
				Timer.Enabled = False
				mbIsRunning = False

				If Status = enTracerStatus.enErrorAndIdle Then
					MsgBox(Text)
				End If

				ctrCodeEditor.Focus()
		End Select

		StatusLabel1.Text = Text

		mstrLastStatus = Status

	End Sub


	''' <summary>
	''' Setting Nothing throws on value.Columns, which the Catch turns into an error status.
	''' Clearing DataSource first makes the grid build its columns again from the new table.
	''' </summary>
	Public Property Data As DataTable
		Set(value As DataTable)

			Try
				If ctrDataGrid.ColumnCount = value.Columns.Count AndAlso bRestoreOldColumnValuesOnUpdate Then
					' VB sizes the array by its upper bound, so it has one slot more than there
					' are columns; widths are restored by index, so they only carry over correctly
					' when the columns keep their order.
					Dim intGridColumnWidth(ctrDataGrid.Columns.Count) As Integer

					' Retrieve column size to store them temporarily
					For i As Integer = 0 To ctrDataGrid.Columns.Count - 1
						intGridColumnWidth(i) = ctrDataGrid.Columns(i).Width
					Next

					ctrDataGrid.DataSource = Nothing
					ctrDataGrid.DataSource = value


					' Refresh column size and restore them
					For i As Integer = 0 To ctrDataGrid.Columns.Count - 1
						ctrDataGrid.Columns(i).Width = intGridColumnWidth(i)
					Next
				Else
					ctrDataGrid.DataSource = Nothing
					ctrDataGrid.DataSource = value
				End If

				' New columns get the current multiline setting.
				UpdateColumnsMultilineSetting()

				' Columns that match a fieldmap entry get a three-line header: column name,
				' friendly name and field ID.
				For Each column As DataGridViewColumn In Me.ctrDataGrid.Columns
					Dim entry As FieldMap.Entry
					entry = Me.DataBlock.GetDataEngine().FieldMap.FieldbyRealName(column.Name)
					If entry IsNot Nothing Then
						column.HeaderText = column.Name + vbNewLine + entry.FriendlyName + vbNewLine + entry.FieldID
					End If
				Next

			Catch ex As Exception
				DisplayStatus(_TF("Tabelle konnte nicht übertragen werden" & vbCrLf & "{0}", ex.Message), enTracerStatus.enErrorAndIdle)
			End Try
		End Set
		Get
			Return TryCast(ctrDataGrid.DataSource, DataTable)
		End Get
	End Property


	''' <summary>
	''' Completion handler for the asynchronous run started by ExecuteQuery. It ends the reader on
	''' the provider's own command type, loads the rows into a clExtendedDataTable, adjusts the
	''' columns and passes the table to the UI thread. The status, the reader and the shared
	''' connection are dealt with in Finally, whether the run worked or not.
	''' </summary>
	Private Sub HandleCallback(ByVal result As IAsyncResult)
		Dim oReader As DbDataReader = Nothing
		Dim rowCount As Long = -1

		Dim queryStopwatch As New Stopwatch

		ctrCodeEditor.LastMessage = ""

		Try

			' retrieve the state information from the
			' result and re-type it to a SqlCommand object
			Using command As DbCommand = DirectCast(result.AsyncState, DbCommand)

				' retrieve the rows returned by the command execution
				' and store them in a SqlDataReader object
				' warning: you should always call EndExecute...()
				' for each BeginExecute...() call to deallocate
				' all the resources that have been allocated by the
				' .NET Framework, even when the call fails!
				queryStopwatch.Start()
				' Only the SqlClient command and the remote database command are handled; any
				' other command type raises an error, which ends up as the status message.
				If TypeOf command Is Microsoft.Data.SqlClient.SqlCommand Then
					oReader = CType(command, Microsoft.Data.SqlClient.SqlCommand).EndExecuteReader(result)

				ElseIf TypeOf command Is eAgentur.Db.MimevelLiveRemoteDb.MimevelLiveRemoteDbCommand Then
					oReader = CType(command, MimevelLiveRemoteDb.MimevelLiveRemoteDbCommand).EndExecuteReader(result)
				Else
					Throw New mimevel.common.Exceptions.MimevelException("Unknown DbLayer Command type" & command.GetType().ToString)
				End If
				' The stopwatch measures only the end of the execution, not loading the rows into
				' the table.
				queryStopwatch.Stop()
				Dim oDataTbl As New clExtendedDataTable
				oDataTbl.Load(oReader)
				' The larger of RecordsAffected and the loaded rows: an UPDATE of 5 rows gives 5,
				' and a SELECT, where RecordsAffected is -1, gives the row count.
				rowCount = Max(Of Integer)(oReader.RecordsAffected, oDataTbl.Rows.Count)


				oDataTbl.ExtendedProperties.Add("QueryAnalyzer", Nothing)

				' Command text in XQL form is passed through clDataTransformer, which replaces the
				' loaded table.
				If clDataTransformer.IsXQL(command.CommandText) Then
					oDataTbl = clDataTransformer.Workdata(Me.DataBlock, oDataTbl, command.CommandText)
				End If

				' Non-nullable Boolean columns get a default so rows added in the grid satisfy the
				' column: True for names ending "_Changed", False for all others.
				For Each oCol As DataColumn In oDataTbl.Columns
					If Not oCol.AllowDBNull AndAlso oCol.DataType Is GetType(Boolean) Then
						If oCol.ColumnName.EndsWith("_Changed") Then
							oCol.DefaultValue = True
						ElseIf oCol.ColumnName.EndsWith("_Deleted") Then
							oCol.DefaultValue = False
						Else
							oCol.DefaultValue = False
						End If
					End If

					' The field's format is stored as an OutputFormat extended property, for later
					' formatting.
					Dim oFld As FieldMap.Entry = Me.DataBlock.GetDataEngine().FieldMap.FieldbyRealName(oCol.ColumnName)
					If oFld IsNot Nothing AndAlso mdTools.IsNotEmpty(oFld.FieldFormat) Then
						oCol.ExtendedProperties.Add("OutputFormat", oFld.FieldFormat)
					End If
				Next

				Dim ausgabe As FillGridDelegate = Sub(dt As DataTable) Data = dt
				' When the control has no window handle any more the table is dropped instead of
				' being shown.
				If Me.IsHandleCreated Then Me.Invoke(ausgabe, oDataTbl)

			End Using

		Catch ex As Exception
			' The error text is kept in the editor's LastMessage; Finally uses it to choose
			' between the done and the error status.
			ctrCodeEditor.LastMessage = ex.Message
		Finally
			Try
				If Me.IsHandleCreated Then
					If String.IsNullOrEmpty(ctrCodeEditor.LastMessage) Then
						' Ticks divided by TicksPerMillisecond give the elapsed time in
						' milliseconds, with decimals.
						Me.Invoke(New DisplayStatusDelegate(AddressOf DisplayStatus), "done. " & rowCount.ToString & " Records. Took=" + (queryStopwatch.Elapsed.Ticks / TimeSpan.TicksPerMillisecond).ToString + " ms", eAgentur.ucQueryAnalyzer.enTracerStatus.enIdle)
					Else
						Me.Invoke(New DisplayStatusDelegate(AddressOf DisplayStatus), "Error: " & ctrCodeEditor.LastMessage, eAgentur.ucQueryAnalyzer.enTracerStatus.enErrorAndIdle)
					End If
				Else
					mdLogger.LogError("ucQueryAnalyzer.HandleCallback", String.Format("ucQuerAnalyzer: IsHandleCreated=false. Message={0}", ctrCodeEditor.LastMessage), Nothing)
				End If
			Catch ex As Exception
				mdLogger.LogException("ucQueryAnalyzer.HandleCallback", ex)
			End Try

			' The reader and the shared connection are closed after every run, so the next run
			' opens a new connection.
			If Not (oReader Is Nothing) Then oReader.Close()
			CloseConnection()
		End Try

	End Sub

	''' <summary>
	''' Synchronous counterpart of HandleCallback: the reader is executed directly on the caller's
	''' thread and the stopwatch measures loading the rows. Column defaults, OutputFormat and the
	''' Invoke into Data work the same way, and the shared connection is closed at the end.
	''' </summary>
	Public Sub FillTableForPostgres(oCommand As DbCommand)
		Try

			Dim error_msg As String = ""
			Dim rowCount As Long = -1

			Dim oReader As DbDataReader = oCommand.ExecuteReader

			Dim queryStopwatch As New Stopwatch
			Try
				Dim oDataTbl As New clExtendedDataTable
				queryStopwatch.Start()
				oDataTbl.Load(oReader)
				queryStopwatch.Stop()

				rowCount = Max(Of Integer)(oReader.RecordsAffected, oDataTbl.Rows.Count)

				oDataTbl.ExtendedProperties.Add("QueryAnalyzer", Nothing)

				If clDataTransformer.IsXQL(oCommand.CommandText) Then
					oDataTbl = clDataTransformer.Workdata(Me.DataBlock, oDataTbl, oCommand.CommandText)
				End If

				For Each oCol As DataColumn In oDataTbl.Columns
					If Not oCol.AllowDBNull AndAlso oCol.DataType Is GetType(Boolean) Then
						If oCol.ColumnName.EndsWith("_Changed") Then
							oCol.DefaultValue = True
						ElseIf oCol.ColumnName.EndsWith("_Deleted") Then
							oCol.DefaultValue = False
						Else
							oCol.DefaultValue = False
						End If
					End If

					' Add the outputFormat as extended property for the Format() Function
					Dim oFld As FieldMap.Entry = Me.DataBlock.GetDataEngine().FieldMap.FieldbyRealName(oCol.ColumnName)
					If oFld IsNot Nothing AndAlso mdTools.IsNotEmpty(oFld.FieldFormat) Then
						oCol.ExtendedProperties.Add("OutputFormat", oFld.FieldFormat)
					End If
				Next

				Dim ausgabe As FillGridDelegate = Sub(dt As DataTable) Data = dt
				If Me.IsHandleCreated Then Me.Invoke(ausgabe, oDataTbl)

			Catch ex As Exception
				error_msg = ex.Message
			Finally

				Try

					If Me.IsHandleCreated Then
						If String.IsNullOrEmpty(error_msg) Then
							Me.Invoke(New DisplayStatusDelegate(AddressOf DisplayStatus), "done. " & rowCount.ToString & " Records. Took=" + (queryStopwatch.Elapsed.Ticks / TimeSpan.TicksPerMillisecond).ToString + " ms", eAgentur.ucQueryAnalyzer.enTracerStatus.enIdle)
						Else
							Me.Invoke(New DisplayStatusDelegate(AddressOf DisplayStatus), "Error: " & error_msg, eAgentur.ucQueryAnalyzer.enTracerStatus.enErrorAndIdle)
						End If
					Else
						mdLogger.LogError("ucQueryAnalyzer.FillTableForPostgres", String.Format("ucQuerAnalyzer: IsHandleCreated=false. Message={0}", error_msg), Nothing)
					End If
				Catch ex As Exception
					mdLogger.LogException("ucQueryAnalyzer.FillTableForPostgres", ex)
				End Try

				If Not (oReader Is Nothing) Then oReader.Close()
				CloseConnection()
			End Try

		Catch ex As Exception
			moCommand.Cancel()

			DisplayStatus(_T("Abfrage mit Fehler Abgebrochen...", Nothing), enTracerStatus.enErrorAndIdle)
		End Try

	End Sub

	''' <summary>
	''' Reflects mbIsRunning, which DisplayStatus sets.
	''' </summary>
	Public Function IsRunning() As Boolean
		Return mbIsRunning
	End Function


	''' <summary>
	''' Text starting with a double quote is treated as a pasted VB string expression. On each line
	''' the " _" continuations, vbCrLf, ampersands and quotes are removed, so "SELECT * " &amp;
	''' vbCrLf &amp; _ becomes SELECT * followed by a line break. No quotes are left afterwards, so
	''' the Change raised by DoReplace does not convert the text again.
	''' </summary>
	Private Sub ctrCodeEditor_Change(Sender As Object, e As EventArgs) Handles ctrCodeEditor.Change
		Dim strText As String
		strText = Trim(ctrCodeEditor.Text)
		If strText.StartsWith(""""c) Then
			Dim strNewText As String = ""
			For Each strLine As String In Split(strText, vbCrLf, -1, CompareMethod.Text)
				strLine = Replace(strLine, " _", "", StringComparison.InvariantCulture)
				strLine = Replace(strLine, "vbCrLf", "", StringComparison.InvariantCulture)
				strLine = Replace(strLine, " & ", "", StringComparison.InvariantCulture)
				strLine = Replace(strLine, "&", "", StringComparison.InvariantCulture)
				strLine = Trim(strLine)
				strLine = Replace(strLine, """", "", StringComparison.InvariantCulture)
				strNewText &= strLine & vbCrLf
			Next
			ctrCodeEditor.DoReplace(strNewText)
		End If
	End Sub

	''' <summary>
	''' Editor shortcuts. Only Ctrl+L, Ctrl+M, Ctrl+T and Ctrl+Shift+T mark the key as handled.
	''' </summary>
	Private Sub ctrCodeEditor_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ctrCodeEditor.KeyPress
		Select Case e.KeyData
			Case Keys.Control Or Keys.E ' Execute Query
				RunQuery()

			Case Keys.Control Or Keys.L ' List tables
				' Ctrl+L lists each table of the fieldmap with its column prefix, taken as the two
				' characters after the first underscore in the table name.
				RunQuery("SELECT DISTINCT FL_TableID, FL_TableName, substring(FL_TableName, charindex('_', FL_TableName) + 1, 2) AS ColumnPrefix" & vbCrLf & "FROM Config_FL_Fieldmap" & vbCrLf & "ORDER BY FL_TableID")
				e.Handled = True

			Case Keys.Control Or Keys.M   ' Start default SQL to table or fieldmap for this table
				Try
					If mdTools.IsNotEmpty(ctrCodeEditor.Text) Then
						' Ctrl+M works only on editor text of 2 or 5 characters. A known shortcut
						' is first replaced by its table ID; "FL" or "00" then list the whole
						' fieldmap, anything else is filtered by GetFieldmapQuery.
						If ctrCodeEditor.Text.Length = 2 OrElse ctrCodeEditor.Text.Length = 5 Then
							If mdTools.IsNotEmpty(TableMap.TableIDbyShortCut(ctrCodeEditor.Text.ToUpper)) Then
								ctrCodeEditor.DoReplace(TableMap.TableIDbyShortCut(ctrCodeEditor.Text.ToUpper))
							End If

							If ctrCodeEditor.Text.Equals("FL", StringComparison.CurrentCultureIgnoreCase) OrElse ctrCodeEditor.Text = "00" Then
								RunQuery(GetFieldmapQuery())
							Else
								RunQuery(GetFieldmapQuery(ctrCodeEditor.Text))
							End If
						End If
					End If
				Catch ex As Exception
					SilentlyIgnoreException(ex)
				End Try

				e.Handled = True

			Case Keys.Control Or Keys.Shift Or Keys.K ' Beautyfyer
				' The beautifier gets every SQL table name and real field name from the table map,
				' and its result replaces the whole editor text.
				Dim oNames As New List(Of String)

				For Each tbl As TableMap.Entry In TableMap.Values
					oNames.Add(tbl.SQLTableName)
					For Each fld As FieldMap.Entry In tbl.Fields
						oNames.Add(fld.RealFieldName)
					Next
				Next
				Try
					Dim oSQLBeautyfier As New garveLin.Net.Tools.SQLBeautyfier()
					ctrCodeEditor.SelectAll()
					ctrCodeEditor.ReplaceSelectionBlock(oSQLBeautyfier.Beautify(ctrCodeEditor.Text, oNames))
				Catch ex As Exception
					SilentlyIgnoreException(ex)
				End Try
			Case Keys.Control Or Keys.T
				RaiseEvent NewWindow()
				e.Handled = True

			Case Keys.Control Or Keys.Shift Or Keys.T
				RaiseEvent NewWindow()
				e.Handled = True

			Case Keys.Control Or Keys.W
				RaiseEvent CloseWindow()

			Case Else

		End Select

	End Sub

	''' <summary>
	''' MyBase.OnLoad raises Load, so ucQueryAnalyzer_Load runs before the rest of this method.
	''' </summary>
	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)

		If Not clTheme.IsSystemTheme Then
			btnCampaign.UseVisualStyleBackColor = False
			btnExcel.BackColor = SystemColors.Window
			btnExcel.UseVisualStyleBackColor = False
			btnSQL.BackColor = SystemColors.Window
			btnSQL.UseVisualStyleBackColor = False
			btnCSV.BackColor = SystemColors.Window
			btnCampaign.BackColor = SystemColors.Window

			ctrCodeEditor.BackColor = SystemColors.Window
			btnRunQuery.BackColor = SystemColors.Window
			btnRunQuery.UseVisualStyleBackColor = False

			ctrDataGrid.ColumnHeaderTextStyle = False

			StatusStrip1.BackColor = SystemColors.Window

			chkShowMultiLine.BackColor = SystemColors.Window
			chkShowSyntaxErrors.BackColor = SystemColors.Window
			chkShowMultiLine.UseVisualStyleBackColor = False
			chkShowSyntaxErrors.UseVisualStyleBackColor = False
		End If

		searchTextBoxWithClearAndTimout.btnUnfilter.Top = searchTextBoxWithClearAndTimout.txtFilter.Top

		' The grid becomes the active control, but the editor receives the focus at the end of the
		' method.
		Me.ActiveControl = ctrDataGrid

		Me.ToolTip.SetToolTip(btnCampaign, _T("Startet eine neue Kampagne für den Massendruck oder andere Massenfunktionen", Nothing))
		Me.ToolTip.SetToolTip(btnExcel, _T("Exportiert die Daten nach Excel", Nothing))
		Me.ToolTip.SetToolTip(btnSQL, _T("Erzeugt SQL-Code für durchgeführte Änderungen oder Insert-Anweisungen für die sichtbaren Daten", Nothing))
		Me.ToolTip.SetToolTip(btnCSV, _T("Exportiert die Daten im CSV-Format, wird in der Regel von Excel geöffnet", Nothing))

		If Not mdGlobals.RightsManager.CheckRight("fnTracerButtonSql", "") Then
			btnSQL.Enabled = False
		End If

		' Adds a grid context menu entry that shows the log entries of the current row.
		Dim btnshowLog As New ToolStripButton(_T("Log Einträge anzeigen", Nothing))
		ctrDataGrid.AddContextMenuItem(btnshowLog)

		AddHandler btnshowLog.Click, AddressOf OnDataGridShowLogEntries

		Me.ctrCodeEditor.Focus()
	End Sub

	''' <summary>
	''' Looks for grid columns whose field IDs end in "000" and "999"; Substring(2) drops the table
	''' prefix, so "XY000" is stored under "000". The search stops once both are found, and the
	''' table of the last field found builds the row identifier. Rows marked HideLog show a note
	''' instead of the log, and clLogReader fills the menu with the log entries.
	''' </summary>
	Private Sub OnDataGridShowLogEntries(sender As Object, e As EventArgs)
		Dim selectedRow As DataGridViewRow = ctrDataGrid.CurrentRow
		If selectedRow Is Nothing Then Exit Sub
		Dim PrimaryKeys As New Dictionary(Of String, String)
		Dim rid As clRowIdentifier = Nothing

		For Each col As DataGridViewColumn In ctrDataGrid.Columns
			Dim fld As FieldMap.Entry = mdGlobals.FieldMap.FieldLookup(col.DataPropertyName)

			If fld IsNot Nothing Then
				If fld.FieldID.EndsWithAnyOf("000", "999") Then
					PrimaryKeys.AddOrSet(fld.FieldID.Substring(2), mdTypes.MakeText(selectedRow.Cells(col.Index).Value))
				End If
				If PrimaryKeys.Count = 2 Then
					rid = New clRowIdentifier(PrimaryKeys("000"), PrimaryKeys("999"), fld.TableID)
					Exit For
				End If
			End If
		Next

		If rid IsNot Nothing Then

			Dim ctxMenu As New ContextMenuStrip
			ctxMenu.Items.Add(_T("Historie: ", Nothing) & rid.Key & "/" & rid.Owner & "  " & rid.Table.FriendlyName)

			If Me.DataBlock.QueryRow(rid, False).HideLog Then
				ctxMenu.Items.Add(_T("Datensatz wurde anonymisiert. Log kann nicht angezeigt werden.", Nothing))
			Else
				Dim rids As List(Of clRowIdentifier) = New List(Of clRowIdentifier)
				rids.Add(rid)
				Dim moLogs As New clLogReader(rid, rids, Me.ParentForm, ctxMenu, Nothing)
			End If
			mdHourglass._RemoveHourglass(Nothing)

			ctxMenu.Show(Me.ctrDataGrid, selectedRow.Cells(0).ContentBounds.Location)

		Else
			ShowError(_T("Die Felder für den Primärschlüssel konnten nicht gefunden werden", Nothing))
		End If
	End Sub

	''' <summary>
	''' Selects every column of the table 00 fieldmap from Config_FL_Fieldmap. A non-empty argument
	''' filters on FL_FieldID when the editor text is 5 characters long and on FL_TableID otherwise;
	''' the choice depends on the editor's length, not on the argument. Only the unfiltered and
	''' table-filtered forms are sorted by FL_FieldID.
	''' </summary>
	Function GetFieldmapQuery(Optional strTableOrFieldID As String = "") As String
		Dim strReturn As String
		Dim strSQL As String = "SELECT "
		For Each fm_fld As FieldMap.Entry In TableMap("00").FieldMap.Values
			strSQL &= fm_fld.RealFieldName & ","
		Next
		strSQL = strSQL.TrimEnd(","c) & vbCrLf & "FROM Config_FL_Fieldmap " & vbCrLf
		If IsNotEmpty(strTableOrFieldID) AndAlso ctrCodeEditor.Text.Length = 5 Then
			strReturn = strSQL & "WHERE FL_FieldID = '" & strTableOrFieldID & "' "
		Else
			strReturn = strSQL &
				   IIf(IsNotEmpty(strTableOrFieldID), "WHERE FL_TableID = '" & strTableOrFieldID & "' " & vbCrLf, "") &
					"ORDER BY FL_FieldID"
		End If
		Return strReturn
	End Function

	''' <summary>
	''' Runs the fieldmap query for the table stored by RunQuery; an empty Tag or any error is
	''' ignored.
	''' </summary>
	Private Sub StatusLabel3_DoubleClick(sender As Object, e As EventArgs) Handles StatusLabel3.DoubleClick
		Try
			RunQuery(GetFieldmapQuery(Me.StatusLabel3.Tag.ToString))
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Re-entry guard: the handler below writes cells itself, which raises CellValueChanged again.
	''' </summary>
	Dim mCellEndEdit As mdTools.clAutoLock = New clAutoLock()
	''' <summary>
	''' Despite its name, it handles CellValueChanged. Editing any column other than a "_Changed"
	''' one sets the row's Changed flag to True and fills Modified and ModifiedBy. Column names use
	''' the first three characters of the first column, so "XY_ID" leads to "XY_Changed".
	''' </summary>
	Private Sub ctrDataGrid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles ctrDataGrid.CellValueChanged
		If Not mCellEndEdit.IsLocked Then
			Using mCellEndEdit.Lock
				Try
					If e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then Exit Sub

					If ctrDataGrid.Columns(e.ColumnIndex).DataPropertyName.EndsWith("_Changed", StringComparison.CurrentCultureIgnoreCase) Then
						Exit Sub
					End If

					Dim strColName As String = ctrDataGrid.Columns(0).DataPropertyName.Left(3) & "Changed"
					Dim dgvRow As DataGridViewRow = ctrDataGrid.Rows(e.RowIndex)

					Dim lIndex = ctrDataGrid.Columns.ToList().FindIndex(Function(x) x.DataPropertyName.EqualsCI(strColName))

					If lIndex > -1 AndAlso Not CBool(dgvRow.Cells(lIndex).Value) Then dgvRow.Cells(lIndex).Value = True

					SetRowDefaultValue(dgvRow, "Modified", Now(), False)
					SetRowDefaultValue(dgvRow, "ModifiedBy", mdGlobals.User.UserID, False)

				Catch ex As Exception
					SilentlyIgnoreException(ex)
				End Try
			End Using
		End If
	End Sub

	''' <summary>
	''' New grid rows get Created and CreatedBy when empty, an ID from the table counter for
	''' auto-counter keys, and the table's default owner unless the owner type is product or
	''' mandator. The table comes from the first two characters of the first column as a shortcut.
	''' </summary>
	Private Sub ctrDataGrid_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles ctrDataGrid.DefaultValuesNeeded
		If e.Row.IsNewRow Then
			Try
				Dim TableID As String = TableMap.TableIDbyShortCut(ctrDataGrid.Columns(0).DataPropertyName.Left(2).ToUpper)

				Dim oTblEntry As TableMap.Entry = TableMap.Item(TableID)

				SetRowDefaultValue(e.Row, "Created", Now, True)
				SetRowDefaultValue(e.Row, "CreatedBy", mdGlobals.User.UserID, True)

				If oTblEntry.KeyField.FieldType = enFieldType.enAutoCounterXP Then
					SetRowDefaultValue(e.Row, "ID", oTblEntry.GetCounterValue(Me.DataBlock), False)
				End If

				If oTblEntry Is Nothing OrElse oTblEntry.OwnerType = enOwnerType.enOwnerProdukt OrElse oTblEntry.OwnerType = enOwnerType.enOwnerMandator Then
					Exit Sub
				End If

				SetRowDefaultValue(e.Row, "Owner", oTblEntry.DefaultOwner(), True)

			Catch ex As Exception
				SilentlyIgnoreException(ex)
			End Try

		End If
	End Sub

	''' <summary>
	''' The target column is the first three characters of the first column plus the suffix, matched
	''' without case. When no such column exists nothing is set; with bOnlyIfEmpty a cell holding a
	''' value other than Nothing or DBNull is left alone.
	''' </summary>
	Private Sub SetRowDefaultValue(ByVal oRow As DataGridViewRow, ByVal strColumnNameSuffix As String, ByVal strValue As Object, bOnlyIfEmpty As Boolean)
		Dim strLongColumnName As String = ctrDataGrid.Columns(0).DataPropertyName.Left(3) & strColumnNameSuffix
		Dim lIndex = ctrDataGrid.Columns.ToList().FindIndex(Function(x) x.DataPropertyName.EqualsCI(strLongColumnName))

		If lIndex > -1 _
		AndAlso Not (bOnlyIfEmpty = True AndAlso Not oRow.Cells(lIndex).Value Is Nothing AndAlso Not Convert.IsDBNull(oRow.Cells(lIndex).Value)) Then
			oRow.Cells(lIndex).Value = strValue
		End If
	End Sub

	Private Sub ctrDataGrid_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles ctrDataGrid.ColumnHeaderMouseClick
		RaiseEvent SortClicked(ctrDataGrid.Columns(e.ColumnIndex).DataPropertyName)
	End Sub

	Private Sub ctrDataGrid_FormatData(sender As Object, e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles ctrDataGrid.CellFormatting
		' Byte arrays shown in image columns are cleared when the column name ends in "Data", so
		' the grid does not try to draw them; names ending in "Image" keep their bytes.
		If e.Value IsNot Nothing AndAlso e.Value.GetType Is GetType(Byte()) AndAlso
		  e.DesiredType Is GetType(Image) Then

			Dim columnName = ctrDataGrid.Columns(e.ColumnIndex).Name

			If columnName.EndsWithCI("Data") Then
				e.Value = Nothing
			ElseIf columnName.EndsWithCI("Image") Then
			End If
		End If
	End Sub

	Private Sub ctrDataGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles ctrDataGrid.DataError
		' Errors raised by System.Drawing, e.g. bytes that are not an image, hide the column;
		' every other data error is shown and the edit is cancelled.
		If e.Exception.Source = "System.Drawing" OrElse e.Exception.Source = "System.Drawing.Common" Then
			Try
				ctrDataGrid.Columns(e.ColumnIndex).Visible = False
			Catch ex As Exception
				mdLogger.SilentlyIgnoreException(ex)
			End Try

		Else
			ShowError(Me.ParentForm, e.Exception, Nothing, True)
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Writes the grid filter into the editor as a WHERE line under a "-- AutoFilter" marker, with
	''' square brackets removed. If the marker exists, the line after it is replaced, commented when
	''' that line was empty or already a comment. Otherwise the block goes before the line FindLine
	''' matches for "ORDER BY *", or is appended at the end.
	''' </summary>
	Private Sub ctrDataGrid_FilterChanged(sender As System.ComponentModel.IBindingListView) Handles ctrDataGrid.FilterChanged
		Try
			Dim lineNr = ctrCodeEditor.FindLine("-- AutoFilter")
			Dim strFilterBlock = "WHERE " & mdTypes.MakeText(sender.Filter).Replace("[", "").Replace("]", "")

			If lineNr > -1 Then
				Dim line = ctrCodeEditor.GetLine(lineNr + 1)
				If String.IsNullOrEmpty(line) OrElse line.Trim.StartsWith("--") Then
					ctrCodeEditor.DoReplace(lineNr + 1, "--" & strFilterBlock)
				Else
					ctrCodeEditor.DoReplace(lineNr + 1, strFilterBlock)
				End If
			Else
				lineNr = ctrCodeEditor.FindLine("ORDER BY *")
				If lineNr > -1 Then
					Dim line = ctrCodeEditor.GetLine(lineNr)
					If String.IsNullOrWhiteSpace(line) Then
						ctrCodeEditor.DoReplace(lineNr, line & "--" & strFilterBlock)
					Else
						ctrCodeEditor.InsertLine(lineNr, "-- AutoFilter")
						ctrCodeEditor.InsertLine(lineNr + 1, "--" & strFilterBlock)
					End If
				Else
					ctrCodeEditor.AppendText(vbCrLf & "-- AutoFilter" & vbCrLf & "--" & strFilterBlock)
				End If
			End If
		Catch ex As Exception
			mdLogger.SilentlyIgnoreException(ex)
		End Try
	End Sub

	''' <summary>
	''' Returns True when the window may close. Discarding, either way of saving, or dismissing the
	''' dialog all allow closing; only "Nicht schließen" keeps it open. The preview SQL is built on
	''' a copy, so the edits stay until an option is chosen.
	''' </summary>
	Friend Function BeforeClosing() As Boolean
		Dim bReturn As Boolean

		If Not GetDataTable() Is Nothing AndAlso GetDataTable().GetChanges IsNot Nothing Then
			Dim oMapping As clDataTableFieldIdInfos = New clDataTableFieldIdInfos(Me.GetDataTable)
			Dim strSQL As String = GetChangesSQL(False, oMapping)

			Select Case ShowInfo(Me.ParentForm,
									   _T("Änderungen verwerfen?", Nothing),
										_T("Es wurden Änderungen an den Daten durchgeführt", Nothing),
										_T("Sollen diese verworfen werden?", Nothing),
										strSQL,
										New String() _
										{_T("Änderungen verwerfen", Nothing),
											_T("Änderungen mit Änderungsverfolgung durchführen", Nothing),
											_T("Änderungen OHNE Änderungsverfolgung durchführen (SQL)", Nothing),
											_T("Nicht schließen", Nothing)},
												TaskDialog.TaskDialogIcon.Information Or TaskDialog.TaskDialogIcon.Shield,
												False, -1, -1)
				Case 1000
					bReturn = True
					Exit Function
				Case 2000
					ProcessChangesWithChangeLogging(oMapping)
				Case 3000
					strSQL = GetChangesSQL(True, oMapping)
					If IsNotEmpty(strSQL) Then
						ExecuteQuery_Direct(strSQL)
						RunQuery()
					End If
				Case 4000
					bReturn = False
					Exit Function
				Case Else

			End Select
		End If

		bReturn = True
		Return bReturn
	End Function


	''' <summary>
	''' Writes grid edits back as row objects instead of SQL. The live table has its changes
	''' rejected, so the grid shows the original values, and the copy in dtBackup keeps the edits
	''' and row states; rows are matched by position as in GetChangesSQL.
	''' </summary>
	Private Sub ProcessChangesWithChangeLogging(oMapping As clDataTableFieldIdInfos)
		Try

			Dim dtWork As DataTable = Me.GetDataTable
			Dim dtBackup As DataTable = dtWork.Copy

			Dim iRowpos As Integer = 0
			dtWork.RejectChanges()

			For Each dr As DataRow In dtBackup.Rows
				Select Case dr.RowState
					Case DataRowState.Deleted
						Dim drorg As DataRow = dtWork.Rows(iRowpos)
						iRowpos += 1

						Dim row As clRowData = Me.DataBlock.GetRow(New clRowData(drorg), True, False)


						' Delete row
						Dim moRelatedRows As List(Of clRowData) = New List(Of clRowData)
						' Admins also get a cascading option (2000); 3000 stops processing of all
						' remaining rows.
						Dim opts As String() = {_T("Weiter", Nothing), _T("Löschen Abbrechen", Nothing) & "|3000"}

						If mdGlobals.RightsManager.CheckRight("RightAdmin", "") Then
							opts = {_T("Weiter", Nothing), _T("Abhängige Datensätze mitlöschen (ACHTUNG!)", Nothing) & "|2000", _T("Löschen Abbrechen", Nothing) & "|3000"}
						End If

						Dim Ret As Integer = Me.DataBlock.GetDataEngine().DeleteRecordShowError(Me.DataBlock, row, opts, moRelatedRows, Nothing, Nothing)
						If Ret = 3000 Then
							Exit Sub

						ElseIf Ret = 2000 Then
							' Each dependent row is deleted first; the first one that returns
							' non-zero stops the whole method before the main row is deleted
							' again.
							For Each Item As clRowData In moRelatedRows
								If Me.DataBlock.GetDataEngine().DeleteRecordShowError(Me.DataBlock, Item, Nothing, Nothing, Nothing, Nothing) <> 0 Then
									ShowError(_TF("Der abhängige Datensatz {0} konnte nicht gelöscht werden. Löschen wird abgebrochen.", Item.Identifier.ToString))
									Exit Sub
								End If
							Next
							Me.DataBlock.GetDataEngine().DeleteRecordShowError(Me.DataBlock, row, Nothing, Nothing, Nothing, Nothing)
						End If

					Case DataRowState.Added
						Dim oRowdata As New clRowData(dr)
						' Added rows are saved as new records with status enPreparedForAdding.
						oRowdata.Status = clRowData.enRowStatus.enPreparedForAdding
						oRowdata.Save(Me.DataBlock, Nothing, Nothing)

					Case DataRowState.Modified
						Dim drorg As DataRow = dtWork.Rows(iRowpos)
						iRowpos += 1
						' The identifier is built from the original key and owner values, plus
						' Key2 when the table has that column, so a changed key still finds the
						' stored row.
						Dim olClRowIdentifier As New clRowIdentifier(MakeText(drorg(oMapping.mstrKeyField)),
																	 MakeText(drorg(oMapping.mstrOwnerField)),
																	 oMapping.moTable.TableID)

						If oMapping.moTable.ContainsKey2Column Then
							olClRowIdentifier.Key2 = MakeText(drorg(oMapping.mstrKey2Field))
						End If

						Dim row As clRowData
						row = New clRowData(olClRowIdentifier)
						row.Status = clRowData.enRowStatus.enReady

						For Each curcol As DataColumn In dtWork.Columns
							Dim strOrg As String = drorg(curcol.ColumnName).ToString
							Dim strChanged As String = dr(curcol.ColumnName).ToString
							' Only columns whose string form changed are set; columns without a
							' mapping fall back to the fieldmap lookup by real name, and columns
							' that cannot be resolved are skipped.
							If Not strOrg = strChanged Then
								Dim strFieldID As String = Nothing
								If Not oMapping.moTranslateColumnNameToFieldId.TryGetValue(curcol.ColumnName, strFieldID) OrElse strFieldID Is Nothing Then
									strFieldID = mdGlobals.FieldMap.FieldIDbyRealName(curcol.ColumnName)
								End If

								If IsNotEmpty(strFieldID) Then row.SetFieldData(strFieldID, dr(curcol.ColumnName), False)
							End If
						Next
						row.Save(Me.DataBlock, Nothing, Nothing)
					Case Else
						iRowpos += 1
				End Select
			Next
		Catch ex As Exception
			ShowError(ex, Nothing, True)
		End Try
	End Sub

	''' <summary>
	''' Maps each column of a result table to its field ID and finds the single table behind them,
	''' together with the column names of its key, Key2 and owner fields.
	''' </summary>
	Public Class clDataTableFieldIdInfos
		Public ReadOnly moTranslateColumnNameToFieldId As New Dictionary(Of String, String)
		Public ReadOnly moTable As TableMap.Entry = Nothing
		Public ReadOnly mstrKeyField As String = Nothing
		Public ReadOnly mstrKey2Field As String = Nothing
		Public ReadOnly mstrOwnerField As String = Nothing

		Friend Sub New(dt As DataTable)
			For Each oCol As DataColumn In dt.Columns
				Dim strFieldID As String = mdGlobals.FieldMap.FieldIDbyRealName(oCol.ColumnName)
				moTranslateColumnNameToFieldId.Add(oCol.ColumnName, strFieldID)
				' An unmapped column or a column from a second table shows a message and ends the
				' constructor, so later columns are missing from the dictionary and the key, Key2
				' and owner names may remain Nothing.
				If String.IsNullOrEmpty(strFieldID) Then
					MsgBox(_TF("Field-ID für Spalte {0} nicht gefunden!", oCol.ColumnName))
					Exit Sub
				End If

				If moTable Is Nothing Then
					' The first column fixes the table; later field IDs are compared on their
					' first two characters.
					moTable = mdGlobals.FieldMap.Item(strFieldID).Table
				ElseIf moTable.TableID <> strFieldID.Left(2) Then
					MsgBox(_T("Eine Aktualisierung kann nur mit einer Tabelle erfolgen!", Nothing))
					Exit Sub
				End If

				If strFieldID = moTable.KeyField.FieldID Then
					Me.mstrKeyField = oCol.ColumnName
				End If

				If strFieldID = moTable.Key2Field.FieldID Then
					Me.mstrKey2Field = oCol.ColumnName
				End If

				If strFieldID = moTable.OwnerField.FieldID Then
					Me.mstrOwnerField = oCol.ColumnName
				End If
			Next
		End Sub
	End Class

	Private Sub chkShowMultiLine_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowMultiLine.CheckedChanged
		UpdateColumnsMultilineSetting()
	End Sub

	''' <summary>
	''' Applies the checkbox to every current column; the Data setter calls it too, so new results
	''' follow the setting.
	''' </summary>
	Public Sub UpdateColumnsMultilineSetting()
		For Each col As DataGridViewColumn In ctrDataGrid.Columns
			col.DefaultCellStyle.WrapMode = If(chkShowMultiLine.Checked, DataGridViewTriState.True, DataGridViewTriState.False)
		Next
	End Sub

	''' <summary>
	''' The editor text becomes the text content of a Query element.
	''' </summary>
	Public Function GetDefinition() As XElement Implements IQueryAnalyzerWindow.GetDefinition
		Dim xe = New XElement("Query")
		xe.Add(Me.GetQuery)
		Return xe
	End Function

	Public Sub SetDefinition(def As XElement) Implements IQueryAnalyzerWindow.SetDefinition

		' Reads the Query child elements of def; with none, Value yields Nothing.
		Me.SetQuery(def.Elements("Query").Value)
	End Sub

	Private Sub CSVSpeichernUnterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CSVSpeichernUnterToolStripMenuItem.Click
		Dim sfdSaveTo As SaveFileDialog = New SaveFileDialog

		sfdSaveTo.Title = _T("Als CSV speichern", Nothing)
		sfdSaveTo.AddExtension = True
		sfdSaveTo.Filter = _T("CSV (*.CSV)", Nothing) & "|*.csv|" & _T("Text (*.txt)", Nothing) & "|*.txt"
		If mdTools.DebugMode(True) Then
			sfdSaveTo.Filter += "|RowData XML|*.xml"
		End If

		If sfdSaveTo.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then

			' The filter string alternates label and pattern, so the pattern of the 1-based
			' FilterIndex sits at index FilterIndex*2-1: index 3 gives 5, which is "*.xml".
			If sfdSaveTo.Filter.Split("|"c)(sfdSaveTo.FilterIndex * 2 - 1) = "*.xml" Then
				Dim strText As String = ""
				For Each oDR As DataRow In Me.GetDataTable.Rows
					Dim oRD As New clRowData(oDR)
					strText &= vbTab & vbTab & oRD.ToXML(False, False, False, False, False, False, Nothing, True, False) & vbCrLf
				Next
				System.IO.File.WriteAllText(sfdSaveTo.FileName, strText)
			Else
				mdTools.ExportDataTableToCSV(Me.GetDataTable(), sfdSaveTo.FileName, False)
			End If

		End If
	End Sub

	''' <summary>
	''' Exports without a file dialog, as the CSV button does.
	''' </summary>
	Private Sub CSVExportierenUndÖffnenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CSVExportierenUndÖffnenToolStripMenuItem.Click
		mdTools.ExportDataTableToCSV(Me.GetDataTable())
	End Sub

	Protected Overrides Sub ScaleControl(factor As System.Drawing.SizeF, specified As System.Windows.Forms.BoundsSpecified)
		MyBase.ScaleControl(factor, specified)
	End Sub

	Private Sub chkShowSyntaxErrors_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowSyntaxErrors.CheckedChanged
		' Turns the editor's syntax error marking on or off.
		ctrCodeEditor.ShowSyntaxErrors = chkShowSyntaxErrors.Checked
	End Sub

	''' <summary>
	''' With a non-system theme the background becomes the window colour and the search box loses
	''' its border.
	''' </summary>
	Private Sub ucQueryAnalyzer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		If Not clTheme.IsSystemTheme Then
			Me.BackColor = SystemColors.Window
			Me.searchTextBoxWithClearAndTimout.BorderStyle = BorderStyle.None
		End If
	End Sub

End Class
