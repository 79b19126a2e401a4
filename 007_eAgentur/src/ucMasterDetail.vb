' Hosts a multi-row master/detail view: the rows of a table appear as a combo box, a data grid, a
' grid-based list or a WPF list, and the selected row's fields appear in the embedded custom form
' ctrCustomForm. InternalInitUI builds the controls for the current Mode and returns a wrapper
' that adapts the list control's selection and double-click events to the base class.
' LayoutChildren then positions everything, but only after mbInitUiComplete is set. Fill loads the
' custom form on its first call and then delegates to the base class, which calls back into
' BuildStaticFilter to add where clauses, the active-value clause, the query limit, parent-row
' join conditions and filter-option conditions. DisplayRow copies the chosen row into the shared
' DataBlock and fills the custom form from it. The two filter checkboxes requery the rows, add
' back rows prepared for adding, and restore the selection.
#Region "Using directives"
Imports System.ComponentModel
#End Region

Partial Public Class ucMasterDetail
    Inherits ucMultiRowControl
    Implements ICustomFormControl


#Region "Konstanten"
    ''' <summary>
    ''' Design-time pixel heights and margins. The Shared fields below hold their auto-scaled
    ''' counterparts, computed once when the class's shared fields are initialized.
    ''' </summary>
    Private Const cnComboboxHeightUnscaled As Integer = 49
    Private Const cnFilterBoxHeightUnscaled As Integer = 48
    Private Const cnFilterBoxControlMarginUnscaled As Integer = 19
    ''' <summary>
    ''' Scaled combobox height, used for vertical offsets in combo mode, e.g. the custom form starts
    ''' at this height minus 1.
    ''' </summary>
    Private Shared nComboboxHeightScaled As Integer = GetAutoScaledY(cnComboboxHeightUnscaled)
    Private Shared nFilterBoxHeightScaled As Integer = GetAutoScaledY(cnFilterBoxHeightUnscaled)
    Private Shared nFilterBoxControlMarginScaled As Integer = GetAutoScaledY(cnFilterBoxControlMarginUnscaled)
#End Region

#Region "Properties - Variables"

#Region "Properties - Variables - Common"
    ''' <summary>
    ''' Raised by InternalInitUI right after the grid gets its column setup and before the grid is
    ''' added to Controls, so handlers can add their own columns first.
    ''' </summary>
    Public Event AddIndividualColumns(ByVal sender As ucDataGridView)

    ''' <summary>
    ''' Set by LoadXML. Fill checks it to decide whether the custom form still has to be loaded.
    ''' When CustomForm is empty, InitCF never calls LoadXML, so the flag stays False and every Fill
    ''' calls InitCF again.
    ''' </summary>
    Private mbCFLoaded As Boolean

    ''' <summary>
    ''' QueryLimit as it stood right after the first InitCF, so it includes any value set by the
    ''' custom form configuration. Later Fill calls restore QueryLimit to this value. It starts at
    ''' 100, the same default the constructors give QueryLimit.
    ''' </summary>
    Private mnInitializedQueryLimit As Integer = 100
#End Region


#End Region

#Region "Properties - Methods"

    ''' <summary>
    ''' Both constructors set the same defaults: a 100-record limit, combo mode, auto-sizing to the
    ''' custom form, and no search box, checkboxes, grid, filter box or data. The search box is
    ''' reset through its backing field, which bypasses the property setter's handler wiring. A
    ''' default changed here must also be changed in the other constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        QueryLimit = 100
        Mode = enMasterDetailMode.enCombo
        AutoSizeToCustomForm = True
        mSearchTextBox = Nothing
        SuppressRowEditInListMode = False
        ActiveValueCheckBox = Nothing
        QueryAllCheckBox = Nothing
        DataGrid = Nothing
        FilterBox = Nothing
        mbInitUiComplete = False
        oData = Nothing
        moExtension = New clCustomFormControlExtension(Me)
    End Sub

    ''' <summary>
    ''' Same defaults as the parameterless constructor, but the DataBlock is handed to the base
    ''' class.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        QueryLimit = 100
        Mode = enMasterDetailMode.enCombo
        AutoSizeToCustomForm = True
        mSearchTextBox = Nothing
        SuppressRowEditInListMode = False
        ActiveValueCheckBox = Nothing
        QueryAllCheckBox = Nothing
        DataGrid = Nothing
        FilterBox = Nothing
        mbInitUiComplete = False
        oData = Nothing
        moExtension = New clCustomFormControlExtension(Me)
    End Sub

    ''' <summary>
    ''' Fügt eine Zeile zu den Masterrows hinzu
    ''' </summary>
    ''' <param name="oRow"></param>
    ''' <remarks></remarks>
    Friend Sub InternalAddMasterRow(ByVal oRow As clRowData)

        ' Wraps the raw row data in a master/detail row before it goes into the base class's
        ' InternalRows collection.
        Me.InternalRows.Add(New ucMultiRowControl.clMasterDetailRow(oRow))

    End Sub

    ''' <summary>
    ''' Forwards field changes made in the custom form to the base class's change handling, so edits
    ''' in the detail form count as edits of this control.
    ''' </summary>
    Private Sub ctrCustomForm_EA_Changed(ByVal Sender As Object, ByVal e As clRowData.clFieldData) Handles ctrCustomForm.EA_Changed

        Me.Control_EA_Changed(Sender, e)

    End Sub

    Private Sub ctrCustomForm_KeyDown(Sender As Object, e As ucCustomForm.KeyDownEventArgs) Handles ctrCustomForm.KeyDown

        ' Both plus keys, on the numeric keypad and on the main keyboard, are accepted, together
        ' with the modifier check below, to add a new empty row.
        If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then

            If e.Shift = Keys.Control Then
                Me.AddRow(Nothing)
            End If

        End If

    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)

        MyBase.OnResize(e)

    End Sub

    Protected Overrides Sub ScaleControl(ByVal factor As System.Drawing.SizeF, ByVal specified As System.Windows.Forms.BoundsSpecified)

        MyBase.ScaleControl(factor, specified)

    End Sub

    ''' <summary>
    ''' In combo mode the custom form is shrunk when the control becomes shorter than the form. For
    ''' example, with a scaled combobox height of 49 and a control height of 300, the form's height
    ''' becomes 300 - 55 = 245. When the control grows, nothing happens here.
    ''' </summary>
    Private Sub ucMasterDetail_Resize(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.Resize

        ' Before InternalInitUI has run, the mode-specific controls don't exist yet, so resizing
        ' is ignored.
        If Me.mbInitUiComplete Then

            If Me.Mode = enMasterDetailMode.enCombo Then

                If Me.Size.Height < Me.ctrCustomForm.Height Then
                    Me.ctrCustomForm.Size = New System.Drawing.Size(Me.ctrCustomForm.Size.Width, Me.Size.Height - (ucMasterDetail.nComboboxHeightScaled + 6))
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' With a non-system theme, the sub toolbar gets a window-colored background and a
    ''' CustomRenderer, whose border is drawn in that same window color.
    ''' </summary>
    Private Sub ucMasterDetail_Load(Sender As Object, e As EventArgs) Handles Me.Load

        If Not clTheme.IsSystemTheme Then
            tbSub.BackColor = System.Drawing.SystemColors.Window
            tbSub.RenderMode = ToolStripRenderMode.Professional
            Dim R = New CustomRenderer()
            tbSub.Renderer = R
        End If

    End Sub

    ''' <summary>
    ''' Both events receive the same argument object, which wraps the control's row list. AfterSave
    ''' handlers therefore see whatever BeforeSave handlers left in it.
    ''' </summary>
    Friend Event BeforeSave(ByVal sender As Object, ByVal e As clMasterDetailSaveEventArgs)
    Friend Event AfterSave(ByVal sender As Object, ByVal e As clMasterDetailSaveEventArgs)


    ''' <summary>
    ''' Nothing happens unless the rights manager allows saving for TableID; no message is shown in
    ''' that case. The order is: BeforeSave, then the custom form's on-save notification with the
    ''' rows, then the base save, then AfterSave.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)

        If RightsManager.CheckRightSaveAllow(TableID) Then

            Dim MDSaveEventArgs As New clMasterDetailSaveEventArgs(Me.moRows)
            RaiseEvent BeforeSave(Me, MDSaveEventArgs)
            ctrCustomForm.NotifyMultirowAction(ucCustomForm.enControlEvent.enOnSave, Me.moRows)

            MyBase.Save(oSaveSession)

            RaiseEvent AfterSave(Me, MDSaveEventArgs)

        End If

    End Sub

    ''' <summary>
    ''' Clears the base rows first, then the detail form.
    ''' </summary>
    Public Overrides Sub Clear()
        MyBase.Clear()
        Me.ctrCustomForm.Clear()
    End Sub

    ''' <summary>
    ''' Loads the custom form definition only when a CustomForm name is set. Layout is suspended
    ''' while the form loads, then the pending layout runs once before the base initialization.
    ''' </summary>
    Public Overrides Sub InitCF()

        SuspendLayout()
        If Not CustomForm = "" Then
            LoadXML(GetCustomForm(Me.DataBlock, CustomForm))
        End If
        ResumeLayout(False)
        PerformLayout()

        MyBase.InitCF()

    End Sub

    ''' <summary>
    ''' Resets the record limit on each fill after the first. The first call loads the custom form
    ''' so that it can override QueryLimit. Later calls restore the remembered limit and uncheck
    ''' "all records". The custom form's description is refreshed whenever the parent row changes,
    ''' and the base fill comes last.
    ''' </summary>
    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier,
                              Optional oControlData As Dictionary(Of String, Object) = Nothing)

        ' #4366 Anzahl Datensätze zurücksetzen
        If Not mbCFLoaded Then
            ' CF nachladen, um QueryLimit überschreiben zu können
            InitCF()
            ' Example: if the custom form sets QueryLimit to 250, then 250 is remembered here. If
            ' the user later ticks the "all records" box, the next Fill sets QueryLimit back to
            ' 250 and unticks the box.
            mnInitializedQueryLimit = QueryLimit
        ElseIf mnInitializedQueryLimit > -1 AndAlso QueryAllCheckBox IsNot Nothing Then
            ' Anzahl Datensätze aus CF rücksetzen
            QueryLimit = mnInitializedQueryLimit
            ' If the box was ticked, unticking it raises QueryAllCheckBox_CheckedChanged, which
            ' requeries with the limit before the base Fill runs.
            QueryAllCheckBox.Checked = False
        End If

        ' OrElse short-circuits, so the owners are compared only when a FillBase exists. A new,
        ' replaced or reset fill base, or a different owner, counts as a change of parent node.
        If Me.FillBase Is Nothing OrElse IsFlagSet(nMode, clDataBlock.enFillMode.enReplaceBase) OrElse IsFlagSet(nMode, clDataBlock.enFillMode.enResetBase) OrElse
           oIdentifier.Owner <> Me.FillBase.Owner Then
            ' Nach Knoten wechseln: Description aktualisieren
            Me.ctrCustomForm.Fill(clDataBlock.enFillMode.enFillDesc, oIdentifier, oControlData)
        End If
        ' The base fill runs in every case, after the description refresh.
        MyBase.Fill(nMode, oIdentifier, oControlData)

    End Sub

    ''' <summary>
    ''' A Nothing row disables and clears the detail form. Otherwise the row becomes ActiveRow, a
    ''' clone of it (and of its first sub-row, when a link table is configured) is put into the
    ''' DataBlock, and the custom form is filled from that DataBlock. Exceptions are caught and only
    ''' disable the form and the delete button, and BlockUpdates is always False on exit.
    ''' </summary>
    Public Overrides Sub DisplayRow(ByVal oRow As ucMultiRowControl.clMasterDetailRow)

        Try
            ' While the form is cleared, BlockUpdates is False; it is set True right after and
            ' back to False in Finally.
            If oRow Is Nothing Then
                Me.ctrCustomForm.Enabled = False
                Me.BlockUpdates = False
                Me.ctrCustomForm.Clear()
                Me.BlockUpdates = True

            Else

                ' Only rows with no pending action are filled from the DataBlock; rows with an
                ' action keep their current values.
                If oRow.Action = enRowAction.enNone Then
                    oRow.Fill(Me.DataBlock)
                End If

                Me.ActiveRow = oRow

                Me.BlockUpdates = True

                Me.ShowRights()

                ' A clone of the row, not the row object in the list, is stored under the row's
                ' table, so the custom form works on the DataBlock's entry. With a link table, the
                ' first sub-row is stored under LinkTable the same way.
                DataBlock.Rows(oRow.Table) = oRow.Clone()
                If IsNotEmpty(LinkTableID) AndAlso oRow.SubRows.Count > 0 Then
                    DataBlock.Rows(LinkTable) = oRow.SubRows(0).Clone()
                End If

                Me.ctrCustomForm.DataBlock = Me.DataBlock
                ' Rows prepared for adding are filled with BlockUpdates False; all other rows are
                ' filled with it True.
                If oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    Me.BlockUpdates = False
                End If

                Me.ctrCustomForm.Fill(clDataBlock.enFillMode.enFillFieldsAndLists, oRow)
                Me.BlockUpdates = True

                Me.ctrCustomForm.Enabled = True
                ' The read-only state is only assigned when it differs from ReadOnlyMode.
                If Me.ctrCustomForm.ReadOnly <> Me.ReadOnlyMode Then
                    Me.ctrCustomForm.ReadOnly = Me.ReadOnlyMode
                End If
            End If

            ' Runs for both Nothing and real rows, after the detail form has been prepared.
            MyBase.DisplayRow(oRow)

        Catch ex As Exception

            ' The exception is not rethrown. The user is left with a disabled form and delete
            ' button.
            Me.ctrCustomForm.Enabled = False
            mDeleteButton.Enabled = False

        Finally

            ' Always reset, so a failed display does not leave updates blocked.
            Me.BlockUpdates = False

        End Try

    End Sub

    ''' <summary>
    ''' Passes the procedure name straight to the custom form.
    ''' </summary>
    Public Sub ExecuteAction(strProcedure As String)

        Me.ctrCustomForm.ExecuteAction(strProcedure)

    End Sub

    ''' <summary>
    ''' Deselektiert eine Datenzeile für dieses Control.
    ''' </summary>
    ''' <param name="rid">Identifier der Datenzeile.</param>
    Protected Overrides Sub OnDeselectRow(rid As clRowIdentifier)
        ' The base deselection runs first; then the custom form is told which row was deselected.
        MyBase.OnDeselectRow(rid)

        Me.ctrCustomForm.NotifyMultirowAction(ucCustomForm.enControlEvent.enMultirowDeselectRow, rid)
    End Sub

    ''' <summary>
    ''' Selektiert eine Datenzeile für dieses Control.
    ''' </summary>
    ''' <param name="rid">Identifier der Datenzeile.</param>
    Protected Overrides Sub OnSelectRow(rid As clRowIdentifier)
        ' The base selection runs first; then the custom form is told which row was selected.
        MyBase.OnSelectRow(rid)

        Me.ctrCustomForm.NotifyMultirowAction(ucCustomForm.enControlEvent.enMultirowSelectRow, rid)
    End Sub

