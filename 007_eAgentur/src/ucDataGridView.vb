' Extends the WinForms DataGridView into a read-only, full-row-select grid that wires its own
' layout events so every auto-filter column header cell drops its open drop-down whenever headers
' move or resize. A search box, either a plain TextBox or a ucTextBoxWithClearAndTimout, is
' attached through SearchTextBoxControl, and its TextChanged feeds SearchBoxTextChanged. A bound
' list's item changes update the row counter and raise ItemCheckedChanged, and filter changes on
' the source are passed on as FilterChanged. Summary rows of a clExtendedDataTable are painted
' bold. Data errors are logged and marked on the cell instead of raising the framework dialog.
Imports System.Drawing.Font
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports System.Text.Json.Nodes

<System.ComponentModel.Designer("System.Windows.Forms.Design.ControlDesigner, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
Partial Public Class ucDataGridView
    Inherits DataGridView
    Implements ISupportInitialize


    Public Const CHECKED_COLUMN As String = "Checked"
    Public Initialized As Boolean = False

#Region " Multi Selection of Cells using Shift Keys "
    Private defaultAlternatingRowsDefaultCellStyle As DataGridViewCellStyle
    Private toolTip As New ToolTip
    Private WithEvents pictureBoxFilter As New ucMimevelPictureBox
    Private bHeaderWordWrap As Boolean = False
    Private bFilter As Boolean = False
#End Region

    ''' <summary>
    ''' Raised from DataSource_ListChanged with the changed item cast to ICheckableRow, so handlers
    ''' get Nothing when the item does not implement it.
    ''' </summary>
    Public Shadows Event ItemCheckedChanged As ItemCheckedChangedEventHandler
    Public Event AddIndividualColumns As AddIndividualColumnsEventHandler
    Public Event FilterChanged As FilterChangedEventHandler
    Public Event DesignColumns As DesignColumnsEventHandler
    Public Event CellOnClick As CellOnClickEventHandler
    Public Event AfterDataSourceSet As AfterDataSourceSetEventHandler
    ''' <summary>Raised after SelectionChanged with the first selected row, when there is one.</summary>
    Public Event NodeSelectionChanged As NodeSelectionChangedEventHandler
    ''' <summary>
    ''' List of Fields that change the search
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    <System.ComponentModel.DefaultValue(CType(Nothing, String))>
    Public Property SearchedFields As String = Nothing

    ''' <summary>
    '''   columns in the ColumnManagement
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ColumnConfiguration As XElement
    <System.ComponentModel.DefaultValue(CType(Nothing, String))>
    Public Property ColumnConfig As String = Nothing
    <System.ComponentModel.DefaultValue(CType(Nothing, String))>
    Public Property ColumnsName As String = Nothing

    ''' <summary>
    ''' Only one of these two typed fields is filled per assignment, chosen by the runtime type of
    ''' the value; the getter returns the TextBox field first when it is set.
    ''' </summary>
    Private mctlSearchTextBoxControl As TextBox = Nothing
    Private mctlSearchUcTextBoxWithClearAndTimeoutControl As ucTextBoxWithClearAndTimout = Nothing

    ''' <summary>
    ''' Assigning Nothing unhooks SearchBoxTextChanged from both stored boxes and clears them, so it
    ''' is the way to detach a search box. Any control other than the two supported types throws
    ''' NotSupportedException.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SearchTextBoxControl As Control
        Get
            If mctlSearchTextBoxControl IsNot Nothing Then
                Return mctlSearchTextBoxControl
            Else
                Return mctlSearchUcTextBoxWithClearAndTimeoutControl
            End If
        End Get
        Set(value As Control)
            If value Is Nothing Then
                If mctlSearchTextBoxControl IsNot Nothing Then
                    RemoveHandler mctlSearchTextBoxControl.TextChanged, AddressOf SearchBoxTextChanged
                End If
                If mctlSearchUcTextBoxWithClearAndTimeoutControl IsNot Nothing Then
                    RemoveHandler mctlSearchUcTextBoxWithClearAndTimeoutControl.TextChanged, AddressOf SearchBoxTextChanged
                End If
                mctlSearchTextBoxControl = Nothing
                mctlSearchUcTextBoxWithClearAndTimeoutControl = Nothing
            ElseIf TypeOf value Is TextBox Then
                mctlSearchTextBoxControl = CType(value, TextBox)
                AddHandler mctlSearchTextBoxControl.TextChanged, AddressOf SearchBoxTextChanged
            ElseIf TypeOf value Is ucTextBoxWithClearAndTimout Then
                mctlSearchUcTextBoxWithClearAndTimeoutControl = CType(value, ucTextBoxWithClearAndTimout)
                AddHandler mctlSearchUcTextBoxWithClearAndTimeoutControl.TextChanged, AddressOf SearchBoxTextChanged
            Else
                Throw New NotSupportedException("Only TextBox or ucTextBoxWithClearAndTimout may be used")
            End If
        End Set
    End Property
    Private searchBoxTextChangedDelayTimer As Timer = Nothing
    <DefaultValue("Aktuell sind keine Datensätze markiert")>
    Public Property SelectedZeroRowsText As String = "Aktuell sind keine Datensätze markiert"
    <DefaultValue("Aktuell ist ein Datensatz markiert")>
    Public Property SelectedOneRowText As String = "Aktuell ist ein Datensatz markiert"
    ''' <summary>
    ''' The text carries a {0} composite-format placeholder for the row count, so a replacement text
    ''' has to keep it.
    ''' </summary>
    <DefaultValue("Aktuell sind {0} Datensätze markiert")>
    Public Property SelectedManyRowsText As String = "Aktuell sind {0} Datensätze markiert"

    Private mnCheckedRows As Integer

    Private mctlCheckAllRowsButtonControl As MimevelControlsButton = Nothing
    Private mctlUncheckAllRowsButtonControl As MimevelControlsButton = Nothing

    Private mctlPartialStartTextBoxControl As TextBox = Nothing
    Private mctlPartialStopTextBoxControl As TextBox = Nothing
    Private mctlCheckPartialRowsButtonControl As MimevelControlsButton = Nothing
    Private mctlPartialSkipRowsButtonControl As MimevelControlsButton = Nothing
    Private mctlPartialSkipRowsBackButtonControl As MimevelControlsButton = Nothing
    Private mctlCounterLabelControl As Label = Nothing
    Private mctlCounterCustomFormLabelControl As ucCustomFormLabel = Nothing
    Private mbDataBindingPending As Boolean = False
    Private BindingListViewCount As Integer = 0

    Private bSearchboxFilter As Boolean = False
    ''' <summary>
    ''' Custom .NET numeric format with group separators, at least one integer digit and up to six
    ''' optional decimals, e.g. 1234.5 becomes "1,234.5" and 0.1234567 becomes "0.123457" under a
    ''' culture with comma grouping.
    ''' </summary>
    <DefaultValue("#,##0.######")>
    Public Property DefaultNumberFormat As String = "#,##0.######"
    Private mbAutoGenerateColumns As Boolean = True

    Private oNumberRowsColor As Color = Color.Black

    Friend WithEvents gridViewCellContextMenuStrip As ContextMenuStrip
    Friend WithEvents cellContextMenu_ShowOnlyEquals As ToolStripMenuItem
    Friend WithEvents cellContextMenu_ShowOnlyDifferent As ToolStripMenuItem
    Friend WithEvents cellContextMenu_StartsWith As ToolStripMenuItem
    Friend WithEvents cellContextMenu_EndsWith As ToolStripMenuItem
    Friend WithEvents cellContextMenu_CustomFilter As ToolStripMenuItem
    Private cellContextMenuStrip As ContextMenuStrip
    Friend WithEvents cellContextMenu_Contains As ToolStripMenuItem
    Friend WithEvents cellContextMenu_Split As ToolStripSeparator
    Friend WithEvents cellContextMenu_Copy As ToolStripMenuItem
    Friend WithEvents cellContextMenu_Search As ToolStripMenuItem
    Private contextMenuAtColumn As ucAutoFilterColumnHeaderCell

    ''' <summary>
    ''' Maps each field-map entry to the grid column that shows it.
    ''' </summary>
    Public moColumns As Dictionary(Of mdFieldmap.FieldMap.Entry, DataGridViewColumn) = New Dictionary(Of mdFieldmap.FieldMap.Entry, DataGridViewColumn)
    Public AutoFilter As Boolean = True
    Private mLargeBoldFont As Font
    Private mrcRecordcountBackgroundPosition As Rectangle
    Private mbSelectionChangedPending As Boolean = True
    Private _insideFilterChange As Boolean
    Private components As IContainer
    Private currentSearchFilterString As String = Nothing
    ''' <summary>
    ''' Nullable so the absence of a recorded mouse-down position can be told apart from a real
    ''' point.
    ''' </summary>
    Private lastMouseDownLocation As Point? = Nothing
    Private scrollYStart As Integer
    Private callMouseDownOnMouseUp As Boolean = False
    Private mouseDownMouseEventArgs As MouseEventArgs = Nothing
    Private preventMouseMoveBaseClassCalls As Boolean = False
    Public RowStyler As RowStylerDelegate

    Public Sub New()
        MyBase.New()

        MyBase.DoubleBuffered = True
        Me.DoubleBuffered = True

        ' The row template is set before InitializeComponent so rows created from then on are
        ' ucDataGridViewRow, whose cached IsSummaryRow flag IsSummaryRow reads first.
        Me.RowTemplate = New ucDataGridViewRow()

        InitializeComponent()

        Me.DoubleBuffered = True

        ' Users can neither add nor delete rows, cells change only from code, and one whole row is
        ' selected at a time.
        Me.AllowUserToAddRows = False
        Me.AllowUserToDeleteRows = False

        Me.EditMode = DataGridViewEditMode.EditProgrammatically
        Me.MultiSelect = False
        Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' The alternating style is held in a field as well as assigned to the grid.
        defaultAlternatingRowsDefaultCellStyle = New DataGridViewCellStyle()
        defaultAlternatingRowsDefaultCellStyle.BackColor = SystemColors.ControlLight
        Me.AlternatingRowsDefaultCellStyle = defaultAlternatingRowsDefaultCellStyle


        Me.InitTopLeftContextMenu()

        ' BindingContextChanged is treated as the start of a binding, paired with
        ' DataBindingComplete as its end.
        AddHandler BindingContextChanged, AddressOf DataGridView_DataBindingStart
        AddHandler DataBindingComplete, AddressOf DataGridView_DataBindingComplete

        ' AutoSize stays off while AddExport fills the strip and is switched back on afterwards,
        ' so the strip lays itself out once with all its items.
        Me.ContextMenuStrip = New ContextMenuStrip()
        Me.ContextMenuStrip.AutoSize = False
        AddExport(Me.ContextMenuStrip)
        AddExport(gridViewCellContextMenuStrip)

        Me.ContextMenuStrip.AutoSize = True
        Me.HandleDataGridViewEvents()

        ' Only a non-system theme restyles the grid; the system theme keeps the framework
        ' defaults.
        If Not clTheme.IsSystemTheme Then
            clTheme.Current.StyleDataGridView(Me)
        End If

    End Sub

    ''' <summary>
    ''' Empty, as is EndInit: they exist so designer code calling ISupportInitialize on the grid
    ''' compiles and runs.
    ''' </summary>
    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit

    End Sub

    ''' <summary>
    ''' Runs after the handle exists because CreateGraphics needs one. "Wjg" spans ascender and
    ''' descender, so its measured height covers the tallest line of text: a height of 16 gives 16 *
    ''' 1.25 + 2.5 = 22.5, which CInt rounds to the even value 22.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Using graphics = Me.CreateGraphics()
            Me.ColumnHeadersHeight = CInt(graphics.MeasureString("Wjg", Me.RowHeadersDefaultCellStyle.Font).Height * 1.25 + 2.5)
        End Using
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit

    End Sub

    ''' <summary>
    ''' Hidden from designer serialization so the ucDataGridViewRow template set in the constructor
    ''' is not written into the form's generated code.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Overloads Property RowTemplate As DataGridViewRow
        Get
            Return MyBase.RowTemplate
        End Get
        Set(value As DataGridViewRow)
            MyBase.RowTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the header word-wrap flag.
    ''' </summary>
    Property ColumnHeaderTextStyle() As Boolean
        Get
            Return bHeaderWordWrap
        End Get
        Set(value As Boolean)
            bHeaderWordWrap = value
        End Set
    End Property

#Region " Datagridview and Scrollbars "
    ''' <summary>
    ''' VerticalScrollBar is protected in DataGridView; this passes its visibility to other code in
    ''' the assembly.
    ''' </summary>
    Friend Function VerticalScrollbarVisible() As Boolean
        Return Me.VerticalScrollBar.Visible
    End Function
    Private Sub Me_DataSourceChanged(sender As Object, e As System.EventArgs)
    End Sub

#End Region

#Region " DataGridView Events "

    ''' <summary>
    ''' the handle the DataGridView events
    ''' </summary>
    Private Sub HandleDataGridViewEvents()

        ' Each of these events can shift or resize the column headers, and an open filter
        ' drop-down would then sit at a stale position, so all of them lead to
        ' ResetDropDownOnAllColumnHeaders.
        AddHandler Scroll, AddressOf Me.DataGridView_Scroll
        AddHandler MyBase.ColumnDisplayIndexChanged, AddressOf Me.DataGridView_ColumnDisplayIndexChanged
        AddHandler MyBase.ColumnWidthChanged, AddressOf Me.DataGridView_ColumnWidthChanged
        AddHandler MyBase.ColumnHeadersHeightChanged, AddressOf Me.DataGridView_ColumnHeadersHeightChanged
        AddHandler MyBase.RowHeadersWidthChanged, AddressOf Me.drw
        AddHandler MyBase.SizeChanged, AddressOf Me.DataGridView_SizeChanged
        AddHandler MyBase.DataBindingComplete, AddressOf Me.DataGridView_DataBindingComplete
        AddHandler MyBase.DataSourceChanged, AddressOf Me.Me_DataSourceChanged
        AddHandler MyBase.ColumnSortModeChanged, AddressOf Me.DataGridView_ColumnSortModeChanged

    End Sub

    ''' <summary>
    ''' Columns whose header cell is not a ucAutoFilterColumnHeaderCell are skipped, so mixed grids
    ''' are fine.
    ''' </summary>
    Private Sub ForAllAutoFilterColumnHeaderCells(fn As Action(Of ucAutoFilterColumnHeaderCell))
        For Each oCol As DataGridViewColumn In Columns
            Dim oAutoFilterCol As ucAutoFilterColumnHeaderCell = TryCast(oCol.HeaderCell, ucAutoFilterColumnHeaderCell)
            If oAutoFilterCol IsNot Nothing Then
                fn(oAutoFilterCol)
            End If
        Next oCol
    End Sub

    ''' <summary>
    ''' While this counter is above zero, header drop-downs are left alone, which lets batches of
    ''' column changes avoid one reset per change.
    ''' </summary>
    Private mNumColumnsUpdatingLocks As Integer = 0
    Private Sub ResetDropDownOnAllColumnHeaders()
        If mNumColumnsUpdatingLocks > 0 Then
            Return
        End If
        ForAllAutoFilterColumnHeaderCells(Sub(oCol) oCol.ResetDropDown())
    End Sub

    Private Sub drw(sender As Object, e As EventArgs)
        ResetDropDownOnAllColumnHeaders()
    End Sub

    ''' <summary>
    ''' A new filter on the grid's binding source is passed on to the grid's own FilterChanged.
    ''' </summary>
    Private Sub BindingSourceOnFilterChanged()
        ' Handlers receive Nothing when the grid's data source does not implement
        ' IBindingListView.
        RaiseEvent FilterChanged(TryCast(MyBase.DataSource, IBindingListView))
    End Sub

    ''' <summary>
    ''' A checkable row of a bound clBindingListView changed: the counter follows and
    ''' ItemCheckedChanged is raised for it.
    ''' </summary>
    Private Sub DataSource_ListChanged(sender As Object, e As ListChangedEventArgs)
        ' Only an ItemChanged with a valid index is handled; additions, deletions, resets and a
        ' NewIndex of -1 are ignored. The sender must be an IList, as it is indexed with NewIndex
        ' below.
        If e.ListChangedType <> ListChangedType.ItemChanged OrElse e.NewIndex < 0 Then Return
        UpdateRowsCounter()
        RaiseEvent ItemCheckedChanged(Me, TryCast(DirectCast(sender, IList)(e.NewIndex), ICheckableRow))
    End Sub

    Private Sub DataGridView_Scroll(sender As Object, e As ScrollEventArgs)
        ' Only horizontal scrolling moves the column headers; vertical scrolling leaves them in
        ' place.
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            ResetDropDownOnAllColumnHeaders()
        End If
        ' With a custom theme the whole grid is repainted on every scroll step.
        If Not clTheme.IsSystemTheme Then
            Me.Invalidate()
        End If
    End Sub

    Private Sub DataGridView_ColumnDisplayIndexChanged(sender As Object, e As DataGridViewColumnEventArgs)
        ResetDropDownOnAllColumnHeaders()
    End Sub

    Private Sub DataGridView_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs)
        ResetDropDownOnAllColumnHeaders()
    End Sub

    Private Sub DataGridView_ColumnHeadersHeightChanged(sender As Object, e As EventArgs)
        ResetDropDownOnAllColumnHeaders()
    End Sub

    Private Sub DataGridView_SizeChanged(sender As Object, e As EventArgs)
        ResetDropDownOnAllColumnHeaders()
    End Sub


    ''' <summary>
    ''' Fires whenever a column's SortMode changes, so any column set to Automatic throws at once;
    ''' columns here have to use NotSortable or Programmatic.
    ''' </summary>
    Protected Sub DataGridView_ColumnSortModeChanged(sender As Object, e As DataGridViewColumnEventArgs)
        If e.Column.SortMode = DataGridViewColumnSortMode.Automatic Then
            Throw New InvalidOperationException("A SortMode value of Automatic is incompatible with the DataGridViewAutoFilterColumnHeaderCell type. Use the AutomaticSortingEnabled property instead.")
        End If
    End Sub
#End Region



#Region " Controls Properties "

    Private lastCustomFilter As String = String.Empty

#End Region

#Region " Summary Row "

    ''' <summary>
    ''' Built once, on the first summary cell painted, from the grid font at that moment.
    ''' </summary>
    Private moSummaryRowStyle As DataGridViewCellStyle = Nothing

    ''' <summary>
    ''' The summary row of a clExtendedDataTable behind the grid row, or Nothing.
    ''' </summary>
    Friend Shared Function GetSummaryRowFromRow(ByVal oRow As DataGridViewRow) As clExtendedDataTable.clSummaryDataRow
        Dim oView = TryCast(oRow.DataBoundItem, DataRowView)
        Return If(oView Is Nothing, Nothing, TryCast(oView.Row, clExtendedDataTable.clSummaryDataRow))
    End Function

    ''' <summary>
    ''' The flag cached on a ucDataGridViewRow wins when it has a value. Otherwise a shared row
    ''' (Index -1) counts as not a summary row, and an unshared one is checked through its bound
    ''' DataRowView.
    ''' </summary>
    Friend Shared Function IsSummaryRow(ByVal oRow As DataGridViewRow) As Boolean
        Dim oGridRow = TryCast(oRow, ucDataGridViewRow)
        If oGridRow IsNot Nothing AndAlso oGridRow.IsSummaryRow.HasValue Then Return oGridRow.IsSummaryRow.Value
        Return oRow.Index >= 0 AndAlso GetSummaryRowFromRow(oRow) IsNot Nothing
    End Function

    ''' <summary>
    ''' Summary rows are drawn in bold.
    ''' </summary>
    Private Sub Me_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles Me.CellPainting
        ' Header cells have a RowIndex of -1 and are skipped, as are rows past the end or rows
        ' that are not summary rows.
        If e.RowIndex < 0 OrElse e.RowIndex >= Rows.Count OrElse Not IsSummaryRow(Rows(e.RowIndex)) Then Exit Sub
        If moSummaryRowStyle Is Nothing Then moSummaryRowStyle = New DataGridViewCellStyle With {.Font = New Font(Font, FontStyle.Bold)}
        ' ApplyStyle copies only the properties set on the summary style, so only the font changes
        ' and colors and alignment stay as they were.
        e.CellStyle.ApplyStyle(moSummaryRowStyle)
    End Sub

    ''' <summary>
    ''' A value the grid can't show or take is logged and marked at its cell instead of the
    ''' framework's message box.
    ''' </summary>
    Private Sub Me_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Me.DataError
        ' Turning ThrowException off keeps the framework from showing its own error dialog for
        ' this error.
        e.ThrowException = False
        LogException("ucDataGridView.DataError", e.Exception)
        ' The row and column are range-checked first because errors can be reported for indexes
        ' outside the current rows, such as header cells.
        If e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count AndAlso e.ColumnIndex >= 0 Then Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = e.Exception.Message
    End Sub

#End Region

End Class
