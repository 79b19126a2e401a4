' Lists contracts picked by three filter check boxes, lets the user tick rows, and runs
' BatchInsertProvision for each ticked row while a progress bar tracks the batch. The form's Load
' event reads the saved filter states from the registry and builds the list through FillList, and
' every filter change rebuilds it. btnRun_Click reads each contract and product back from the
' row's Name. The shared moProgress callback drives the progress bar and blocks closing the form
' while a run is active. FormClosed saves the filter states again.
Partial Public Class frmInsertProvision

#Region "Class Variables"


	''' <summary>
	''' Shared by btnRun_Click, the closing guard and moProgress_Changed; WithEvents lets its
	''' Changed event update the progress bar.
	''' </summary>
	Private WithEvents moProgress As eAgentur.clProgressCallback


#End Region

#Region "Init/Dispose/Load"

	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

		Call MyBase.OnLoad(e)

		' Translation runs after the base load, so every control already exists when its text is
		' replaced.
		Call TranslateControl(Me)

		Call SetTitle(_T("", Nothing))


	End Sub

#End Region


#Region "Control Handling"

	''' <summary>
	''' Ticks only the rows that are also selected, not every row in the list.
	''' </summary>
	Private Sub btCheckAllProv_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btCheckAllProv.Click
		Dim i As Integer

		With Me.lvInsert.Items
			For i = 0 To .Count - 1
				If .Item(i).Selected Then
					.Item(i).Checked = True
				End If

			Next

		End With

	End Sub


	Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
		Me.Close()

	End Sub

	''' <summary>
	''' Like btCheckAllProv_Click, this clears ticks only on selected rows.
	''' </summary>
	Private Sub btUnCheckAllProv_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btUnCheckAllProv.Click
		Dim i As Integer

		With Me.lvInsert.Items
			For i = 0 To .Count - 1
				If .Item(i).Selected Then
					.Item(i).Checked = False
				End If

			Next

		End With

	End Sub

	Private Sub chkAllContracts_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkAllContracts.CheckStateChanged

		Call FillList()

	End Sub


	Private Sub chkChangedVerkaufer_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkChangedVerkaufer.CheckStateChanged

		Call FillList()

	End Sub


	Private Sub chkOhneProv_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkOhneProv.CheckStateChanged

		Call FillList()

	End Sub


	Private Sub frmInsertProvision_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

		Me.lvInsert.CheckBoxes = True

		Me.lvInsert.LargeImageList = mdGlobals.IconStore.GetImageList
		Me.lvInsert.SmallImageList = mdGlobals.IconStore.GetImageList

		' Created before FillList and before any run, because btnRun_Click and the closing guard
		' both read it.
		Me.moProgress = New clProgressCallback(1)

		' The defaults apply when no value is stored yet. FormClosed writes each box's CheckState
		' as an integer, which MakeBool turns back into Checked here.
		Me.chkChangedVerkaufer.Checked = MakeBool(mdRegistry.GetSetting("InsertProv_Verkaeufer", "false", ""))
		Me.chkOhneProv.Checked = MakeBool(mdRegistry.GetSetting("InsertProv_OhneProv", "true", ""))
		Me.chkAllContracts.Checked = MakeBool(mdRegistry.GetSetting("InsertProv_AllContracts", "true", ""))


		Call FillList()

	End Sub

	''' <summary>
	''' fill the lvInsert listview with the contracts
	''' </summary>
	''' <remarks></remarks>
	Public Sub FillList()
		' Clears the list and, when at least one filter is on, reloads it from a grouped query
		' over four fields.
		Dim oSelectFields As clSQLQuery
		Dim oSelectExisting_Provisions As clSQLQuery
		Dim oSelectChanged_Verkaufer As clSQLQuery
		Dim insertData(,) As Object
		Dim i As Integer
		Dim oItem As System.Windows.Forms.ListViewItem

		Using SetHourglass(Nothing)


		Me.lvInsert.Cursor = System.Windows.Forms.Cursors.WaitCursor

		Me.lvInsert.Clear()

		oSelectFields = New clSQLQuery(Me.DataBlock)

		' Selections for the List view
		Call oSelectFields.AddField("20000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		Call oSelectFields.AddField("20999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		Call oSelectFields.AddField("20650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
		Call oSelectFields.AddField("20622", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

		' A grouped count subquery that is tied to the outer row by the clause that compares 30620
		' with 20000.
		oSelectExisting_Provisions = New clSQLQuery(Me.DataBlock)
		oSelectExisting_Provisions.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
		Call oSelectExisting_Provisions.AddField("30000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")

		Call oSelectExisting_Provisions.AddSimpleWhereClause("30620", "20000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)

		' Like the existing-provision subquery, but it also matches 30650 to the outer 20650 and
		' requires 30010 to equal 0.
		oSelectChanged_Verkaufer = New clSQLQuery(Me.DataBlock)
		oSelectChanged_Verkaufer.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
		Call oSelectChanged_Verkaufer.AddField("30000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, clSQLQuery.enExpressionType.NormalField, "")

		Call oSelectChanged_Verkaufer.AddSimpleWhereClause("30620", "20000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
		Call oSelectChanged_Verkaufer.AddSimpleWhereClause("30650", "20650", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
		Call oSelectChanged_Verkaufer.AddSimpleWhereClause("30010", 0, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

		' With all contracts checked, no subquery clause is added and every grouped row comes
		' back.
		If Me.chkAllContracts.Checked = False Then
			' If only the changed-seller box is on, both subquery clauses are joined with AND: the
			' changed-seller one uses Equals and the existing-provision one uses NotEqual. In
			' every other case, each checked box adds its own Equals clause, and these are joined
			' with OR.
			If Me.chkOhneProv.Checked = False AndAlso Me.chkChangedVerkaufer.Checked = True Then
				' Only Contracts with changed Verkäufer
				Call oSelectFields.AddComplexWhereClause(oSelectChanged_Verkaufer.SQL, 0, "20003", enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND)
				Call oSelectFields.AddComplexWhereClause(oSelectExisting_Provisions.SQL, 0, "20003", enClause_Operator.Clause_NotEqual, WHERE_CLAUSE_LOGIC.LOGIC_AND)
			Else
				If Me.chkChangedVerkaufer.Checked Then
					Call oSelectFields.AddComplexWhereClause(oSelectChanged_Verkaufer.SQL, 0, "20003", enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_OR)
				End If

				If Me.chkOhneProv.Checked Then
					Call oSelectFields.AddComplexWhereClause(oSelectExisting_Provisions.SQL, 0, "20003", enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_OR)
				End If

			End If


		End If

		' If all three boxes are off, no query runs and the list stays empty after Clear.
		If Me.chkChangedVerkaufer.Checked OrElse Me.chkOhneProv.Checked OrElse Me.chkAllContracts.Checked Then

			' Liste aufbauen
			insertData = DataBlock.GetDataEngine().GetListFromQuery(oSelectFields, False, False, Nothing, True, -1)
			If IsDBNull(insertData) = False Then
				For i = LBound(insertData, 1) To UBound(insertData, 1)
					' A row is shown only if all four columns are non-null and have non-empty
					' text, so any partial row is dropped.
					If IsDBNull(insertData(i, 2)) = False AndAlso IsDBNull(insertData(i, 1)) = False AndAlso IsDBNull(insertData(i, 0)) = False AndAlso IsDBNull(insertData(i, 3)) = False Then
						If MakeText(insertData(i, 2)) <> "" AndAlso MakeText(insertData(i, 1)) <> "" AndAlso MakeText(insertData(i, 0)) <> "" AndAlso MakeText(insertData(i, 3)) <> "" Then
							' The key is column 0 and column 1 joined by "|". btnRun_Click splits
							' it back into contract and product. Column 0 is also the visible
							' text, and the icon uses the "contract" key.
							oItem = Me.lvInsert.Items.Add(MakeText(insertData(i, 0)) & "|" & MakeText(insertData(i, 1)), MakeText(insertData(i, 0)), "contract")
							' Each branch fills subitems 1 to 3 from query columns 1 to 3, either
							' by updating an existing subitem or by inserting a new one.
							If oItem.SubItems.Count > 1 Then
								oItem.SubItems.Item(1).Text = MakeText(insertData(i, 1))
							Else
								oItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, MakeText(insertData(i, 1))))
							End If
							If oItem.SubItems.Count > 2 Then
								oItem.SubItems.Item(2).Text = MakeText(insertData(i, 2))
							Else
								oItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, MakeText(insertData(i, 2))))
							End If

							If oItem.SubItems.Count > 3 Then
								oItem.SubItems.Item(3).Text = MakeText(insertData(i, 3))
							Else
								oItem.SubItems.Insert(3, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, MakeText(insertData(i, 3))))
							End If

						End If
					End If
				Next
			End If

		End If
		Me.lvInsert.Cursor = System.Windows.Forms.Cursors.Default
		End Using

	End Sub

	''' <summary>
	''' Runs one provision insert for each ticked row, unticks that row, and then rebuilds the list
	''' so that it matches the new data.
	''' </summary>
	Private Sub btnRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRun.Click

		Dim oVBA As clVBA
		Dim oitem As System.Windows.Forms.ListViewItem
		Dim vertrag As String
		Dim produkt As String

		oVBA = New clVBA(Me.DataBlock, "frmInsertProvision:btnRun_Click")

		Using SetHourglass(Nothing)
		Me.lvInsert.Cursor = System.Windows.Forms.Cursors.WaitCursor

		' The maximum equals the full item count, because every row advances the progress by 1,
		' whether it is ticked or not.
		Call Me.moProgress.Reset(Me.lvInsert.Items.Count)

		For Each oitem In Me.lvInsert.Items
			Call Me.moProgress.Increment(1, Nothing)
			With oitem
				' For example, the Name "V1|P2" gives vertrag "V1" and produkt "P2".
				Dim s = Split(MakeText(.Name), "|", -1, CompareMethod.Text)
				vertrag = s(0)
				produkt = s(1)
				If .Checked Then
					Call BatchInsertProvision(Nothing, vertrag, produkt, Nothing, New clProgressCallback(1), Me.DataBlock)
					.Checked = False
					' A stop request is checked only after a ticked row is done, so the current
					' insert always finishes.
					If moProgress.UserTerminated Then
						Exit For
					End If
				End If

				' Keeps the form responsive during the loop, which lets a close request reach
				' FormClosing and set UserTerminated.
				Application.DoEvents()
			End With
		Next oitem

		' The list is rebuilt even after a stop, because inserted rows can drop out of the current
		' filters.
		Call Me.FillList()

		Call Me.moProgress.Done(True)

		Me.lvInsert.Cursor = System.Windows.Forms.Cursors.Default
		End Using

	End Sub

	''' <summary>
	''' While a run is active, the first close attempt only asks the progress callback to stop and
	''' keeps the form open. A later close succeeds once Running is false.
	''' </summary>
	Private Sub frmInsertProvision_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		If Me.moProgress.Running Then
			Call Me.moProgress.Terminate()
			eventArgs.Cancel = True
		End If


	End Sub

	Private Sub frmInsertProvision_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

		Me.lvInsert.CheckBoxes = False
		' Saved as integer CheckState values, which the Load event reads back through MakeBool.
		Call mdRegistry.SetSetting("InsertProv_Verkaeufer", CInt(Me.chkChangedVerkaufer.CheckState), "")
		Call mdRegistry.SetSetting("InsertProv_OhneProv", CInt(Me.chkOhneProv.CheckState), "")
		Call mdRegistry.SetSetting("InsertProv_AllContracts", CInt(Me.chkAllContracts.CheckState), "")

	End Sub
#End Region

#Region "Progress Handling"

	Private Sub moProgress_Changed() Handles moProgress.Changed

		' Maximum is set before Value, because a ProgressBar rejects a Value above its current
		' Maximum.
		Me.pbProgressBar.Maximum = Me.moProgress.ProgressMax
		Me.pbProgressBar.Value = Me.moProgress.Progress

	End Sub
#End Region




End Class
