' Extends DataGridView with automatic column building, selection helpers, scrolling, column lookup
' and click handling for hyperlink and button columns. AutoGenColumns collects
' ColumnStyleAttribute entries and adds them through AddColumn between BeginUpdate and EndUpdate.
' The entries come from the XML ColumnConfiguration when one exists, otherwise from the reflected
' properties or the DataTable columns, and in both cases also from attributed methods. The
' selection setters do nothing until Initialized is true, and row identifiers come from
' GetIdentifier according to the bound item's type. CellContentClick resolves a link target
' through field map lookups and tag conventions before calling mdTools.FollowLink, or it runs a
' button column's method while the cell shows the greyed image.
Imports System.ComponentModel
Imports System.Reflection
Imports eAgentur.mdColumnStyle

Partial Public Class ucDataGridView
	Inherits DataGridView
	Implements ISupportInitialize

    ''' <summary>
    ''' AddIndividualColumns is raised with True before the columns are built and with False after
    ''' they are added, so handlers can act on both sides. The early return below skips the False
    ''' event, but the Finally block still calls EndUpdate.
    ''' </summary>
    Private Sub AutoGenColumns(ByVal list As Object)
        Try
            Me.BeginUpdate()
            RaiseEvent AddIndividualColumns(Me, True)
            Dim oHackType As Type = Me.GetGenericType(list)
            Dim dt As DataTable = TryCast(list, DataTable)
            ' With neither a reflected type from GetGenericType nor a DataTable there is nothing
            ' to describe, so no column is added.
            If oHackType Is Nothing AndAlso dt Is Nothing Then Return
            Dim Attributes As New List(Of ColumnStyleAttribute)
            Me.CheckColumnConfiguration()
            ' With a configuration, only the listed columns are added, in the order of the XML
            ' elements; without one, every suitable member of the type or table is added.
            If Me.ColumnConfiguration IsNot Nothing Then
                ' Element names are compared after ToLower, so "Column" and "STYLER" also match;
                ' elements with any other name are ignored.
                For Each col As XElement In Me.ColumnConfiguration.Nodes.OfType(Of XElement)()
                    Select Case col.Name.LocalName.ToLower()
                        Case "column"
                            ' Each column and styler element must carry a Name attribute, because
                            ' .Value is read without a null check.
                            Dim strColumnName As String = col.Attribute("Name").Value
                            If String.IsNullOrEmpty(strColumnName) Then Continue For
                            If oHackType IsNot Nothing Then
                                ' The style derived from the matching property is passed together
                                ' with the element to GetColumnStyle, so the element's settings
                                ' apply on top of the property's own style.
                                Dim p As System.Reflection.PropertyInfo = clRowObjectsBase.TryGetProperty(oHackType, strColumnName)
                                If p IsNot Nothing Then
                                    Attributes.Add(Me.GetColumnStyle(col, Me.GetColumnStyle(p)))
                                ElseIf col.Attribute("Action") IsNot Nothing AndAlso mdTypes.MakeBool(col.Attribute("Action").Value) Then
                                    Attributes.Add(Me.GetColumnStyleForAction(col))
                                ElseIf col.Attribute("Optional") IsNot Nothing AndAlso mdTypes.MakeBool(col.Attribute("Optional").Value) Then
                                    Continue For
                                End If
                            End If
                            ' The DataTable check mirrors the type check, so when both a type and
                            ' a DataTable exist, one configured name can add an entry from each.
                            If dt IsNot Nothing Then
                                If dt.Columns.Contains(strColumnName) Then
                                    Attributes.Add(Me.GetColumnStyle(col, Me.GetColumnStyle(dt.Columns(strColumnName))))
                                ElseIf col.Attribute("Action") IsNot Nothing AndAlso mdTypes.MakeBool(col.Attribute("Action").Value) Then
                                    Attributes.Add(Me.GetColumnStyleForAction(col))
                                ElseIf col.Attribute("Optional") IsNot Nothing AndAlso mdTypes.MakeBool(col.Attribute("Optional").Value) Then
                                    Continue For
                                End If
                            End If
                        ' Only the names "default" and "stylecolumn" set RowStyler, each to a
                        ' delegate bound to a new styler built from the element. A later styler
                        ' element replaces an earlier one, and any other name leaves RowStyler
                        ' unchanged.
                        Case "styler"
                            Dim strName As String = col.Attribute("Name").Value
                            If strName.EqualsCI("default") Then
                                Me.RowStyler = AddressOf (New clDefaultRowStyler(col)).RowStyler
                            End If
                            If strName.EqualsCI("stylecolumn") Then
                                Me.RowStyler = AddressOf (New clStyleColumnRowStyler(col)).RowStyler
                            End If
                    End Select
                Next
            Else
                Dim optin As Boolean = False
                If oHackType IsNot Nothing Then
                    ' optin is true when the reflected type itself carries OptInAttribute;
                    ' inherited attributes are not searched because False is passed.
                    optin = Array.Find(oHackType.GetCustomAttributes(False), Function(oAttribute) TypeOf oAttribute Is OptInAttribute) IsNot Nothing
                    For Each pi As System.Reflection.PropertyInfo In oHackType.GetProperties()
                        Dim attr As ColumnStyleAttribute = Me.GetColumnStyle(pi)
                        ' Properties without a style, or with Width 0, never become columns. In
                        ' opt-in mode, styles with AutoStyle set are also skipped.
                        If attr Is Nothing OrElse attr.Width = 0 Then Continue For
                        If optin AndAlso attr.AutoStyle Then Continue For
                        Attributes.Add(attr)
                    Next
                End If
                If dt IsNot Nothing Then
                    ' Every DataTable column is added here, even when GetColumnStyle returns
                    ' Nothing; such entries are dropped in the final loop.
                    For Each col As DataColumn In dt.Columns
                        Dim attr As ColumnStyleAttribute = Me.GetColumnStyle(col)
                        Attributes.Add(attr)
                    Next
                End If
            End If

            ' Methods carrying ColumnStyleAttribute are added in both branches, after the property
            ' or table columns. The attribute gets the method name as FriendlyName and the
            ' MethodInfo as DataType.
            If oHackType IsNot Nothing Then
                For Each m As MethodInfo In oHackType.GetMethods
                    For Each cattr As Attribute In m.GetCustomAttributes(False)
                        If TypeOf cattr Is ColumnStyleAttribute Then
                            Dim oStyleAttr As ColumnStyleAttribute = CType(cattr, ColumnStyleAttribute)
                            oStyleAttr.FriendlyName = m.Name
                            oStyleAttr.DataType = m
                            Attributes.Add(oStyleAttr)
                        End If
                    Next
                Next
            End If
            ' Columns are created in list order, and the Nothing entries produced by a failed
            ' style lookup are skipped.
            For Each attr As ColumnStyleAttribute In Attributes
                If attr Is Nothing Then Continue For
                Me.AddColumn(attr)
            Next
            RaiseEvent AddIndividualColumns(Me, False)
        Finally
            ' Runs on normal completion, on the early return and on exceptions, so BeginUpdate is
            ' always balanced.
            Me.EndUpdate(False)
        End Try

    End Sub

	<DefaultValue(CType(Nothing, Object))>
	Public Shadows Property BindingSource As System.Windows.Forms.BindingSource
        Get
            ' CType throws InvalidCastException when DataSource holds something other than a
            ' BindingSource; a DataSource of Nothing reads as Nothing.
            Return CType(MyBase.DataSource, System.Windows.Forms.BindingSource)
		End Get
		Set(value As System.Windows.Forms.BindingSource)
            ' Assigns through the grid's own DataSource property rather than through MyBase.
            Me.DataSource = value
		End Set
	End Property

	<DefaultValue(CType(Nothing, Object))>
	Public Shadows Property SelectedRow As DataGridViewRow
		Get
			If Me.SelectedRows.Count = 0 Then Return Nothing
			' With several rows selected, returns the first entry of SelectedRows.
			Return Me.SelectedRows.Item(0)
		End Get
        Set(ByVal val As DataGridViewRow)
            ' The setter is ignored until Initialized is true. Otherwise it clears every selected
            ' row first, so at most one row stays selected, and passing Nothing only clears the
            ' selection.
            If Not Me.Initialized Then Return
            If Me.SelectedRows.Count > 0 Then
                For Each r As DataGridViewRow In Me.SelectedRows
                    r.Selected = False
                Next
            End If
            If val IsNot Nothing Then
                Try
                    ' scroll to row
                    Me.CurrentCell = Me.Rows(val.Index).Cells(If(Me.RowHeadersVisible, 1, 0))
                Catch exSelectedRow As Exception
                    mdLogger.SilentlyIgnoreException(exSelectedRow)
                End Try
                ' Runs even when setting CurrentCell failed, so the row is still selected.
                val.Selected = True
            End If
        End Set
    End Property

    <DefaultValue(CType(Nothing, Object))>
    Public Shadows Property SelectedItem As Object
        Get
            If Me.SelectedRows.Count = 0 Then
                ' With no row selected in CellSelect mode, the current cell's row supplies the
                ' item, after its index is checked with mdTools.Between against 0 and Rows.Count -
                ' 1.
                If (Me.SelectionMode = DataGridViewSelectionMode.CellSelect) AndAlso (Me.CurrentCell IsNot Nothing) AndAlso (mdTools.Between(Me.CurrentCell.RowIndex, 0, Me.Rows.Count - 1)) Then
                    Try
                        Return Me.Rows(Me.CurrentCell.RowIndex).DataBoundItem
                    Catch ex As IndexOutOfRangeException
                        Return Nothing
                    End Try
                Else
                    Return Nothing
                End If
            End If
            Try
                Return Me.SelectedRow.DataBoundItem
            Catch ex As IndexOutOfRangeException
                Return Nothing
            End Try
        End Get
        Set(ByVal val As Object)
            ' Selects the first row whose bound item is the same instance as val, compared by
            ' reference. Other selected rows stay selected, and with no match the selection is
            ' unchanged.
            If Not Me.Initialized Then Return
            For Each r As DataGridViewRow In Me.Rows
                If r.DataBoundItem Is val Then
                    r.Selected = True
                    Return
                End If
            Next
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedIdentifier() As clRowIdentifier
        Get
            If Me.SelectedRows.Count = 0 Then Return Nothing
            ' Can return Nothing even with a row selected, when the bound item is none of the
            ' types GetIdentifier knows.
            Return GetIdentifier(Me.SelectedRow)
        End Get
        Set(ByVal value As clRowIdentifier)
            ' With a value, selects the first row whose identifier Compare matches it and keeps
            ' the rest of the selection, which is how SelectedIdentifiers builds a
            ' multi-selection. With Nothing, deselects every row.
            If Not Me.Initialized Then Return
            For Each row As DataGridViewRow In Me.Rows
                Dim oRi As clRowIdentifier = GetIdentifier(row)
                If value IsNot Nothing Then
                    If oRi Is Nothing OrElse Not oRi.Compare(value) Then Continue For
                    row.Selected = True
                    Return
                Else
                    row.Selected = False
                End If
            Next
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedIdentifiers() As clRowIdentifier()
        Get
            ' Returns Nothing, not an empty array, when nothing is selected. Entries follow the
            ' order of SelectedRows and may be Nothing.
            If Me.SelectedRows.Count = 0 Then Return Nothing
            Dim l As List(Of clRowIdentifier) = New List(Of clRowIdentifier)
            For Each row As DataGridViewRow In Me.SelectedRows
                l.Add(GetIdentifier(row))
            Next
            Return l.ToArray()
        End Get
        Set(value As clRowIdentifier())
            If Not Me.Initialized Then Return
            ' After ClearSelection, each identifier is applied through SelectedIdentifier. A
            ' Nothing element therefore deselects every row selected by the elements before it.
            Me.ClearSelection()
            If value Is Nothing Then Return
            For Each identifier As clRowIdentifier In value
                Me.SelectedIdentifier = identifier
            Next
        End Set
    End Property

	''' <summary>
	''' Selection goes through SelectedRow and is ignored before Initialized, while EnsureVisible is
	''' still called when requested.
	''' </summary>
	Public Sub SelectFirstRow(Optional bEnsureVisible As Boolean = False)
		If Me.Rows.Count > 0 Then
			Me.SelectedRow = Me.Rows.Item(0)
			If bEnsureVisible Then Me.EnsureVisible(Me.Rows(0))
        End If
    End Sub
	Public Sub SelectLastRow(Optional bEnsureVisible As Boolean = False)
		If Me.Rows.Count > 0 Then
			Me.SelectedRow = Me.Rows.Item(Me.Rows.Count - 1)
			If bEnsureVisible Then Me.EnsureVisible(Me.Rows(Me.Rows.Count - 1))
		End If
	End Sub
	''' <summary>
	''' Shadowed so the designer serialization can be steered by
	''' ShouldSerializeAlternatingRowsDefaultCellStyle.
	''' </summary>
	Public Shadows Property AlternatingRowsDefaultCellStyle As System.Windows.Forms.DataGridViewCellStyle
		Get
			Return MyBase.AlternatingRowsDefaultCellStyle
		End Get
		Set(value As System.Windows.Forms.DataGridViewCellStyle)
			MyBase.AlternatingRowsDefaultCellStyle = value
		End Set
	End Property

	Private Function ShouldSerializeAlternatingRowsDefaultCellStyle() As Boolean
		' By WinForms designer convention, the style is written to designer code only when it
		' differs from defaultAlternatingRowsDefaultCellStyle.
		Return Not Me.AlternatingRowsDefaultCellStyle.Equals(Me.defaultAlternatingRowsDefaultCellStyle)
	End Function

    ''' <summary>
    ''' Returns the bound item itself when it is a clRowIdentifier, and otherwise the Identifier of
    ''' a clRowData or clRowObjectsBase. Any other type gives Nothing; oRow must not be Nothing.
    ''' </summary>
    Private Function GetIdentifier(ByVal oRow As DataGridViewRow) As clRowIdentifier
        If TypeOf oRow.DataBoundItem Is clRowIdentifier Then
            Return CType(oRow.DataBoundItem, clRowIdentifier)
        ElseIf TypeOf oRow.DataBoundItem Is clRowData Then
            Return CType(oRow.DataBoundItem, clRowData).Identifier
        ElseIf TypeOf oRow.DataBoundItem Is clRowObjectsBase Then
            Return CType(oRow.DataBoundItem, clRowObjectsBase).Identifier
        End If
        Return Nothing
    End Function

    Public Function FindRow(ByVal oDataBoundItem As Object) As DataGridViewRow
        For Each row As DataGridViewRow In Me.Rows
            ' Matches by reference identity and returns the first match, or Nothing when no row is
            ' bound to the item.
            If row.DataBoundItem IsNot oDataBoundItem Then Continue For
            Return row
        Next
        Return Nothing
    End Function

    ''' <summary> Index der ersten Zeile, deren Zelle nColumn den Wert oValue hat oder die an oValue gebunden ist; sonst -1.
    ''' </summary>
    Public Function GetRowIndexByCellValue(ByVal nColumn As Integer, ByVal oValue As Object) As Integer
        For Each row As DataGridViewRow In Me.Rows
            ' The shared Equals treats two Nothing values as equal, so for oValue Nothing the
            ' first row whose bound item or cell value is Nothing matches. An nColumn outside the
            ' columns throws.
            If row.DataBoundItem Is oValue OrElse Equals(row.Cells(nColumn).Value, oValue) Then Return row.Index
        Next
        Return -1
    End Function

    Public Sub ScrollToSelection()
        If Me.InvokeRequired Then
            ' Invoke runs the call on the UI thread and waits until it completes.
            Me.Invoke(New Action(AddressOf Me.ScrollToSelection))
        Else
            If Me.SelectedRows.Count = 0 Then Return
            Me.ScrollToRow(Me.SelectedRows(0).Index)
        End If
    End Sub

    Public Sub ScrollToRow(ByVal iTargetRow As Integer)
        If Me.InvokeRequired Then
            Me.Invoke(Sub() Me.ScrollToRow(iTargetRow))
        Else
            ' Does nothing while no row is selected, even though the target row is passed in.
            If Me.SelectedRows.Count = 0 Then Return
            ' ensure target does move only if target row is out of visible area with a margin of 4 (or 1/4tel of the viable rows)
            Dim top As Integer = Me.FirstDisplayedScrollingRowIndex
            Dim visibleRows As Integer = Me.DisplayedRowCount(False)
            ' Example: top 10 with 20 visible rows gives margin Max(4, 5) = 5 and a quiet range of
            ' 15 to 25. Target 30 lies outside, so the new top is 30 - 10 = 20, which centres the
            ' row; target 3 from top 0 gives Max(3 - 10, 0) = 0.
            Dim margin As Integer = Math.Max(4, visibleRows \ 4)
            If Not mdTools.Between(iTargetRow, top + margin, top + visibleRows - margin) Then
                Me.FirstDisplayedScrollingRowIndex = Math.Max(iTargetRow - visibleRows \ 2, 0)
            End If
        End If
    End Sub

	''' <summary>
	''' The comparison is case-insensitive through ToLower. Columns are scanned in order, and the
	''' first column whose DataPropertyName, Name or HeaderText matches is returned, so an earlier
	''' column matching by header wins over a later one matching by property name.
	''' </summary>
	Public Shadows Function FindColumn(ByVal strQuery As String) As DataGridViewColumn
		'try find the Column in several was because strQuery can be
		'either the DataPropertyName (most common)
		'the column name.. noot so common
		'the column header.. unprobable
		strQuery = mdTypes.MakeText(strQuery).ToLower
		For Each col As DataGridViewColumn In Me.Columns
			If mdTypes.MakeText(col.DataPropertyName.ToLower) = strQuery Then Return col
			If mdTypes.MakeText(col.Name.ToLower) = strQuery Then Return col
			If mdTypes.MakeText(col.HeaderText.ToLower) = strQuery Then Return col
		Next
		Return Nothing
	End Function