#Region "Properties - ShowWholeTable"
    ' gibt an, ob bei der Anzeige der Verknüpfungstabellen nur die Zeilen angezeigt
    ' werden sollen, die mit der Zeile des Masterformulars verknüpft sind
    ' oder ob immer die gesamte Tabelle (ohne Filter) angezeigt werden soll.
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowWholeTable() As Boolean
#End Region

#Region "Properties - WhereClause"
    ''' <summary>
    ''' When not empty, BuildStaticFilter parses it against the DataBlock and adds it to the first
    ''' table of query level 0.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property WhereClause As String
#End Region

#Region "Properties - ActiveClause"
    ''' <summary>
    ''' When not empty, InternalInitUI creates the "active values" checkbox. BuildStaticFilter adds
    ''' this clause only while that box is ticked, and the box starts ticked.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ActiveClause As String
#End Region

#Region "Properties - WhereFilter"
    ''' <summary>
    ''' When it has at least one part, this filter object itself is added to the static filter.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property WhereFilter As clSQLQueryNew.clFilter
#End Region

#Region "Properties - QueryLimit"
    ''' <summary>
    ''' A value of -1 means no limit and no "all records" checkbox. With a positive value, it
    ''' becomes the query's MaxRecords while that box is unticked. A value of 0 still creates the
    ''' box (0 &gt; -1), but BuildStaticFilter then sets MaxRecords to -1.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property QueryLimit As Integer
#End Region

#Region "Properties - Mode"

    '        enGrid  = 1 'Anzeige als Liste, Ansichtsformular als Formular
    '        enCombo = 2 'Anzeige als Combobox, Ansichtsformular als Formular
    '   #4474 List: Anzeige als Listeneinträge (beliebige Controls) für jede Zeile, Ansichtsformular als Formular
    Public Enum enMasterDetailMode
        ''' <summary>
        ''' enGrid and enList both use a ucDataGridView. enCombo uses a multi-column combo.
        ''' enComplexList hosts a WPF list in an ElementHost.
        ''' </summary>
        enGrid = 1
        enCombo = 2
        enList = 3
        enComplexList = 4
    End Enum

    ''' <summary>
    ''' Read by InternalInitUI to choose which controls to build, and by LayoutChildren and LoadXML,
    ''' so it has to be set before the UI is initialized.
    ''' </summary>
    Public Property Mode As enMasterDetailMode

#End Region

#Region "Properties - AutoSizeToCustomForm"
    ''' <summary>
    ''' In combo mode, True keeps the custom form at its needed scaled size. With False, LoadXML
    ''' switches the form to scrolling when the control is smaller than that size.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)>
    Public Property AutoSizeToCustomForm As Boolean
#End Region

#Region "Properties - GroupBoxText"
    ''' <summary>
    ''' Caption of the group box built in combo mode. It is read once in InternalInitUI.
    ''' </summary>
    Public Property GroupBoxText As String
#End Region

