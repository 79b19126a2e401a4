' Provides a search panel for one table: a filter text box and tool buttons on top, an optional
' criteria form loaded from a stored custom form, and a details list of matching rows below. Typed
' text and form values are collected into a field-to-value map, which is handed to clFindRecord
' together with the column field list. The generated SQL, optionally narrowed by AdditionalFilter,
' is run to fill the list with at most a growing page limit of rows. Clicking or double-clicking a
' row raises ItemClicked or ItemDoubleClicked with that row's identifier, and the add-new button
' creates a record and reports it through the same double-click path. For table "B0" an extra
' usage column shows which record owns each address and feeds SecondarySelection. The constructor
' must run first because it builds every control, the columns, the field list and the criteria map
' that later searches depend on.
Partial Public Class ucSearchDialog

    ''' <summary>
    ''' Page size for result rows; it is also the step by which the limit grows each time the
    ''' trailing "weitere Treffer" row is chosen.
    ''' </summary>
    Const mlDefaultMaxRecords As Integer = 500
    ''' <summary>
    ''' Current row limit: GetSelection raises it by 500 per paging step (500, 1000, 1500…), and
    ''' Search() with its default argument shrinks it back to 500.
    ''' </summary>
    Dim mlMaxRecords As Integer = mlDefaultMaxRecords

    ''' <summary>
    ''' Table being searched; its ID picks the default form name, the column layout and the add-new
    ''' behaviour.
    ''' </summary>
    Private Table As TableMap.Entry
    ''' <summary>
    ''' Search criteria passed to clFindRecord, keyed by field, holding one value per form field
    ''' plus the key field; values start empty and are overwritten by Fill and by form edits.
    ''' </summary>
    Private mChanges As New Dictionary(Of FieldMap.Entry, String)
    ''' <summary>
    ''' Trailing "more hits" row, or Nothing when every returned row fit under the limit; kept so a
    ''' column sort can take it out and put it back at the end.
    ''' </summary>
    Private oAdditionalLine As ListViewItem = Nothing
    ''' <summary>
    ''' Debounce timer for quick search; it is created only when quick search is enabled at
    ''' construction time.
    ''' </summary>
    Private WithEvents mValidateTimer As Timer

    ''' <summary>
    ''' Raised on a single click and after programmatic selection, carrying the focused row's
    ''' identifier.
    ''' </summary>
    Event ItemClicked(ByVal oRI As clRowIdentifier)
    ''' <summary>
    ''' Raised on double-click and after a record is created or reopened through the add-new button.
    ''' </summary>
    Event ItemDoubleClicked(ByVal oRI As clRowIdentifier)

    ''' <summary>
    ''' The usage column is on by default; the constructor turns it off for every table except
    ''' xtbl.AD.Table.
    ''' </summary>
    Private cbShowAddressUsedByColumn As Boolean = True
    Public Property ShowAddressUsedByColumn As Boolean = cbShowAddressUsedByColumn
    ''' <summary>
    ''' Passed to clAddressTools.CreateNewAddressRow when a new "B0" record is added; FillSearchForm
    ''' sets it.
    ''' </summary>
    Public Property FillAddNewForm As Boolean = False

    ''' <summary>
    ''' Builds all child controls in code, loads the criteria form, then derives the list columns,
    ''' AllFields and the initial criteria from the fields that form uses.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oTable As TableMap.Entry, ByVal strFormName As String, ByVal bAllowAddNew As Boolean)
        MyBase.New(oDataBlock)
        Table = oTable

        If Table IsNot xtbl.AD.Table Then
            ' The column "Verwendung" is not necessary
            ShowAddressUsedByColumn = False
        End If

        Initialized = True

        ' With no form name given, one is derived from the table ID, e.g. "7Q" gives
        ' "Suchdialog_File" and an unlisted ID such as "99" gives "Suchdialog_99"; three IDs get
        ' the suffix "Adressen" when new addresses are enabled.
        If String.IsNullOrEmpty(strFormName) Then
            Select Case Table.TableID
                Case "10"
                    strFormName = "Suchdialog_Kunde" & If(Settings.DBProps.UseNewAddresses.Value, "Adressen", "")
                Case "20"
                    strFormName = "Suchdialog_Vertraege"
                Case "50"
                    strFormName = "Suchdialog_Mitarbeiter" & If(Settings.DBProps.UseNewAddresses.Value, "Adressen", "")
                Case "13"
                    strFormName = "Suchdialog_Interessent" & If(Settings.DBProps.UseNewAddresses.Value, "Adressen", "")
                Case "7C"
                    strFormName = "Suchdialog_Veranstaltungen"
                Case "B0"
                    strFormName = "Suchdialog_Adressen"
                Case "21"
                    strFormName = "Suchdialog_Produkte"
                Case "80"
                    strFormName = "Suchdialog_Beteiligungen"
                Case "08"
                    strFormName = "Suchdialog_Laender"
                Case "7R"
                    strFormName = "Suchdialog_Cases"
                Case "14"
                    strFormName = "Suchdialog_Compliance"
                Case "7Q"
                    strFormName = "Suchdialog_File"
                Case "72"
                    strFormName = "Suchdialog_EreignisKunde"
                Case "70"
                    strFormName = "Suchdialog_EreignisVertrag"
                Case "71"
                    strFormName = "Suchdialog_EreignisMitarbeiter"
                Case "9S"
                    strFormName = "Suchdialog_CMS"
                Case "B3"
                    strFormName = "Suchdialog_Identification"
                Case Else
                    strFormName = "Suchdialog_" & Table.TableID
            End Select
        End If

        Me.Text = Table.FriendlyName

        ' Layout is suspended while the controls are created and configured, and resumed with a
        ' forced layout pass once they are all in place.
        Me.SuspendLayout()

        Me.CustomForm = New ucCustomForm(DataBlock)
        Me.SearchList = New System.Windows.Forms.ListView
        Me.tsFilter = New ucToolStrip
        Me.txtFilter = New ucFilterTree.ToolStripTextBoxWithEscapeKey
        Me.btnFilter = New System.Windows.Forms.ToolStripButton
        Me.btnUnfilter = New System.Windows.Forms.ToolStripButton
        Me.btnShowFields = New System.Windows.Forms.ToolStripButton
        Me.btnAddNew = New System.Windows.Forms.ToolStripButton
        Me.dropFilterMode = New System.Windows.Forms.ToolStripDropDownButton

        Me.Controls.Add(Me.tsFilter)
        Me.Controls.Add(Me.CustomForm)
        Me.Controls.Add(Me.SearchList)

        '
        'ucSearchDialog
        '
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(577, 402)

        ' 'ucToolStrip1
        ' 
        Me.tsFilter.Dock = System.Windows.Forms.DockStyle.Top
        Me.tsFilter.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsFilter.ImageScalingSize = Me.tsFilter.ImageScalingSize
        Me.tsFilter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtFilter, Me.btnFilter, Me.btnUnfilter, Me.btnShowFields, Me.dropFilterMode, Me.btnAddNew})
        Me.tsFilter.Location = New System.Drawing.Point(3, 0)
        Me.tsFilter.Name = "tsFilter"
        ' The tool strip takes the full control width, 577 pixels after the size set just above.
        Me.tsFilter.Size = New System.Drawing.Size(Me.Width, 31)
        Me.tsFilter.TabIndex = 1
        '
        'txtFilter
        '
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(220, 31)
        '
        'btnFilter
        ' 
        Me.btnFilter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnFilter.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFilter.Name = "btnFilter"
        Me.btnFilter.Size = New System.Drawing.Size(28, 28)
        Me.btnFilter.Text = "Suche"
        Me.btnFilter.Image = mimevel.res.Instances.Image("filter_24")
        'btnUnfilter
        ' 
        Me.btnUnfilter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnUnfilter.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnUnfilter.Name = "btnUnfilter"
        Me.btnUnfilter.Size = New System.Drawing.Size(28, 28)
        Me.btnUnfilter.Text = "Suche löschen"
        Me.btnUnfilter.Image = mimevel.res.Instances.Image("unfilter_24")
        'btnShowFields
        ' 
        Me.btnShowFields.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnShowFields.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnShowFields.Name = "btnShowFields"
        Me.btnShowFields.Size = New System.Drawing.Size(28, 28)
        Me.btnShowFields.Text = "Felder einblenden"
        Me.btnShowFields.Image = mimevel.res.Instances.Image("form_16")
        Me.btnShowFields.CheckOnClick = True
        'dropFilterMode
        ' 
        Me.dropFilterMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.dropFilterMode.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {})
        Me.dropFilterMode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.dropFilterMode.Name = "dropFilterMode"
        Me.dropFilterMode.Size = New System.Drawing.Size(37, 28)
        Me.dropFilterMode.Text = "Suchoptionen"
        Me.dropFilterMode.Image = mimevel.res.Instances.Image("filter_options_24")
        ' The filter-mode drop-down gets no items and is both disabled and hidden.
        Me.dropFilterMode.Enabled = False
        Me.dropFilterMode.Visible = False

        '
        'btnAddNew
        ' 
        Me.btnAddNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAddNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddNew.Name = "btnAddNew"
        Me.btnAddNew.Size = New System.Drawing.Size(28, 28)
        Me.btnAddNew.Text = "Neuen Datensatz anlegen"
        Me.btnAddNew.Image = mimevel.res.Instances.Image("add_16")
        ' The add-new button is shown only when the caller allows adding records.
        Me.btnAddNew.Visible = bAllowAddNew
        '
        ' CustomForm
        '
        Me.CustomForm.AutoSize = True
        Me.CustomForm.Code = Nothing
        Me.CustomForm.Location = New System.Drawing.Point(3, 32)
        Me.CustomForm.Name = "SearchForm"
        Me.CustomForm.TabIndex = 0
        Me.CustomForm.ShowLogButton = False

        ' The criteria form is loaded from the stored custom form but stays hidden until
        ' ShowFields(True) is called.
        Me.CustomForm.LoadXML(GetCustomForm(DataBlock, strFormName))
        Me.CustomForm.Visible = False
        '
        ' SearchList
        '
        Me.SearchList.FullRowSelect = True
        Me.SearchList.HideSelection = False
        Me.SearchList.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Bottom
        Me.SearchList.Location = New System.Drawing.Point(3, 35)
        ' Fills the remaining space below the list's top edge: with a 577×402 control and top 35,
        ' the list is 571×364.
        Me.SearchList.Size = New System.Drawing.Size(Me.Width - 6, Me.Height - 3 - Me.SearchList.Top)
        Me.SearchList.Name = "SearchList"
        Me.SearchList.TabIndex = 5
        Me.SearchList.UseCompatibleStateImageBehavior = False
        Me.SearchList.View = System.Windows.Forms.View.Details

        ' Row icons are chosen by ImageKey (the table's Icon or "clockred"), so both image lists
        ' share the icon store.
        Me.SearchList.LargeImageList = IconStore.GetImageList
        Me.SearchList.SmallImageList = IconStore.GetImageList

        Me.ResumeLayout(True)

        Dim oCol As ColumnHeader

        oCol = New ColumnHeader
        ' In usage mode the "Verwendung" column goes first, and a fresh header object is created
        ' so the key column follows it at index 1.
        If Table.TableID = "B0" AndAlso Me.ShowAddressUsedByColumn Then
            oCol.Text = _T("Verwendung")
            oCol.Width = 100
            Me.SearchList.Columns.Add(oCol)
            oCol = New ColumnHeader
        End If

        ' The key column's Tag holds the key field ID; FillList reads Columns(0).Tag to decide
        ' whether column 0 must be hidden.
        oCol.Text = Table.KeyField.FriendlyHeader
        oCol.Tag = Table.KeyField.FieldID
        oCol.Width = 100

        Me.SearchList.Columns.Add(oCol)

        ' The form is filled from the table's current row (descriptions and lists) before its
        ' UsedFields are read below.
        Me.CustomForm.Fill(clDataBlock.enFillMode.enFillDescAndLists, DataBlock.GetRow(Table), Nothing)

        ' The key field is excluded here because it already has its own column; it is appended to
        ' AllFields separately.
        Dim lsFields As List(Of String) = Me.CustomForm.UsedFields.Keys.
            Where(Function(x) x <> Table.KeyField.FieldID).
            ToList

        Me.AllFields = New List(Of String)
        Dim oFieldMap As FieldMap.Entry

        ' The key field gets an empty criterion unless it is an auto-counter field.
        If Table.KeyField.FieldType <> enFieldType.enAutoCounterXP Then
            mChanges(Table.KeyField) = String.Empty
        End If

        For Each sField As String In lsFields
            oFieldMap = Nothing
            ' Field IDs unknown to FieldMap get neither a column nor a criterion, and are not
            ' queried.
            If FieldMap.TryGetValue(sField, oFieldMap) Then
                oCol = New ColumnHeader
                oCol.Text = oFieldMap.FriendlyHeader
                oCol.Tag = sField
                oCol.Width = 100
                Me.SearchList.Columns.Add(oCol)
                mChanges(oFieldMap) = String.Empty
                Me.AllFields.Add(sField)
            End If
        Next sField

        ' Because the key field was filtered out of lsFields above, this branch always runs:
        ' AllFields ends with the key field, and the key field always ends up in mChanges.
        If Not Me.AllFields.Contains(Table.KeyField.FieldID) Then
            Me.AllFields.Add(Table.KeyField.FieldID)
            mChanges(Table.KeyField) = String.Empty
        End If

        ' Headers are translated only after every column exists, so this single pass covers all of
        ' them.
        For Each oCol In Me.SearchList.Columns
            oCol.Text = _T(oCol.Text)
        Next oCol

        ' The interval comes from settings in milliseconds; without quick search no timer exists,
        ' which is why later handlers check the setting before touching it.
        If Settings.DBProps.EnableQuickSearch.Value Then
            mValidateTimer = New Timer
            mValidateTimer.Interval = Settings.DBProps.SearchTextBoxTimeout.Value
        End If

    End Sub

    ''' <summary>
    ''' Each time the control becomes visible, focus is moved through a deferred action to the tool
    ''' strip and then to the filter box, so typing can start at once.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Me.Visible Then
            mdTools.StartDeferredAction(Me, mlDefaultMaxRecords, Sub()
                                                                     Me.tsFilter.Focus()
                                                                     Me.txtFilter.Focus()
                                                                 End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Extra condition appended to the WHERE clause of every search query via clSQLSplit.
    ''' </summary>
    Public Property AdditionalFilter As String

    ''' <summary>
    ''' Field IDs in the same order as their values appear in each result row after the leading
    ''' identifier columns; assigned once in the constructor.
    ''' </summary>
    Private ReadOnly AllFields As List(Of String)

    ''' <summary>
    ''' Runs a search with the filter text and current criteria; by default it also shrinks the
    ''' limit back to the page size, so a new search starts on its first page.
    ''' </summary>
    Public Sub Search(Optional bResetMaxValue As Boolean = True)
        If bResetMaxValue Then
            If mlMaxRecords > mlDefaultMaxRecords Then mlMaxRecords = mlDefaultMaxRecords
        End If
        ' Passing mlMaxRecords lets the query return just as many rows as the list will show.
        FillList(clFindRecord.CreateFindRecordObject(DataBlock, AllFields, Table, Me.txtFilter.Text, mChanges, mlMaxRecords))
    End Sub

    ''' <summary>
    ''' Owner record of the focused address row; set by GetSelection only in usage mode and cleared
    ''' at the start of every GetSelection call.
    ''' </summary>
    Public SecondarySelection As clRowIdentifier = Nothing

    ''' <summary>
    ''' Searches for one record by its key and owner (plus an optional secondary record) and focuses
    ''' it, raising ItemClicked when it is found.
    ''' </summary>
    Public Sub SelectItem(riTarget As clRowIdentifier, Optional riSecondaryTarget As clRowIdentifier = Nothing)
        ' A separate criteria map is used so the user's criteria in mChanges stay untouched.
        Dim dictChanges As New Dictionary(Of FieldMap.Entry, String)

        dictChanges.Add(riTarget.Table.KeyField, riTarget.Key)
        dictChanges.Add(riTarget.Table.OwnerField, riTarget.Owner)

        If riSecondaryTarget IsNot Nothing Then
            dictChanges.Add(riSecondaryTarget.Table.KeyField, riSecondaryTarget.Key)
            dictChanges.Add(riSecondaryTarget.Table.OwnerField, riSecondaryTarget.Owner)
        End If

        ' The usage flag is switched off temporarily for a plain address lookup and restored at
        ' the end, so FillList builds the simpler row layout for this one search.
        Dim bShowAddressUsedByColumn As Boolean = Me.ShowAddressUsedByColumn

        If Table.TableID = "B0" AndAlso Me.ShowAddressUsedByColumn AndAlso riSecondaryTarget Is Nothing Then
            ' The column "Verwendung" is not necessary
            Me.ShowAddressUsedByColumn = False
        End If

        FillList(clFindRecord.CreateFindRecordObject(DataBlock, AllFields, Table, Me.txtFilter.Text, dictChanges, mlMaxRecords))

        ' Looks for the row whose identifier key matches the target (and, when given, whose
        ' secondary key matches) and focuses, selects and clicks it so listeners receive
        ' ItemClicked.
        For Each oItem As ListViewItem In Me.SearchList.Items
            Dim oSDLVI As clSearchDialogListViewItem = oItem

            If oItem.Equals(Me.SearchList.FocusedItem) Then Exit For

            If oSDLVI.Identifier.Key.Equals(riTarget.Key) Then
                If riSecondaryTarget Is Nothing OrElse oSDLVI.SecondaryIdentifier.Key.Equals(riSecondaryTarget.Key) Then
                    If oItem.Equals(Me.SearchList.FocusedItem) Then Exit For

                    Me.SearchList.FocusedItem = oItem
                    oSDLVI.Selected = True
                    ListView_Click(Me.SearchList, Nothing)

                    Exit For
                End If
            End If
        Next oItem

        Me.ShowAddressUsedByColumn = bShowAddressUsedByColumn
    End Sub

    ''' <summary>
    ''' List row carrying the record identifier, plus the owner's identifier for address rows in
    ''' usage mode.
    ''' </summary>
    Public Class clSearchDialogListViewItem
        Inherits ListViewItem

        Public Identifier As clRowIdentifier
        Public SecondaryIdentifier As clRowIdentifier

    End Class

    ''' <summary>
    ''' Runs the query built by oFind and rebuilds the list: one item per row up to mlMaxRecords,
    ''' then an optional "weitere Treffer" row, then column sizing and auto-focus of the first row.
    ''' </summary>
    Private Sub FillList(oFind As clFindRecord)
        Dim lCol As Integer
        Dim oItem As clSearchDialogListViewItem
        Dim sID As String
        Dim oRecords(,) As Object
        Dim lRecordNr As Integer

        ' Each result row starts with identifier columns: 2 normally, or 5 in usage mode, where
        ' the three owner subquery fields follow; field values start after them.
        Const bWithHierarchy As Boolean = True
        Const clDescFields As Integer = 3
        Const clKeyFields As Integer = 2

        ' E.g. in usage mode with AllFields = {A, B, key}, A is read from row column 5, B from 6
        ' and the key from 7; normally A comes from column 2.
        Dim lHierarchyFields As Integer = If(Me.ShowAddressUsedByColumn, clKeyFields + clDescFields, clKeyFields)
        Dim lRecords As Integer = 0
        ' Sub-item index where the first field value is inserted: 1 after the item text, or 2 when
        ' the identifier is also inserted as sub-item 1.
        Dim lItemFields As Integer = If(Me.ShowAddressUsedByColumn, 2, 1)
        ' In usage mode column 0 is the "Verwendung" column, which carries no Tag.
        Dim strKeyFieldID As String = Me.SearchList.Columns(0).Tag

        ' A BLOB key column is hidden by giving it zero width.
        If IsNotEmpty(strKeyFieldID) AndAlso DataBlock.FieldMap(strKeyFieldID).FieldType = enFieldType.enBLOB Then
            Me.SearchList.Columns(0).Width = 0
        End If

        Me.SearchList.BeginUpdate()
        Me.SearchList.Items.Clear()

        ' Usage mode: three owner subquery fields are put at the front of the field list, and the
        ' filter text wrapped in '*' (e.g. "Mai" becomes "*Mai*") is added as a phonetic search
        ' option for each owner table.
        If Table.TableID = "B0" AndAlso Me.ShowAddressUsedByColumn Then
            ' With no options and an empty filter, a wildcard option on "B0000" is added first so
            ' the query still has a search option.
            If oFind.SearchOptions.Count = 0 AndAlso IsEmpty(Me.txtFilter.Text) Then
                oFind.AddSearchOption("B0000", "*"c & Me.txtFilter.Text & "*"c, 100, enSearchMode.enPhonetic, 1)
            End If

            oFind.Fields.Insert(0, New clSQLQueryNew.clAdvancedSubqueryField("KU_MgNr", "USED_BY_KU_MgNr"))
            oFind.AddSearchOption("10000", "*"c & Me.txtFilter.Text & "*"c, 100, enSearchMode.enPhonetic, 1)

            oFind.Fields.Insert(1, New clSQLQueryNew.clAdvancedSubqueryField("BE_BeNr", "USED_BY_BE_BeNr"))
            oFind.AddSearchOption("50000", "*"c & Me.txtFilter.Text & "*"c, 100, enSearchMode.enPhonetic, 1)

            oFind.Fields.Insert(2, New clSQLQueryNew.clAdvancedSubqueryField("ID_ID", "USED_BY_ID_ID"))
            oFind.AddSearchOption("13000", "*"c & Me.txtFilter.Text & "*"c, 100, enSearchMode.enPhonetic, 1)
        End If

        Dim strSQL As String = oFind.GetSQL
        ' The extra filter is merged into the generated SQL's WHERE clause rather than given to
        ' clFindRecord.
        If Not String.IsNullOrEmpty(Me.AdditionalFilter) Then
            Dim oSQLSplit As New clSQLSplit With {
                .SQLInputString = strSQL
                }

            oSQLSplit.AppendSQLWhere(MakeText(Me.AdditionalFilter))

            strSQL = oSQLSplit.SQLOutputString
        End If

        ' When this returns Nothing, the list stays empty and lRecords stays 0, which skips column
        ' sizing and auto-focus below.
        oRecords = DataBlock.GetDataEngine.GetListFromQuery(strSQL, bWithHierarchy)

        If oRecords IsNot Nothing Then
            ' Total rows returned, which may exceed the number shown.
            lRecords = UBound(oRecords) + 1
            ' After this loop lRecordNr is one past the last row shown: with limit 500 and 800
            ' rows it ends at 500, with 300 rows it ends at 300.
            For lRecordNr = LBound(oRecords) To Min(UBound(oRecords), mlMaxRecords - 1)
                sID = MakeText(oRecords(lRecordNr, 0))
                Dim sKeyfieldValue As String = MakeText(oRecords(lRecordNr, 1))
                oItem = New clSearchDialogListViewItem With {
                    .Text = sID,
                    .Identifier = New clRowIdentifier(sID, sKeyfieldValue, Table)
                    }

                ' The icon table and owner default to the searched table and change only for
                ' address rows that have an owner.
                Dim oTable As TableMap.Entry = Table
                Dim strOwner As String = ""
                ' The first non-empty owner column wins, checked in the order person, company,
                ' prospect, and that owner becomes the secondary identifier.
                If Table.TableID = "B0" AndAlso Me.ShowAddressUsedByColumn Then
                    Dim strPerson As String = MakeText(oRecords(lRecordNr, 2))
                    Dim strFirma As String = MakeText(oRecords(lRecordNr, 3))
                    Dim strInteressent As String = MakeText(oRecords(lRecordNr, 4))

                    If IsNotEmpty(strPerson) Then
                        oTable = eAgentur.xtbl.KU.Table
                        strOwner = strPerson

                    ElseIf IsNotEmpty(strFirma) Then
                        oTable = eAgentur.xtbl.BE.Table
                        strOwner = strFirma

                    ElseIf IsNotEmpty(strInteressent) Then
                        oTable = eAgentur.xtbl.ID.Table
                        strOwner = strInteressent

                    Else
                        oItem.ImageKey = Table.Icon
                    End If

                    If IsNotEmpty(strOwner) Then
                        oItem.SecondaryIdentifier = New clRowIdentifier(strOwner, oTable)
                    End If

                    ' The owner goes under the "Verwendung" column, and the row identifier moves
                    ' to sub-item 1 under the key column.
                    oItem.Text = strOwner
                    oItem.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, sID))
                End If

                ' Sets the icon from the owner's table, or from the searched table when there is
                ' no owner.
                oItem.ImageKey = oTable.Icon

                lCol = 0
                For Each sField As String In AllFields
                    ' Values are XML-decoded when database fields are stored encoded.
                    oItem.SubItems.Insert(lCol + lItemFields, New ListViewItem.ListViewSubItem(Nothing, If(Settings.DBProps.XmlEncodeDatabaseFields, mdDeEncode.Decode(MakeText(oRecords(lRecordNr, lCol + lHierarchyFields))), MakeText(oRecords(lRecordNr, lCol + lHierarchyFields)))))
                    lCol += 1
                Next

                Me.SearchList.Items.Add(oItem)
            Next lRecordNr

            ' Equality means the limit cut the rows off (or exactly filled it), so a "weitere
            ' Treffer" row is appended at index mlMaxRecords; GetSelection detects that index to
            ' load the next page.
            If lRecordNr = mlMaxRecords Then
                oAdditionalLine = New ListViewItem("weitere Treffer")
                oAdditionalLine.ImageKey = "clockred"
                oAdditionalLine.SubItems.AddRange(New String() {"..."})
                Me.SearchList.Items.Add(oAdditionalLine)
            Else
                oAdditionalLine = Nothing
            End If
        End If

        Me.SearchList.EndUpdate()

        If lRecords > 0 Then
            Dim lCount As Integer = 0
            ' The BLOB key column is zeroed again and skipped, because auto-resizing it to its
            ' header would make it visible.
            If IsNotEmpty(strKeyFieldID) AndAlso DataBlock.FieldMap(strKeyFieldID).FieldType = enFieldType.enBLOB Then
                Me.SearchList.Columns(0).Width = 0
                lCount = 1
            End If

            For lCol = lCount To Me.SearchList.Columns.Count - 1
                Me.SearchList.Columns(lCol).AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
            Next lCol

            ' The first row is auto-focused only on a first-page search; after paging,
            ' GetSelection focuses the first newly loaded row instead.
            If mlMaxRecords = mlDefaultMaxRecords Then
                Me.SearchList.FocusedItem = Me.SearchList.Items(0)
                ListView_Click(Me.SearchList, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the criteria form and copies every gathered control value into mChanges, so the next
    ''' search uses those values.
    ''' </summary>
    Public Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oID As clRowIdentifier)
        Me.CustomForm.Fill(nMode, oID, Nothing)
        For Each oField As clRowData.clFieldData In clDataBlock.GatherControlDataForUpdate(Me.CustomForm.Controls)
            mChanges(oField.Field) = oField.ValueString
        Next
        ' Starts the debounce timer so the filled values trigger a search after the configured
        ' delay.
        If Settings.DBProps.EnableQuickSearch.Value Then mValidateTimer.Start()
    End Sub

    ''' <summary>
    ''' Shows the criteria form filled from an existing record and marks that a new "B0" record
    ''' should take its values.
    ''' </summary>
    Public Sub FillSearchForm(oID As clRowIdentifier)
        Me.FillAddNewForm = True
        Me.ShowFields(True)
        Me.Fill(clDataBlock.enFillMode.enFillAll, oID)
    End Sub

    ''' <summary>
    ''' Sorts by the clicked column: the first click on a column sorts ascending, a second click on
    ''' the same column sorts descending, and a third sorts ascending again.
    ''' </summary>
    Private Sub ListView_ColumnClick(sender As Object, e As System.Windows.Forms.ColumnClickEventArgs) Handles SearchList.ColumnClick
        ' Remembers the last column sorted ascending, or -1 after a descending sort.
        Static nOrder As Integer = -1

        If e.Column = nOrder Then
            nOrder = -1
        Else
            nOrder = e.Column
        End If

        ' The "more hits" row is removed before sorting so it does not move among the data rows.
        If Me.oAdditionalLine Is Nothing = False Then
            Me.SearchList.Items.Remove(oAdditionalLine)
        End If

        ' Assigning a sorter sorts immediately; it is cleared right after so the row re-added
        ' below stays at the bottom instead of being sorted in.
        Me.SearchList.ListViewItemSorter = New ListViewItemComparer(e.Column, nOrder = -1)
        Me.SearchList.ListViewItemSorter = Nothing

        If Me.oAdditionalLine Is Nothing = False Then
            Me.SearchList.Items.Add(oAdditionalLine)
        End If
    End Sub

    ''' <summary>
    ''' Raises ItemClicked for the focused row; GetSelection also handles a click on the "weitere
    ''' Treffer" row.
    ''' </summary>
    Private Sub ListView_Click(eventSender As System.Object,
                                   eventArgs As System.EventArgs) Handles _
                                       SearchList.Click
        Dim oID As clRowIdentifier = GetSelection()
        If oID IsNot Nothing Then
            RaiseEvent ItemClicked(oID)
        End If
    End Sub

    Private Sub ListView_DoubleClick(eventSender As System.Object,
                                     eventArgs As System.EventArgs) Handles _
                                        SearchList.DoubleClick
        Dim oID As clRowIdentifier = GetSelection()
        If oID IsNot Nothing Then
            RaiseEvent ItemDoubleClicked(oID)
        End If
    End Sub

    ''' <summary>
    ''' Returns the focused row's identifier, or Nothing; as a side effect it sets
    ''' SecondarySelection or, for the "weitere Treffer" row, loads the next page.
    ''' </summary>
    Private Function GetSelection() As clRowIdentifier
        Dim oID As clRowIdentifier = Nothing
        Dim lRecord As Integer

        Me.SecondarySelection = Nothing

        ' Only data rows carry identifiers; the plain "more hits" row is handled in the branch
        ' below.
        If Me.SearchList.FocusedItem Is Nothing = False AndAlso TypeOf Me.SearchList.FocusedItem Is clSearchDialogListViewItem Then
            With CType(Me.SearchList.FocusedItem, clSearchDialogListViewItem)
                oID = .Identifier

                If Table.TableID = "B0" AndAlso Me.ShowAddressUsedByColumn Then
                    Me.SecondarySelection = .SecondaryIdentifier
                End If
            End With
        ElseIf Me.SearchList.FocusedItem.Index = mlMaxRecords Then
            lRecord = mlMaxRecords
            mlMaxRecords += mlDefaultMaxRecords
            Search(False)
            ' This recursive click raises ItemClicked for the new row, while this call itself
            ' returns Nothing, so the caller raises no event for the "more hits" row.
            Me.SearchList.FocusedItem = Me.SearchList.Items(lRecord)
            ListView_Click(Me.SearchList, Nothing)
        Else
            Me.SecondarySelection = Nothing
        End If

        Return oID
    End Function

    ''' <summary>
    ''' Records each criteria form edit and restarts the quick-search countdown.
    ''' </summary>
    Private Sub SearchForm_EA_Changed(ByVal Sender As Object,
                                      ByVal e As clRowData.clFieldData) Handles CustomForm.EA_Changed

        If mValidateTimer IsNot Nothing AndAlso Settings.DBProps.EnableQuickSearch.Value Then mValidateTimer.Stop()

        ' Remove before Add replaces an existing entry, because Dictionary.Add throws on a
        ' duplicate key.
        mChanges.Remove(e.Field)
        mChanges.Add(e.Field, e.Text)

        If mChanges.Count > 0 AndAlso Settings.DBProps.EnableQuickSearch.Value Then
            mValidateTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Stopping first makes each countdown fire once, so one search runs per pause in input.
    ''' </summary>
    Private Sub mValidateTimer_Tick(sender As Object, e As System.EventArgs) Handles mValidateTimer.Tick
        mValidateTimer.Stop()
        Search()
    End Sub

    Private Sub btnShowFields_Click(sender As System.Object, e As System.EventArgs) Handles btnShowFields.Click
        ShowFields(btnShowFields.Checked)
    End Sub

    ''' <summary>
    ''' Shows or hides the criteria form by moving the list's top edge below or up to the form, then
    ''' stretches the list to fill the rest.
    ''' </summary>
    Public Sub ShowFields(bVisible As Boolean)
        btnShowFields.Checked = bVisible
        If btnShowFields.Checked Then
            ' E.g. with the list at 35, the form at 32 and a form height of 120, the list top
            ' becomes 187.
            Me.SearchList.Top += CustomForm.Top + CustomForm.NeededScaledSize.Height
            Me.CustomForm.Visible = True
        Else
            Me.SearchList.Top = Me.CustomForm.Top
            Me.CustomForm.Visible = False
        End If
        ' Height is the control height minus 3 pixels of padding minus the new top.
        Me.SearchList.Size = New System.Drawing.Size(Me.Width - 6, Me.Height - 3 - Me.SearchList.Top)
    End Sub

    ''' <summary>
    ''' Every key stops the countdown first, so quick search runs only after the configured pause
    ''' since the last key; with a 400 ms interval, keys pressed 100 ms apart keep restarting it.
    ''' </summary>
    Private Sub txtFilter_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtFilter.KeyDown
        If mValidateTimer IsNot Nothing AndAlso Settings.DBProps.EnableQuickSearch.Value Then mValidateTimer.Stop()

        If e.KeyCode = Keys.Enter Then
            Search()
            ' Suppressing the key press stops the Enter key from being handled further by the text
            ' box.
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            Me.txtFilter.Text = ""
            Search()
        ElseIf e.KeyCode = Keys.Down AndAlso Me.SearchList.Items.Count > 0 Then
            Me.SearchList.Focus()
        Else
            If Settings.DBProps.EnableQuickSearch.Value Then mValidateTimer.Start()
        End If
    End Sub

    Private Sub btnFilter_Click(sender As System.Object, e As System.EventArgs) Handles btnFilter.Click
        Search()
    End Sub

    Private Sub btnUnfilter_Click(sender As System.Object, e As System.EventArgs) Handles btnUnfilter.Click
        Me.txtFilter.Text = String.Empty
        Search()
    End Sub

    ''' <summary>
    ''' Creates a new record for table IDs "10", "20", "50", "13" or "B0" and reports it through
    ''' ItemDoubleClicked; other table IDs do nothing.
    ''' </summary>
    Private Sub btnAddNew_Click(sender As System.Object, e As System.EventArgs) Handles btnAddNew.Click
        Dim bOldTopMost As Boolean? = Nothing
        ' The parent's TopMost is cleared while the creation dialogs are open, so they can appear
        ' above it, and restored in the Finally block.
        If Me.ParentForm IsNot Nothing Then bOldTopMost = Me.ParentForm.TopMost

        Try
            If bOldTopMost.HasValue Then Me.ParentForm.TopMost = False
            ' Just Create a new empty account with the current defaults
            Select Case Table.TableID
                Case "10", "20", "50", "13"
                    Dim oTable As TableMap.Entry = TableMap.Item(Table.TableID)
                    ' A separate data block is used, so the new record does not touch the search's
                    ' own data block.
                    Dim oDB As clDataBlock = Me.DataBlock.DataEngine.GetNewDataBlock("ucSearchDialog", False)
                    Dim frm As New frmNewRecord(oDB)
                    Dim sMessage As String = clAddNewHelper.GetNewRecordMessageForTableId(oDB, Table.TableID)

                    Dim oRowIDNew As clRowIdentifier = Nothing

                    Dim strKey As String = Nothing

                    ' es soll nicht für interessenten ein neuer account angelegt werden.
                    Dim response As MsgBoxResult = Nothing
                    ' For "13" no input box is shown and the key comes from the table's counter;
                    ' for the others the user enters the key.
                    If Table.TableID <> "13" Then
                        '' Frage nach der Abbrechnung erzeugen 
                        response = frm.ShowInputBox(sMessage, Table.TableID)

                    End If

                    ' Ok or Retry from the input box continues; for "13" response stays Nothing
                    ' and the check is skipped.
                    If Table.TableID = "13" OrElse IsOneOf(response, MsgBoxResult.Ok, MsgBoxResult.Retry) Then

                        If Table.TableID <> "13" Then
                            strKey = frm.Key
                        Else
                            strKey = clCounter.GetInstance.CounterValue(oDB, oTable.TableID)
                        End If


                        If strKey <> "" Then

                            'Existsiert schon ein KTo mit der Nummer ?
                            If oDB.GetDataEngine.CheckUniqueID(strKey, Table.TableID) = True Then

                                ' CheckUniqueID returning True means the key is still free, so a
                                ' new identifier is built with the table's default owner.
                                oRowIDNew = New clRowIdentifier(strKey, oTable.DefaultOwner, oTable)

                            Else

                                ' With Retry on an existing key, the existing record is opened by
                                ' raising ItemDoubleClicked instead of creating it.
                                If response = MsgBoxResult.Retry Then
                                    oRowIDNew = New clRowIdentifier(strKey, oTable.DefaultOwner, oTable)

                                    RaiseEvent ItemDoubleClicked(oDB.GetRow(oRowIDNew, True, Nothing))
                                Else
                                    MsgBox(_T("Die angegebene Nummer existiert bereits !"), MsgBoxStyle.Information)
                                End If

                                Exit Sub

                            End If

                        Else
                            MsgBox(_T("Es wurde keine Nummer angegeben !"), MsgBoxStyle.Information)
                            Exit Sub

                        End If

                        ' With new addresses enabled, the record is linked to an address: the
                        ' existing one in field TableID & "6B0", or a new one from the address
                        ' dialog.
                        If Settings.DBProps.UseNewAddresses.Value Then

                            Dim strAddressID As String = MakeText(oDB.GetFieldData(Table.TableID & "6B0"))

                            If String.IsNullOrEmpty(strAddressID) Then
                                Dim oNewAddress As clRowData = ucAddress.AddAddress(oDB, clAddress.enAddressArt.enPerson, Me.ParentForm)

                                strAddressID = oNewAddress.Key
                            End If

                            If IsNotEmpty(strAddressID) Then
                                Dim oRD As clRowData = oDB.GetRow(New clRowIdentifier(strKey, oTable.DefaultOwner, oTable), True, Nothing)
                                ' The row is marked for adding before its address field is set and
                                ' saved, so Save inserts it.
                                oRD.Status = clRowData.enRowStatus.enPreparedForAdding
                                oRD.SetFieldData(Table.TableID & "6B0", strAddressID)
                                oRD.Save(oDB)

                                ' The row is re-read after saving so the identifier raised below
                                ' comes from the stored row.
                                oRD = oDB.GetRow(oRD, True, Nothing)

                                If oRD Is Nothing = False Then
                                    RaiseDoubleClickEvent(oRD.Identifier)
                                End If

                            End If

                        Else
                            ' Without new addresses, the "Kunde_Allgemein" form dialog collects
                            ' the details; cancelling it creates nothing.
                            Dim oRD As clRowData = oDB.GetRow(New clRowIdentifier(strKey, oTable.DefaultOwner, oTable), True, Nothing)
                            oRD.Status = clRowData.enRowStatus.enPreparedForAdding

                            Dim frm2 As New frmCustomFormDialog(oDB, "Kunde_Allgemein", _T("Neuen Kunden anlegen"), "")

                            frm2.GetControlData()

                            frm2.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog

                            frm2.ControlBox = False
                            If frm2.ShowAndFill(oRD, True) = DialogResult.Cancel Then
                                Exit Sub
                            End If

                            ' Control values are gathered for table "10", and the saved row is
                            ' then read back from table "10" to raise its identifier.
                            oDB.GatherControlDataForUpdate(frm2.Controls, "10", False)

                            oRD.Save(oDB)

                            oRD = oDB.GetRow("10")

                            If oRD Is Nothing = False Then
                                RaiseDoubleClickEvent(oRD.Identifier)
                            End If

                        End If
                    End If

                Case "B0" ' Neue Adresse anlegen
                    ' Address creation is delegated to clAddressTools, which gets FillAddNewForm;
                    ' Nothing means nothing was created.
                    Dim oRd As clRowData = clAddressTools.CreateNewAddressRow(DataBlock, Me.FillAddNewForm)

                    If oRd IsNot Nothing Then
                        RaiseDoubleClickEvent(oRd.Identifier)
                    End If
            End Select
        Finally
            If bOldTopMost.HasValue Then Me.ParentForm.TopMost = bOldTopMost.Value
        End Try

    End Sub

    ''' <summary>
    ''' Selects the record in the list first, which raises ItemClicked, then raises
    ''' ItemDoubleClicked for it.
    ''' </summary>
    Private Sub RaiseDoubleClickEvent(ByVal oIdentifier As clRowIdentifier)
        SelectItem(oIdentifier)
        RaiseEvent ItemDoubleClicked(oIdentifier)
    End Sub

    ''' <summary>
    ''' Bei einem neuen Datensatz wird auf Basis des Existierenden datensatzes die BasisDaten im Neuen gleich vorbelegt
    ''' </summary>
    ''' <param name="oExistingAddress"></param>
    Friend Sub InitSearchTextFieldsWith(oExistingAddress As clRowIdentifier)
        ' Fills only the form fields; unlike Fill, this does not itself copy the values into
        ' mChanges or start the countdown.
        CustomForm.Fill(clDataBlock.enFillMode.enFillFields, oExistingAddress, Nothing)
    End Sub

    Public Sub SetInitialFocus()
    End Sub

    ''' <summary>
    ''' Compares two list rows by the text of one sub-item column, for ListView sorting.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements System.Collections.IComparer

        ' Specifies the column to be sorted
        Public col As Integer
        ' Specifies the order in which to sort (i.e. "Ascending")
        Public order As Boolean

        Public Sub New()
            col = 0
        End Sub

        ''' <summary>
        ''' desc = True yields descending order.
        ''' </summary>
        Public Sub New(ByVal column As Integer, ByVal desc As Boolean)
            col = column
            order = desc
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim returnVal As Integer
            ' Cast the objects to be compared to ListViewItem objects
            Dim objA As ListViewItem = CType(x, ListViewItem)
            Dim objB As ListViewItem = CType(y, ListViewItem)


            ' Descending order is obtained by swapping the operands, giving the culture-sensitive
            ' string comparison in reverse.
            If Me.order Then
                returnVal = System.String.Compare(objB.SubItems(col).Text, objA.SubItems(col).Text)
            Else
                returnVal = System.String.Compare(objA.SubItems(col).Text, objB.SubItems(col).Text)
            End If

            Return returnVal
        End Function ' Compare
    End Class

End Class
