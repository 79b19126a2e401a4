' Extends the grid with a text search that filters the bound data, deferred mouse-down handling
' with drag-to-scroll, per-row styling hooks, and nested cell formatters and column types.
' SetFilterOnAllColumns turns a search string into one parenthesised OR expression.
' AppendSearchFilterPartForColumn builds that expression one part per column, and the result is
' joined to any existing BindingSource filter so that the previous search part is replaced rather
' than stacked. OnMouseDown, OnMouseMove and OnMouseUp share state fields: a press is held back,
' then replayed on release, unless a left-button drag scrolled the grid. The nested formatters
' implement ICustomFormatter to turn raw cell values into display text.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Globalization
Imports eAgentur.Net.BankTools
Imports mimevel

Partial Public Class ucDataGridView
    Inherits System.Windows.Forms.DataGridView
    Implements ISupportInitialize

    ''' <summary>
    ''' Grid row that can carry a clRowData object and remembers whether it is a summary row; both
    ''' are filled by Init rather than by the constructor.
    ''' </summary>
    Public Class ucDataGridViewRow
        Inherits DataGridViewRow

        Sub New()
            RowData = Nothing
        End Sub
        Public Property RowData As clRowData
        ''' <summary>
        ''' Nullable so that a row on which Init has not run yet can be told apart from one known
        ''' not to be a summary row.
        ''' </summary>
        Public IsSummaryRow As Boolean?

        ''' <summary>
        ''' RowData is taken over only when the bound item really is a clRowData, so rows bound to
        ''' other item types keep Nothing; IsSummaryRow is True when GetSummaryRowFromRow returns
        ''' something for this row.
        ''' </summary>
        Friend Sub Init()
            If TypeOf (DataBoundItem) Is clRowData Then
                RowData = DataBoundItem
            End If
            IsSummaryRow = GetSummaryRowFromRow(Me) IsNot Nothing
        End Sub
    End Class


    ''' <summary>
    ''' BindingSource that holds back CurrentChanged until its constructor has finished, and that
    ''' raises FilterChanged after every assignment to Filter.
    ''' </summary>
    Public Class BindingSourceNoInitException
        Inherits BindingSource
        ''' <summary>
        ''' Stays False while the base constructor runs, so any CurrentChanged raised during
        ''' construction is dropped by OnCurrentChanged.
        ''' </summary>
        Private initFinished As Boolean = False
        Public Event FilterChanged As FilterChangedEventHandler

        Public Sub New(dataSource As Object, dataMember As String)
            MyBase.New(dataSource, dataMember)

            initFinished = True
        End Sub
        Public Overrides Property Filter() As String
            Get
                Return MyBase.Filter
            End Get
            Set
                MyBase.Filter = Value
                ' Raised after the base filter is set, so handlers already see the new filter; it
                ' is raised even when the value did not change.
                RaiseEvent FilterChanged()
            End Set
        End Property

        Protected Overrides Sub OnCurrentChanged(e As EventArgs)
            If initFinished Then
                MyBase.OnCurrentChanged(e)
            End If
        End Sub

        Overrides ReadOnly Property Count As Integer
            Get
                ' Reads of Count lock on the instance itself, so they wait for other code that
                ' locks the same BindingSource.
                SyncLock Me
                    Return MyBase.Count
                End SyncLock
            End Get
        End Property

        Public Delegate Sub FilterChangedEventHandler()
    End Class


    ''' <summary>
    ''' Builds a filter that matches searchText in any searchable column and applies it to the
    ''' grid's BindingSource. The new search part replaces the previous one (kept in
    ''' currentSearchFilterString) and leaves any other filter parts in place. Every search value
    ''' has single quotes doubled for the filter syntax, e.g. it's becomes it''s.
    ''' </summary>
    Private Sub SetFilterOnAllColumns(ByVal searchText As String)
        If DataSource IsNot Nothing Then
            Dim newFilter As String = ""

            Dim ds As Object = DataSource

            ' For a BindingSource the inner data source decides which branch is used below, but
            ' the first branch still tests the grid's own DataSource.
            If TypeOf ds Is BindingSource Then
                If TryCast(ds, BindingSource).DataSource IsNot Nothing Then
                    ds = TryCast(ds, BindingSource).DataSource
                End If
            End If
            ' With SearchedFields set, only the listed properties are searched; names may be
            ' separated by ";" or ",", and names with no matching property are skipped.
            If Not String.IsNullOrWhiteSpace(SearchedFields) AndAlso TypeOf DataSource Is IBindingList Then
                ' Search only in given columns
                Dim dataSourceType As Type = TryCast(DataSource, IBindingList).GetType()
                ' When GetGenericType returns a type, properties are read from that type instead
                ' of from the list type itself.
                If GetGenericType(DataSource) IsNot Nothing Then
                    dataSourceType = GetGenericType(DataSource)
                End If
                If dataSourceType Is Nothing Then
                    Exit Sub
                End If

                Dim searchColumnNames() As String = SearchedFields.Split(
                    New Char() {";", ","}
                )

                For Each columnName As String In searchColumnNames
                    Dim searchProperty As Reflection.PropertyInfo = dataSourceType.GetProperty(columnName)
                    If searchProperty IsNot Nothing Then
                        AppendSearchFilterPartForColumn(newFilter, searchProperty.PropertyType, columnName, searchText.Replace("'", "''"))
                    End If
                Next

            ElseIf TypeOf ds Is IBindingList Then
                Dim dataSourceType As Type = TryCast(DataSource, IBindingList).GetType()
                If GetGenericType(DataSource) IsNot Nothing Then
                    dataSourceType = GetGenericType(DataSource)
                End If
                ' Master-detail rows expose their fields through descriptors, so the searched
                ' columns are the grid columns whose DataPropertyName starts with "FID". The text
                ' after those three characters is the FieldMap key, e.g. "FIDxyz" looks up "xyz".
                If dataSourceType Is GetType(ucMultiRowControl.clMasterDetailRow) Then
                    Dim masterProps As Reflection.PropertyInfo() = dataSourceType.GetProperties()
                    For Each col As DataGridViewColumn In Columns
                        If col.DataPropertyName.StartsWith("FID") Then
                            Dim field As mdFieldmap.FieldMap.Entry = FieldMap.Item(col.DataPropertyName.Substring(3))
                            Dim fieldIDPropertyDescriptor As New ucMultiRowControl.clMasterDetailRowDescriptor.clFieldIDPropertyDescriptor(field, Nothing)
                            AppendSearchFilterPartForColumn(newFilter, fieldIDPropertyDescriptor.PropertyType, fieldIDPropertyDescriptor.Name, searchText.Replace("'", "''"))
                        End If
                    Next
                Else
                    If dataSourceType Is Nothing Then
                        Exit Sub
                    End If
                    Dim searchProperties As List(Of PropertyInfo) = New List(Of PropertyInfo)
                    For Each propInfo As PropertyInfo In dataSourceType.GetProperties()
                        ' With AutoGenerateColumns every property qualifies; otherwise only
                        ' properties marked with the Searchable attribute are taken.
                        If AutoGenerateColumns OrElse (propInfo.GetCustomAttributes(GetType(mdColumnStyle.SearchableAttribute), False).Length > 0) Then
                            searchProperties.Add(propInfo)
                        End If
                    Next

                    ' With no marked properties the search falls back to every public property of
                    ' the type.
                    If searchProperties.Count = 0 Then
                        ' no custom attribute set -> search all columns
                        searchProperties.AddRange(dataSourceType.GetProperties())
                    End If

                    For Each propInfo As PropertyInfo In searchProperties
                        AppendSearchFilterPartForColumn(newFilter, propInfo.PropertyType, propInfo.Name, searchText.Replace("'", "''"))
                    Next
                End If

            ElseIf TypeOf ds Is DataTable Then
                ' For a DataTable the grid columns supply both the value type and the column name
                ' used in the expression.
                For Each col As DataGridViewColumn In Columns
                    AppendSearchFilterPartForColumn(newFilter, col.ValueType, col.DataPropertyName, searchText.Replace("'", "''"))
                Next
            Else
                ' Unsupported data sources are only traced; newFilter stays empty, so the filter
                ' step below applies an empty search part.
                mdTracer.TraceWarn("ucDataGridSearch: SetFilterOnAllColumns could not handle datasource of type" & DataSource.GetType.ToString)
            End If

            ' Closes the parenthesis that AppendSearchFilterPartForColumn opened with the first
            ' part, so the ORed parts stay grouped when they are ANDed with other filters.
            If Not newFilter = "" Then
                newFilter &= ")"
            End If

            Try
                ' Marks the filter change for its whole duration; Finally clears it again even if
                ' setting the filter throws.
                insideFilterChange = True
                ' Expects the grid's data source to be a BindingSource, because its Filter is read
                ' and replaced here.
                Dim ds2 = TryCast(MyBase.DataSource, BindingSource)
                Dim oldFilter = If(ds2.Filter, "")
                ' Keeps the complete previous filter so that it can be restored unchanged if the
                ' new filter is rejected.
                Dim removedFilterPart As String = oldFilter
                If currentSearchFilterString IsNot Nothing Then
                    ' der bisherige Suchtext müsste im Filter enthalten sein
                    If oldFilter = currentSearchFilterString Then
                        oldFilter = ""
                    Else
                        ' Strips the previous search part together with its " AND " joiner, five
                        ' characters in all. E.g. with an old filter of "[A]=1 AND ([N] like '%x%'
                        ' )" and a previous search of "([N] like '%x%' )", the part found at
                        ' position 5 is removed and "[A]=1" is left.
                        Dim pos As Int32 = oldFilter.IndexOf(" AND " & currentSearchFilterString)
                        If pos > -1 Then
                            oldFilter = oldFilter.Remove(pos, currentSearchFilterString.Length + 5)
                        End If
                    End If
                End If
                Try
                    ' With nothing left of the old filter, the search part alone becomes the
                    ' filter; otherwise it is ANDed onto what remains.
                    If String.IsNullOrEmpty(oldFilter.Trim) Then
                        ds2.Filter = newFilter
                    Else
                        ds2.Filter = oldFilter & " AND " & newFilter
                    End If
                    ' Remembered so that the next search can find and remove exactly this part
                    ' again.
                    currentSearchFilterString = newFilter

                    ' A selection change held back while the filter was changing is raised once
                    ' now that the new filter is in place.
                    If mbSelectionChangedPending Then
                        ' suppressed during filter operations (ca 100 pro Sekunde!)
                        OnSelectionChanged(EventArgs.Empty)
                        mbSelectionChangedPending = False
                    End If
                Catch ex As Exception
                    ' restore old filter
                    ds2.Filter = removedFilterPart
                End Try
            Finally
                insideFilterChange = False
            End Try
        End If 'DataSource IsNot Nothing
    End Sub

    ''' <summary>
    ''' Appends one comparison for a single column to newFilter, opening it with "(" for the first
    ''' part and joining later parts with " OR ". String and clTristateString columns get a like
    ''' match with wildcards on both sides. Double and Integer columns only take part when
    ''' searchText parses as a number, and Date columns only when it parses as a date; columns of
    ''' any other type add nothing. E.g. searching "12" over Name (String) and Amount (Double) gives
    ''' "([Name] like '%12%'  OR [Amount] = 12 ".
    ''' </summary>
    Private Sub AppendSearchFilterPartForColumn(ByRef newFilter As String, columnType As Type, columnName As String, ByVal searchText As String)
        Dim newFilterPart As String = ""
        ' Brackets let column names with spaces or special characters be used in the filter
        ' expression.
        columnName = "[" & columnName & "]"
        If columnType Is GetType(String) Then
            newFilterPart &= columnName & " like '%" & searchText & "%' "
        ElseIf columnType Is GetType(Double) OrElse columnType Is GetType(Integer) Then
            Dim doubleValue As Double
            If Double.TryParse(searchText, doubleValue) Then
                ' Parsing uses the current culture, but the number is written with invariant
                ' formatting, so an input of 1,5 under a German culture becomes "= 1.5".
                newFilterPart &= columnName & " = " & doubleValue.ToString(NumberFormatInfo.InvariantInfo) & " "
            End If
        ElseIf columnType Is GetType(Date) Then
            Dim dateValue As Date
            If Date.TryParse(searchText, dateValue) Then
                ' Dates are written as quoted yyyy-MM-dd, so an equality match only hits values
                ' with no time part.
                newFilterPart &= columnName & " = '" & dateValue.ToString("yyyy-MM-dd") & "' "
            End If
        ElseIf columnType Is GetType(mdBankToolGlobal.clTristateString) Then
            newFilterPart &= columnName & " like '%" & searchText & "%' "
        End If
        If Not String.IsNullOrEmpty(newFilterPart) Then
            If newFilter.Length = 0 Then
                newFilter = "("
            Else
                newFilter &= " OR "
            End If
            newFilter &= newFilterPart
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        Dim HTI As DataGridView.HitTestInfo = HitTest(e.X, e.Y)
        Try
            ' For a text cell or an empty area, the base mouse-down (which selects the cell) is
            ' held back together with its event args. OnMouseUp replays it, unless OnMouseMove
            ' cancels it during a drag-scroll. All other hits pass straight to the base class and
            ' clear any pending state.
            If Not DesignMode AndAlso (HTI.Type = DataGridViewHitTestType.Cell AndAlso Columns(HTI.ColumnIndex).CellType Is GetType(DataGridViewTextBoxCell) OrElse HTI.Type = DataGridViewHitTestType.None) Then
                ' do not select cell on mouse down (to avoid unwanted dragging in edit mode)
                ' is instead executed in OnMouseUp when not dragging occured
                callMouseDownOnMouseUp = True
                mouseDownMouseEventArgs = e
            Else
                mouseDownMouseEventArgs = Nothing
                callMouseDownOnMouseUp = False
                MyBase.OnMouseDown(e)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Replays the stored mouse-down and a click with the original press coordinates; while
        ' they run, OnMouseMove skips its base call so the replay cannot start a drag selection.
        If callMouseDownOnMouseUp Then
            callMouseDownOnMouseUp = False
            preventMouseMoveBaseClassCalls = True
            MyBase.OnMouseDown(mouseDownMouseEventArgs)
            MyBase.OnMouseClick(mouseDownMouseEventArgs)
            preventMouseMoveBaseClassCalls = False
        End If
        Try
            ' Exceptions from the base mouse-up are shown to the user instead of being allowed to
            ' propagate.
            MyBase.OnMouseUp(e)
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the wide-on-hover flag on every auto-filter header cell; hovering over the header turns
    ''' it on, and moving elsewhere or leaving the grid turns it off.
    ''' </summary>
    Public Sub SetFilterButtonWidthsWide(ByVal bWide As Boolean)
        ForAllAutoFilterColumnHeaderCells(Sub(it As ucAutoFilterColumnHeaderCell)
                                              it.bFilterButtonWideOnMouseEnter = bWide
                                          End Sub)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        SetFilterButtonWidthsWide(False)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If Not preventMouseMoveBaseClassCalls Then
            MyBase.OnMouseMove(e)
        End If

        Dim HTI As DataGridView.HitTestInfo = HitTest(e.X, e.Y)
        If HTI.Type = DataGridViewHitTestType.ColumnHeader Then
            SetFilterButtonWidthsWide(True)
        Else
            SetFilterButtonWidthsWide(False)
        End If

        ' Holding the left button outside the row header scrolls the grid by the vertical drag
        ' distance. The first move records the start point and scroll value, and each later move
        ' scrolls relative to them; releasing the button or entering the row header resets the
        ' start point.
        If e.Button = MouseButtons.Left AndAlso HTI.Type <> DataGridViewHitTestType.RowHeader Then
            If lastMouseDownLocation.HasValue Then
                Dim yDelta As Integer = lastMouseDownLocation.Value.Y - e.Location.Y
                If yDelta <> 0 AndAlso Rows.Count > 1 Then
                    Try
                        ' Target offset is the start value plus the drag distance, clamped to 0
                        ' and to the scrollbar maximum (0 when the bar is hidden). E.g. start 100
                        ' and a drag from y=300 up to y=260 gives 100+40=140.
                        Dim desiredYOffset As Integer = Math.Max(0, scrollYStart + yDelta)
                        desiredYOffset = Math.Min(If(VerticalScrollBar.Visible, VerticalScrollBar.Maximum, 0), desiredYOffset)
                        If VerticalScrollBar.Value <> desiredYOffset Then
                            Try
                                ' Sets the grid's non-public VerticalOffset property through
                                ' reflection; if that fails, the fallback scrolls by whole rows,
                                ' e.g. offset 250 with 25-pixel rows shows row 10 first.
                                Me.GetType.InvokeMember("VerticalOffset",
                                                        Reflection.BindingFlags.NonPublic Or
                                                          Reflection.BindingFlags.Instance Or
                                                          Reflection.BindingFlags.SetProperty,
                                                        Nothing, Me, New Object() {VerticalScrollBar.Value})
                            Catch ex As Exception
                                mdTracer.TraceWarn("Setting DataGridView.VerticalOffset failed -> fallback to FirstDisplayedScrollingRowIndex")
                                FirstDisplayedScrollingRowIndex = CInt(desiredYOffset / Rows(0).Height)
                            End Try
                        End If
                        ' use ui rounding from dgv
                        VerticalScrollBar.Value = desiredYOffset
                        ' Once the resulting offset is beyond 4 pixels, the held-back mouse-down
                        ' is dropped, so the release after this scroll neither selects nor clicks.
                        If Math.Abs(desiredYOffset) > 4 Then
                            callMouseDownOnMouseUp = False
                        End If
                    Catch ex As Exception
                        mdTracer.TraceWarn("ucDataGridView OnMouseMove exception: " & ex.ToString)
                    End Try
                End If
            Else
                lastMouseDownLocation = e.Location
                scrollYStart = VerticalScrollBar.Value
            End If
        Else
            lastMouseDownLocation = Nothing
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        Try
            ' Exceptions from base key handling, such as from copying to the clipboard, are shown
            ' to the user instead of propagating.
            MyBase.OnKeyDown(e)
        Catch ex As System.Runtime.InteropServices.ExternalException
            ' This error code gets a translated message saying the clipboard could not be opened;
            ' any other external error is shown as it is.
            If ex.ErrorCode = -2147221040 Then
                mdTools.ShowError(_T("Die Zwischenablage konnte nicht geöffnet werden. Bitte versuchen Sie es später noch einmal", Nothing))
            Else
                mdTools.ShowError(ex, Nothing, True)
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub


    ''' <summary>
    ''' Applies RowStyler to every row, unless a column-update lock is held; rows with index -1 are
    ''' skipped because they are shared rows and not yet unshared instances.
    ''' </summary>
    Private Sub StyleAllRows()
        If RowStyler IsNot Nothing AndAlso Not (mNumColumnsUpdatingLocks > 0) Then
            For Each r As DataGridViewRow In Rows
                If r.Index >= 0 Then
                    RowStyler(r)
                End If
            Next
        End If
    End Sub

    Private Sub ucDataGridView_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles Me.RowsAdded
        If RowStyler IsNot Nothing AndAlso Not (mNumColumnsUpdatingLocks > 0) Then
            ' Styles only the newly added range, e.g. RowIndex 5 with RowCount 3 styles rows 5, 6
            ' and 7.
            For i = e.RowIndex To e.RowIndex + e.RowCount - 1
                If i >= 0 Then
                    RowStyler(Rows(i))
                End If
            Next
        End If
    End Sub

    Private Sub ucDataGridView_RowValidated(sender As Object, e As DataGridViewCellEventArgs) Handles Me.RowValidated
        If RowStyler IsNot Nothing AndAlso Not (mNumColumnsUpdatingLocks > 0) Then
            ' Restyles a row after validation, because edited values may change its style.
            RowStyler(Rows(e.RowIndex))
        End If
    End Sub
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    ''' <summary>
    ''' Shows, for a key cell, a value taken from another column of the same table. The format is
    ''' "DisplayValue,&lt;key column&gt;|&lt;display column&gt;", optionally followed by
    ''' "|&lt;column ending in 999&gt;|&lt;value&gt;", which adds a second where condition.
    ''' </summary>
    Public Class clFetchReferencedValueDataGridCellFormatter
        Implements IFormatProvider, ICustomFormatter, IMimevelDataGridCellValueFormatter
        Public Function Format(fmt As String, arg As Object, formatProvider As IFormatProvider) As String Implements ICustomFormatter.Format
            If arg Is Nothing Then
                Return Nothing
            End If
            If Not fmt Is Nothing AndAlso fmt.StartsWith("DisplayValue,") AndAlso fmt.Contains("|"c) Then
                Dim parts() As String = fmt.Split("|"c)
                ' Strips the 13-character prefix "DisplayValue,", leaving the key column name in
                ' the first part.
                parts(0) = parts(0).Substring(13)
                If parts.Length = 2 OrElse (parts.Length = 4 AndAlso parts(0).Length = 5 AndAlso parts(1).Length = 5) Then
                    ' Key and display columns count as one table when their first two characters
                    ' match, e.g. AB001 and AB002; otherwise an explanatory message is returned in
                    ' place of the value.
                    If parts(0).StartsWith(Microsoft.VisualBasic.Left(parts(1), 2)) Then
                        ' columns in the same table
                        Dim whereCheck As Collection = Nothing
                        ' The extra 999 condition is added only when the third part has five
                        ' characters ending in 999 and its table has the same owner type as the
                        ' key's table; the condition compares the key table's 999 column with the
                        ' fourth part.
                        If parts.Length = 4 AndAlso parts(2).Length = 5 AndAlso parts(2).EndsWith("999") AndAlso
                       mdGlobals.TableMap(Microsoft.VisualBasic.Left(parts(0), 2)).OwnerType.Equals(mdGlobals.TableMap(Microsoft.VisualBasic.Left(parts(2), 2)).OwnerType) Then
                            whereCheck = clDataEngine.WhereCollectionFactory(
                            {({parts(0), mdTypes.MakeText(arg)}), ({Microsoft.VisualBasic.Left(parts(0), 2) & "999", parts(3)})}
                        )
                        Else
                            whereCheck = clDataEngine.WhereCollectionFactory(
                            {({parts(0), mdTypes.MakeText(arg)})}
                        )
                        End If
                        ' Fetches the first display-column value whose key column equals the cell
                        ' value; if none is found, the raw cell text is shown, otherwise the
                        ' translated display text.
                        Dim displayValue As Object = mdGlobals.MainForm.DataBlock.GetDom(parts(1), enDOMFunction.DOMFirst, whereCheck, Nothing)
                        If displayValue Is Nothing Then
                            Return mdTypes.MakeText(arg)
                        Else
                            Return _T(mdTypes.MakeText(displayValue), Nothing)
                        End If

                    Else
                        Return "Der Anzeigewert muss in der gleichen Tabelle wie der Key sein: " & fmt
                    End If
                End If
            End If
            ' Cell values whose format does not match the DisplayValue pattern, or whose part
            ' count is neither two nor a valid four, are shown as plain text.
            Return mdTypes.MakeText(arg)
        End Function
        Public Function GetFormat(formatType As Type) As Object Implements IFormatProvider.GetFormat
            If TypeOf formatType Is ICustomFormatter Then
                Return Me
            Else
                Return Nothing
            End If
        End Function

    End Class

    ''' <summary>
    ''' Maps a stored lookup value to its description, using the lookup named by the "Lookup," or
    ''' "Enum," token; when both appear, the later one wins. "LookupMode," chooses between enum
    ''' descriptions, bit-number lookups and the default database-value lookup. E.g.
    ''' "Lookup,fixum|Number,1|DefaultValue,0" has no mode, so GetDescriptionForDbValue("fixum",
    ''' text of the value) is used, and the other tokens are ignored.
    ''' </summary>
    Public Class clGetLookupTextFromLookupValueDataGridCellFormatter
        Implements IFormatProvider, ICustomFormatter, IMimevelDataGridCellValueFormatter
        'sample:
        '<fmt start="Lookup,fixum|Number,1|DefaultValue,0" len="" end="" />
        'payment figures: Number,0|decplaces,2

        Public Function Format(fmt As String, arg As Object, formatProvider As IFormatProvider) As String Implements ICustomFormatter.Format
            If arg Is Nothing Then
                Return Nothing
            End If
            If Not fmt Is Nothing AndAlso fmt.StartsWithAnyOfCI("Lookup,", "Enum,") Then
                Dim formatterParams() As String = fmt.Split("|")
                Dim lookupMode As String = String.Empty
                Dim lookupName As String = ""
                For Each token As String In formatterParams
                    If token.StartsWithCI("Lookup,") Then
                        ' Splitting into at most two pieces keeps any further commas in the lookup
                        ' name.
                        lookupName = token.Split({","c}, 2)(1)
                    ElseIf token.StartsWithCI("Enum,") Then
                        lookupName = token.Split({","c}, 2)(1)
                    ElseIf token.StartsWithCI("LookupMode,") Then
                        lookupMode = token.Split({","c}, 2)(1)
                    End If
                Next
                ' An "Enum," token alone does not select the enum mode; only LookupMode,enum does.
                If lookupMode.EqualsCI("enum") Then
                    Return mdTools.GetEnumDescription(lookupName, mdTypes.MakeInt(arg))
                ElseIf lookupMode.EqualsCI("bitnumber") Then
                    Return mdGlobals.LookupList.GetDescription(lookupName, mdTypes.MakeText(arg))
                Else
                    Return mdGlobals.LookupList.GetDescriptionForDbValue(lookupName, mdTypes.MakeText(arg))
                End If
            End If
            Return mdTypes.MakeText(arg)
        End Function
        Public Function GetFormat(formatType As Type) As Object Implements IFormatProvider.GetFormat
            If TypeOf formatType Is ICustomFormatter Then
                Return Me
            Else
                Return Nothing
            End If
        End Function
    End Class
    Public Class clGetTranslatedTextFormatter
        Implements IFormatProvider, ICustomFormatter, IMimevelDataGridCellValueFormatter

        Public Function Format(fmt As String, arg As Object, formatProvider As IFormatProvider) As String Implements ICustomFormatter.Format
            If arg Is Nothing Then
                Return Nothing
            End If
            ' Cell text is passed through the translation function, so only values that have a
            ' translation entry change.
            Return _T(mdTypes.MakeText(arg), Nothing)
        End Function
        Public Function GetFormat(formatType As Type) As Object Implements IFormatProvider.GetFormat
            If TypeOf formatType Is ICustomFormatter Then
                Return Me
            Else
                Return Nothing
            End If
        End Function
    End Class

    ''' <summary>
    ''' Cells hold a dictionary of decimal sums keyed by a string, and the column's format string is
    ''' the key to show. A missing key yields 0 and therefore "0.00"; values of any other type give
    ''' Nothing.
    ''' </summary>
    Public Class clProvCalcSumAdditionalCurrencyDataGridCellFormatter
        Implements IFormatProvider, ICustomFormatter, IMimevelDataGridCellValueFormatter
        Public Function Format(fmt As String, arg As Object, formatProvider As IFormatProvider) As String Implements ICustomFormatter.Format
            If arg Is Nothing Then
                Return Nothing
            End If

            If TypeOf arg Is Dictionary(Of String, Decimal) Then
                Dim value As Decimal
                CType(arg, Dictionary(Of String, Decimal)).TryGetValue(fmt, value)
                ' N2 uses the current culture's separators with two decimals, e.g. 1234.5 shows as
                ' 1,234.50 under an English culture.
                Return value.ToString("N2")
            End If
            Return Nothing
        End Function
        Public Function GetFormat(formatType As Type) As Object Implements IFormatProvider.GetFormat
            If TypeOf formatType Is ICustomFormatter Then
                Return Me
            Else
                Return Nothing
            End If
        End Function
    End Class
    ''' <summary>
    ''' Formats values through a clFormatProvider built for one field entry, so every cell in the
    ''' column follows that field's output rules.
    ''' </summary>
    Public Class clFormatProviderFormatter
        Implements IFormatProvider, ICustomFormatter, IMimevelDataGridCellValueFormatter

        Private mFormatProvider As clFormatProvider
        ''' <summary>
        ''' Limits the validation message to one per formatter instance, because the same problem
        ''' would otherwise be reported for every cell of the column.
        ''' </summary>
        Private mbFormatErrorShown As Boolean = False
        Public Sub New(oField As mdFieldmap.FieldMap.Entry)
            mFormatProvider = New clFormatProvider(oField)
        End Sub
        Public Function Format(fmt As String, arg As Object, formatProvider As IFormatProvider) As String Implements ICustomFormatter.Format
            If arg Is Nothing Then
                Return Nothing
            End If

            Dim errMsg As String = String.Empty
            ' ToOutput reports problems through errMsg; the formatted text is still returned and
            ' shown even when a message is produced.
            Dim formattedString As String = mFormatProvider.ToOutput(arg, False, errMsg)
            If IsNotEmpty(errMsg) AndAlso Not mbFormatErrorShown Then
                ShowInfo(_T("Datenvalidierung", Nothing) & vbCrLf & errMsg,
                    mdGlobals._T("Achtung!" & vbCrLf & "Diese Meldung betrifft alle Werte in dieser Tabelle", Nothing))
                mbFormatErrorShown = True
            End If
            Return formattedString

        End Function
        Public Function GetFormat(formatType As Type) As Object Implements IFormatProvider.GetFormat
            If TypeOf formatType Is ICustomFormatter Then
                Return Me
            Else
                Return Nothing
            End If
        End Function
    End Class

    Private Class clTextColumn
        Inherits DataGridViewTextBoxColumn
    End Class
    Private Class clEnumColumn
        Inherits clTextColumn
        Public Sub New()
            CellTemplate = New clEnumCellTemplate()

        End Sub

        ''' <summary>
        ''' Cell template that shows Nothing or DBNull as an empty string and enum values as their
        ''' descriptions; all other values get the normal text box formatting.
        ''' </summary>
        Class clEnumCellTemplate
            Inherits DataGridViewTextBoxCell

            Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, valueTypeConverter As TypeConverter, formattedValueTypeConverter As TypeConverter, context As DataGridViewDataErrorContexts) As Object
                If (value Is Nothing OrElse DBNull.Value.Equals(value)) Then
                    Return ""
                Else
                    If value.GetType().IsEnum Then
                        Return mdTools.GetDescription(value)
                    Else
                        Return MyBase.GetFormattedValue(value, rowIndex, cellStyle, valueTypeConverter, formattedValueTypeConverter, context)
                    End If
                End If
            End Function
        End Class
    End Class
    Private Class clSearchBoxColumn
        Inherits DataGridViewSearchBoxColumn
    End Class
    Partial Private Class clHyperlinkColumn
        Inherits DataGridViewLinkColumn
        Implements IHyperLinkColumn
        ''' <summary>
        ''' Table and link type carried by the hyperlink column to meet the IHyperLinkColumn
        ''' contract.
        ''' </summary>
        Public Property TableID As String Implements IHyperLinkColumn.TableID
        Public Property LinkType As mdTools.enLinkType Implements IHyperLinkColumn.LinkType
    End Class
End Class