#Region "Properties - ReadOnlyMode"
    ''' <summary>
    ''' The setter passes the value on to the custom form once that form exists. DisplayRow and
    ''' LoadXML also apply it again.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property ReadOnlyMode() As Boolean
        Get
            Return MyBase.ReadOnlyMode
        End Get
        Set(ByVal value As Boolean)
            MyBase.ReadOnlyMode = value
            If Me.ctrCustomForm IsNot Nothing Then
                Me.ctrCustomForm.ReadOnly = value
            End If

        End Set
    End Property
#End Region

#Region "Properties - SearchTextBox"
    Private mSearchTextBox As ucTextBoxWithClearAndTimout
    ''' <summary>
    ''' Assigning a box attaches SearchBoxTextChanged to its TextChanged event. Assigning Nothing
    ''' detaches that handler from the box currently held.
    ''' </summary>
    Public Property SearchTextBox() As ucTextBoxWithClearAndTimout
        Get
            Return mSearchTextBox
        End Get
        Set(SearchBox As ucTextBoxWithClearAndTimout)
            If SearchBox Is Nothing Then
                If mSearchTextBox IsNot Nothing Then
                    RemoveHandler mSearchTextBox.TextChanged,
                        AddressOf SearchBoxTextChanged
                End If
            Else
                mSearchTextBox = SearchBox
                AddHandler mSearchTextBox.TextChanged,
                    AddressOf SearchBoxTextChanged
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Has an effect only once the "active values" checkbox exists. Changing its state goes through
    ''' ActiveValueCheckBox_CheckedChanged and requeries.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property ShowActiveValues() As Boolean
        Set(ByVal value As Boolean)

            If Me.ActiveValueCheckBox IsNot Nothing Then
                Me.ActiveValueCheckBox.Checked = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' In enList mode, True stops InternalInitUI from wiring double-click and RowAdded to EditRow,
    ''' so it has to be set before that call.
    ''' </summary>
    Friend Property SuppressRowEditInListMode As Boolean

    '#4474 Checkboxen zum anzeigen von aktiven/inaktiven Werten,
    '          zum Abfragen aller Datensätze auch über QueryLimit hinaus

#Region "Properties - ActiveValueCheckBox"
    ''' <summary>
    ''' WithEvents, so the Handles clause below is bound to each new instance that
    ''' AddActiveValueCheckBox assigns.
    ''' </summary>
    Private WithEvents ActiveValueCheckBox As ucCustomFormCheckBox
#End Region

#Region "Properties - QueryAllCheckBox"
    ''' <summary>
    ''' WithEvents for the same reason. The box exists only when QueryLimit was above -1 at UI
    ''' initialization.
    ''' </summary>
    Private WithEvents QueryAllCheckBox As ucCustomFormCheckBox
#End Region

#Region "Properties - DataGrid"
    ''' <summary>
    ''' Exists only in enGrid and enList modes. Elsewhere it stays Nothing, so ExportDataXlsx
    ''' returns Nothing and AddColumnsFinished passes Nothing.
    ''' </summary>
    Private WithEvents DataGrid As ucDataGridView
    ''' <summary>
    ''' Always created in grid and list modes. In combo mode it is created only when an active
    ''' clause or a limit exists; otherwise it is Nothing, and GetHeightForList then leaves it out.
    ''' </summary>
    Private WithEvents FilterBox As ucGroupBox
    ''' <summary>
    ''' Set only after the mode-specific controls exist. LayoutChildren and the resize handler do
    ''' nothing until then.
    ''' </summary>
    Private mbInitUiComplete As Boolean
