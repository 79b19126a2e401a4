' Adds search, row-checking and filter-display behaviour to the custom DataGridView. A search box
' drives filtering in one of two ways: a ucTextBoxWithClearAndTimeout filters at once, while a
' plain TextBox is debounced through a timer. Optional buttons, two range text boxes and a counter
' label check rows, either all of them or a numbered range, and CheckedRows keeps the label in
' step with the check count. After each data binding, DataGridView_DataBindingComplete puts the
' row count in the top-left header cell. It also builds a German tooltip for the filter icon,
' using ExtractColumns to turn the filter expression into readable column names.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Partial Public Class ucDataGridView
  Inherits System.Windows.Forms.DataGridView

  '=======================================================
  '  Handles your form's search box.
  Sub SearchBoxTextChanged(sender As Object, e As EventArgs)
    ' Any exception is logged rather than rethrown, because this runs as an event handler where an
    ' escaping exception would reach the UI message loop.
    Try
      ' The handler is left only when neither search control is usable, meaning each one is
      ' missing or has no window handle yet.
      If mctlSearchTextBoxControl Is Nothing OrElse mctlSearchTextBoxControl.IsHandleCreated = False Then
        If mctlSearchUcTextBoxWithClearAndTimeoutControl Is Nothing OrElse mctlSearchUcTextBoxWithClearAndTimeoutControl.IsHandleCreated = False Then Exit Sub
      End If
      ' The ucTextBoxWithClearAndTimeout variant is preferred when present and filters
      ' immediately, with no timer here.
      If Not mctlSearchUcTextBoxWithClearAndTimeoutControl Is Nothing Then
        If String.IsNullOrEmpty(mctlSearchUcTextBoxWithClearAndTimeoutControl.Text) Then
          ClearAllFilters(Me, Nothing)
        Else
          SetFilterOnAllColumns(mctlSearchUcTextBoxWithClearAndTimeoutControl.Text)
        End If
      Else
        ' The timer is created lazily on the first keystroke and registered with the components
        ' container, so it is disposed together with the control.
        If searchBoxTextChangedDelayTimer Is Nothing Then
          searchBoxTextChangedDelayTimer = New Windows.Forms.Timer(components)
          searchBoxTextChangedDelayTimer.Interval = 250
          searchBoxTextChangedDelayTimer.Enabled = False
          AddHandler searchBoxTextChangedDelayTimer.Tick, AddressOf SearchBoxTextChangedInternal
        Else
          ' Stopping before Start restarts the 250 ms countdown on every change, so filtering runs
          ' only once typing pauses for that long. For example, keys at 0, 100 and 200 ms give a
          ' single filter at about 450 ms.
          searchBoxTextChangedDelayTimer.Stop()
        End If
        searchBoxTextChangedDelayTimer.Start()
      End If
      ' The counter is refreshed here too, so on the debounced path it updates once now and again
      ' after the delayed filter.
      UpdateRowsCounter()
    Catch ex As Exception
      LogException("ucDataGridView.SearchBoxTextChanged", ex)
    End Try
  End Sub

  ''' <summary>
  ''' The debounced search of the plain TextBox: empty text clears all filters, any other text
  ''' filters all columns.
  ''' </summary>
  Private Sub SearchBoxTextChangedInternal(sender As Object, e As EventArgs)
    ' The timer is stopped first so that one pause fires exactly one filter pass; it is started
    ' again only by the next text change.
    searchBoxTextChangedDelayTimer.Stop()
    Try
      ' The null-conditional makes a detached text box count as empty, which clears the filters
      ' instead of throwing.
      If String.IsNullOrEmpty(mctlSearchTextBoxControl?.Text) Then
        ClearAllFilters(Me, Nothing)
      Else
        SetFilterOnAllColumns(mctlSearchTextBoxControl.Text)
      End If
      UpdateRowsCounter()
    Catch ex As Exception
      LogException("ucDataGridView.SearchBoxTextChangedInternal", ex)
    End Try
  End Sub

  '=======================================================

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property CheckedRows As Integer
    Get
      Return mnCheckedRows
    End Get
    Set(value As Integer)
      ' Negative values are stored as 0, so the label never shows a negative count.
      mnCheckedRows = Max(0, value)
      Try
        If Not CounterLabelControl Is Nothing Then
          ' Zero, one and many use separate texts. For the plural case "N0" adds group separators
          ' for the current culture, so 1234 shows as "1,234" under en-US.
          Dim sText As String = ""
          Select Case mnCheckedRows
            Case 0 : sText = _T(SelectedZeroRowsText, Nothing)
            Case 1 : sText = _T(SelectedOneRowText, Nothing)
            Case Else : sText = _TF(SelectedManyRowsText, mnCheckedRows.ToString("N0"))
          End Select
          ' BeginInvoke posts the text change to the label's UI thread, so the setter may be
          ' called from any thread. It needs the label's handle, and any failure there is
          ' swallowed below.
          CounterLabelControl.BeginInvoke(
            Sub()
              CounterLabelControl.Text = sText
            End Sub
          )
        End If
      Catch ex As Exception
        SilentlyIgnoreException(ex)
      End Try
    End Set
  End Property

  ''' <summary>
  ''' Recounts checked rows through GetCheckedRowCount; the CheckedRows setter then updates the
  ''' label.
  ''' </summary>
  Private Sub UpdateRowsCounter()
    CheckedRows = GetCheckedRowCount()
  End Sub

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property CheckAllRowsButtonControl As System.Windows.Forms.Control
    Get
      Return mctlCheckAllRowsButtonControl
    End Get
    Set(value As System.Windows.Forms.Control)
      ' Nothing unhooks the Click handler from the current button. Assigning a new Button does not
      ' unhook the previous one, so pass Nothing first when swapping buttons.
      If value Is Nothing Then
        If Not mctlCheckAllRowsButtonControl Is Nothing Then
          RemoveHandler mctlCheckAllRowsButtonControl.Click, AddressOf CheckAllRowsButtonClicked
        End If
        mctlCheckAllRowsButtonControl = Nothing
      ElseIf TypeOf value Is Button Then
        mctlCheckAllRowsButtonControl = value
        AddHandler mctlCheckAllRowsButtonControl.Click, AddressOf CheckAllRowsButtonClicked
      Else
        ' Any control that is not a Button is rejected, so the property only ever holds Nothing or
        ' a Button.
        Throw New NotSupportedException("Only Button may be used")
      End If
    End Set
  End Property

  'V3.27.2.6
  Sub CheckAllRowsButtonClicked(sender As Object, e As EventArgs)
    CheckAll(True)
  End Sub

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property UncheckAllRowsButtonControl As System.Windows.Forms.Control
    Get
      Return mctlUncheckAllRowsButtonControl
    End Get
    Set(value As System.Windows.Forms.Control)
      If value Is Nothing Then
        If Not mctlUncheckAllRowsButtonControl Is Nothing Then
          RemoveHandler mctlUncheckAllRowsButtonControl.Click, AddressOf UncheckAllRowsButtonClicked
        End If
        mctlUncheckAllRowsButtonControl = Nothing
      ElseIf TypeOf value Is Button Then
        mctlUncheckAllRowsButtonControl = value
        AddHandler mctlUncheckAllRowsButtonControl.Click, AddressOf UncheckAllRowsButtonClicked
      Else
        Throw New NotSupportedException("Only Button may be used")
      End If
    End Set
  End Property

  'V3.27.2.6
  Sub UncheckAllRowsButtonClicked(sender As Object, e As EventArgs)
    CheckAll(False)
  End Sub

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property PartialStartTextBoxControl As System.Windows.Forms.Control
    Get
      Return mctlPartialStartTextBoxControl
    End Get
    Set(value As System.Windows.Forms.Control)
      ' The range text boxes only store a reference and hook no events; their text is read when a
      ' partial-check or skip button is clicked.
      If value Is Nothing Then
        mctlPartialStartTextBoxControl = Nothing
      ElseIf TypeOf value Is TextBox Then
        mctlPartialStartTextBoxControl = value
      Else
        Throw New NotSupportedException("Only TextBox may be used")
      End If
    End Set
  End Property

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property PartialStopTextBoxControl As System.Windows.Forms.Control
    Get
      Return mctlPartialStopTextBoxControl
    End Get
    Set(value As System.Windows.Forms.Control)
      If value Is Nothing Then
        mctlPartialStopTextBoxControl = Nothing
      ElseIf TypeOf value Is TextBox Then
        mctlPartialStopTextBoxControl = value
      Else
        Throw New NotSupportedException("Only TextBox may be used")
      End If
    End Set
  End Property

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property CheckPartialRowsButtonControl As System.Windows.Forms.Control
    Get
      Return mctlCheckPartialRowsButtonControl
    End Get
    Set(value As System.Windows.Forms.Control)
      If value Is Nothing Then
        If Not mctlCheckPartialRowsButtonControl Is Nothing Then
          RemoveHandler mctlCheckPartialRowsButtonControl.Click, AddressOf CheckPartialRowsButtonClicked
        End If
        mctlCheckPartialRowsButtonControl = Nothing
      ElseIf TypeOf value Is Button Then
        mctlCheckPartialRowsButtonControl = value
        AddHandler mctlCheckPartialRowsButtonControl.Click, AddressOf CheckPartialRowsButtonClicked
      Else
        Throw New NotSupportedException("Only Button may be used")
      End If
    End Set
  End Property

  'V3.27.2.7
  Sub CheckPartialRowsButtonClicked(sender As Object, e As EventArgs)
    ' The range inputs are read only when at least one of the two text boxes is assigned.
    If Not mctlPartialStartTextBoxControl Is Nothing OrElse Not mctlPartialStopTextBoxControl Is Nothing Then
      ' Using scopes the object returned by SetHourglass to the loop, so it is disposed as soon as
      ' the rows are updated.
      Using SetHourglass(Nothing)
        ' nRow is a 1-based position in Rows, counted before the Between test, so the first
        ' visible row is row 1 whatever its data index.
        Dim nRow As Integer = 0
        Dim nMin As Integer = MakeInt(PartialStartTextBoxControl.Text)
        Dim nMax As Integer = MakeInt(PartialStopTextBoxControl.Text)
        For Each oRow As DataGridViewRow In Rows
          Dim oCheckableRow As ICheckableRow = RowToCheckable(oRow.DataBoundItem)
          nRow += 1
          ' Rows that support notification are changed through SetCheckedWithoutEvent, so no
          ' per-row events fire. The single ItemCheckedChanged raised after the loop then covers
          ' the whole batch.
          If Not oCheckableRow Is Nothing AndAlso TypeOf oCheckableRow Is ICheckableNotifyRow Then
            CType(oRow.DataBoundItem, ICheckableNotifyRow).SetCheckedWithoutEvent(Between(nRow, nMin, nMax))
          Else
            oCheckableRow.Checked = Between(nRow, nMin, nMax)
          End If
        Next
        ' The counter and repaint come after the loop, so the label and check boxes update once
        ' rather than once per row.
        UpdateRowsCounter()
        Refresh()

        RaiseEvent ItemCheckedChanged(Me, Nothing)
      End Using
    End If
  End Sub

  'V3.27.2.6
  Private Sub ucDataGridView_scroll(sender As Object, e As EventArgs) Handles Me.Scroll
    ' With a non-system theme the whole grid is invalidated on each scroll, so themed painting is
    ' redrawn for the newly visible area.
    If Not clTheme.IsSystemTheme Then
      Invalidate()
    End If
  End Sub

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property PartialSkipRowsButtonControl As System.Windows.Forms.Control
    Get
      Return mctlPartialSkipRowsButtonControl
    End Get
    Set(value As System.Windows.Forms.Control)
      If value Is Nothing Then
        If Not mctlPartialSkipRowsButtonControl Is Nothing Then
          RemoveHandler mctlPartialSkipRowsButtonControl.Click, AddressOf PartialSkipRowsButtonClicked
        End If
        mctlPartialSkipRowsButtonControl = Nothing
      ElseIf TypeOf value Is Button Then
        mctlPartialSkipRowsButtonControl = value
        AddHandler mctlPartialSkipRowsButtonControl.Click, AddressOf PartialSkipRowsButtonClicked
      Else
        Throw New NotSupportedException("Only Button may be used")
      End If
    End Set
  End Property

  'V3.27.2.6
  Sub PartialSkipRowsButtonClicked(sender As Object, e As EventArgs)
    PartialSkipRows(True)
  End Sub

  ''' <summary>
  ''' Moves the checked range by its own length, forward or back, then reapplies it. With 100 rows
  ''' and 11..20 entered, and MinMax leaving those values unchanged, the offset is 10. Forward gives
  ''' 21..30 and back gives 1..10 before the final MinMax.
  ''' </summary>
  Private Sub PartialSkipRows(forward As Boolean)
    If Not mctlPartialStartTextBoxControl Is Nothing OrElse Not mctlPartialStopTextBoxControl Is Nothing Then
      Dim nMin As Integer = MinMax(MakeInt(PartialStartTextBoxControl.Text), 1, Rows.Count)
      Dim nMax As Integer = MinMax(MakeInt(PartialStopTextBoxControl.Text), 1, Rows.Count)
      ' Reversed input such as 20..11 is swapped first, so the offset is always computed from the
      ' lower bound to the upper one.
      If nMin > nMax Then
        Dim nTemp As Integer = nMax
        nMax = nMin
        nMin = nTemp
      End If
      Dim nOffset As Integer = nMax - nMin + 1
      If forward Then
        nMin = nMax + 1
        nMax = nMax + nOffset
      Else
        nMax = nMin - 1
        nMin = nMin - nOffset
      End If
      ' The shifted bounds go through MinMax again with 1 and Rows.Count, because moving past
      ' either end can leave the grid's row range.
      nMin = MinMax(nMin, 1, Rows.Count)
      nMax = MinMax(nMax, 1, Rows.Count)
      PartialStartTextBoxControl.Text = nMin.ToString
      PartialStopTextBoxControl.Text = nMax.ToString
      ' The new bounds are written back to the text boxes before the check pass runs, since
      ' CheckPartialRowsButtonClicked reads them from there.
      CheckPartialRowsButtonClicked(Nothing, Nothing)
    End If
  End Sub

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property PartialSkipRowsBackButtonControl As System.Windows.Forms.Control
    Get
      Return mctlPartialSkipRowsBackButtonControl
    End Get
    Set(value As System.Windows.Forms.Control)
      If value Is Nothing Then
        If Not mctlPartialSkipRowsBackButtonControl Is Nothing Then
          RemoveHandler mctlPartialSkipRowsBackButtonControl.Click, AddressOf PartialSkipRowsBackButtonClicked
        End If
        mctlPartialSkipRowsBackButtonControl = Nothing
      ElseIf TypeOf value Is Button Then
        mctlPartialSkipRowsBackButtonControl = value
        AddHandler mctlPartialSkipRowsBackButtonControl.Click, AddressOf PartialSkipRowsBackButtonClicked
      Else
        Throw New NotSupportedException("Only Button may be used")
      End If
    End Set
  End Property

  'V3.27.2.6
  Sub PartialSkipRowsBackButtonClicked(sender As Object, e As EventArgs)
    PartialSkipRows(False)
  End Sub

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Property CounterLabelControl As System.Windows.Forms.Control
    Get
      ' A plain Label takes precedence. The ucCustomFormLabel is returned only when no Label is
      ' assigned.
      Return If(Not mctlCounterLabelControl Is Nothing, mctlCounterLabelControl, mctlCounterCustomFormLabelControl)
    End Get
    Set(value As System.Windows.Forms.Control)
      ' Nothing clears both label slots. Assigning one label type leaves the other slot unchanged.
      If value Is Nothing Then
        mctlCounterLabelControl = Nothing
        mctlCounterCustomFormLabelControl = Nothing
      ElseIf TypeOf value Is Label Then
        mctlCounterLabelControl = value
      ElseIf TypeOf value Is ucCustomFormLabel Then
        mctlCounterCustomFormLabelControl = value
      Else
        Throw New NotSupportedException("Only Label may be used")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Passing Nothing for the range controls also unhooks any partial-range buttons wired earlier.
  ''' </summary>
  Sub SetCheckControls(oCheckAllRowsButton As System.Windows.Forms.Control, oUncheckAllRowsButton As System.Windows.Forms.Control, Optional oCounterLabel As System.Windows.Forms.Control = Nothing)
    SetCheckControls(oCheckAllRowsButton, oUncheckAllRowsButton, Nothing, Nothing, Nothing, Nothing, Nothing, oCounterLabel)
  End Sub

  ''' <summary>
  ''' Each control goes through its property setter, so type checks and Click wiring apply just as
  ''' if the properties were set one by one.
  ''' </summary>
  Sub SetCheckControls(oCheckAllRowsButton As System.Windows.Forms.Control, oUncheckAllRowsButton As System.Windows.Forms.Control, oPartialStartTextBox As System.Windows.Forms.Control, oPartialStopTextBox As System.Windows.Forms.Control, oCheckPartialRowsButton As System.Windows.Forms.Control, oPartialSkipRowsButton As System.Windows.Forms.Control, oPartialSkipRowsBackButton As System.Windows.Forms.Control, oCounterLabel As System.Windows.Forms.Control)
    CheckAllRowsButtonControl = oCheckAllRowsButton
    UncheckAllRowsButtonControl = oUncheckAllRowsButton
    PartialStartTextBoxControl = oPartialStartTextBox
    PartialStopTextBoxControl = oPartialStopTextBox
    CheckPartialRowsButtonControl = oCheckPartialRowsButton
    PartialSkipRowsButtonControl = oPartialSkipRowsButton
    PartialSkipRowsBackButtonControl = oPartialSkipRowsBackButton
    CounterLabelControl = oCounterLabel
  End Sub