#Region "Selection"

	<DefaultValue(True)>
	<EditorBrowsable(EditorBrowsableState.Always)>
	<BrowsableAttribute(True)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Shadows Property AutoGenerateColumns As Boolean
        Get
            ' Reads the local flag, so the value reported is the last one set through this
            ' property.
            Return mbAutoGenerateColumns
        End Get
        Set(value As Boolean)
            mbAutoGenerateColumns = value
            MyBase.AutoGenerateColumns = value
        End Set
    End Property

	Private Sub ucDataGridView_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles Me.CellContentClick
        ' Header clicks carry index -1 and are ignored, as are indexes beyond the current rows or
        ' columns.
        If e.RowIndex < 0 OrElse e.RowIndex >= Me.RowCount OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= Me.ColumnCount Then Return
        Dim col As DataGridViewColumn = Me.Columns(e.ColumnIndex)
        If TypeOf col Is IHyperLinkColumn Then
            Try
                Dim hlCol As IHyperLinkColumn = TryCast(col, IHyperLinkColumn)
                ' A cell value of Nothing throws here; the outer Catch logs it and no link is
                ' followed.
                Dim strLinkText As String = Me.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString
                Dim strTarget As String = Nothing


                'try to find the FieldID for this column

                'WAY 1:
                'usually the OwnerDataPropertyName is named the same way as the DatapropertyName --> make it easy and look there first: 
                Dim strPropertyName As String = Me.Columns(e.ColumnIndex).DataPropertyName
                ' Example: a DataPropertyName "FIDABC" is looked up in the field map as "ABC".
                If strPropertyName.StartsWith("FID") Then strPropertyName = strPropertyName.Substring(3)
                Dim fe As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.FieldLookup(strPropertyName)

                'WAY2:
                'if this didnt work try the FieldID of the Column Style Attribute (if set)
                If fe Is Nothing AndAlso TypeOf col.Tag Is ColumnStyleAttribute Then
                    fe = mdGlobals.FieldMap.FieldLookup(CType(col.Tag, ColumnStyleAttribute).FieldID)

                End If
                ' The owner column is taken from the table's OwnerField when the field belongs to
                ' the hyperlink table, from OwnerDataPropertyName when it is set, and otherwise
                ' from the join between the two tables.
                If fe IsNot Nothing AndAlso mdTools.IsNotEmpty(fe.TableID) Then
                    Dim strOwnerColumnName As String = ""
                    'if this FieldID table is the same table the Key ID column is fetched from, then use the Keyfields
                    If fe.TableID = hlCol.TableID Then
                        'the owner id column is the Key field to fetch
                        If Me.Columns.Contains(fe.Table.OwnerField.RealFieldName) Then strOwnerColumnName = fe.Table.OwnerField.RealFieldName
                    Else
                        'if we have specified the owndatapropertyname on the hyperlinkcolumn us that and dont search anymore
                        If mdTools.IsNotEmpty(hlCol.OwnerDataPropertyName) Then
                            strOwnerColumnName = hlCol.OwnerDataPropertyName
                        Else
                            'if this FieldID table is not the the same as the Key 10 fields table .. find the join to get the real owner ID which must be in the datagridview
                            Dim je As mdFieldmap.JoinMapEntry = mdGlobals.TableMap(hlCol.TableID).GetRelevantJoin(fe)
                            If je IsNot Nothing Then
                                If je.Table1 = hlCol.TableID Then
                                    je = je.Reverse
                                End If
                                If Me.Columns.Contains(mdGlobals.FieldMap.Item(je.Owner1).RealFieldName) Then strOwnerColumnName = mdGlobals.FieldMap.Item(je.Owner1).RealFieldName
                            End If
                        End If
                    End If
                    If mdTools.IsNotEmpty(strOwnerColumnName) Then
                        ' The owner value is read from the bound row data first; only when that
                        ' gives Nothing is the owner column's cell value used.
                        Dim strOwnerFieldID As String = mdGlobals.FieldMap.FieldLookup(strOwnerColumnName)?.FieldID
                        'if the column with the owner id is in the datagridview ok use the value, if not use the real field name from field map and trust that data is available in row
                        strTarget = Me.GetFieldValueFromRow(e.RowIndex, strOwnerFieldID)
                        If strTarget Is Nothing Then
                            Dim ownerColumn As DataGridViewColumn = Me.FindColumn(strOwnerColumnName)
                            If ownerColumn IsNot Nothing Then strTarget = Me.Rows(e.RowIndex).Cells(ownerColumn.Index).Value.ToString
                        End If
                    End If
                End If
                ' Fallbacks when no target was resolved, tried in order: a "//" in the link text,
                ' then the column tag, then the next column.
                If String.IsNullOrEmpty(strTarget) Then
                    If strLinkText.Contains("//") Then
                        Dim iIdx As Integer = strLinkText.IndexOf("//")
                        ' Example: a link text "Name//42" yields the link text "Name" and the
                        ' target "42".
                        strTarget = strLinkText.Substring(iIdx + 2)
                        strLinkText = strLinkText.Substring(0, iIdx)
                    Else
                        ' A tag holding a ColumnStyleAttribute counts as empty here. A tag
                        ' "owner,3" takes the value of cell 3 when there are at least 4 columns; a
                        ' non-numeric part after "owner," is kept as the target itself.
                        Dim strTag = If(TypeOf col.Tag Is ColumnStyleAttribute, "", mdTypes.MakeText(col.Tag))
                        If strTag.StartsWith("owner,", StringComparison.CurrentCultureIgnoreCase) Then
                            strTarget = strTag.Substring("owner,".Length)
                            If IsNumeric(strTarget) AndAlso Me.Columns.Count > mdTypes.MakeInt(strTarget) Then strTarget = Me.Rows(e.RowIndex).Cells(mdTypes.MakeInt(strTarget)).Value.ToString
                        ElseIf strTag.StartsWithCI("ownerfid,") Then
                            Dim strOwnerFieldID As String = strTag.Substring("ownerfid,".Length)
                            ' "ownerfid," is followed by a FieldID whose value is read from the
                            ' bound row data.
                            strTarget = Me.GetFieldValueFromRow(e.RowIndex, strOwnerFieldID)

                        Else
                            If Me.Columns.Count > e.ColumnIndex + 1 Then
                                Dim fm As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.FieldbyRealName(Me.Columns(e.ColumnIndex + 1).DataPropertyName)
                                ' A next column unknown to the field map falls back to the key
                                ' field of DummyTable, so fm is never Nothing below.
                                If fm Is Nothing Then fm = mdFieldmap.DummyTable().KeyField
                                ' The next column's value becomes the target when its FieldID has
                                ' "7" as third character or ends in "999", or when its
                                ' DataPropertyName is 8 characters long, starts with "FID" and
                                ' ends with "999".
                                If fm.FieldID.Substring(2, 1) = "7" OrElse fm.FieldID.EndsWith("999") Then
                                    'the next column contains the link id 
                                    strTarget = Me.Rows(e.RowIndex).Cells(e.ColumnIndex + 1).Value.ToString
                                ElseIf Me.Columns.Item(e.ColumnIndex + 1).DataPropertyName.StartsWith("FID") AndAlso Me.Columns.Item(e.ColumnIndex + 1).DataPropertyName.EndsWith("999") AndAlso Me.Columns.Item(e.ColumnIndex + 1).DataPropertyName.Length = 8 Then
                                    strTarget = Me.Rows(e.RowIndex).Cells(e.ColumnIndex + 1).Value.ToString
                                End If
                            End If
                        End If
                    End If
                End If
                ' The target passed on may still be Nothing or empty when every way above failed.
                mdTools.FollowLink(hlCol.LinkType, New Object() {Me.Rows(e.RowIndex).DataBoundItem, strLinkText, strTarget, hlCol.TableID, hlCol.DataPropertyName})

            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try
        ElseIf TypeOf col Is clButtonColumn Then
            Dim bcol As clButtonColumn = TryCast(col, clButtonColumn)
            Dim bc As clButtonColumn.ImageCellDefault = TryCast(Me.Rows(e.RowIndex).Cells(e.ColumnIndex), clButtonColumn.ImageCellDefault)
            ' Clicks on disabled cells, or on cells that are not ImageCellDefault, are ignored.
            If bc Is Nothing OrElse Not bc.Enabled Then Return
            Try
                bc.Value = bcol.ImageGreyed
                Me.InvalidateCell(bc)
                ' The greyed image is painted before the action runs, because the cell is
                ' invalidated and pending messages are processed first.
                System.Windows.Forms.Application.DoEvents()
                ' Without a Method, the click is left to CellOnClick handlers. Otherwise
                ' SwapMethod runs when the cell has SwapEnabled and a swap method exists, and
                ' Method runs in every other case.
                If bcol.Method Is Nothing Then
                    RaiseEvent CellOnClick(Me, col, Me.Rows(e.RowIndex), bc)
                ElseIf bc.SwapEnabled AndAlso bcol.SwapMethod IsNot Nothing Then
                    bcol.SwapMethod.Invoke(Me.Rows(e.RowIndex))
                Else
                    bcol.Method.Invoke(Me.Rows(e.RowIndex))
                End If
            Catch ex As Exception
                mdTools.ShowError(ex, Nothing, True)
            Finally
                ' Restores the normal image even when the action threw.
                bc.Value = bcol.Image
            End Try
        ElseIf TypeOf col.Tag Is ColumnStyleAttribute AndAlso CType(col.Tag, ColumnStyleAttribute).EnableCellOnClick Then
            Try
                Dim row As DataGridViewRow = Me.Rows(e.RowIndex)
                Dim cell As DataGridViewCell = row.Cells(e.ColumnIndex)
                RaiseEvent CellOnClick(Me, col, row, cell)
                Me.InvalidateCell(cell)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try
        End If
	End Sub

    Private Function GetFieldValueFromRow(ByVal nRowIndex As Integer, ByVal strOwnerFieldID As String) As String
        Dim strTarget As String = Nothing
        Dim r As DataGridViewRow = Me.Rows(nRowIndex)
        ' Returns Nothing unless the bound item is a clRowData or a clRowObjectsBase and the field
        ' map knows the FieldID. A clRowObjectsBase is read through its Row.
        If r.DataBoundItem IsNot Nothing AndAlso TypeOf r.DataBoundItem Is clRowData AndAlso mdGlobals.FieldMap.ContainsKey(strOwnerFieldID) Then 'find the owner id inf the row
            strTarget = CType(r.DataBoundItem, clRowData).FieldData(strOwnerFieldID, Nothing).ValueString
        ElseIf r.DataBoundItem IsNot Nothing AndAlso TypeOf r.DataBoundItem Is clRowObjectsBase AndAlso mdGlobals.FieldMap.ContainsKey(strOwnerFieldID) Then
            strTarget = CType(r.DataBoundItem, clRowObjectsBase).Row.FieldData(strOwnerFieldID, Nothing).ValueString
        End If
        Return strTarget
    End Function

#End Region

	Public Overrides Sub Refresh()
		If Me.InvokeRequired Then
			' Marshals to the UI thread so Refresh can be called from worker threads.
			Me.Invoke(Sub() MyBase.Refresh())
		Else
			MyBase.Refresh()
		End If
	End Sub

End Class