#End Region

    ''' <summary>
    ''' In the designer, the mode-dependent controls are built without a wrapper, so the layout can
    ''' be previewed without a custom form.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        If Me.DesignMode Then
            ' Grob "Mode-Abhängige UI erzeugen, auch ohne CustomForm
            InternalInitUI(forDesignerOnly:=True)
        End If
    End Sub

    ''' <summary>
    ''' In the designer, the child controls are laid out again on every size change.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)

        If Me.DesignMode Then
            ' Kinder anpassen
            LayoutChildren()
        End If
    End Sub

    ''' <summary>
    ''' Initialisiert Mode-abhängige Controls, falls noch nicht geschehen, mit dem Ziel, eine ScalingCache-Liste aller verwendeten Controls aufzubauen.
    ''' Wird auch beim Designer-Initialisierung mit forDesignerOnly = True aufgerufen. In diesem Fall wird kein Wrapper erzeugt.
    ''' </summary>
    Public Overrides Function InitUI() As clGridOrComboWrapper
        ' At run time, always asks for a wrapper.
        Return InternalInitUI(forDesignerOnly:=False)
    End Function

    ''' <summary>
    ''' Initialisiert Mode-abhängige Controls, falls noch nicht geschehen, mit dem Ziel, eine ScalingCache-Liste aller verwendeten Controls aufzubauen.
    ''' Wird auch beim Designer-Initialisierung mit forDesignerOnly = True aufgerufen. In diesem Fall wird kein Wrapper erzeugt.
    ''' </summary>
    Public Function InternalInitUI(forDesignerOnly As Boolean) As clGridOrComboWrapper


        ' Buttons anlegen oder einblenden
        mAddnewButton = New System.Windows.Forms.ToolStripButton
        ' Each call creates a new add button and a new delete button, appends them to tbSub and
        ' replaces the mAddnewButton and mDeleteButton references. The shortcut in the tooltip
        ' matches lvList_KeyDown.
        mAddnewButton.Image = IconStore.GetImage("add")
        mAddnewButton.Name = "add"
        mAddnewButton.ToolTipText = "Neuen Datensatz hinzufügen (Strg + +)"
        tbSub.Items.Add(mAddnewButton)

        mDeleteButton = New System.Windows.Forms.ToolStripButton
        mDeleteButton.Image = IconStore.GetImage("delete")
        mDeleteButton.Name = "del"
        tbSub.Items.Add(mDeleteButton)

        ' Stays Nothing when only building for the designer, and in complex-list mode when no
        ' configuration is available.
        Dim Result As clGridOrComboWrapper = Nothing

        Select Case Mode
            Case enMasterDetailMode.enGrid, enMasterDetailMode.enList

                ' DataGrid anlegen und einrichten
                Me.DataGrid = New ucDataGridView()

                ' Columns are generated automatically only when both ColumnConfig and ColumnsName
                ' are set. Otherwise they come from the column designer and from
                ' AddIndividualColumns handlers.
                Me.DataGrid.AutoGenerateColumns = False
                Me.DataGrid.InitColumnDesigner()
                If IsNotEmpty(ColumnConfig) AndAlso IsNotEmpty(ColumnsName) Then
                    DataGrid.ColumnConfig = ColumnConfig
                    DataGrid.ColumnsName = ColumnsName
                    DataGrid.AutoGenerateColumns = True
                End If

                RaiseEvent AddIndividualColumns(DataGrid)
                Me.Controls.Add(Me.DataGrid)

                ' Delete and Ctrl+plus in the grid delete and add rows.
                AddHandler DataGrid.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf Me.lvList_KeyDown)

                ' The grid's column designer request opens the field editor of this control.
                AddHandler DataGrid.DesignColumns, Sub(sender As ucDataGridView) Me.EditFields()

                Me.FilterBox = New ucGroupBox()
                Me.FilterBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                ' Example for enGrid: with a custom form needing a design height of 40,
                ' GetHeightForList(False, False) returns Max(40, 55) = 55, so the filter box
                ' starts at 55 and x 0. For enList it starts at x 60 and y 0. LayoutChildren later
                ' moves it again.
                Me.FilterBox.Left = If(Mode = enMasterDetailMode.enGrid, 0, 60)
                Me.FilterBox.Top = If(Mode = enMasterDetailMode.enGrid, Me.GetHeightForList(False, False), 0)
                ' Spans the width from its left edge to the control's right edge, with the
                ' unscaled filter box height.
                Me.FilterBox.Size = New System.Drawing.Size(Me.Width - FilterBox.Left, ucMasterDetail.cnFilterBoxHeightUnscaled)
                FilterBox.Text = _T("Filter Optionen")

                ' Assigned through the property so that SearchBoxTextChanged gets attached.
                SearchTextBox = New ucTextBoxWithClearAndTimout()
                SearchTextBox.Height = 27
                SearchTextBox.Top = cnFilterBoxControlMarginUnscaled
                ' Anchored to the right edge of the filter box, with a 6 pixel scaled gap, so it
                ' stays right-aligned when the box is resized.
                SearchTextBox.Left = FilterBox.Width - GetAutoScaledX((SearchTextBox.Width + 6))
                SearchTextBox.Anchor = AnchorStyles.Right + AnchorStyles.Top
                FilterBox.Controls.Add(SearchTextBox)
                Me.Controls.Add(FilterBox)

                If Mode = enMasterDetailMode.enList Then
                    FilterBox.Location = New Point(FilterBox.Location.X, 0)
                End If

                ' Brought to the front so the filter box and search box are not covered by the
                ' grid.
                FilterBox.BringToFront()
                SearchTextBox.BringToFront()

                'Suchfeld mit Grid verknüpfen
                DataGrid.SearchTextBoxControl = SearchTextBox

                ' Checkbox height for both boxes. The active-value box is added first, so the "all
                ' records" box is placed to its left.
                Dim nCheckboxTop As Integer = GetAutoScaledY(21)
                If IsNotEmpty(ActiveClause) Then AddActiveValueCheckBox(nCheckboxTop)
                ' Also true for a limit of 0, so the box is created then as well.
                If QueryLimit > -1 Then AddQueryAllCheckBox(nCheckboxTop)

                If FilterOptions IsNot Nothing AndAlso FilterOptions.Length > 0 Then

                    ' Filter option controls are laid out left to right starting at 6 pixels.
                    ' Example at scale 1: a label 50 wide sits at 6, its control at 61, and a
                    ' 100-wide control moves the next item to 166.
                    Dim Left As Integer = GetAutoScaledX(6)
                    For Each Setting In FilterOptions
                        If Setting.NeedsLabel Then
                            Dim lbl As New Label
                            lbl.Text = Setting.Text
                            lbl.Anchor = AnchorStyles.Left + AnchorStyles.Top
                            lbl.Top = 21
                            ' The label is as wide as its measured text plus 8.
                            lbl.Width = TextRenderer.MeasureText(lbl.Text, lbl.Font).Width + 8
                            lbl.Left = Left
                            Left += lbl.Width + GetAutoScaledX(5)
                            FilterBox.Controls.Add(lbl)
                        End If
                        Dim c = Setting.GetControl()
                        c.Anchor = AnchorStyles.Left + AnchorStyles.Top
                        c.Top = cnFilterBoxControlMarginUnscaled
                        c.Left = Left
                        c.Height = 27
                        FilterBox.Controls.Add(c)
                        c.BringToFront()
                        Left += c.Width + GetAutoScaledX(5)

                        ' Any change in a filter control goes to FilterControlChanged, which
                        ' stores the value and requeries.
                        AddHandler Setting.FilterItemChange, AddressOf FilterControlChanged

                        ' The control starts with the user value stored under the prefix plus the
                        ' setting's Name.
                        Setting.SetControlValue(User("MultiRowControlFilter_" & Setting.Name))
                    Next

                    ' Descriptions and lists are filled for all child controls, filter controls
                    ' included. Only after that does each setting apply its user value to its
                    ' control again.
                    DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillDescAndLists, Me.FillBase)
                    For Each Setting In FilterOptions
                        Setting.SetUserValueToControl()
                    Next

                Else
                    ' Without filter options, the group box has no caption.
                    FilterBox.Text = ""
                End If

                ' Must be set before LayoutChildren, which does nothing while it is False.
                mbInitUiComplete = True
                LayoutChildren()

                If Not forDesignerOnly Then
                    Result = New clGridWrapper()
                    Result.Init(DataGrid)
                    ' A selection in the grid becomes the last filled row of the base control.
                    AddHandler Result.NodeSelectionChanged, Sub(e As clGridOrComboWrapper, oRow As clMasterDetailRow) SetLastFilledRow(oRow)
                    ' In list mode, a double-click edits the row. A newly added row is opened for
                    ' editing at once and deleted again when EditRow returns False.
                    If Mode = enMasterDetailMode.enList AndAlso Not Me.SuppressRowEditInListMode Then
                        AddHandler Result.NodeDoubleClick, Sub(e As clGridOrComboWrapper, oRow As clMasterDetailRow) Me.EditRow(oRow)
                        AddHandler Me.RowAdded, Sub(rd As clMasterDetailRow)
                                                    If Not Me.EditRow(rd) Then
                                                        Me.DeleteRow(rd)
                                                    End If
                                                End Sub
                    End If
                End If

            Case enMasterDetailMode.enCombo

                ' Einfügen der sichtbaren Komponenten
                Dim Box = New ucGroupBox
                Me.Controls.Add(Box)
                ' The group box fills the whole control and lies behind everything; the combo is
                ' placed in front of it.
                Box.SendToBack()
                Box.Dock = DockStyle.Fill
                Box.Text = Me.GroupBoxText
                Dim Combo = New ucMultiColumnCombo
                Me.Controls.Add(Combo)
                Combo.BringToFront()
                Combo.FormattingEnabled = True

                'Abfrage hinzufügen
                If IsNotEmpty(ActiveClause) OrElse QueryLimit > -1 Then
                    FilterBox = New ucGroupBox
                    FilterBox.Anchor = AnchorStyles.Left + AnchorStyles.Right + AnchorStyles.Top
                    FilterBox.Left = 0
                    ' Scaled height of the design filter box height plus 5.
                    FilterBox.Size = New System.Drawing.Size(Me.Width - FilterBox.Left, GetAutoScaledY(cnFilterBoxHeightUnscaled + 5))
                    FilterBox.Top = Combo.Top + Combo.Height + 5
                    FilterBox.Text = _T("Filter Optionen")
                    Me.Controls.Add(FilterBox)
                    FilterBox.BringToFront()

                    Dim nCheckboxTop As Integer = GetAutoScaledY(21)
                    If IsNotEmpty(ActiveClause) Then AddActiveValueCheckBox(nCheckboxTop)
                    If QueryLimit > -1 Then AddQueryAllCheckBox(nCheckboxTop)
                    'Box enfernen falls nicht benötigt
                    If FilterBox.Controls.Count = 0 Then
                        ' When no checkbox was added, the box is removed and reset to Nothing, so
                        ' layout code treats it as absent.
                        Me.Controls.Remove(FilterBox)
                        FilterBox = Nothing
                    End If
                End If

                If Not forDesignerOnly Then
                    ' Delete and Ctrl+plus in the combo are handled only at run time.
                    AddHandler Combo.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf Me.lvList_KeyDown)
                End If

                mbInitUiComplete = True
                LayoutChildren()

                If Not forDesignerOnly Then
                    ' A selection in the combo becomes the last filled row.
                    Result = New clComboWrapper()
                    Result.Init(Combo)
                    AddHandler Result.NodeSelectionChanged, Sub(e As clGridOrComboWrapper, oRow As clMasterDetailRow) SetLastFilledRow(oRow)
                End If

            Case enMasterDetailMode.enComplexList

                ' In ElementHost packen und hinzufügen
                Dim eh As New Integration.ElementHost()

                ' Requires ParentForm to be a frmManagedForm. When its Configuration is Nothing,
                ' the Select is left without creating controls, mbInitUiComplete stays False and
                ' Nothing is returned.
                Dim c = CType(ParentForm, frmManagedForm).Configuration
                If c Is Nothing Then
                    Exit Select
                End If

                ' The configuration is looked up by this control's Name. The XML of its first
                ' child node is given to the WPF list; without a configuration element, the list
                ' receives Nothing.
                Dim cfgXCL As XElement = c.GetConfig(Me.Name)
                Dim List = New ucWPFList(cfgXCL?.FirstNode.ToString)

                ' LayoutChildren finds the host by its type, not by this name.
                eh.Name = "ElementHost1"
                eh.Child = List
                Me.Controls.Add(eh)

                AddHandler eh.KeyDown, New System.Windows.Forms.KeyEventHandler(AddressOf Me.lvList_KeyDown)

                ' Unlike list mode, new rows here are always opened for editing and deleted when
                ' EditRow returns False. This applies regardless of SuppressRowEditInListMode and
                ' of designer mode.
                AddHandler Me.RowAdded, Sub(rd As clMasterDetailRow)
                                            If Not Me.EditRow(rd) Then
                                                Me.DeleteRow(rd)
                                            End If
                                        End Sub


                mbInitUiComplete = True
                LayoutChildren()

                If Not forDesignerOnly Then
                    ' The wrapper reports selection changes and double-clicks from the WPF list.
                    Result = New clComplexListWrapper()
                    Result.Init(List)
                    AddHandler Result.NodeSelectionChanged, Sub(e As clGridOrComboWrapper, oRow As clMasterDetailRow) SetLastFilledRow(oRow)
                    AddHandler Result.NodeDoubleClick, Sub(e As clGridOrComboWrapper, oRow As clMasterDetailRow) Me.EditRow(oRow)
                End If

        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Needs FilterBox to exist. The box is placed right-aligned, left of the search box (if any),
    ''' with a 6 pixel gap, and is anchored to the right. The parameter is used as the checkbox
    ''' height.
    ''' </summary>
    Private Sub AddActiveValueCheckBox(nHeight As Integer)

        Me.ActiveValueCheckBox = New ucCustomFormCheckBox
        Me.ActiveValueCheckBox.Text = _T("Nur aktive Werte")
        Me.ActiveValueCheckBox.Height = nHeight
        Me.ActiveValueCheckBox.Top = nFilterBoxControlMarginScaled
        Me.ActiveValueCheckBox.Width += GetAutoScaledX(10)
        Me.ActiveValueCheckBox.Left = FilterBox.Width - GetAutoScaledX((Me.ActiveValueCheckBox.Width)) -
             If(Me.SearchTextBox Is Nothing, 0, GetAutoScaledX(Me.SearchTextBox.Width)) - GetAutoScaledX(6)
        Me.ActiveValueCheckBox.Anchor = AnchorStyles.Right + AnchorStyles.Top
        ' Checked is set before the box is added to FilterBox. The CheckedChanged handler
        ' requeries only when the box is already inside this control, so no query runs here.
        Me.ActiveValueCheckBox.Checked = True
        Me.FilterBox.Controls.Add(Me.ActiveValueCheckBox)
        Me.ActiveValueCheckBox.BringToFront()

        If Not clTheme.IsSystemTheme Then
            clTheme.Current.StyleCustomCheckbox(Me.ActiveValueCheckBox)
        End If

    End Sub

    ''' <summary>
    ''' Needs FilterBox to exist. The box is placed left of the active-value box and the search box.
    ''' It starts unticked, which keeps QueryLimit in force.
    ''' </summary>
    Private Sub AddQueryAllCheckBox(nHeight As Integer)

        Me.QueryAllCheckBox = New ucCustomFormCheckBox
        Me.QueryAllCheckBox.Text = _T("Alle Datensätze")
        Me.QueryAllCheckBox.Height = nHeight
        Me.QueryAllCheckBox.Top = nFilterBoxControlMarginScaled
        Me.QueryAllCheckBox.Width += GetAutoScaledX(10)
        ' Example at scale 1: filter box width 600, this box 100 wide, active box 120, search box
        ' 150, gap 6. Then Left = 600 - 220 - 150 - 6 = 224.
        Me.QueryAllCheckBox.Left = FilterBox.Width - (Me.QueryAllCheckBox.Width + If(Me.ActiveValueCheckBox Is Nothing, 0, Me.ActiveValueCheckBox.Width)) -
            If(Me.SearchTextBox Is Nothing, 0, Me.SearchTextBox.Width) - GetAutoScaledX(6)
        Me.QueryAllCheckBox.Anchor = AnchorStyles.Right + AnchorStyles.Top
        Me.QueryAllCheckBox.Checked = False
        Me.FilterBox.Controls.Add(Me.QueryAllCheckBox)
        Me.QueryAllCheckBox.BringToFront()

        If Not clTheme.IsSystemTheme Then
            clTheme.Current.StyleCustomCheckbox(Me.QueryAllCheckBox)
        End If

    End Sub

    Protected Overrides Sub OnAddColumnsFinished()
        ' Passes DataGrid, which is Nothing in combo and complex-list modes.
        RaiseEvent AddColumnsFinished(Me.DataGrid)
    End Sub

    Public Event DataGridViewDrawCell(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)

    Public Sub DataGridView_CellPainting(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles DataGrid.CellPainting

        ' Cell painting is passed on unchanged as DataGridViewDrawCell.
        RaiseEvent DataGridViewDrawCell(sender, e)

    End Sub

    ''' <summary>
    ''' Eventhandler für Active Checkbox
    ''' löscht alle leeren Zeilen und fügt bei häkchen setzen die inaktiven Zeilen hinzu
    ''' Wenn ausgewählte Zeile vorhanden bleibt diese ausgewählt.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub ActiveValueCheckBox_CheckedChanged(sender As Object, e As System.EventArgs) Handles ActiveValueCheckBox.CheckedChanged

        ' The selection is remembered by identifier, because the requery rebuilds the row objects.
        Dim oSelRow As clRowIdentifier = Nothing

        If ActiveRow IsNot Nothing Then
            oSelRow = ActiveRow.Identifier
        End If

        ' Rows still prepared for adding are collected before the requery and added back
        ' afterwards, so unsaved new rows survive a filter change.
        Dim NewRows = Me.moRows.Where(Function(oRow) oRow.Status = clRowData.enRowStatus.enPreparedForAdding).ToList
        ' Requeries only when the box is already inside this control or its filter box. State
        ' changes made while the box is being built therefore do not query.
        If Me.Controls.Contains(ActiveValueCheckBox) OrElse Me.FilterBox?.Contains(ActiveValueCheckBox) Then
            Me.Requery()
        End If
        NewRows.ForEach(Sub(oNewRow As ucMultiRowControl.clMasterDetailRow) Me.AddRow(oNewRow))

        ' The old selection is restored only when a row with that identifier is still loaded.
        If oSelRow IsNot Nothing AndAlso Me.Rows.ContainsKey(oSelRow) Then
            Me.SelectRow(oSelRow)
        End If

    End Sub

    ''' <summary>
    ''' Eventhandler für QueryAll Checkbox
    ''' löscht alle leeren Zeilen und fügt bei häkchen setzen alle zusätzlichen zeilen hinzu
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub QueryAllCheckBox_CheckedChanged(sender As Object, e As System.EventArgs) Handles QueryAllCheckBox.CheckedChanged

        ' Same sequence as the active-value handler: remember the selection, keep new rows,
        ' requery, add them back, reselect.
        Dim oSelRow As clRowIdentifier = Nothing

        If ActiveRow IsNot Nothing Then
            oSelRow = ActiveRow.Identifier
        End If

        Dim NewRows = Me.moRows.Where(Function(oRow) oRow.Status = clRowData.enRowStatus.enPreparedForAdding).ToList
        ' The requery calls BuildStaticFilter, which now sets MaxRecords to the limit or to -1,
        ' depending on this box.
        If Me.Controls.Contains(QueryAllCheckBox) OrElse Me.FilterBox?.Contains(QueryAllCheckBox) Then
            Me.Requery()
        End If
        NewRows.ForEach(Sub(oNewRow As ucMultiRowControl.clMasterDetailRow) Me.AddRow(oNewRow))

        If oSelRow IsNot Nothing AndAlso Me.Rows.ContainsKey(oSelRow) Then
            Me.SelectRow(oSelRow)
        End If

    End Sub

    ''' <summary>
    ''' Selection changes and added rows both re-evaluate whether the "all records" box is shown.
    ''' </summary>
    Public Sub RowCountChanged_SelectionChanged(sender As Object) Handles MyBase.SelectionChanged
        HandleRowCountChanged()
    End Sub

    Public Sub RowCountChanged_RowAdded(oRow As clMasterDetailRow) Handles MyBase.RowAdded
        HandleRowCountChanged()
    End Sub

    Public Sub FilterControlChanged(sender As clMultiRowControlFilterItem)
        ' Ignored while BlockUpdates is set, as during DisplayRow. Otherwise an enclosing data
        ' explorer is notified first, then the value is stored, the rows are requeried and
        ' refilled with the current FillBase.
        If Not BlockUpdates Then
            Dim aForm = FindAncestor(Of frmDataExplorerForm)(Me)
            If aForm IsNot Nothing Then aForm.mctrDataExplorer.NotifyBeforeSelChange()
            sender.SetUserValue()
            Me.Requery()
            Me.Fill(clDataBlock.enFillMode.enFillFieldsAndLists, Me.FillBase)
        End If
    End Sub

    ''' <summary>
    ''' The box is shown when the row count is exactly QueryLimit, since more rows may exist. It
    ''' also stays visible while search text is entered and it is already showing; otherwise it is
    ''' hidden. Example with a limit of 100: 100 rows shows it, 37 rows with an empty search hides
    ''' it.
    ''' </summary>
    Private Sub HandleRowCountChanged()
        If QueryAllCheckBox IsNot Nothing Then
            'Checkbox einblenden
            If QueryLimit > -1 AndAlso Me.RowCount = QueryLimit Then
                QueryAllCheckBox.Visible = True
                Exit Sub
            End If

            If SearchTextBox IsNot Nothing AndAlso SearchTextBox.Text.Length > 0 AndAlso QueryAllCheckBox.Visible Then
                QueryAllCheckBox.Visible = True
                Exit Sub
            End If

            QueryAllCheckBox.Visible = False
        End If
    End Sub

    Private Sub SearchBoxTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The question is asked only when there is search text and the limit is in force (box
        ' visible and unticked). AndAlso short-circuits, so the dialog never appears otherwise.
        ' When ShowInfo returns 1000, the box is ticked and its handler requeries without a limit.
        If SearchTextBox.Text.Length > 0 AndAlso QueryAllCheckBox IsNot Nothing AndAlso
           QueryAllCheckBox.Visible AndAlso Not QueryAllCheckBox.Checked AndAlso
           ShowInfo(CType(ParentForm, clFormWrapper), _T("Abfragelimit gesetzt"),
                                            _TF("Es wird derzeit nur in den ersten {0} Datensätzen gesucht. Soll in allen möglichen Datensätzen gesucht werden?",
                                                QueryLimit),
                                            buttons:={_T("Ja"), _T("Nein")}) = 1000 Then
            QueryAllCheckBox.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Height reserved above the list: the custom form's needed height, but at least 55, plus the
    ''' filter box height and 5 when asked for and a filter box exists. Unscaled example: needed
    ''' height 120 with the filter box gives 120 + 48 + 5 = 173; needed height 30 without it gives
    ''' 55.
    ''' </summary>
    Friend Function GetHeightForList(bScaled As Boolean, bIncludeFilterBox As Boolean) As Integer

        If FilterBox Is Nothing Then
            bIncludeFilterBox = False
        End If

        If bScaled Then
            Return Max({ctrCustomForm.NeededScaledSize.Height, 55}) +
                If(bIncludeFilterBox, nFilterBoxHeightScaled + GetAutoScaledY(5), 0)
        Else
            Return Max({ctrCustomForm.NeededDesignSize.Height, 55}) +
                If(bIncludeFilterBox, cnFilterBoxHeightUnscaled + 5, 0)
        End If

    End Function

    Public Function ExportDataXlsx(Optional strFileName As String = Nothing, Optional bUseRealFieldNames As Boolean = False, Optional Datablock As clDataBlock = Nothing, Optional colHeaders As List(Of String) = Nothing) As String


        ' Only grid and list modes have a grid to export; other modes return Nothing.
        If DataGrid IsNot Nothing Then
            Return DataGrid.ExportData(strFileName, bUseRealFieldNames, Datablock, colHeaders)
        Else
            Return Nothing
        End If

    End Function

    Public Sub LoadXML(oCFInfo As clCustomForm.clCustomFormInfo)

        ' Uses the XML and the real name from the form info.
        Me.LoadXML(oCFInfo.XML, oCFInfo.RealName)

    End Sub

    Public Sub LoadXML(strXML As String, strCFName As String)

        ' Set before loading, so even a failed load counts as loaded for Fill.
        mbCFLoaded = True

        With Me.ctrCustomForm

            .SuspendLayout()
            Me.ctrCustomForm.LoadXML(strXML, strCFName)

            Try

                .ResumeLayout(True)

                ' In combo mode, the form switches to scrolling when AutoSizeToCustomForm is False
                ' and the control is smaller than the form's needed scaled size in either
                ' direction. Otherwise the form fills the width and gets a height of Max(client
                ' height - 45, needed height). Example: client area 400 x 300, form at x 6, needed
                ' height 200 gives 394 x 255.
                If Me.Mode = enMasterDetailMode.enCombo Then

                    'Größe des custom forms anpassen oder NeededScaledSize verwenden
                    If Not (Me.AutoSizeToCustomForm OrElse (Me.Size.Width >= Me.ctrCustomForm.NeededScaledSize.Width AndAlso Me.Size.Height >= Me.ctrCustomForm.NeededScaledSize.Height)) Then

                        Me.ctrCustomForm.Anchor = AnchorStyles.Left + AnchorStyles.Top

                        'Anchor zurücksetzen (das CF wird sonst unterschnitten mit Vergrößerung)
                        For Each C In Me.ctrCustomForm.Controls.OfType(Of Control)()
                            If C.Anchor.HasFlag(AnchorStyles.Right) OrElse C.Anchor.HasFlag(AnchorStyles.Bottom) Then
                                Me.Anchor = Me.Anchor And AnchorStyles.Top + AnchorStyles.Left
                            End If
                        Next

                        ' With scrolling, the height is at least the needed design height, and the
                        ' rest is reached by scrolling.
                        Me.ctrCustomForm.AutoScroll = True
                        Me.ctrCustomForm.Size = New System.Drawing.Size(Me.ClientSize.Width - Me.ctrCustomForm.Location.X, Math.Max(Me.ClientSize.Height - 45, Me.ctrCustomForm.NeededDesignSize.Height))

                    Else

                        Me.ctrCustomForm.Size = New System.Drawing.Size(Me.ClientSize.Width - Me.ctrCustomForm.Location.X, Math.Max(Me.ClientSize.Height - 45, Me.ctrCustomForm.NeededScaledSize.Height))

                    End If

                Else
                    ' In grid and list modes the form fills the width and is exactly as high as it
                    ' needs.
                    Me.ctrCustomForm.Size = New System.Drawing.Size(Me.ClientSize.Width - Me.ctrCustomForm.Location.X, Me.ctrCustomForm.NeededScaledSize.Height)
                End If

                .SuspendLayout()

                If Not IsOneOf(Me.Mode, enMasterDetailMode.enList, enMasterDetailMode.enComplexList) Then
                    ' Grid and combo modes grow the control to fit the form plus the filter box.
                    ' Max means the control never shrinks here.
                    Me.Height = Max(GetHeightForList(True, True), Me.Height)
                End If


            Catch ex As Exception
                ' Layout errors are ignored, so layout still resumes and the read-only state is
                ' still applied.
                SilentlyIgnoreException(ex)
            End Try
            .ResumeLayout(True)

            Me.ctrCustomForm.ReadOnly = Me.ReadOnlyMode


        End With

    End Sub

    Public Sub LayoutChildren()

        ' Does nothing before InternalInitUI has built the mode's controls. Each mode looks up its
        ' list control by type among Controls.
        If Me.mbInitUiComplete Then
            Select Case Me.Mode

                Case enMasterDetailMode.enGrid

                    Dim DG = Me.Controls.OfType(Of ucDataGridView).Item(0)
                    ' The grid starts below the custom form and filter box and fills the rest,
                    ' keeping 5 pixels at the bottom. Example: a scaled list height of 173 in a
                    ' client height of 500 gives top 173 and height 322.
                    DG.Top = GetHeightForList(True, True)
                    DG.Width = Me.ClientSize.Width
                    DG.Height = Me.ClientSize.Height - (DG.Top + 5)
                    DG.Anchor = AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right + AnchorStyles.Top
                    If FilterBox IsNot Nothing Then
                        ' The filter box sits directly below the custom form.
                        FilterBox.Top = Me.GetHeightForList(True, False)
                    End If

                Case enMasterDetailMode.enList, enMasterDetailMode.enComplexList

                    Dim nSpace As Integer = 0
                    Dim nSpaceBoxVertical As Integer = 0
                    ' In list modes the detail form is hidden and shrunk, and rows are edited
                    ' elsewhere. The toolbar goes to the top-left corner.
                    Me.ctrCustomForm.Visible = False
                    Me.ctrCustomForm.Size = New Size(10, 10)
                    Me.tbSub.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
                    Me.tbSub.Location = New Point(nSpaceBoxVertical, nSpaceBoxVertical)
                    Me.tbSub.Anchor = AnchorStyles.Left + AnchorStyles.Top

                    Dim L As Control = Nothing
                    Dim nListTop As Integer = 0

                    If Me.Mode = enMasterDetailMode.enList Then

                        L = Me.Controls.OfType(Of ucDataGridView).Item(0)

                        If FilterBox IsNot Nothing Then
                            'Anpassung an die tbSub Box
                            'Filterbox weiter nach oben schieben, dafür entsteht Platz für das ucmultiRowControl-label
                            FilterBox.Location = New Point(FilterBox.Location.X, (-5))
                            nListTop = FilterBox.Top + FilterBox.Height
                        End If

                    Else
                        L = Me.Controls.OfType(Of Integration.ElementHost).Item(0)
                    End If

                    ' The list top is the smaller of the toolbar's bottom and right edges, but at
                    ' least the filter box's bottom. Example: bottom 30, right 60, filter bottom
                    ' 43 gives 43.
                    L.Location = New Point(nSpaceBoxVertical, Max(Min(Me.tbSub.Bottom, tbSub.Right), nListTop))
                    L.Width = Me.ClientSize.Width - (2 * nSpace)
                    L.Height = Me.ClientSize.Height - L.Top
                    L.Anchor = AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right + AnchorStyles.Top

                    ' The minimum size is cleared in list modes.
                    Me.MinimumSize = New Size(0, 0)

                Case enMasterDetailMode.enCombo
                    Dim nCBSpace As Integer = 6
                    Dim nCBTop As Integer = 12

                    ' The custom form starts below the combo row and, if there is one, below the
                    ' filter box. Example: combo height 49 and filter height 53 at scale 1 give 48
                    ' + 53 + 2 = 103.
                    Me.ctrCustomForm.Location = New Point(nCBSpace, (nComboboxHeightScaled - 1) + If(FilterBox Is Nothing, 0, (FilterBox.Height + GetAutoScaledY(2))))
                    With Me.ctrCustomForm
                        .Width -= 13
                    End With

                    ' A scrolling custom form is anchored on all sides, so it follows the
                    ' control's size.
                    If AutoSizeToCustomForm Then
                        If Me.ctrCustomForm.AutoScroll = True Then
                            Me.ctrCustomForm.Anchor = AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right + AnchorStyles.Top
                        End If
                    End If

                    'Combo-Box und Button wieder einfügen
                    Me.tbSub.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
                    ' The toolbar is 80 x 34 (scaled), 12 pixels from the top, right-aligned with
                    ' a 6 pixel margin.
                    Me.tbSub.Size = GetAutoScaled(New Size(80, 34))
                    Me.tbSub.Location = New Point(Me.Width - Me.tbSub.Width - nCBSpace, nCBTop)
                    Me.tbSub.Anchor = AnchorStyles.Right + AnchorStyles.Top

                    Dim C = Me.Controls.OfType(Of ucMultiColumnCombo).Item(0)
                    ' The combo fills the space from the left margin up to the toolbar, 2 pixels
                    ' below the toolbar's top.
                    C.Location = New Point(nCBSpace, Me.tbSub.Top + 2)
                    C.Width = Me.tbSub.Left - C.Left
                    C.Anchor = AnchorStyles.Left + AnchorStyles.Top + AnchorStyles.Right

                    If FilterBox IsNot Nothing Then
                        ' The filter box sits under the combo row and is as wide as the combo.
                        FilterBox.Location = New Point(nCBSpace, nComboboxHeightScaled + GetAutoScaledY(2))
                        FilterBox.Width = Me.tbSub.Left - FilterBox.Left
                    End If

                    If Not Me.ctrCustomForm.AutoScroll Then
                        ' A form that doesn't scroll forces a minimum size of its needed size plus
                        ' the combo row height.
                        Me.MinimumSize = New Size(ctrCustomForm.NeededScaledSize.Width, ctrCustomForm.NeededScaledSize.Height + ucMasterDetail.nComboboxHeightScaled)
                    End If

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Bereitet die Abfrage der Tabellendaten auf je nach Modus/Komponente.
    ''' </summary>
    ''' <param name="oQuery">Das Query, zu dem die statischen Parameter hinzugefügt werden sollen.</param>
    ''' <param name="oFillBase">Die Zeile des Eltern-Controls, zu der die Kind-Zeilen herausgefiltert werden müssen.</param>
    Public Overrides Sub BuildStaticFilter(oQuery As clQuery, oFillBase As clRowIdentifier)

        ' Wenn in der Konfiguration eine Where Clause steht fügen wir sie hier hinzu
        If Me.WhereClause <> "" Then
            ' The configured where clause is parsed against the DataBlock and always applies to
            ' the first table of level 0.
            oQuery.GetLevel(0)(0).StaticFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(Me.DataBlock, Me.WhereClause)))
        End If

        ' The active clause applies only while its checkbox exists and is ticked.
        If Me.ActiveValueCheckBox IsNot Nothing Then
            'Wenn eine Active Clause definiert ist und nicht alle Werte angezeigt werden sollen,
            'diese Bedingung der Query hinzufügen.
            If Me.ActiveClause <> "" AndAlso Me.ActiveValueCheckBox.Checked Then
                oQuery.GetLevel(0)(0).StaticFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(Me.DataBlock, Me.ActiveClause)))
            End If
        End If
        'QueryAllCheckBox kann auch ohne ActiveniveCheckBox angezeigt werden
        If Me.QueryAllCheckBox IsNot Nothing Then
            'limit setzen
            If QueryLimit > 0 AndAlso Not Me.QueryAllCheckBox.Checked Then
                ' Example: with a limit of 100 and the box unticked, MaxRecords is 100. With the
                ' box ticked or a limit of 0, it is -1. Without the box, MaxRecords is not touched
                ' here.
                oQuery.MaxRecords = QueryLimit
            Else
                'limit nicht setzen
                oQuery.MaxRecords = -1
            End If
        End If

        'im WhereFilter gespeicherte Bedingung der Query hinzufügen
        If Not WhereFilter Is Nothing AndAlso Not WhereFilter.Parts.Count = 0 Then
            ' The WhereFilter object itself is added, not a copy of its parts.
            oQuery.GetLevel(0)(0).StaticFilter.Parts.Add(WhereFilter)
        End If

        ' Rows are restricted to the parent row unless the whole table is requested or there is no
        ' parent. With a link table, the conditions go to query level 1 instead of 0.
        If Not Me.ShowWholeTable AndAlso oFillBase IsNot Nothing Then

            Dim nLevel As Integer = 0
            If IsNotEmpty(LinkTableID) Then
                nLevel = 1
            End If

            ' Without a join between this level's table and the parent's table, no parent
            ' conditions are added.
            Dim oMap As JoinMapEntry = oQuery.GetLevel(nLevel)(0).Table.GetRelevantJoin(oFillBase.Table, True)
            If oMap IsNot Nothing Then
                'Das ist einer von beiden Fällen: (ähnliches Problem wird bei der AVS im Code abgehandelt)
                'Die Zeilen können über einen Fremdschlüssel (meist als Teil eines n:m-Kodüberfall zugeordnet werden
                '(dann ist die gemappte Spalte des Formulars != KeyField)
                'oder sie haben den gleichen Primärschlüssel wie die Zeile des aktiven Elterformulars. In diesem Fall kann die Zuordnung
                'weitergehend über die Datenfeldverknüpfungender Verknüpfungstabelle abgegrenzt werden.
                oQuery.GetLevel(nLevel)(0).StaticFilter.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oMap.Field1, oFillBase.Key), mdPublicEnums.enClause_Operator.Clause_Equals))
                ' The mapped key field must equal the parent's key. The owner value depends on
                ' what Owner2 maps to: the parent's owner field gives the parent's Owner, its key
                ' field gives the parent's Key, and any other field is looked up with GetDom from
                ' the parent row.
                oQuery.GetLevel(nLevel)(0).StaticFilter.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oMap.Owner1,
                                                                                  If(oMap.Owner2.Equals(oFillBase.Table.OwnerField.FieldID), oFillBase.Owner,
                                                                                     If(oMap.Owner2.Equals(oFillBase.Table.KeyField.FieldID), oFillBase.Key,
                                                                                        Me.DataBlock.GetDom(oMap.Owner2, enDOMFunction.DOMFirst, oFillBase, False)))), mdPublicEnums.enClause_Operator.Clause_Equals))

                'Bei m:n Verknüpfungen (meist indirekt), kommt noch die Abgrenzung über die Datenfeldverknüpfungender Verknüpfungstabelle hinzu.
                If IsNotEmpty(oMap.Table2Field) Then
                    ' For joins that have a Table2Field, that field must also equal the join's
                    ' Table2 value.
                    oQuery.GetLevel(nLevel)(0).StaticFilter.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oMap.Table2Field, oMap.Table2), mdPublicEnums.enClause_Operator.Clause_Equals))
                End If
            End If
        End If

        ' #3135
        If FilterOptions IsNot Nothing AndAlso FilterOptions.Length > 0 Then
            ' All filter option conditions are combined with AND. Items that return Nothing are
            ' dropped, and the group is added only when at least one condition remains.
            Dim Filter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
            For Each FilterItem In FilterOptions
                Filter.Parts.Add(FilterItem.GetCondition())
            Next
            Filter.Parts.RemoveAll(Function(c) c Is Nothing)

            If Filter.Parts.Count > 0 Then
                oQuery.GetLevel(0)(0).StaticFilter.Parts.Add(Filter)
            End If
        End If

    End Sub

    ''' <summary>
    ''' When the query returned no rows and the DataBlock holds a row of this table prepared for
    ''' adding, that row is shown as an added row. It is added only when its key, its owner and (if
    ''' mapped) its Table2Field match the parent's key, owner and table ID.
    ''' </summary>
    Protected Overrides Sub OnRequeryAddUnsavedRecords(ByVal oQuery As clQuery, ByVal oFillBase As clRowIdentifier)

        Dim oMap As JoinMapEntry = oQuery.GetLevel(0)(0).Table.GetRelevantJoin(oFillBase.Table, True)

        If oMap IsNot Nothing AndAlso Me.moRows.Count = 0 AndAlso Me.DataBlock.Rows.ContainsKey(Me.Table) AndAlso
                Me.DataBlock.Rows(Me.Table).Status = clRowData.enRowStatus.enPreparedForAdding Then

            Dim oRow = New clMasterDetailRow(Me.DataBlock.Rows(Me.Table))
            oRow.Action = enRowAction.enAdded
            If oRow.FieldData(oMap.Field1).ValueStringNullable = oFillBase.Key Then
                If oRow.FieldData(oMap.Owner1).ValueStringNullable = oFillBase.Owner Then
                    If String.IsNullOrEmpty(oMap.Table2Field) OrElse
                        oRow.FieldData(oMap.Table2Field).ValueStringNullable = oFillBase.TableID Then
                        Me.moRows.Add(oRow)
                    End If
                End If
            End If

        End If

    End Sub

    Public Overrides Function AddKeyFields(ByVal oRowData As clRowData, ByVal oFillBase As clRowIdentifier) As Boolean
        ' Key fields are filled by joining the new row to the parent row.
        Return oRowData.AddJoin(oFillBase)
    End Function

    ''' <summary>
    ''' Shared key handler of the grid, the combo and the WPF host. Delete removes the active row,
    ''' if there is one; Ctrl with either plus key adds an empty row.
    ''' </summary>
    Private Sub lvList_KeyDown(eventSender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.Delete Then

            If ActiveRow IsNot Nothing Then
                DeleteRow(ActiveRow)
            End If

        ElseIf e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then

            If e.Control Then
                AddRow(Nothing)
            End If

        End If

    End Sub

    Public Overrides Function GetInitialRow(oID As clRowIdentifier) As clMasterDetailRow
        ' No initial row is offered, whatever the identifier.
        Return Nothing
    End Function

#Region "MasterDetailSaveEventArgs"
    ''' <summary>
    ''' Argument type of BeforeSave and AfterSave. Rows holds the list passed in by Save.
    ''' </summary>
    Public Class clMasterDetailSaveEventArgs
        Inherits System.EventArgs
        Public ReadOnly Rows As clMasterDetailRowList
        Public Sub New(moRows As clMasterDetailRowList)
            Me.Rows = moRows
        End Sub
    End Class
#End Region

#Region "Wrapper classes for comboboxes/grids and list-types"


    ''' <summary>
    ''' Adapts a ucDataGridView to the wrapper interface. Selection and double-click events of the
    ''' grid are passed on as wrapper events carrying the bound row.
    ''' </summary>
    Public Class clGridWrapper
        Inherits clGridOrComboWrapper

        Private WithEvents oBase As ucDataGridView

        Public Overrides Sub Init(oBaseObject As Object)
            oBase = oBaseObject
        End Sub

        Public Overrides Sub AddColumns(oField As IEnumerable(Of FieldMap.Entry))
            oBase.AddColumns(oField)
        End Sub

        Public Overrides Sub AutoFitColumns()
            oBase.AutoFitColumns()
        End Sub

        Public Overrides Property DataSource As Object
            Get
                Return oBase.DataSource
            End Get
            Set(value As Object)
                oBase.DataSource = value
            End Set
        End Property

        Public Overrides Property SelectedRow As clMasterDetailRow
            Get
                Try
                    If oBase.SelectedRow Is Nothing Then
                        Return Nothing
                    End If

                    If TypeOf Me.DataSource Is clMasterDetailRowList Then
                        ' A selected grid row whose index lies beyond the bound list yields
                        ' Nothing. Example: with 5 bound rows, index 5 returns Nothing.
                        If oBase.SelectedRow.Index >= CType(Me.DataSource, clMasterDetailRowList).Count Then
                            Return Nothing
                        End If
                    End If

                    Return oBase.SelectedRow.DataBoundItem
                Catch ex As Exception
                    ' Any error while reading the selection is treated as no selection.
                    Return Nothing
                End Try
            End Get
            Set(value As clMasterDetailRow)
                ' The grid row is found by reference to its bound item. It is selected and
                ' scrolled into view only when it isn't already selected. Without a match, nothing
                ' changes.
                For Each lRow As DataGridViewRow In oBase.Rows
                    If lRow.DataBoundItem Is value Then
                        If lRow.Selected Then
                            Exit For 'nothing to do
                        Else
                            oBase.SelectedRow = lRow
                            oBase.EnsureVisible(lRow)
                            Exit For
                        End If
                    End If
                Next
            End Set
        End Property

        Private Sub oBase_NodeSelectionChanged(ByVal sender As ucDataGridView, ByVal node As System.Windows.Forms.DataGridViewRow) Handles oBase.NodeSelectionChanged
            RaiseNodeSelectionChanged(node.DataBoundItem)
        End Sub

        Private Sub oBase_NodeDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles oBase.CellDoubleClick
            ' Clicks on headers, where the row or column index is -1, are ignored.
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            RaiseNodeDoubleClick(oBase.SelectedRow.DataBoundItem)
        End Sub

        Public Overrides Sub ClearFilter()
            ' Clearing the filter empties the grid's linked search box.
            oBase.SearchTextBoxControl.ResetText()
        End Sub


        Public Overrides Sub ResetCurrencyManagerPosition()
            ' Setting the position to -1 leaves the binding with no current item.
            Me.oBase.BindingContext(DataSource).Position = -1
        End Sub

        Public Overrides Sub SelectRow(rid As clRowIdentifier)
            ' The first grid row whose bound item equals the identifier under its = operator is
            ' selected. Without a match, the selection is unchanged.
            Dim oRow As clMasterDetailRow = (From x In (From y In Me.oBase.Rows Where DirectCast(CType(y, DataGridViewRow).DataBoundItem, clRowIdentifier) = rid).Take(1) Select CType(CType(x, DataGridViewRow).DataBoundItem, clMasterDetailRow)).FirstOrDefault()
            If oRow IsNot Nothing Then
                Me.SelectedRow = oRow
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Adapts the WPF list. The data source maps to its DataContext, and the column and filter
    ''' operations do nothing.
    ''' </summary>
    Public Class clComplexListWrapper
        Inherits clGridOrComboWrapper

        Private WithEvents oBase As ucWPFList

        Public Overrides Sub Init(oBaseObject As Object)
            oBase = oBaseObject
        End Sub

        Public Overrides Sub AddColumns(oField As IEnumerable(Of FieldMap.Entry))

        End Sub

        Public Overrides Sub AutoFitColumns()

        End Sub

        Public Overrides Property DataSource As Object
            Get
                Return oBase.DataContext
            End Get

            Set(value As Object)
                oBase.DataContext = value
            End Set

        End Property

        Public Overrides Property SelectedRow As clMasterDetailRow
            Get
                Try
                    If oBase.SelectedRow Is Nothing Then
                        Return Nothing
                    End If

                    ' The list's selected row is returned as is; errors count as no selection.
                    Return oBase.SelectedRow
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(value As clMasterDetailRow)
                oBase.SelectedRow = value
            End Set
        End Property

        Private Sub oBase_NodeSelectionChanged(sender As Object, node As clRowData) Handles oBase.NodeSelectionChanged
            RaiseNodeSelectionChanged(node)
        End Sub

        Private Sub oBase_NodeDoubleClick(sender As Object, node As clRowData) Handles oBase.NodeDoubleClick
            RaiseNodeDoubleClick(node)
        End Sub

        Public Overrides Sub ClearFilter()

        End Sub

        Public Overrides Sub ResetCurrencyManagerPosition()

        End Sub

        Public Overrides Sub SelectRow(rid As clRowIdentifier)
            ' Selection is done by identifier on the WPF list itself.
            Me.oBase.SelectedIdentifier = rid
        End Sub

    End Class

    ''' <summary>
    ''' Adapts the multi-column combo. Selection changes are reported from the Change handler, which
    ''' suppresses repeated reports of the same item.
    ''' </summary>
    Public Class clComboWrapper
        Inherits clGridOrComboWrapper

        Private WithEvents oBase As ucMultiColumnCombo

        Public Overrides Sub Init(oBaseObject As Object)
            oBase = oBaseObject
        End Sub

        Public Overrides Sub AddColumns(oFields As IEnumerable(Of FieldMap.Entry))
            ' All fields are added as combo columns, but only up to three are shown, each bound by
            ' "FID" plus the field ID. Example: with 5 fields and no existing display columns, the
            ' first 3 are shown. Columns already present count toward the three.
            oBase.AddColumns(oFields)
            Using enumerator = oFields.GetEnumerator()
                While enumerator.MoveNext()
                    Dim Field = enumerator.Current
                    oBase.DisplayColumns.Add(New ucMultiColumnCombo.ListColumn(Field.FriendlyName, "FID" & Field.FieldID))
                    If oBase.DisplayColumns.Count = 3 Then Exit While
                End While
            End Using
        End Sub

        Public Overrides Sub AutoFitColumns()
        End Sub

        Public Overrides Property DataSource As Object
            Get
                Return oBase.DataSource
            End Get
            Set(value As Object)
                oBase.DataSource = value
            End Set
        End Property

        Public Overrides Property SelectedRow As clMasterDetailRow
            Get
                If oBase.SelectedItem Is Nothing Then
                    Return Nothing
                Else
                    Return CType(oBase.SelectedItem, clMasterDetailRow)
                End If
            End Get
            Set(value As clMasterDetailRow)
                ' The item is assigned only when it differs. oBase_Change is then called directly,
                ' and its reference check keeps a change from being reported twice.
                If value IsNot oBase.SelectedItem Then
                    oBase.SelectedItem = value
                End If
                '#5929: Change wird nicht immer ausgelöst (Bug in MultiColumn-Combo)
                oBase_Change(Me)
            End Set
        End Property

        Private Sub oBase_Change(ByVal sender As Object) Handles oBase.Change
            ' The combo is enabled only when it has at least one item.
            oBase.Enabled = oBase.Items.Count >= 1
            ' A Static local in an instance method keeps its value per wrapper instance. A
            ' selection change is raised only when the selected item differs by reference from the
            ' last one reported.
            Static lastValue As clMasterDetailRow = Nothing

            If lastValue IsNot oBase.SelectedItem Then
                lastValue = oBase.SelectedItem
                RaiseNodeSelectionChanged(lastValue)
            End If
        End Sub

        Public Overrides Sub ClearFilter()
        End Sub

        Public Overrides Sub ResetCurrencyManagerPosition()
            ' Setting the position to -1 leaves the combo's binding with no current item.
            Me.oBase.BindingContext(Me.DataSource).Position = -1
        End Sub

        Public Overrides Sub SelectRow(rid As clRowIdentifier)
            ' Selects the first combo item that equals the identifier under its = operator;
            ' without a match, nothing changes.
            Dim oRow As Object = (From x In Me.oBase.Items Where DirectCast(x, clRowIdentifier) = rid).FirstOrDefault()
            If oRow IsNot Nothing Then
                Me.SelectedRow = oRow
            End If
        End Sub

    End Class

#End Region

#Region "DataGridViewC"

    ''' <summary>
    ''' Used only with non-system themes. It draws the toolbar border in the window color, so the
    ''' border blends into the background set in the Load handler.
    ''' </summary>
    Public Class CustomRenderer
        Inherits ToolStripProfessionalRenderer

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
            Dim borderColor As Color = SystemColors.Window
            ControlPaint.DrawBorder(e.Graphics, e.AffectedBounds, borderColor, ButtonBorderStyle.Solid)
        End Sub
    End Class

    ''' <summary>
    ''' Raised by OnAddColumnsFinished with the grid, or with Nothing outside grid modes.
    ''' </summary>
    Public Event AddColumnsFinished(ByVal sender As ucDataGridView)


#End Region

#End Region

#Region "Custom Form Extension"
    ''' <summary>
    ''' Free-form data for the custom form control interface. It is only stored and returned here.
    ''' </summary>
    Private oData As Object

    Public Overridable Property Data As Object Implements ICustomFormControl.Data
        Get
            Return oData
        End Get
        Set(value As Object)
            oData = value
        End Set
    End Property

    ''' <summary>
    ''' Created in both constructors. ControlName reads and writes its Name.
    ''' </summary>
    ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get

        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        ' Focusing is done by selecting the control itself.
        Me.Select()
    End Sub

    ''' <summary>
    ''' A fixed type name. Subclasses may override it.
    ''' </summary>
    Public Overridable ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        'Set by ControlDescription if necessary
        Get
            Return "ucMasterDetail"
        End Get
    End Property

    Private moExtension As clCustomFormControlExtension

#End Region

End Class