#Disable Warning BC42105 ' Funktion ohne Rückgabewert legt Wert eines Funktionsnamens fest.
#Disable Warning BC42353 ' Funktion "DataSource" kann nicht inline bearbeitet werden, da in der Funktion auf einen Namen oder ein Objekt aufgelöst wird.
  ''' <summary>
  ''' The shadowing property exists to carry a DefaultValue attribute for the designer. Value 1 is
  ''' FullRowSelect, so the designer serializes the setting only when it differs from that. Runtime
  ''' behaviour is still that of the base property.
  ''' </summary>
  <DefaultValue(1)> Overloads Property SelectionMode As DataGridViewSelectionMode
    Get
      Return MyBase.SelectionMode
    End Get
    Set(value As DataGridViewSelectionMode)
      MyBase.SelectionMode = value
    End Set
  End Property
#Enable Warning BC42353 ' Funktion "DataSource" kann nicht inline bearbeitet werden, da in der Funktion auf einen Namen oder ein Objekt aufgelöst wird.
#Enable Warning BC42105 ' Funktion ohne Rückgabewert legt Wert eines Funktionsnamens fest.


  ''' <summary>
  ''' Value 4 is EditProgrammatically, the same mode the setter treats specially.
  ''' </summary>
  <DefaultValue(4)> Overloads Property EditMode As DataGridViewEditMode
    Get
      Return MyBase.EditMode
    End Get
    Set(value As DataGridViewEditMode)
      MyBase.EditMode = value
      ' In EditProgrammatically mode every column is made writable, so code can edit cells while
      ' the user cannot start edits. A column that refuses the change is skipped and the rest are
      ' still processed.
      If value = DataGridViewEditMode.EditProgrammatically Then
        For Each oColumn As DataGridViewColumn In Columns
          Try
            oColumn.ReadOnly = False
          Catch ex As Exception
            SilentlyIgnoreException(ex)
          End Try
        Next
      End If
    End Set
  End Property

  ''' <summary>
  ''' Sets the base edit mode without resetting column ReadOnly flags, for internal switches that
  ''' must keep per-column settings.
  ''' </summary>
  Friend Property InternalEditMode As DataGridViewEditMode
    Get
      Return MyBase.EditMode
    End Get
    Set(value As DataGridViewEditMode)
      MyBase.EditMode = value
    End Set
  End Property

  <DefaultValue(False)> Overloads Property MultiSelect As Boolean
    Get
      Return MyBase.MultiSelect
    End Get
    Set(value As Boolean)
      MyBase.MultiSelect = value
    End Set
  End Property

  <DefaultValue(False)> Overloads Property AllowUserToAddRows As Boolean
    Get
      Return MyBase.AllowUserToAddRows
    End Get
    Set(value As Boolean)
      MyBase.AllowUserToAddRows = value
    End Set
  End Property

  <DefaultValue(False)> Overloads Property AllowUserToDeleteRows As Boolean
    Get
      Return MyBase.AllowUserToDeleteRows
    End Get
    Set(value As Boolean)
      MyBase.AllowUserToDeleteRows = value
    End Set
  End Property

  ''' <summary>
  ''' The pending flag is set only when RealDataSource is bound, so the repaint on completion
  ''' happens only for real bindings.
  ''' </summary>
  Private Sub DataGridView_DataBindingStart(sender As Object, e As EventArgs)
    If Not RealDataSource Is Nothing Then
      mbDataBindingPending = True
    End If
  End Sub

  Private Sub DataGridView_DataBindingComplete(sender As Object, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)

    ' The flag is cleared before Invalidate, so repeated completion events after one binding start
    ' repaint only once.
    If mbDataBindingPending Then
      mbDataBindingPending = False
      Invalidate()
    End If


    Dim nRows As Integer = -1
    ' An IBindingListView reports its own count. Otherwise the grid's RowCount is used, minus one
    ' for the new-row placeholder when AllowUserToAddRows is on.
    If TypeOf RealDataSource Is IBindingListView Then
      nRows = CType(RealDataSource, IBindingListView).Count
    Else
      nRows = RowCount
      If AllowUserToAddRows Then nRows -= 1
    End If
    ' For clExtendedDataTableBindingSource the last grid row is checked, and one row is subtracted
    ' when it is a summary row, so the header shows data rows only.
    If TypeOf RealDataSource Is clExtendedDataTableBindingSource AndAlso Rows.Count > 0 Then
      Dim oEdtRow As DataGridViewRow = Rows(Math.Max(0, Rows.Count - 1))
      If IsSummaryRow(oEdtRow) Then
        nRows -= 1
      End If
    End If
    ' The top-left header cell shows the count, and the tooltip texts below reuse this cell's
    ' value.
    CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value = nRows.ToString


    Dim strAllText As String
    strAllText = ""

    DataSource.GetType()


    If Not DataSource Is Nothing AndAlso TypeOf DataSource Is DataTable Then
      Dim BindingTable As DataTable = DataSource
      Dim Numberrows As Integer = BindingTable.Rows.Count
    ElseIf Not DataSource Is Nothing AndAlso TypeOf DataSource Is IBindingListView Then
      ' BindingListViewCount only ever grows, keeping the largest Count seen across bindings.
      If CType(DataSource, IBindingListView).Count > BindingListViewCount Then
        BindingListViewCount = CType(DataSource, IBindingListView).Count
      End If
      Dim numberrows As Integer = BindingListViewCount
    End If


    Dim strValues As String = String.Empty
    If Not String.IsNullOrEmpty(Filter) Then
      ' The pattern captures the text between the percent signs of a LIKE '%...%' clause. For
      ' example, "Name LIKE '%abc%'" yields "abc", which marks the filter as coming from the
      ' search box.
      Dim strPattern As String = "like\s+'%([^%]+)%'"
      Dim oMatch As Match = Regex.Match(Filter, strPattern)
      If oMatch.Success Then
        strValues = "Searchbox Filter:" & oMatch.Groups(1).Value
        bSearchboxFilter = True
      Else
        bSearchboxFilter = False
      End If
    End If

    If Not String.IsNullOrEmpty(Filter) Then
      ' Any non-empty filter switches the count colour to the selection colour. It returns to
      ' black only on the branches that find no named column and no search text.
      oNumberRowsColor = PrimaryColor.GetTextSelectionColor()
      Dim fullnamesList As List(Of String) = ExtractColumns(Filter, bSearchboxFilter)
      Dim matchedValue As String = String.Empty
      Dim fullnames As String = ""
      Dim fullnameSearchbox As String = ""
      Dim nCount As Integer = 0
      For Each fullname As String In fullnamesList
        fullname = fullnamesList(nCount)
        ' A leading "FID" is stripped before lookup, so "FIDxx_Name" is looked up as "xx_Name".
        If fullname.StartsWith("FID") Then
          fullname = fullname.Substring(3)
        End If
        ' Names starting with two letters and an underscore are resolved through FieldMap to a
        ' friendly name, falling back to the column header.
        Dim strToMatch As String = "^[A-Za-z]{2}_"


        If Me.Columns.Contains(fullname) Then
          If Not Regex.IsMatch(fullname, strToMatch) Then
            matchedValue = Columns(fullname).HeaderText
          Else
            matchedValue = Coalesce(FieldMap.FieldbyRealName(fullname)?.FriendlyName, Columns(fullname)?.HeaderText)
          End If
        Else
          If Regex.IsMatch(fullname, strToMatch) Then
            matchedValue = Coalesce(FieldMap.FieldbyRealName(fullname)?.FriendlyName, Columns(fullname)?.HeaderText)
          Else
            ' A name that is not an exact column is kept when any column name contains it. Matches
            ' join into fullnameSearchbox with " & ", each name only once.
            Dim arrColumns(Me.Columns.Count - 1) As String
            For i As Integer = 0 To Me.Columns.Count - 1

              arrColumns(i) = Columns(i).Name
            Next
            For Each strColum As String In arrColumns
              If strColum.Contains(fullname) AndAlso Not fullnameSearchbox.Contains(fullname) Then
                If fullnameSearchbox = "" Then
                  fullnameSearchbox = fullname
                Else
                  fullnameSearchbox &= " & " & fullname
                End If
              End If
            Next
          End If
        End If


        ' Friendly names are appended once each, using a substring check on the text built so far.
        ' The search-box names replace the list only when the list does not already contain them.
        If Not String.IsNullOrEmpty(matchedValue) AndAlso Not fullnames.Contains(matchedValue) Then
          If fullnames = "" Then
            fullnames = matchedValue
          Else
            fullnames &= " & " & matchedValue
          End If
        ElseIf Not String.IsNullOrEmpty(fullnameSearchbox) Then
          If Not fullnames.Contains(fullnameSearchbox) Then
            fullnames = fullnameSearchbox
          End If
        End If
        nCount = nCount + 1
      Next


      ' Three cases follow: named filter columns, search text alone, or neither. Singular or
      ' plural German wording is chosen by whether nRows is exactly 1.
      If Not String.IsNullOrEmpty(fullnames) Then
        bFilter = True
        If nRows = 1 Then
          strAllText = $"Es wird {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensatz angezeigt" & vbNewLine & "Aktive(r) Filter: " & fullnames & vbNewLine & strValues
        Else
          strAllText = $"Es werden {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensätze angezeigt" & vbNewLine & "Aktive(r) Filter: " & fullnames & vbNewLine & strValues
        End If

      Else
        If Not String.IsNullOrEmpty(strValues) Then
          bFilter = True
          If nRows = 1 Then
            strAllText = $"Es wird {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensatz angezeigt" & vbNewLine & "Keine aktiven Filter" & vbNewLine & strValues
          Else
            strAllText = $"Es werden {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensätze angezeigt" & vbNewLine & "Keine aktiven Filter" & vbNewLine & strValues

          End If

        Else
          bFilter = False
          oNumberRowsColor = Color.Black
          If nRows = 1 Then
            strAllText = $"Es wird {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensatz angezeigt" & vbNewLine & "Keine aktiven Filter" & vbNewLine & strValues
          Else
            strAllText = $"Es werden {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensätze angezeigt" & vbNewLine & "Keine aktiven Filter" & vbNewLine & strValues
          End If
        End If
      End If
    Else
      bFilter = False
      oNumberRowsColor = Color.Black
      If nRows = 1 Then
        strAllText = $"Es wird {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensatz angezeigt" & vbNewLine & "Keine aktiven Filter" & vbNewLine & strValues
      Else
        strAllText = $"Es werden {CType(MyBase.TopLeftHeaderCell, DataGridViewHeaderCell).Value} Datensätze angezeigt" & vbNewLine & "Keine aktiven Filter" & vbNewLine & strValues
      End If
    End If


    ' SetToolTip is tried directly first. On InvalidOperationException it is retried on the
    ' picture box's UI thread, but only if the picture box already has a handle, since Invoke
    ' needs one.
    Try
      toolTip.SetToolTip(pictureBoxFilter, strAllText)
    Catch ex As InvalidOperationException
      If pictureBoxFilter.IsHandleCreated Then
        pictureBoxFilter.Invoke(Sub() toolTip.SetToolTip(pictureBoxFilter, strAllText))
      End If

    End Try

  End Sub

  ' Zeichenkette wird nach den Namen der Spalten durchsucht
  Public Function ExtractColumns(strText As String, bSearchboxFilter As Boolean) As List(Of String)
    Dim columnNames As New List(Of String)()

    ' Captures the bracketed column name of each [Name] = '...' comparison. For example, "[A] =
    ' 'x'" yields "A".
    Dim pattern As Regex = New Regex("\[([^\]]+)\]\s*=\s*'.*?'")
    Dim indexOfAND As Integer = strText.IndexOf("AND")
    Dim indexOfOR As Integer = strText.IndexOf("OR")

    If Not String.IsNullOrEmpty(strText) Then
      ' Without "OR", every comparison's column is returned in order, and duplicates are kept.
      If indexOfOR = -1 Then
        Dim matches As MatchCollection = pattern.Matches(strText)
        For Each match As Match In matches
          columnNames.Add(match.Groups(1).Value)
        Next
      ElseIf indexOfOR <> -1 Then

        Dim matches As MatchCollection = pattern.Matches(strText)
        For Each match As Match In matches
          columnNames.Add(match.Groups(1).Value)
        Next

        ' With "OR", only names that appear more than once are kept, each listed once. For
        ' example, "[A]='x' OR [A]='y' OR [B]='z'" gives A.
        Dim SameListentries As New List(Of String)()
        For Each Column As String In columnNames
          Dim count As Integer = 0

          For Each Column2 As String In columnNames
            If Column2 = Column Then
              count += 1
            End If
          Next

          If count > 1 Then
            If Not SameListentries.Contains(Column) Then
              SameListentries.Add(Column)
            End If
          End If
        Next
        columnNames = SameListentries

        ' When "AND" comes after the first "OR", the comparisons after that AND are appended as
        ' well. For example, "[A]='x' OR [A]='y' AND [B]='z'" gives A then B.
        If (indexOfAND <> -1 AndAlso indexOfAND > indexOfOR) Then
          'end with "And" Filter
          strText = strText.Substring(indexOfAND + 3)
          matches = pattern.Matches(strText)
          For Each match As Match In matches
            columnNames.Add(match.Groups(1).Value)
          Next
        ElseIf indexOfAND <> -1 Then
          ' When "AND" comes before "OR", the comparisons before the AND and all those after it
          ' are appended to the repeated names. So a name can appear twice in the result.
          If indexOfOR = -1 OrElse indexOfAND < indexOfOR Then
            'contains middle "AND" filter

            Dim firstPart As String = strText.Substring(0, indexOfAND)
            matches = pattern.Matches(firstPart)
            For Each match As Match In matches
              columnNames.Add(match.Groups(1).Value)
            Next

            If strText.Length > indexOfAND + 3 Then
              strText = strText.Substring(indexOfAND + 3)
              matches = pattern.Matches(strText)
              For Each match As Match In matches
                columnNames.Add(match.Groups(1).Value)
              Next
            End If
          End If
        End If
      End If
    End If

    Return columnNames
  End Function

End Class
