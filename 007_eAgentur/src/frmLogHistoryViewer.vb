' Shows the logged change history of one record in a table. The caller gives a table, an owner and
' a key, or the user picks them in the combo boxes and the key box. Start then loads that record's
' log entries into dgvResult. Selecting an entry lists its individual field changes in dgvDetails.
' The three-argument constructor must fill the table and owner lists before it assigns the
' selections, because the setters look up entries in those lists.
Imports System.ComponentModel
Imports garveLin.mdFieldmap

Public Class frmLogHistoryViewer

	''' <summary>
	''' Wraps one logged change set for the result grid. Each property reads a field of the change
	''' set's row or decodes its action flags.
	''' </summary>
	Public Class clChangeSetExViewModel
		Public ReadOnly ChangeSet As clMergeConflict.clChangeSetEx

		Public Sub New(ChangeSet As clMergeConflict.clChangeSetEx)
			Me.ChangeSet = ChangeSet
		End Sub

		<mdColumnStyle.SearchableAttribute>
		<mdColumnStyle.ColumnStyleAttribute("ID", "", 60, "")>
		Public ReadOnly Property ID As String
			Get
				Return Me.ChangeSet.Row.FieldData("9C000", Nothing).ValueStringNullable
			End Get
		End Property

		<mdColumnStyle.SearchableAttribute>
		<mdColumnStyle.ColumnStyleAttribute("Aktion", "", -1, "")>
		Public ReadOnly Property Action As String
			Get
				Dim s = ""
				' Each set bit becomes its enum flag name followed by a space. For example, Action
				' = 5 sets bits 0 and 2, which gives the names of flags 1 and 4.
				For i = 0 To 32
					If mdTools.IsBitSet(CInt(Me.ChangeSet.Action), i) Then
						s += CType(1 << i, clDataChangeEventMgr.enChangeEventMessageType).ToString + " "
					End If
				Next
				Return s
			End Get
		End Property

		<mdColumnStyle.SearchableAttribute>
		<mdColumnStyle.ColumnStyleAttribute("Änderung von", "", -1, "")>
		Public ReadOnly Property User As String
			Get
				Return Me.ChangeSet.Row.FieldData("9C904", Nothing).ValueStringNullable
			End Get
		End Property

		<mdColumnStyle.SearchableAttribute>
		<mdColumnStyle.ColumnStyleAttribute("Datum", "", -1, "")>
		Public ReadOnly Property ChangeDate As String
			Get
				Return Me.ChangeSet.Row.FieldData("9C903", Nothing).ValueStringNullable
			End Get
		End Property

	End Class

	''' <summary>
	''' One field change for the details grid, copied from a log reader entry when it is
	''' constructed.
	''' </summary>
	Public Class clSingleChangeViewModel
		Public Sub New(change As clDbLogReader.clOldNew)
			Me.FieldId = change.FieldID
			' Keeps only the text before the first "(" and trims it, so "Name (X)" becomes "Name".
			' A name with no parenthesis is kept whole.
			Me.FieldName = change.Feldname.Split("(".ToCharArray)(0).Trim
			Me.OldValue = change.AlterWert
			Me.NewValue = change.NeuerWert
		End Sub

		<mdColumnStyle.ColumnStyleAttribute("Feld-ID", "", 50, "")>
		Public Property FieldId As String

		<mdColumnStyle.ColumnStyleAttribute("Feldname", "", 100, "")>
		Public Property FieldName As String

		<mdColumnStyle.ColumnStyleAttribute("Alter Wert", "", -1, "")>
		Public Property OldValue As String

		<mdColumnStyle.ColumnStyleAttribute("Neuer Wert", "", -1, "")>
		Public Property NewValue As String

	End Class

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)

		' Translates the controls before the title is set, so the title text set afterwards stays
		' as given.
		Call mdLocalizer.TranslateControl(Me)

		Call Me.SetTitle(_T("Datensatzgeschichte", Nothing))
	End Sub

	Private Sub frmBarcodeInfo_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
		' Extra search box styling is applied only when a non-system theme is active.
		If Not clTheme.IsSystemTheme Then
			Call Me.TextSearch.Styling()
		End If
	End Sub

	Public Sub New()
		InitializeComponent()
	End Sub

	Public Sub New(ByVal dataBlock As clDataBlock)
		InitializeComponent()
		Me.DataBlock = dataBlock
		Me.Initialized = True
	End Sub

	Public Sub New(ByVal dataBlock As clDataBlock, ByVal tableId As String, ByVal Owner As String, ByVal UniqueId As String)
		' Both lists must be filled before the selections are set, because the table setter
		' searches ucTables.Items and the owner setter searches cbOwner's items.
		Me.New(dataBlock)

		Me.dgvResult.SearchTextBoxControl = Me.TextSearch
		Call Me.FillTableList()
		Me.SelectedTableId = tableId
		Me.SelectedOwner = Owner
		Me.SelectedKey = UniqueId
		Call Me.Start()
	End Sub

	Private Property SelectedTableId As String
		Get
			Dim selectedTable = CType(Me.ucTables.SelectedItem, TableMap.Entry)
			If selectedTable Is Nothing Then
				Return Nothing
			End If
			Return selectedTable.TableID
		End Get
		Set(value As String)
			' Scans every entry without stopping, so the last matching entry is the one selected.
			' If no entry matches, the current selection is left unchanged.
			For Each table As TableMap.Entry In Me.ucTables.Items
				If table.TableID = value Then
					Me.ucTables.SelectedItem = table
				End If
			Next
		End Set
	End Property

	Private Property SelectedKey As String
		Get
			Return Me.textKey.Text
		End Get
		Set(value As String)
			Me.textKey.Text = value
		End Set
	End Property

	Private Property SelectedOwner As String
		Get
			Return DirectCast(Me.cbOwner.SelectedItem, String)
		End Get
		Set(value As String)
			' FindStringExact returns -1 when the owner is not listed, and that value clears the
			' selection.
			Me.cbOwner.SelectedIndex = Me.cbOwner.FindStringExact(value)
		End Set
	End Property


	Sub FillResults(table As String, uniqueId As String, owner As String)
		' Builds the row identifier from the key, the owner and the table map entry of the chosen
		' table. The log entries found for it are then bound as view models.
		Dim rowIdentifier As New clRowIdentifier(uniqueId, owner, Me.DataBlock.TableMap(table))

		Dim resultList As New List(Of clChangeSetExViewModel)

		For Each changeSetEx In clMergeConflict.FindLogEntriesForConflictingRecord(Me.DataBlock, rowIdentifier, Nothing, 100, clDataChangeEventMgr.enChangeEventMessageType.AllFlags)
			resultList.Add(New clChangeSetExViewModel(changeSetEx))
		Next

		Me.dgvResult.DataSource = New clBindingListView(Of clChangeSetExViewModel)(resultList)
	End Sub

	Sub FillTableList()
		Dim bl As New clBindingListView(Of TableMap.Entry)
		bl.ApplySort(New String() {"TableID"}, Me.DataBlock.TableMap("01"))
		bl.LoadWithArray(Me.DataBlock.TableMap.Values)

		' Grid columns are added only on the first fill, so refilling the list does not duplicate
		' them.
		If Me.ucTables.Columns.Count = 0 Then
			Me.ucTables.Columns.Add(New ucMultiColumnCombo.ListColumn("Tabelle", "TableID", 0, 30))
			Me.ucTables.Columns.Add(New ucMultiColumnCombo.ListColumn("Name", "FriendlyName", 35, 400))

			Me.ucTables.DisplayColumns.AddRange(Me.ucTables.Columns)

			Me.ucTables.FormattingEnabled = True
		End If

		Me.ucTables.DataSource = bl

		' The owner list holds, in order, a blank entry, the current database user, and then the
		' first column of each row returned by the query on field 21000. Index 0 selects the blank
		' entry.
		Me.cbOwner.Items.Add("")
		Me.cbOwner.Items.Add(mdGlobals.Settings.DBProps.UID)

		Dim sqlQuery As New clSQLQueryNew(enSqlFlags.None)
		sqlQuery.Fields.Add("21000")
		Dim dt As DataTable = Me.DataBlock.GetDataEngine().GetDataTableFromQuery(sqlQuery, True, Nothing, -1)
		For Each dr As DataRow In dt.Rows
			Me.cbOwner.Items.Add(dr(0))
		Next

		Me.cbOwner.SelectedIndex = 0
	End Sub

	Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
		Call Me.Start()
	End Sub

	Sub Start()
		If Me.ucTables.SelectedItem IsNot Nothing AndAlso Not Me.SelectedTableId Is Nothing Then
			' Passes the combo box text rather than the selected item, so an owner typed into the
			' box is also used.
			Call Me.FillResults(Me.SelectedTableId, Me.textKey.Text, Me.cbOwner.Text)
		End If
	End Sub

	Private Sub dgvResult_SelectionChanged(sender As Object, e As EventArgs) Handles dgvResult.SelectionChanged
		Dim listSingleChanges As New List(Of clSingleChangeViewModel)

		Dim blnFilterOnlyBlobChanges As Boolean = False

		' With no current row, an empty list is bound, which clears the details grid.
		If Me.dgvResult.CurrentRow IsNot Nothing Then
			Dim changeSet = DirectCast(Me.dgvResult.CurrentRow.DataBoundItem, clChangeSetExViewModel).ChangeSet

			If TypeOf (changeSet) Is clMergeConflict.clChangeSetMergeConflict Then
				Dim mergeConflict = DirectCast(changeSet, clMergeConflict.clChangeSetMergeConflict)
				Dim xmlTxt As String = mergeConflict.infoXml
				' Merge-conflict entries keep their changes as XML. They are parsed into the same
				' object before it is enumerated.
				Call clMergeConflict.ParseChangeLogMergeConflictXml(Me.DataBlock, xmlTxt, mergeConflict)
				For Each change In mergeConflict
					' When the flag is set, changes whose field ID has "9" as its fifth character
					' are skipped. With the flag False as declared above, every change is kept.
					If Not blnFilterOnlyBlobChanges OrElse CStr(change.Key.FieldID(4)) <> "9" Then
						listSingleChanges.Add(New clSingleChangeViewModel(change.Value))
					End If
				Next
			Else

				For Each change In DirectCast(Me.dgvResult.CurrentRow.DataBoundItem, clChangeSetExViewModel).ChangeSet
					If Not blnFilterOnlyBlobChanges OrElse CStr(change.Key.FieldID(4)) <> "9" Then
						listSingleChanges.Add(New clSingleChangeViewModel(change.Value))
					End If
				Next

			End If
		End If

		Me.dgvDetails.DataSource = New clBindingListView(Of clSingleChangeViewModel)(listSingleChanges)
	End Sub

	Sub dgvDetails_DataBindingComplete() Handles dgvDetails.DataBindingComplete
		' Runs after each rebind, so the details are always ordered ascending by the first column,
		' the field ID.
		Me.dgvDetails.Sort(Me.dgvDetails.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
	End Sub
End Class
