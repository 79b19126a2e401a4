' Keeps the grid's rendering, column setup, sorting and cell context menu in step with its data
' source and the field map. When a filtered view is bound, PaintBackground draws a "shown of
' total" hint. It stores where it drew in mrcRecordcountBackgroundPosition, and OnSizeChanged and
' later paints use that to invalidate and remove the hint. AddColumns builds each column from a
' field map entry through GetColumn, attaches a cell formatter, registers the column in moColumns
' and restores its saved width, all between BeginUpdate and EndUpdate. Selection changes raised
' while IsUpdating is true are only flagged, and ProcessPendingSelectionChangedEvents replays them
' afterwards. The context menu handler reads the clicked cell's value from the strip's Tag and
' passes filter patterns to contextMenuAtColumn.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles
Imports eAgentur.KeyChars
Imports Microsoft.VisualBasic.ApplicationServices
Imports mdFieldmap.FieldMap

Partial Public Class ucDataGridView
    Inherits System.Windows.Forms.DataGridView
    Implements ISupportInitialize

    Protected Overrides Sub PaintBackground(graphics As Graphics, clipBounds As Rectangle, gridBounds As Rectangle)
        ' Under a non-system theme the theme paints the whole background and the method returns,
        ' so no count hint is drawn and the stored hint rectangle is left unchanged.
        If Not clTheme.IsSystemTheme Then
            clTheme.Current.DrawBackground(graphics, Me)
            Return
        End If
        MyBase.PaintBackground(graphics, clipBounds, gridBounds)
        ' The hint appears only when the data source is an IBindingListView whose Filter is not
        ' empty; otherwise the ElseIf branch below removes any earlier hint.
        Dim oFilteringDataView = TryCast(DataSource, System.ComponentModel.IBindingListView)
        If oFilteringDataView IsNot Nothing AndAlso mdTools.IsNotEmpty(oFilteringDataView.Filter) Then
            ' The unfiltered total comes from IBindingListViewEx.UnfilteredCount if available,
            ' otherwise from the Rows.Count of a DataTable behind RealDataSource. If neither
            ' applies, nothing is drawn and the stored rectangle is kept.
            Dim oTotalDataView = TryCast(DataSource, IBindingListViewEx)
            Dim iTotalUnfilteredCount As Integer?
            If oTotalDataView IsNot Nothing Then
                iTotalUnfilteredCount = oTotalDataView.UnfilteredCount
            Else
                Dim oDataTableTotal = TryCast(RealDataSource, DataTable)
                If oDataTableTotal IsNot Nothing Then iTotalUnfilteredCount = oDataTableTotal.Rows.Count
            End If
            If iTotalUnfilteredCount.HasValue Then
                ' NoClip together with Far/Far alignment anchors the text to the bottom-right
                ' corner of the target rectangle.
                Dim sf = New StringFormat(StringFormatFlags.NoClip)
                sf.Alignment = StringAlignment.Far
                sf.LineAlignment = StringAlignment.Far

                ' The width is reduced by the horizontal scroll bar's width, and the rectangle
                ' moves left with horizontal scrolling. For example, a 800x400 display, a scroll
                ' bar width of 200 and an offset of 50 give (-50, 0, 600, 400).
                Dim rcRecordCountBackgroundPosition = New Rectangle(0, 0, (DisplayRectangle.Width - HorizontalScrollBar.Width), DisplayRectangle.Height)
                rcRecordCountBackgroundPosition.Offset(-HorizontalScrollingOffset, 0)

                ' When the rectangle has moved since the last paint, the old area is invalidated
                ' so the earlier text is repainted away.
                If mrcRecordcountBackgroundPosition.IsEmpty = False AndAlso mrcRecordcountBackgroundPosition <> rcRecordCountBackgroundPosition Then
                    'Remove the old position if we are switching data views.
                    Invalidate(mrcRecordcountBackgroundPosition)
                End If

                ' A total of exactly one uses the singular wording. Otherwise, for example, 3
                ' visible rows out of 10 give the plural text with both numbers.
                If iTotalUnfilteredCount = 1 Then
                    graphics.DrawString(mdGlobals._TF("Filterung: {0} von einem Datensatz wird angezeigt", Rows.Count, iTotalUnfilteredCount), LargeBoldFont, SystemBrushes.ControlDarkDark, rcRecordCountBackgroundPosition, sf)
                Else
                    graphics.DrawString(mdGlobals._TF("Filterung: {0} von {1} Datensätzen werden angezeigt", Rows.Count, iTotalUnfilteredCount), LargeBoldFont, SystemBrushes.ControlDarkDark, rcRecordCountBackgroundPosition, sf)
                End If

                ' This rectangle is remembered so a later paint or a resize can invalidate exactly
                ' this area.
                mrcRecordcountBackgroundPosition = rcRecordCountBackgroundPosition
                Return
            End If
        ElseIf mrcRecordcountBackgroundPosition.IsEmpty = False Then
            ' Once the filter is gone, the old hint area is invalidated once and the rectangle is
            ' cleared, so later paints do not invalidate it again.
            Invalidate(mrcRecordcountBackgroundPosition)
            mrcRecordcountBackgroundPosition = Rectangle.Empty
        End If
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' The hint's position depends on the control size, so the rectangle is forgotten here and
        ' the next PaintBackground recomputes it.
        Invalidate()
        If mrcRecordcountBackgroundPosition.IsEmpty = False Then
            Invalidate(mrcRecordcountBackgroundPosition)
            mrcRecordcountBackgroundPosition = Rectangle.Empty
        End If
    End Sub

    Public ReadOnly Property [IsUpdating] As Boolean
        Get
            ' Combines this grid's own column-update lock count with the base DataGridView's
            ' non-public IsUpdating method, read by reflection on every call, so either kind of
            ' update counts as updating. Mono's DataGridView has no such method.
            Return mNumColumnsUpdatingLocks > 0 OrElse (Type.GetType("Mono.Runtime") Is Nothing AndAlso CBool(GetType(Windows.Forms.DataGridView).GetMethod("IsUpdating", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).Invoke(Me, Nothing)))
        End Get
    End Property

    Protected Overrides Sub OnSelectionChanged(e As EventArgs)
        ' While updating, neither the base event nor NodeSelectionChanged fires; only the pending
        ' flag is set, so several changes collapse into one later replay.
        If IsUpdating Then
            mbSelectionChangedPending = True
        Else
            MyBase.OnSelectionChanged(e)
            ' NodeSelectionChanged is raised only when a row is actually selected.
            If SelectedRow IsNot Nothing Then RaiseEvent NodeSelectionChanged(Me, SelectedRow)
        End If
    End Sub

    ''' <summary>
    ''' Replays a deferred selection change at most once. It must be called after updating has
    ''' ended: if IsUpdating is still true, the replay only sets the flag again, and the next line
    ''' clears it without any event firing.
    ''' </summary>
    Protected Sub ProcessPendingSelectionChangedEvents()
        If mbSelectionChangedPending Then
            OnSelectionChanged(EventArgs.Empty)
            mbSelectionChangedPending = False
        End If
    End Sub

    Public Function AddHyperLinkColumn(strCaption As String, strProperty As String, strTargetTableID As String, nType As mdTools.enLinkType, Optional nIndex As Integer = -1, Optional strAdditionalParameters As String = "") As DataGridViewColumn
        Dim oColumn As DataGridViewColumn = Nothing
        ' With the default index of -1 and an existing column bound to strProperty, that column is
        ' replaced at the same position, and its header text is reused when no caption is given.
        If nIndex = -1 AndAlso FindColumn(strProperty) IsNot Nothing Then
            nIndex = Columns.IndexOf(FindColumn(strProperty))
            If String.IsNullOrEmpty(strCaption) Then strCaption = Columns(nIndex).HeaderText
            Columns.RemoveAt(nIndex)
        End If
        Select Case nType
            ' These three link types share the plain hyperlink column. Its minimum width is 20
            ' without auto-scaling, and the caption is used untranslated.
            Case mdTools.enLinkType.enAutoDetect, mdTools.enLinkType.enDrillDown, mdTools.enLinkType.enSetCurrentRecord
                Dim oLinkColumn As New clHyperlinkColumn
                oColumn = oLinkColumn
                oColumn.MinimumWidth = 20
                oColumn.HeaderText = strCaption
                oColumn.Name = strProperty
                oColumn.DataPropertyName = strProperty
                oColumn.ReadOnly = True
                oLinkColumn.TableID = strTargetTableID
                oLinkColumn.LinkType = nType
                oColumn.Tag = strAdditionalParameters
            ' File links use the icon column, sized to an auto-scaled 20 for both width and
            ' minimum width, with the caption passed through _T.
            Case mdTools.enLinkType.enFile
                Dim oLinkColumnLogo As New clHyperlinkIconColumn
                oColumn = oLinkColumnLogo
                oColumn.MinimumWidth = mdTools.GetAutoScaledX(20)
                oColumn.Width = mdTools.GetAutoScaledX(20)
                oColumn.HeaderText = _T(strCaption)
                oColumn.Name = strProperty
                oColumn.DataPropertyName = strProperty
                oColumn.ReadOnly = True
                oLinkColumnLogo.TableID = strTargetTableID
                oLinkColumnLogo.LinkType = nType
                oColumn.Tag = strAdditionalParameters
            Case Else
                ' Any other link type adds nothing and returns Nothing.
                Return Nothing
        End Select
        ' Header wrapping is switched off here for non-system themes, while AddColumns switches it
        ' on for its columns.
        If Not clTheme.IsSystemTheme Then
            oColumn.HeaderCell.Style.WrapMode = DataGridViewTriState.False
        End If
        ' The index is the caller's value, the position of the replaced column, or, when negative,
        ' the end. For example, replacing the column at index 3 inserts the new one at 3.
        Columns.Insert(If(nIndex >= 0, nIndex, Columns.Count), oColumn)
        Return oColumn
    End Function

    Public Sub AddColumns(oFields As IEnumerable(Of mdFieldmap.FieldMap.Entry))
        Try
            ' The Finally block guarantees EndUpdate even when an entry throws. An exception stops
            ' the remaining entries, but columns already added stay in the grid.
            BeginUpdate()
            For Each oField As FieldMap.Entry In oFields
                Dim oColumn = GetColumn(oField)
                oColumn.HeaderText = _T(oColumn.HeaderText)
                Columns.Add(oColumn)

                'Installiert basierend auf dem Feldtyp ein Cell-Formatter
                If oField.Parameters.StartsWith("DisplayValue,") Then
                    oColumn.DefaultCellStyle.FormatProvider = New clFetchReferencedValueDataGridCellFormatter
                    oColumn.DefaultCellStyle.Format = oField.Parameters
                ElseIf oField.Parameters.StartsWithCI("Lookup,") Then
                    oColumn.DefaultCellStyle.FormatProvider = New clGetLookupTextFromLookupValueDataGridCellFormatter
                    oColumn.DefaultCellStyle.Format = oField.Parameters   'Direkt über den Param style
                ElseIf oField.Parameters.StartsWithCI("Enum,") Then
                    oColumn.DefaultCellStyle.FormatProvider = New clGetLookupTextFromLookupValueDataGridCellFormatter
                    oColumn.DefaultCellStyle.Format = oField.Parameters   'Direkt über den Param style
                ElseIf mdLocalizer.IsFormatterTranslateableField(oField.FieldID) Then
                    oColumn.DefaultCellStyle.FormatProvider = New clGetTranslatedTextFormatter
                    oColumn.DefaultCellStyle.Format = oField.Parameters   'Direkt über den Param style
                ElseIf mdTools.IsNotEmpty(oField.FieldFormat) Then
                    ' The field-format formatter is used only when no earlier rule matched; it
                    ' receives the entry itself, and no Format string is set.
                    oColumn.DefaultCellStyle.FormatProvider = New clFormatProviderFormatter(oField)
                End If

                Try
                    ' Adding an entry that is already present throws. The exception is logged, and
                    ' the saved-width lookup below is then skipped for that column, although the
                    ' column stays in the grid.
                    moColumns.Add(oField, oColumn)

                    ' The width is stored per column name in the "ListView_Settings" section. The
                    ' default is the current width times FontAutoScaleFactor.Width, for example
                    ' 100 x 1.25 = 125.
                    oColumn.Width = mdRegistry.GetSetting("ColWidth" & oColumn.Name, CInt(oColumn.Width * FontAutoScaleFactor.Width), "ListView_Settings", 20)

                Catch ex As Exception
                    'Falls der Schlüssel bereits vorhanden ist, dann ignorieren.
                    LogException(ex)
                End Try
                If Not clTheme.IsSystemTheme Then
                    oColumn.HeaderCell.Style.WrapMode = DataGridViewTriState.True
                End If
            Next
        Catch ex As Exception
            LogException(ex)
        Finally
            EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the column class from the field type and the link target from the FieldID. The
    ''' computed format is applied only to number columns.
    ''' </summary>
    Private Function GetColumn(oField As FieldMap.Entry) As DataGridViewColumn
        Dim oColumn As DataGridViewColumn = Nothing

        Dim strFormat As String
        If String.IsNullOrEmpty(oField.FieldFormat) Then
            strFormat = oField.GetDefaultFormat()
        Else
            strFormat = oField.FieldFormat
        End If

        Select Case oField.FieldType
            Case mdFieldmap.enFieldType.enAutoCounterInt, mdFieldmap.enFieldType.enAutoCounterXP, enFieldType.enString, mdFieldmap.enFieldType.enMemo
                'Spezielle Prüfung ob es sich um ein Referenzfeld handelt
                Dim strRefTableID As String = ""
                ' When the third character of the FieldID is "6", the next two characters name the
                ' referenced table; for example, "30634" gives "34". The FieldID must have at
                ' least five characters in that case, or Substring throws.
                If CStr(oField.FieldID.Chars(2)) = "6" Then
                    strRefTableID = oField.FieldID.Substring(3, 2)
                End If
                ' These three fixed IDs are checked before the generic reference rule, so their
                ' table and link type override it.
                If oField.FieldID = "70620" Then
                    'Projektname (Sonderfall)
                    oColumn = New clHyperlinkColumn()
                    DirectCast(oColumn, clHyperlinkColumn).TableID = "70"
                    DirectCast(oColumn, clHyperlinkColumn).LinkType = mdTools.enLinkType.enDrillDown
                ElseIf oField.FieldID = "30633" Then
                    'Sachbearbeiter
                    oColumn = New clHyperlinkColumn()
                    DirectCast(oColumn, clHyperlinkColumn).TableID = "34"   'Kunde - komische Zuordnung der Tabelle, aber gut :)
                    DirectCast(oColumn, clHyperlinkColumn).LinkType = mdTools.enLinkType.enDrillDown
                ElseIf oField.FieldID = "31651" Then
                    'Matchcode (auch Sonderfall)
                    oColumn = New clHyperlinkColumn()
                    DirectCast(oColumn, clHyperlinkColumn).TableID = "50"
                    DirectCast(oColumn, clHyperlinkColumn).LinkType = mdTools.enLinkType.enSetCurrentRecord
                ElseIf mdTools.IsOneOf(strRefTableID, "50", "34", "20", "10", "70", "B0", "13") Then
                    Dim oLinkColumn As New clHyperlinkColumn
                    oColumn = oLinkColumn
                    oLinkColumn.TableID = strRefTableID
                    oLinkColumn.OwnerDataPropertyName = oField.GetJoin()?.Owner1
                    If mdTools.IsOneOf(strRefTableID, "34", "70") Then
                        oLinkColumn.LinkType = mdTools.enLinkType.enDrillDown
                    Else
                        oLinkColumn.LinkType = mdTools.enLinkType.enSetCurrentRecord
                    End If
                Else
                    oColumn = New clTextColumn()
                End If
            Case mdFieldmap.enFieldType.enBLOB
                Dim oImageColumn = New clImageColumn()
                oColumn = oImageColumn
            Case mdFieldmap.enFieldType.enBool
                oColumn = New clCheckBoxColumn()
                oColumn.SortMode = DataGridViewColumnSortMode.Automatic
            Case mdFieldmap.enFieldType.enDate, mdFieldmap.enFieldType.enTimeStamp
                oColumn = New clDateColumn()
            Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enFloat
                oColumn = New clNumberColumn()
                oColumn.DefaultCellStyle.Format = strFormat
            ' For an unlisted type oColumn stays Nothing, and the next line throws a
            ' NullReferenceException, which in AddColumns ends the loop through its outer handler.
            Case Else
                ' Unimplemented field type
        End Select

        ' The minimum width is 80% of the scaled default width, for example 100 gives 80.
        ' AddColumns later replaces Width with the saved value but keeps this minimum.
        oColumn.Width = mdTools.GetAutoScaledX(oField.GetDefaultWidth())
        oColumn.MinimumWidth = CInt(oColumn.Width * 0.8)
        oColumn.HeaderText = oField.FriendlyHeader
        oColumn.Name = oField.FieldID
        ' The binding name is the FieldID prefixed with "FID", for example "FID30634", while the
        ' column Name is the bare FieldID.
        oColumn.DataPropertyName = "FID" & oField.FieldID
        oColumn.ReadOnly = True

        Return oColumn
    End Function

    Public Overloads Sub Sort(sortedColumn As DataGridViewColumn, direction As ListSortDirection, addSortColumn As Boolean)
        ' The glyph is read before sorting, because the base Sort changes it. The glyph shown
        ' afterwards is the opposite of the earlier one (anything other than Ascending becomes
        ' Ascending), whatever direction is passed.
        Dim eSort As SortOrder = sortedColumn.HeaderCell.SortGlyphDirection
        CallMyBaseSort(sortedColumn, direction)

        For Each oColumn As DataGridViewColumn In Columns
            If oColumn.SortMode <> DataGridViewColumnSortMode.NotSortable Then
                If oColumn Is sortedColumn Then
                    oColumn.HeaderCell.SortGlyphDirection = IIf(eSort = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending)
                Else
                    ' Every other sortable column has its glyph cleared, so at most one sortable
                    ' column shows a sort arrow.
                    oColumn.HeaderCell.SortGlyphDirection = SortOrder.None
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calls the base implementation directly, so the overload does not re-enter the Overrides Sort
    ''' of this class.
    ''' </summary>
    Private Sub CallMyBaseSort(sortedColumn As DataGridViewColumn, direction As ListSortDirection)
        MyBase.Sort(sortedColumn, direction)
    End Sub

    ''' <summary>
    ''' Uses the same glyph handling as the three-argument overload: the glyph is read before the
    ''' base sort and then inverted.
    ''' </summary>
    Public Overrides Sub Sort(SortedColumn As DataGridViewColumn, direction As ListSortDirection)
        Dim eSort As SortOrder = SortedColumn.HeaderCell.SortGlyphDirection
        CallMyBaseSort(SortedColumn, direction)

        For Each oColumn As DataGridViewColumn In Columns
            If oColumn.SortMode <> DataGridViewColumnSortMode.NotSortable Then
                If oColumn Is SortedColumn Then
                    oColumn.HeaderCell.SortGlyphDirection = IIf(eSort = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending)
                Else
                    oColumn.HeaderCell.SortGlyphDirection = SortOrder.None
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A plain flag hidden from the property grid and from designer serialization.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property insideFilterChange As Boolean
        Get
            Return _insideFilterChange
        End Get
        Set
            _insideFilterChange = Value
        End Set
    End Property

    'Erforderlich für den Windows Form-Designer
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.gridViewCellContextMenuStrip = New ContextMenuStrip(Me.components)
        Me.cellContextMenu_ShowOnlyEquals = New ToolStripMenuItem()
        Me.cellContextMenu_ShowOnlyDifferent = New ToolStripMenuItem()
        Me.cellContextMenu_StartsWith = New ToolStripMenuItem()
        Me.cellContextMenu_EndsWith = New ToolStripMenuItem()
        Me.cellContextMenu_CustomFilter = New ToolStripMenuItem()
        Me.cellContextMenu_Contains = New ToolStripMenuItem()
        Me.cellContextMenu_Split = New ToolStripSeparator()
        Me.cellContextMenu_Copy = New ToolStripMenuItem()
        Me.cellContextMenu_Search = New ToolStripMenuItem()
        Me.gridViewCellContextMenuStrip.SuspendLayout()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gridViewCellContextMenuStrip
        '
        Me.gridViewCellContextMenuStrip.Items.AddRange(New ToolStripItem() {Me.cellContextMenu_Copy, Me.cellContextMenu_Search, Me.cellContextMenu_Split, Me.cellContextMenu_ShowOnlyEquals, Me.cellContextMenu_ShowOnlyDifferent, Me.cellContextMenu_StartsWith, Me.cellContextMenu_EndsWith, Me.cellContextMenu_Contains, Me.cellContextMenu_CustomFilter})
        Me.gridViewCellContextMenuStrip.Name = "ContextMenuStrip1"
        Me.gridViewCellContextMenuStrip.Size = New System.Drawing.Size(197, 136)
        '
        'cellContextMenu_ShowOnlyEquals
        '
        Me.cellContextMenu_ShowOnlyEquals.Name = "cellContextMenu_ShowOnlyEquals"
        Me.cellContextMenu_ShowOnlyEquals.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_ShowOnlyEquals.Text = _T("Alle gleichen")
        '
        'cellContextMenu_ShowOnlyDifferent
        '
        Me.cellContextMenu_ShowOnlyDifferent.Name = "cellContextMenu_ShowOnlyDifferent"
        Me.cellContextMenu_ShowOnlyDifferent.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_ShowOnlyDifferent.Text = _T("Alle außer diesem Wert")

        '
        'cellContextMenu_StartsWith
        '
        Me.cellContextMenu_StartsWith.Name = "cellContextMenu_StartsWith"
        Me.cellContextMenu_StartsWith.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_StartsWith.Text = _T("Beginnt mit ...")
        '
        'cellContextMenu_EndsWith
        '
        Me.cellContextMenu_EndsWith.Name = "cellContextMenu_EndsWith"
        Me.cellContextMenu_EndsWith.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_EndsWith.Text = _T("Endet mit ...")
        '
        'cellContextMenu_CustomFilter
        '
        Me.cellContextMenu_CustomFilter.Name = "cellContextMenu_CustomFilter"
        Me.cellContextMenu_CustomFilter.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_CustomFilter.Text = _T("Bedingung ...")
        '
        'cellContextMenu_Contains
        '
        Me.cellContextMenu_Contains.Name = "cellContextMenu_Contains"
        Me.cellContextMenu_Contains.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_Contains.Text = _T("Enthält ...")
        '
        'cellContextMenu_Copy
        '
        Me.cellContextMenu_Copy.Name = "cellContextMenu_Copy"
        Me.cellContextMenu_Copy.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_Copy.Text = _T("Kopieren")
        '
        'cellContextMenu_Search
        '
        Me.cellContextMenu_Search.Name = "cellContextMenu_Search"
        Me.cellContextMenu_Search.Size = New System.Drawing.Size(196, 22)
        Me.cellContextMenu_Search.Text = _T("nach Inhalt suchen")
        '
        'ucDataGridView
        '
        Me.gridViewCellContextMenuStrip.ResumeLayout(False)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        mdLocalizer.TranslateControl(Me)
    End Sub

    ''' <summary>
    ''' The strip's Tag holds the right-clicked cell's value. contextMenuAtColumn is the cell that
    ''' receives a pattern containing {0} together with the value to insert.
    ''' </summary>
    Private Sub gridViewCellContextMenuStrip_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)
        Try
            If e.ClickedItem Is cellContextMenu_CustomFilter Then
                Dim oFilterForm = New frmCustomFilterInput(e.ClickedItem.Text, "Filteranweisung z.B. <100 and >35")
                ' The last custom filter is kept and pre-filled, so reopening the dialog starts
                ' from the previous entry.
                oFilterForm.SetInitialFilter(Me.lastCustomFilter)
                If oFilterForm.ShowDialog(Me) = DialogResult.OK Then
                    lastCustomFilter = oFilterForm.GetFilter
                    contextMenuAtColumn.OnContextMenuFilter(oFilterForm.GetFilter, gridViewCellContextMenuStrip.Tag)
                End If
            ElseIf e.ClickedItem Is cellContextMenu_ShowOnlyEquals Then 'filter is clicked
                ' A missing or DBNull value becomes IS NULL with an empty value, since there is
                ' nothing to quote.
                If gridViewCellContextMenuStrip.Tag Is Nothing OrElse gridViewCellContextMenuStrip.Tag.Equals(DBNull.Value) Then
                    contextMenuAtColumn.OnContextMenuFilter(" IS NULL", "")
                Else
                    ' For example, a Tag of Berlin passes ='{0}' with Berlin.
                    contextMenuAtColumn.OnContextMenuFilter("='{0}'", gridViewCellContextMenuStrip.Tag)
                End If
            ElseIf e.ClickedItem Is cellContextMenu_ShowOnlyDifferent Then
                If gridViewCellContextMenuStrip.Tag Is Nothing OrElse gridViewCellContextMenuStrip.Tag.Equals(DBNull.Value) Then
                    contextMenuAtColumn.OnContextMenuFilter(" IS NOT NULL", "")
                Else
                    contextMenuAtColumn.OnContextMenuFilter("<>'{0}'", gridViewCellContextMenuStrip.Tag)
                End If
            ElseIf e.ClickedItem Is cellContextMenu_StartsWith OrElse e.ClickedItem Is cellContextMenu_EndsWith OrElse e.ClickedItem Is cellContextMenu_Contains Then
                ' These three items ask for text first. The patterns then become LIKE 'abc%', LIKE
                ' '%abc%' and, for ends-with, LIKE '%abc'.
                Dim oFilterForm = New frmCustomFilterInput(e.ClickedItem.Text, "Text")
                If oFilterForm.ShowDialog(Me) = DialogResult.OK Then
                    If e.ClickedItem Is cellContextMenu_StartsWith Then
                        contextMenuAtColumn.OnContextMenuFilter(" LIKE '{0}%'", oFilterForm.GetFilter)
                    ElseIf e.ClickedItem Is cellContextMenu_Contains Then
                        contextMenuAtColumn.OnContextMenuFilter(" LIKE '%{0}%'", oFilterForm.GetFilter)
                    Else
                        If TypeOf Me.contextMenuAtColumn.OwningColumn Is clDateColumn Then
                            contextMenuAtColumn.OnContextMenuFilter(" LIKE '%{0}'" & Date.Today.ToString().Split(" "c)(1) & "'", oFilterForm.GetFilter)
                        Else
                            contextMenuAtColumn.OnContextMenuFilter(" LIKE '%{0}'", oFilterForm.GetFilter)
                        End If

                    End If
                End If
            ElseIf e.ClickedItem Is cellContextMenu_Copy Then
                Try
                    ' For a clPlanCell the cell's Value is copied, otherwise the Tag itself.
                    ' Clipboard contention surfaces as ExternalException and is ignored.
                    If TypeOf gridViewCellContextMenuStrip.Tag Is clPlanCell Then
                        System.Windows.Forms.Clipboard.SetText(MakeText(DirectCast(gridViewCellContextMenuStrip.Tag, clPlanCell).Value))
                    Else
                        System.Windows.Forms.Clipboard.SetText(MakeText(gridViewCellContextMenuStrip.Tag))
                    End If
                Catch ex As ExternalException
                    'there might be a thread interference between copy and check requests.. so just ignore.
                    mdLogger.SilentlyIgnoreException(ex)
                End Try
            ElseIf e.ClickedItem Is cellContextMenu_Search Then
                Try
                    ' The cell text is passed to the active tab's filter tree search, and any
                    ' failure there is ignored silently.
                    frmMain.GetInstance.DataExplorer.ActiveTab.FilterTree.Search(MakeText(gridViewCellContextMenuStrip.Tag), True)
                Catch ex As Exception
                    mdLogger.SilentlyIgnoreException(ex)
                End Try
            Else
                ' Items not built in here, such as those added through AddContextMenuItem, are
                ' passed on unchanged through ContextMenuClick.
                RaiseEvent ContextMenuClick(sender, e)
            End If
        Catch ex As Exception
            ' Any other error is shown to the user rather than thrown back into the menu.
            ShowError(ex, _T("Es ist ein Fehler in gridViewCellContextMenuStrip_ItemClicked aufgetreten"), True)
        End Try
    End Sub

    Public Event ContextMenuClick As ContextMenuClickEventHandler
    ''' <summary>
    ''' Added items appear after the built-in ones, and their clicks reach ContextMenuClick.
    ''' </summary>
    Public Sub AddContextMenuItem(oitem As ToolStripItem)
        gridViewCellContextMenuStrip.Items.Add(oitem)
    End Sub

End Class
