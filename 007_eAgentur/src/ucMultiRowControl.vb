' Base user control that loads, edits and saves the many detail rows that belong to one master
' record, shown in a grid or a combo box. Fill copies the master's context rows into a local
' DataBlock, stores FillBase and calls Requery_internal. On its first run Requery_internal builds
' the field list, a hidden dummy row and the display wrapper returned by InitUI; on every run it
' executes a per-instance query filtered by BuildStaticFilter and loads the results into moRows.
' Edits arrive through Control_EA_Changed and SetCurrentRowField, which set each
' clMasterDetailRow's Action. Save then passes the rows to SaveHelper inside one transaction,
' which inserts, updates or deletes each row, its link row and any nested sub-detail lists. The
' nested classes supply the row type, its bindable list, a type descriptor that exposes every
' field as an "FID" property, and the abstract wrapper.
Imports System.ComponentModel

''' <summary>
''' Base of user controls displaying many datasets of a dependend table.
''' The user controls displaying Rechnungspositionen, Produktgruppen, Extravergütungen, ... are derived.
''' </summary>
''' <remarks></remarks>
Partial Public MustInherit Class ucMultiRowControl
    Implements clDataBlock.IFillable
    Implements ICustomFormControlClearable
    Implements IContextDataBlockProvider

    ''' <summary>
    ''' Becomes True once the first Requery_internal has built moFields, the dummy row and the
    ''' wrapper. Later requeries skip that setup, and moWrapper_NodeSelectionChanged ignores every
    ''' event until it is set.
    ''' </summary>
    Private mbInit As Boolean = False
    ''' <summary>
    ''' Gibt an, ob sich der Inhalt des Controls seit dem letzten Databinding geändert hat.
    ''' </summary>
    Private mbIsDirty As Boolean = False

    ''' <summary>
    ''' The wrapper returned by InitUI. It is declared WithEvents so that its NodeSelectionChanged
    ''' reaches this control. It stays Nothing until the first successful requery, so ActiveRow,
    ''' SelectRow and Save all check it before use.
    ''' </summary>
    Private WithEvents moWrapper As clGridOrComboWrapper
    ''' <summary>
    ''' Represents the currently selected Row (Gridrow or combo entry)
    ''' </summary>
    Public Event SelectionChanged(sender As Object)
    ''' <summary>
    ''' Raised by AddRow before the new row is put into moRows. If a handler sets Cancel, AddRow
    ''' returns Nothing and the row is discarded.
    ''' </summary>
    Public Event RowAdding(oRow As clMasterDetailRow, e As CancelEventArgs)
    ''' <summary>
    ''' Raised by AddRow after the new row has been added to moRows and displayed.
    ''' </summary>
    Public Event RowAdded(oRow As clMasterDetailRow)
    ''' <summary>
    ''' Raised by DeleteRow after the row has left moRows and its Action has been switched to a
    ''' deleted state.
    ''' </summary>
    Public Event RowDeleted(oRow As clMasterDetailRow)

    ''' <summary>
    ''' Gibt an, ob seit dem letzten Laden des DataSets Änderungen durch den Anwender vorgenommen wurden.
    ''' </summary>
    Private mbChanged As Boolean = False

    ''' <summary>
    ''' The effective add permission. The AllowAddnew setter always combines it with
    ''' mbInitializedAllowAddnew, so it can never be True while that limit is False.
    ''' </summary>
    Private mbAllowAddnew As Boolean = False
    Private mbAllowDelete As Boolean = False
    ''' <summary>
    ''' An upper limit for AllowAddnew that takes effect only once. The matching ...Set flag makes
    ''' the first assignment win, and any later assignment only logs a warning.
    ''' </summary>
    Private mbInitializedAllowAddnew As Boolean = True
    Private mbInitializedAllowAddnewSet As Boolean = False
    Private mbInitializedAllowDelete As Boolean = True
    Private mbInitializedAllowDeleteSet As Boolean = False
    ''' <summary>
    ''' A value of -1 means no limit. Otherwise UpdateAllowAddNew turns adding off as soon as
    ''' moRows.Count reaches this value.
    ''' </summary>
    Private mnMaxRows As Integer = -1
    Private mbReadOnlyMode As Boolean = False
    ''' <summary>
    ''' While True, Control_EA_Changed drops incoming field changes. Requery_internal, Fill and
    ''' AddRow set it while they fill or display rows, so values shown by the program are not
    ''' written back as user edits.
    ''' </summary>
    Private mbBlockUpdates As Boolean = False

    ''' <summary>
    ''' The owner for which moEmptyData was last built. GetEmptyData compares it with FillBase.Owner
    ''' to decide whether to rebuild the cache.
    ''' </summary>
    Private mstrEmptyDataOwner As String
    Private moEmptyData As List(Of clRowData.clFieldData)

    ''' <summary>
    ''' Backing field of the shadowing DataBlock property. It holds a lazily created clone of the
    ''' base DataBlock, which keeps detail edits apart from the master's own block.
    ''' </summary>
    Private moCurrentDatablock As clDataBlock

    ''' <summary>
    ''' Masterrow containing all fields used in an empty row (used in FieldData and similar functions)
    ''' </summary>
    Private moDummyRow As clMasterDetailRow

    ''' <summary>
    ''' Enthält das FillBasis-Objekt, von dem aus die Detaildatensätze in dieses Control geladen wurden.
    ''' </summary>
    Public FillBase As clRowIdentifier
    ''' <summary>
    ''' Cleared at the end of each complete Requery_internal.
    ''' </summary>
    Private mbRequeryNeeded As Boolean = False

    ''' <summary>
    ''' Toolbar buttons. Their Click handlers are attached once during the first Requery_internal,
    ''' and their Enabled state follows AllowDelete and AllowAddnew once Initialized is True.
    ''' </summary>
    Friend mDeleteButton As ToolStripButton
    Friend mAddnewButton As ToolStripButton

    ''' <summary>
    ''' The fields used for columns, query fields and new rows. It is rebuilt only in the first
    ''' Requery_internal from ListFields, display-only fields and AdditionalFields, and AddField
    ''' appends to it later.
    ''' </summary>
    Friend moFields As List(Of mdFieldmap.FieldMap.Entry)
    ''' <summary>
    ''' The bound list of detail rows, used as the wrapper's DataSource. Removing or adding rows
    ''' here is what changes the display.
    ''' </summary>
    Friend moRows As New clMasterDetailRowList

    ''' <summary>
    ''' Ensures that ColumnConfig is merged into ListFields only once, even though Requery_internal
    ''' runs many times.
    ''' </summary>
    Private mbColumnConfigApplied As Boolean = False
    ''' <summary>
    ''' Set by DisplayRow and passed to OnDeselectRow on the next selection change, so subclasses
    ''' see the row that is being left.
    ''' </summary>
    Private moLastSelectedRow As clRowIdentifier = Nothing
    ''' <summary>
    ''' While locked, moWrapper_NodeSelectionChanged returns at once. AddRow holds the lock while it
    ''' adds to the bound list and then calls the handler itself exactly once.
    ''' </summary>
    Private moSuppressNodeSelectionChanged As New mdTools.clAutoLock
    ''' <summary>
    ''' The identifier of the last requery. Fill compares the incoming identifier with it before
    ''' requerying, to decide whether to restore the previous selection.
    ''' </summary>
    Private moLastSelectedFillBasis As clRowIdentifier = Nothing
    ''' <summary>
    ''' Set through SetLastFilledRow. QuerySelectedRow uses it to reselect the matching row when the
    ''' same master is filled again.
    ''' </summary>
    Private moLastfilledRow As clMasterDetailRow = Nothing

    ''' <summary>
    ''' Creates the control without a DataBlock. The designer setup runs before Initialized is set.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        ' This call is required by the Windows  Form Designer.
        InitializeComponentInternal()

        ' Add any initialization after the InitializeComponent() call.
        MyBase.Initialized = True
        ' Initialized is set just before this call, so from here on UpdateAddNewButton and the
        ' AllowDelete setter may change the toolbar buttons.
        UserControl_Initialize()
    End Sub

    ''' <summary>
    ''' Same initialization order as the parameterless constructor, but the given DataBlock is
    ''' passed to the base class.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)

        ' This call is required by the Windows  Form Designer.
        InitializeComponentInternal()

        ' Add any initialization after the InitializeComponent() call.
        MyBase.Initialized = True
        UserControl_Initialize()
    End Sub

    ''' <summary>
    ''' Override this method to add custom query conditions
    ''' </summary>
    ''' <param name="oQuery"></param>
    Public MustOverride Sub BuildStaticFilter(oQuery As clQuery, oFillBase As clRowIdentifier)

    ''' <summary>
    ''' Implements the InitUI Method.
    ''' The implementing class needs to return the wrapper object for the selection changed event to work
    ''' </summary>
    Public MustOverride Function InitUI() As clGridOrComboWrapper

    ''' <summary>
    ''' Returns the row to be shown when no detail records exist.
    ''' </summary>
    Public MustOverride Function GetInitialRow(oID As clRowIdentifier) As clMasterDetailRow

    ''' <summary>
    ''' Writes the key fields of the master into the detail row.
    ''' </summary>
    Public MustOverride Function AddKeyFields(oRowData As clRowData, oFillBase As clRowIdentifier) As Boolean

    ''' <summary>
    ''' Counts the entries of moRows itself, not the keys of the Rows dictionary.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property RowCount As Integer
        Get
            Return moRows.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns a dictionary of the rows by their identifier.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Rows As Dictionary(Of clRowIdentifier, clMasterDetailRow)
        Get
            ' A new dictionary is built on every access, with clRowIdentifier as its comparer and
            ' cloned identifiers as keys. Its contents are a snapshot, and two rows with equal
            ' identifiers would make Add throw. DeleteRow(identifier), GetNode and
            ' SelectRow(identifier) each rebuild it.
            Dim dict As New Dictionary(Of clRowIdentifier, clMasterDetailRow)(New clRowIdentifier)
            For Each loRow As clMasterDetailRow In moRows
                dict.Add(loRow.Identifier.Clone, loRow)
            Next
            Return dict
        End Get
    End Property
    ''' <summary>
    ''' Returns the live list. Unlike GetRowData, changes made to the result act on the displayed
    ''' rows directly.
    ''' </summary>
    Friend ReadOnly Property InternalRows As clMasterDetailRowList
        Get
            Return moRows
        End Get
    End Property
    ''' <summary>
    ''' Sort the child rows
    ''' </summary>
    Public Sub ReSort()
        ' Calls the protected RefreshList through RaiseRefresh, which also raises the list's
        ' Refresh event for listeners.
        moRows.RaiseRefresh()
    End Sub
#Region " Properties "

    ''' <summary>
    ''' Gets/sets the CustomFormTitle
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CustomForm As String

    ''' <summary>
    ''' Liste von Feldnamen, nach denen die Liste sortiert ist.
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SortFields As String

    ''' <summary>
    ''' Liste von konstanten Werten die in einem neuen Datensatz mit Leerwerten vorbelegt sind.
    ''' Format similar to AdditionalFields List
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ConstantValues As String

    ''' <summary>
    ''' Die Liste der im Grid anzuzeigenden Felder
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ListFields As String

    ''' <summary>
    ''' Liste weiterer, zusätzlich auszulesender Felder (mit Komma getrennt), die nicht im RowData des Control sichtbar sind
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AdditionalFields As String

    ''' <summary>
    ''' Gets/sets the TableID
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TableID As String

    ''' <summary>
    ''' Is set, when two-table multirowcontrol is used
    ''' </summary>
    ''' <value></value>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LinkTableID As String

    ''' <summary>
    ''' Returns Nothing when TableID is empty; otherwise it looks the ID up in the global TableMap
    ''' on every read.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            If String.IsNullOrEmpty(TableID) Then
                Return Nothing
            End If
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
    ''' <summary>
    ''' Has no empty check. Every caller in this class reads it only after confirming that
    ''' LinkTableID is not empty.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LinkTable As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(LinkTableID)
        End Get
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AllowAddnew As Boolean
        Get
            Return mbAllowAddnew
        End Get
        Set(ByVal value As Boolean)
            ' Example: after InitializedAllowAddNew = False, assigning True still stores False.
            ' The button is updated in either case.
            mbAllowAddnew = (value AndAlso mbInitializedAllowAddnew)
            UpdateAddNewButton()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property InitializedAllowAddNew As Boolean
        Get
            Return mbInitializedAllowAddnew
        End Get
        Set(ByVal value As Boolean)
            ' First write wins. A second assignment keeps the earlier value and only logs a
            ' warning.
            If mbInitializedAllowAddnewSet = False Then
                mbInitializedAllowAddnew = value
                mbInitializedAllowAddnewSet = True
            Else
                mdTracer.TraceWarn("MultiRowControl: InitializedAllowAddNew wurde schon gesetzt")
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property ReadOnlyMode As Boolean
        Get
            Return mbReadOnlyMode
        End Get
        Set(ByVal value As Boolean)
            ' Both flags go through their setters, so turning ReadOnlyMode off re-enables adding
            ' only within the initialized limit, and deleting only within the user's rights.
            mbReadOnlyMode = value
            AllowAddnew = Not value
            AllowDelete = Not value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BlockUpdates As Boolean
        Get
            Return mbBlockUpdates
        End Get
        Set(ByVal value As Boolean)
            ' Public access to the block flag. Code inside this class sets the field directly.
            mbBlockUpdates = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AllowDelete As Boolean
        Get
            Dim res As Boolean = mbAllowDelete
            Return res
        End Get
        Set(ByVal value As Boolean)
            ' All four conditions must hold: the requested value, the save right and the delete
            ' right for TableID, and the initialized limit. Example: value True without the delete
            ' right stores False.
            mbAllowDelete = (value AndAlso mdGlobals.RightsManager.CheckRightSaveAllow(Me.TableID)) AndAlso mdGlobals.RightsManager.CheckRightDeleteAllow(Me.TableID) AndAlso mbInitializedAllowDelete
            ' The button is touched only after construction has set Initialized. Before that, only
            ' the flag is stored.
            If Initialized Then
                If mDeleteButton IsNot Nothing Then
                    mDeleteButton.Enabled = mbAllowDelete
                End If
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property InitializedAllowDelete As Boolean
        Get
            Return mbInitializedAllowDelete
        End Get
        Set(ByVal value As Boolean)
            ' First write wins, exactly as in InitializedAllowAddNew.
            If mbInitializedAllowDeleteSet = False Then
                mbInitializedAllowDelete = value
                mbInitializedAllowDeleteSet = True
            Else
                mdTracer.TraceWarn("MultiRowControl: InitializedAllowDelete wurde schon gesetzt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' -1 means unlimited; UpdateAllowAddNew compares moRows.Count against this value.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MaxRows As Integer
        Get
            Return mnMaxRows
        End Get
        Set(ByVal value As Integer)
            mnMaxRows = value
        End Set
    End Property
    ''' <summary>
    ''' Gibt an, dass beim Füllen nicht die Gridspalten, sondern die gesamten Tabellendaten abgefragt werden.
    ''' </summary>
    <DefaultValue(False)>
    Public Property QueryFullRow As Boolean

    ''' <summary>
    ''' Reports mbChanged, which Requery_internal resets to False after a complete reload.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property changed As Boolean
        Get
            Dim res As Boolean = mbChanged
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Contains the only selected row in MultiSelect = FALSE-Mode
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ActiveRow As clMasterDetailRow
        Get
            ' The hidden dummy row is never reported. The result is Nothing when the wrapper does
            ' not exist yet, when nothing is selected, or when the dummy row is selected.
            If moWrapper Is Nothing Then
                Return Nothing
            Else
                Dim row = moWrapper.SelectedRow
                If row Is Nothing OrElse row Is moDummyRow Then
                    Return Nothing
                Else
                    Return row
                End If
            End If
        End Get
        Set(value As clMasterDetailRow)
            ' Assignments are ignored until InitUI has supplied a wrapper.
            If moWrapper IsNot Nothing Then
                moWrapper.SelectedRow = value
            End If
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property DataBlock As clDataBlock Implements IContextDataBlockProvider.DataBlock
        Get
            ' On first read the base DataBlock is cloned together with its rows, so detail editing
            ' works on a separate copy. Queries and saves still use MyBase.DataBlock.
            If Me.moCurrentDatablock Is Nothing Then
                moCurrentDatablock = MyBase.DataBlock.Clone("ucMasterDetail:CurrentDataBlock", clDataBlock.enCloneFlags.CloneRows, False)
            End If
            Return moCurrentDatablock
        End Get
        Set(ByVal value As clDataBlock)
            moCurrentDatablock = value
        End Set
    End Property

    ''' <summary>
    ''' In AddRow, each item whose UseForAddNew is set writes its current control value into the new
    ''' row.
    ''' </summary>
    Public Property FilterOptions As clMultiRowControlFilterItem()

    ''' <summary>
    ''' When both ColumnConfig and ColumnsName are set, Requery_internal builds ListFields from the
    ''' configured columns and does not call AddColumns.
    ''' </summary>
    Public Property ColumnConfig As String

    Public Property ColumnsName As String

#End Region

    ''' <summary>
    ''' returns a clone of the rowdata 
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRowData() As clMasterDetailRowList
        ' Returns a new list built from moRows. Control_EA_Changed and Requery_internal store such
        ' lists in a master row's SubData.
        Return moRows.Clone
    End Function

    ''' <summary>
    ''' Raised when the constructor is completed. Initialize the Control.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UserControl_Initialize()
        ' Runs once from each constructor and resets QueryFullRow to False.
        Me.QueryFullRow = False
    End Sub

    ''' <summary>
    ''' Saves the changes made to this contorl to the database.
    ''' </summary>
    Public Overridable Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        ' Does nothing before the first requery has created the wrapper.
        If moWrapper Is Nothing Then Exit Sub
        ' Reset any filters currently applied to the wrapper object
        moWrapper.ClearFilter()

        Dim loTrans As clExecLayer.clSQLTransaction = Nothing
        Try
            ' All inserts, updates and deletes below, nested levels included, share this one
            ' transaction.
            loTrans = MyBase.DataBlock.ExecLayer.TryBeginTrans
            DataBlock.Rows.Remove(Me.Table)
            If mdTools.IsNotEmpty(Me.LinkTableID) Then
                DataBlock.Rows.Remove(Me.LinkTable)

                ' Each link row gets key fields twice: first from the master (FillBase), then from
                ' the detail row itself, so that it refers to both sides of the two-table
                ' relation.
                For Each loRow In moRows
                    If loRow.LinkRow IsNot Nothing Then
                        Me.AddKeyFields(loRow.LinkRow, Me.FillBase)
                        ' Keyverknüpfung
                        ' AddKeyFields für die MasterDetail Relation aufrufen.
                        Me.AddKeyFields(loRow.LinkRow, loRow)
                        ' If link and detail tables have the same owner type and both carry a
                        ' config-group column, the link row takes over the detail's ConfigGroup.
                        ' Otherwise a Vertrieb-owned link row with an empty owner gets its table's
                        ' default owner.
                        If Me.LinkTable.OwnerType = Me.Table.OwnerType AndAlso loRow.Table.ContainsConfigGroupColumn AndAlso loRow.Fields.Contains(loRow.Table.ConfigGroupField) AndAlso Me.LinkTable.ContainsConfigGroupColumn Then
                            loRow.LinkRow.ConfigGroup = loRow.ConfigGroup
                        ElseIf Me.LinkTable.OwnerType = mdFieldmap.enOwnerType.enOwnerVertrieb AndAlso mdTools.IsEmpty(loRow.LinkRow.Owner) Then
                            loRow.LinkRow.Owner = loRow.LinkRow.Table.DefaultOwner
                        End If
                    End If
                Next
            End If

            ' The top-level call passes False for the master-delete flag, so each row's own Action
            ' decides what happens to it.
            SaveHelper(MyBase.DataBlock, moRows, Me.ConstantValues, False, oSaveSession)

            ' Commits only after every row has been processed. Any exception rolls back and is
            ' shown to the user instead of being rethrown, so callers cannot tell from the call
            ' that the save failed.
            MyBase.DataBlock.ExecLayer.CommitTrans(loTrans)
        Catch ex As Exception
            'Keine Exception werfen sondern String anzeigen
            MyBase.DataBlock.ExecLayer.RollbackTrans(loTrans)
            ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one level of detail rows and then recurses into each row's SubData. It iterates
    ''' oRows.BaseList rather than the list view. When bMasterActionDelete is True, every row of the
    ''' level is deleted together with its master.
    ''' </summary>
    Private Shared Sub SaveHelper(oDataBlock As clDataBlock, oRows As clMasterDetailRowList, ConstantValues As String, bMasterActionDelete As Boolean, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Dim oLinkedList As Collections.Generic.List(Of clMasterDetailRow) = oRows.BaseList
        Dim rLinkedData As clRowData

        For Each oData As clMasterDetailRow In oLinkedList

            ' When the master row is being deleted, every row still in a live state becomes
            ' enDeleted. Example: a detail row with Action enAdded is switched here and reaches
            ' the delete branch instead of the insert branch.
            If bMasterActionDelete AndAlso mdTools.IsOneOf(oData.Action, mdPublicEnums.enRowAction.enNone, mdPublicEnums.enRowAction.enFilled, mdPublicEnums.enRowAction.enAdded, mdPublicEnums.enRowAction.enChanged) Then
                oData.Action = mdPublicEnums.enRowAction.enDeleted
            End If

            Select Case oData.Action
                ' Insert: constant values are applied first, then the row is inserted, followed by
                ' its link row. The row then becomes enFilled, and RowOriginal is set to
                ' OriginalRow, so that a later change is compared with the saved state.
                Case mdPublicEnums.enRowAction.enAdded
                    AddConstantValues(oDataBlock, ConstantValues, oData)
                    clDataEngine.AddNewData(oDataBlock, oData, Nothing, oSaveSession)
                    If oData.LinkRow IsNot Nothing Then
                        AddConstantValues(oDataBlock, ConstantValues, oData.LinkRow)
                        clDataEngine.AddNewData(oDataBlock, oData.LinkRow, Nothing, oSaveSession)
                    End If
                    oData.Action = mdPublicEnums.enRowAction.enFilled
                    oData.RowOriginal = oData.OriginalRow
                Case mdPublicEnums.enRowAction.enChanged
                    ' Update: only the difference between RowOriginal and the current row is
                    ' written. The link row, by contrast, is passed whole.
                    rLinkedData = oData.RowOriginal.Diff(oData, False, False)
                    AddConstantValues(oDataBlock, ConstantValues, rLinkedData)
                    clDataEngine.UpdateData(oDataBlock, rLinkedData, Nothing, oSaveSession)

                    If oData.LinkRow IsNot Nothing Then
                        AddConstantValues(oDataBlock, ConstantValues, oData.LinkRow)
                        clDataEngine.UpdateData(oDataBlock, oData.LinkRow, Nothing, oSaveSession)
                    End If

                    oData.Action = mdPublicEnums.enRowAction.enFilled

                ' Delete: the link row is deleted recursively before the detail row's original.
                ' enAddedDeleted matches no case, so rows that were never saved are skipped.
                Case mdPublicEnums.enRowAction.enDeleted
                    If oData.LinkRow IsNot Nothing Then
                        clDataEngine.DeleteDataRecursive(oDataBlock, oData.LinkRow, True, oSaveSession)
                    End If
                    oDataBlock.GetDataEngine.DeleteRecordShowError(oDataBlock, oData.RowOriginal, Nothing, Nothing, oSaveSession, Nothing)
            End Select

            ' Child lists are saved after their parent row, so that key fields of newly inserted
            ' parents already exist.
            If oData.SubData IsNot Nothing Then
                For Each loPair In oData.SubData
                    ' This row is placed in the DataBlock under its table while its children are
                    ' saved, so their key linking and queries see it as the master. It is removed
                    ' again after each child list.
                    oDataBlock.Rows(oData.Table) = oData
                    For Each loSubData In loPair.Value
                        ' Untouched children are first filled from the database, so a cascading
                        ' delete or key update works on full data.
                        If loSubData.Action = mdPublicEnums.enRowAction.enNone Then
                            loSubData.Fill(oDataBlock)
                        End If
                        ' Keyverknüpfung
                        If loPair.Key.AddKeyFields(loSubData, oData) Then
                            loSubData.Action = mdPublicEnums.enRowAction.enChanged
                        End If

                    Next
                    'Master-Action wird für die Detaildatensätze mitübernommen. Am einfachsten, wenn Detail und Subdetail die gleiche Control und damit das gleiche ConstantValues-Feld gesetzt haben.
                    SaveHelper(oDataBlock, loPair.Value, loPair.Key.ConstantValues, oData.Action = mdPublicEnums.enRowAction.enDeleted, Nothing)
                    oDataBlock.Rows.Remove(oData.Table)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Speichert die Daten für das aktuelle Feld im derzeitigen Record ab, so dass beim Speichern oder beim Wechsel des Records
    ''' keine Datenverluste auftreten.
    ''' </summary>
    ''' <param name="oFieldData"></param>
    Public Sub SetCurrentRowField(oFieldData As clRowData.clFieldData)
        ' Writes one edited field into the active row. Errors are shown to the user, not thrown,
        ' and without an active row nothing happens.
        Try
            If Me.ActiveRow IsNot Nothing Then
                Dim loRow As clMasterDetailRow = Me.ActiveRow

                'Ist es das Key-Field? 
                If oFieldData.Field IsNot Nothing AndAlso oFieldData.Field Is oFieldData.Field.Table.KeyField AndAlso loRow.Action <> mdPublicEnums.enRowAction.enAdded AndAlso oFieldData.ValueString <> loRow.Key Then
                    'Key  bei Ändern

                    Dim loFields As List(Of clRowData.clFieldData) = loRow.ToFieldDataArray
                    Dim loSubData As Dictionary(Of ucMultiRowControl, clMasterDetailRowList) = Me.ActiveRow.SubData

                    ' for "safety" purposes: we remove the actual row from the list containing displayed data
                    ' this causes the current datarow to disappear as if is would have been deleted
                    Me.ActiveRow.SubData = Nothing
                    ' SubData is detached before the delete. A deleted row without SubData makes
                    ' SaveHelper skip its children, so they are kept and are attached to the
                    ' replacement row instead.
                    Me.DeleteRow(Me.ActiveRow)

                    ' If adding is not allowed or is cancelled, the user is told so and the method
                    ' stops. The old row remains deleted, and whatever row is now active is
                    ' redisplayed.
                    If Me.AddRow() Is Nothing Then
                        ShowInfo(CType(Me.ParentForm, clFormWrapper), _T("Aktuell können keine neuen Datensätze erstellt werden."), _T(""), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                        Try
                            If ActiveRow IsNot Nothing Then
                                DisplayRow(ActiveRow)
                            End If
                        Catch ex As Exception
                            SilentlyIgnoreException(ex)
                        End Try
                        Exit Sub
                    End If

                    ' The new row is now active with Action enAdded, so these recursive calls do
                    ' not re-enter the key-change branch.
                    For Each oCDCData As clRowData.clFieldData In loFields
                        If Not oCDCData.Field.IsSpecialField Then
                            SetCurrentRowField(oCDCData)
                        End If
                    Next

                    ' The new key value is applied last, after the copied fields, so that it
                    ' overwrites the copied old key.
                    SetCurrentRowField(oFieldData)
                    ' we restore the subdata & redisplay the row data
                    Me.ActiveRow.SubData = loSubData
                    DisplayRow(ActiveRow)
                    Exit Sub
                End If

                ' This marks the row enChanged unless it is added or deleted, and raises
                ' PropertyChanged for the bound column.
                loRow.SetFieldData(oFieldData)

                'Unterstützung Kombinierte Tabellen
                If oFieldData.Field IsNot Nothing AndAlso mdTools.IsNotEmpty(Me.LinkTableID) AndAlso oFieldData.Field.Table.TableID = Me.LinkTableID AndAlso loRow.SubRows.Count > 0 Then
                    loRow.SubRows(0).SetFieldData(oFieldData)
                End If

                If oFieldData.Field Is Nothing Then Exit Sub
                Try
                    ' Additionally stores the display text through the row's field indexer.
                    ' Failures of this step are ignored and do not undo SetFieldData.
                    loRow(oFieldData.Field) = oFieldData.Text
                    If mdTools.IsNotEmpty(Me.LinkTableID) AndAlso oFieldData.Field.Table.TableID = Me.LinkTableID AndAlso loRow.SubRows.Count > 0 Then
                        loRow.SubRows(0)(oFieldData.Field) = oFieldData.Text
                    End If
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Liefert den Wert des angegebenen Feldes in der aktiven Zeile
    ''' </summary>
    ''' <param name="oField"></param>
    ''' <returns></returns>
    Public Function GetCurrentRowField(oField As mdFieldmap.FieldMap.Entry) As Object
        Try

            ' The null-conditional operator returns Nothing when no row is active.
            Return Me.ActiveRow?(oField)
        Catch ex As Exception
            ShowError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' (Re-)Loads the data.
    ''' </summary>
    Public Sub Requery()
        ' A reload from the database without a master identifier, so the SubData cache is never
        ' used. The active row is redisplayed afterwards, and any error is swallowed.
        Try
            Requery_internal(Nothing)
            Me.DisplayRow(Me.ActiveRow)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the detail rows for the current FillBase. When oIdentifier is a master row that
    ''' already carries SubData for this control, those rows are loaded from that cache instead of
    ''' the database, and after a database load a copy is stored back into it. The first call also
    ''' builds the columns, the query and the wrapper.
    ''' </summary>
    Private Sub Requery_internal(oIdentifier As clRowIdentifier)
        Try
            ' Runs once. Any ListFields value is discarded with a warning, and the FieldID of
            ' every <column Name=...> element in the named configuration is appended instead.
            ' Example: columns whose names resolve to X and Y give ListFields "X,Y". Names that
            ' resolve to no FieldID are skipped.
            If mdTools.IsNotEmpty(Me.ColumnConfig) AndAlso mdTools.IsNotEmpty(Me.ColumnsName) AndAlso Me.mbColumnConfigApplied = False Then
                If mdTools.IsNotEmpty(Me.ListFields) Then
                    Dim _message = "Eine ColumnConfig ist für das Master-Detail gesetzt. Die ListFields-Eigenschaft wird überschrieben und aus den Columns der ColumnConfig übernommen."
                    mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Warning, "ucMultiRowControl:Requery_internal", _message)
                    Me.ListFields = ""
                End If
                Dim oConfig As XElement = New clFormConfig(SessionInfo?.DataBlock, Me.ColumnConfig).GetConfig(Me.ColumnsName)
                If oConfig IsNot Nothing Then
                    For Each cp As XElement In oConfig.Nodes.OfType(Of XElement)
                        If cp.Name.LocalName.ToLower.Equals("column") Then
                            Dim _field As String = mdGlobals.FieldMap.FieldLookup(cp.Attribute("Name").Value).FieldID
                            If mdTools.IsEmpty(_field) Then
                                Continue For
                            End If

                            If Me.ListFields <> "" Then
                                Me.ListFields &= "," & _field
                            Else
                                Me.ListFields = _field
                            End If
                        End If
                    Next
                End If
                mbColumnConfigApplied = True
            End If
            ' Without ListFields or CustomForm nothing is loaded, and the flags at the end of the
            ' method are not reset.
            If mdTools.IsEmpty(Me.ListFields) OrElse mdTools.IsEmpty(Me.CustomForm) Then Exit Sub
            mbBlockUpdates = True

            moLastSelectedFillBasis = oIdentifier
            ' A Static local in an instance method persists per control instance. The query's
            ' levels and fields are configured once, and only its filters are rebuilt on each
            ' call.
            Static dgd As New clQuery(MyBase.DataBlock.GetDataEngine)

            ' Filled only during the first call, so on later calls the sort-field loop further
            ' down adds nothing.
            Dim moSortFields As New List(Of mdFieldmap.FieldMap.Entry)

            If Not mbInit Then
                Me.SuspendLayout()

                ' Zusätzliche Felder hinzufügen
                Dim moAddFieldList As New List(Of String)

                moFields = New List(Of mdFieldmap.FieldMap.Entry)
                ' Three entry forms are handled: a five-character field ID followed by "(...)"
                ' becomes a display-only field with parameters, a two-character entry adds every
                ' field of that table, and any other entry uses its first five characters after
                ' trimming.
                For Each loField As String In mdToolsPrivate.Split(Me.ListFields, ",", -1, CompareMethod.Text)
                    ' Für Übergabe von Additionalfields als Queryparameter
                    ' Beispiel ListFields: ListFields="VF001,VF003(DisplayValue,oooo)"
                    If loField.Length > 5 AndAlso loField.Chars(5) = "("c Then
                        ' ParsedListField in jedem Durchlauf neu definieren
                        Dim ParsedListField As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(loField.Left(5))
                        ' Gridspalte als DisplayField definieren
                        Dim AddListField As mdFieldmap.clDisplayField = ParsedListField.CreateDisplayOnlyField
                        ' Parameter übergeben
                        AddListField.Parameters = "DisplayValue," & loField.Substring(6, loField.Length - 7)
                        ' If the base field is already listed, the display column's friendly name
                        ' gets " (Bez.)" appended, so that the two headers differ.
                        If moFields.Contains(ParsedListField) Then AddListField.FriendlyName &= " (Bez.)"
                        moFields.Add(AddListField)

                        ' Eingabemaske auf die im Grid angezeigten Felder überprüfen
                        If moFields.Find(Function(oListField As mdFieldmap.FieldMap.Entry) oListField.FieldID = ParsedListField.FieldID AndAlso TypeOf oListField Is mdFieldmap.FieldMap.Entry AndAlso TryCast(oListField, mdFieldmap.FieldMap.Entry) Is Nothing) Is Nothing Then
                            moAddFieldList.Add(ParsedListField.FieldID)
                        End If
                    Else
                        ' Two-character entries name a table ID and add all of its fields at once.
                        If loField.Length = 2 Then
                            moFields.AddRange(mdGlobals.TableMap(loField.Left(2)).Fields)
                        Else
                            moFields.Add(mdGlobals.FieldMap.Item(loField.TrimStart.Left(5)))
                        End If
                    End If
                Next

                ' The dummy row carries a dummy identifier for Table. It serves as the reference
                ' row for sorting, and ActiveRow never reports it.
                moDummyRow = New clMasterDetailRow(New clRowData(mdGlobals.CreateDummyRowIdentifier(MyBase.DataBlock, Me.Table)))
                moRows.Add(moDummyRow)

                If mdTools.IsNotEmpty(Me.SortFields) Then
                    ' Each SortFields entry gives its field by its first five characters. An entry
                    ' ending in "DESC" (case-insensitive) sorts descending. Example: "AB123 DESC"
                    ' adds AB123 with ascending = False.
                    moRows.ApplySortFieldIDs(Me.SortFields.Split({","c}, StringSplitOptions.RemoveEmptyEntries), moDummyRow)
                    For Each loSortField As String In Me.SortFields.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                        moSortFields.Add(mdGlobals.FieldMap.Item(loSortField.Left(5)))
                        dgd.Sort.Add(loSortField.Left(5), Not loSortField.ToUpper.EndsWith("DESC"))
                    Next
                End If

                ' InitUI must return the wrapper. If it returns Nothing, the method exits with
                ' mbInit still False, so the whole setup is repeated on the next call.
                moWrapper = Me.InitUI()
                If moWrapper Is Nothing Then Exit Sub

                ' Columns are created from moFields only when no ColumnConfig is used.
                If mdTools.IsEmpty(Me.ColumnConfig) OrElse mdTools.IsEmpty(Me.ColumnsName) Then
                    moWrapper.AddColumns(moFields)
                End If

                ' The data source is bound before AdditionalFields are appended, so those fields
                ' are queried and kept in the rows but get no grid column.
                moWrapper.DataSource = Me.moRows

                For Each loField As String In mdToolsPrivate.Split(Me.AdditionalFields, ",", -1, CompareMethod.Text)
                    moFields.Add(mdGlobals.FieldMap.Item(loField.Trim.Left(5)))
                Next

                For Each strFieldID In moAddFieldList
                    If moFields.Find(Function(oListField As mdFieldmap.FieldMap.Entry) oListField.FieldID = strFieldID AndAlso TypeOf oListField Is mdFieldmap.FieldMap.Entry AndAlso TryCast(oListField, mdFieldmap.FieldMap.Entry) Is Nothing) Is Nothing Then
                        moFields.Insert(0, mdGlobals.FieldMap.Item(strFieldID))
                    End If
                Next

                ' Because this branch runs only once, each button handler is attached only once.
                If mAddnewButton IsNot Nothing Then AddHandler mAddnewButton.Click, AddressOf AddNewRow
                If mDeleteButton IsNot Nothing Then AddHandler mDeleteButton.Click, AddressOf DeleteCurrentRow

                ' Level 0 of the query reads this control's table. BuildStaticFilter later
                ' restricts it to the current master.
                dgd.GetLevel(0, False)(0).Table = Me.Table

                ' Wenn QueryFullRow=True, alle Tabellenfelder abfragen
                If Me.QueryFullRow Then
                    ' With QueryFullRow, every table field is read instead of only the list and
                    ' additional fields.
                    dgd.GetLevel(0, False)(0).Fields.AddRange(Me.Table.Fields)
                Else
                    dgd.GetLevel(0, False)(0).Fields.AddRange(moFields)
                End If

                ' Hook for subclasses, called after the columns and the level-0 query fields are
                ' in place.
                OnAddColumnsFinished()

                ' In two-table mode, level 1 reads all fields of the link table, so each result
                ' row arrives with a sub-row for the link record.
                If mdTools.IsNotEmpty(Me.LinkTableID) Then
                    dgd.GetLevel(1, True)(0).Table = Me.LinkTable
                    dgd.GetLevel(1, True)(0).Fields.AddRange(Me.LinkTable.Fields)
                End If

                Me.ResumeLayout()
                mbInit = True
            Else
                ' On later calls a difference in count, for example after AddField added a field,
                ' replaces the level-0 field list with moFields.
                If dgd.GetLevel(0, False)(0).Fields.Count <> moFields.Count Then
                    dgd.GetLevel(0, False)(0).Fields.Clear()
                    dgd.GetLevel(0, False)(0).Fields.AddRange(moFields)
                End If
            End If

            ' Sortierfelder, die nicht angezeigt werden, der Query hinzufügen
            For Each loField As mdFieldmap.FieldMap.Entry In moSortFields
                ' Sort fields that are not displayed are still queried, so that sorting has values
                ' to work on.
                If Not moFields.Contains(loField) Then dgd.Fields.Add(loField)
            Next

            ' Filters are cleared and rebuilt for the current FillBase, so conditions from the
            ' previous master do not pile up in the reused query.
            dgd.GetLevel(0, False)(0).StaticFilter.Parts.Clear()
            If dgd.Levels.Length > 1 Then dgd.GetLevel(1, True)(0).StaticFilter.Parts.Clear()
            Me.BuildStaticFilter(dgd, Me.FillBase)

            ' When the master row already holds rows for this control in its SubData, those rows
            ' are shown, including any unsaved edits, instead of the database state.
            If oIdentifier IsNot Nothing AndAlso TypeOf oIdentifier Is clMasterDetailRow AndAlso DirectCast(oIdentifier, clMasterDetailRow).SubData.ContainsKey(Me) Then
                moRows.LoadWithArray(DirectCast(oIdentifier, clMasterDetailRow).SubData(Me))
            Else
                ' Called for its side effect of refreshing the empty-data cache for the current
                ' owner.
                Me.GetEmptyData() 'Liste generieren

                Dim olTempList As New List(Of clMasterDetailRow)
                ' Every result row is cloned and wrapped. The wrapper starts with Action enNone
                ' and keeps a copy in RowOriginal for later diffs.
                For Each loRow As clRowData In dgd.GetData.Rows
                    olTempList.Add(New clMasterDetailRow(loRow.Clone))
                Next

                ' When the master has no detail records, the subclass may supply an initial row
                ' through GetInitialRow.
                If olTempList.Count = 0 Then
                    Dim oNewRow As clMasterDetailRow = Me.GetInitialRow(FillBase)
                    If oNewRow IsNot Nothing Then
                        olTempList.Add(oNewRow)
                    End If
                End If

                ' The current selection is read before the reload, so that it can be selected
                ' again by identifier afterwards if it has a key. With no rows at all, the
                ' currency manager position is reset instead.
                Dim oActiveRow As clMasterDetailRow = Nothing
                If olTempList.Count = 0 Then
                    moWrapper.ResetCurrencyManagerPosition()
                Else
                    oActiveRow = moWrapper.SelectedRow
                End If

                moRows.LoadWithArray(olTempList)

                ' Hook for subclasses to append records that are not saved yet, such as those held
                ' in the DataBlock's unsaved rows.
                Me.OnRequeryAddUnsavedRecords(dgd, Me.FillBase)

                If oActiveRow IsNot Nothing AndAlso Not String.IsNullOrEmpty(oActiveRow.Key) Then
                    moWrapper.SelectRow(oActiveRow.Identifier)
                End If
                'Subdata refreshen

                If oIdentifier IsNot Nothing AndAlso TypeOf oIdentifier Is clMasterDetailRow Then
                    DirectCast(oIdentifier, clMasterDetailRow).SubData(Me) = GetRowData()
                End If
            End If

            ' Runs after loading, so that MaxRows is checked against the new row count.
            UpdateAllowAddNew()
        Catch ex As Exception
            ShowError(ex)
        Finally

            ' The block flag is released even if loading failed.
            If moRows.Count > 0 Then
                moWrapper.AutoFitColumns()

            End If
            mbBlockUpdates = False
        End Try
        ' Reached only when no early Exit Sub was taken. A complete reload counts as unchanged.
        mbChanged = False
        mbRequeryNeeded = False
    End Sub

    ''' <summary>
    ''' Adds no behaviour of its own beyond the base call.
    ''' </summary>
    Protected Overrides Sub OnCreateControl()

        MyBase.OnCreateControl()
    End Sub
    ''' <summary>
    ''' Empty by default. It is called after the query rows have been loaded and before the old
    ''' selection is restored.
    ''' </summary>
    Protected Overridable Sub OnRequeryAddUnsavedRecords(oQuery As clQuery, oFillBase As clRowIdentifier)
    End Sub

    ''' <summary>
    ''' Wird aufgerufen, nachdem die Columns hinzugefügt wurden
    ''' </summary>
    Protected Overridable Sub OnAddColumnsFinished()
    End Sub

    ''' <summary>
    ''' Called when a control embedded in this user control had its content changed (see clDataBlock.IFillable for details)
    ''' </summary>
    ''' <param name="e"></param>
    Public Overridable Sub Control_EA_Changed(sender As Object, e As clRowData.clFieldData)
        ' Ignored while rows are being filled by the program. Otherwise the change is written into
        ' the active row, and the change is raised only if a row is active.
        If mbBlockUpdates Then Exit Sub

        SetCurrentRowField(e)
        If Me.ActiveRow IsNot Nothing Then

            ' A nested multi-row control keeps its own rows, so a fresh copy of them is stored
            ' under that control in the active row's SubData. From there SaveHelper saves them
            ' recursively.
            If TypeOf sender Is ucMultiRowControl Then
                '' Changes in a subcontrol were applied on the there stored datablock
                '' Thus we have to reaquire the data from the subcontrol
                Me.ActiveRow.SubData(CType(sender, ucMultiRowControl)) = CType(sender, ucMultiRowControl).GetRowData
            End If
            RaiseChanged(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Skipped before initialization and while AddRow holds the lock. The order is fixed: deselect
    ''' the previous row, display the new one, then call OnSelectRow with the wrapper's current
    ''' selection.
    ''' </summary>
    Private Sub moWrapper_NodeSelectionChanged(sender As clGridOrComboWrapper, node As clMasterDetailRow) Handles moWrapper.NodeSelectionChanged
        If Not mbInit OrElse moSuppressNodeSelectionChanged.IsLocked Then Exit Sub
        ' Letzten Datensatz abwählen
        OnDeselectRow(moLastSelectedRow)
        Me.DisplayRow(node)
        OnSelectRow(moWrapper.SelectedRow)
    End Sub

    ''' <summary>
    ''' Raises SelectionChanged and records the row for the next OnDeselectRow. An override that
    ''' skips this base call leaves moLastSelectedRow pointing at an older row.
    ''' </summary>
    Public Overridable Sub DisplayRow(oRow As clMasterDetailRow)
        RaiseEvent SelectionChanged(Me)

        moLastSelectedRow = oRow
    End Sub
    ''' <summary>
    ''' After the base repaint, the active row is displayed again, which raises SelectionChanged.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        Me.DisplayRow(Me.ActiveRow)
    End Sub

    ''' <summary>
    ''' Deletes a record from the grid.
    ''' </summary>
    ''' <param name="oPointer">Das Löschen wird mit .Remove durchgeführt, dh. es muss ein gleichwertiges Rowdata im InternalTable stehen.</param>
    Public Sub DeleteRow(oPointer As clRowIdentifier)
        ' Resolved through the Rows dictionary. An identifier that matches no row throws
        ' KeyNotFoundException.
        DeleteRow(Rows(oPointer))
    End Sub

    ''' <summary>
    ''' Deletes a record from the grid.
    ''' </summary>
    ''' <param name="oRow"></param>
    Public Sub DeleteRow(oRow As clMasterDetailRow)
        ' Nothing happens when deleting is not allowed. The position is remembered before removal
        ' so that a neighbouring row can be selected afterwards.
        If AllowDelete Then
            ' Position der zu löschenden Zeile merken
            Dim nSearchIndex As Integer = moRows.IndexOf(oRow)
            moRows.Remove(oRow)

            ' Rows that were never saved become enAddedDeleted, which SaveHelper skips. Every
            ' saved state becomes enDeleted and is removed from the database on Save.
            Select Case oRow.Action
                Case mdPublicEnums.enRowAction.enAdded, mdPublicEnums.enRowAction.enAddedDeleted
                    oRow.Action = mdPublicEnums.enRowAction.enAddedDeleted
                Case mdPublicEnums.enRowAction.enChanged, mdPublicEnums.enRowAction.enFilled, mdPublicEnums.enRowAction.enNone, mdPublicEnums.enRowAction.enDeleted
                    oRow.Action = mdPublicEnums.enRowAction.enDeleted
            End Select

            RaiseEvent RowDeleted(oRow)
            RaiseChanged(Me, oRow.TableID)
            UpdateAllowAddNew()

            ' A row that was not in the list (index -1) counts as past the end, so the last row
            ' gets selected.
            If nSearchIndex < 0 Then nSearchIndex = Math.Max(0, moRows.Count)
            Try
                ' Example: with three rows, deleting index 1 leaves two, and the row that moved up
                ' into index 1 is selected. Deleting index 2 leaves two, and index 1, the new last
                ' row, is selected.
                If nSearchIndex < moRows.Count Then
                    ' Select next
                    moWrapper.SelectedRow = moRows(nSearchIndex)
                    Exit Sub
                ElseIf nSearchIndex >= 0 AndAlso moRows.Count - 1 >= 0 Then
                    ' Select previous
                    moWrapper.SelectedRow = moRows(mdTools.Min(moRows.Count - 1, nSearchIndex))
                    Exit Sub
                End If
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
            ' Reached only when no row remains or the selection failed. An empty display is shown
            ' then.
            DisplayRow(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Erstellt eine clMasterDetailRow. Ist oRowData leer, werden die vorgegebenen Daten eingesetzt
    ''' </summary>
    ''' <param name="oRowData"></param>
    ''' <returns></returns>
    Private Function RowFactory(oRowData As clRowData) As clMasterDetailRow
        ' Only empty rows are prepared. They are marked for adding and filled with the cached
        ' empty data. In two-table mode they also get a link row with a counter key as their
        ' sub-row; otherwise they get the master key fields.
        If oRowData.Status = clRowData.enRowStatus.enEmpty Then
            oRowData.Status = clRowData.enRowStatus.enPreparedForAdding

            For Each loField As clRowData.clFieldData In Me.GetEmptyData
                oRowData.SetFieldData(loField)
            Next

            If mdTools.IsNotEmpty(Me.LinkTableID) Then
                Dim oLinkRow As New clRowData(Me.LinkTable)
                oLinkRow.Status = clRowData.enRowStatus.enPreparedForAdding
                oLinkRow.Key = oLinkRow.Table.GetCounterValue(MyBase.DataBlock)
                oRowData.SubRows.Add(oLinkRow)
            Else
                ' Masterkey Fields eintragen. 
                Me.AddKeyFields(oRowData, Me.FillBase)
            End If
        End If

        ' The constructor adopts a single sub-row as LinkRow, which connects the link row created
        ' above to the detail row.
        Return New clMasterDetailRow(oRowData)
    End Function

    ''' <summary>
    ''' Lässt den Anwender ein weiteres anzuzeigendes Feld auswählen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EditFields()
        ' The IDs of all fields already in moFields go into the filter string, and the user picks
        ' a field of this table in a combo dialog. An empty answer adds nothing.
        Dim strFilter As String = "filter,00000,!" & String.Join(",", moFields.ConvertAll(Of String)(Function(f) f.FieldID).ToArray)
        Dim strNewField As String = frmComboBoxBox.AskEx(MyBase.DataBlock, _T("Liste weiterer, zusätzlich anzuzeigender Felder:"), _T("Laden weiterer Felder"), "fieldmap," & Me.TableID, "", CType(Me.ParentForm, clFormWrapper), frmComboBoxBox.enStyle.enCombo, strFilter)
        If mdTools.IsNotEmpty(strNewField) Then
            Me.AddField(mdGlobals.FieldMap.Item(strNewField))
        End If
    End Sub

    ''' <summary>
    ''' The field is added to moFields and as a column, and every row then loads its value unless it
    ''' already has one. Errors during loading are ignored. The next Requery_internal sees the
    ''' changed count and adds the field to the query.
    ''' </summary>
    Public Sub AddField(oField As mdFieldmap.FieldMap.Entry)
        moFields.Add(oField)
        moWrapper.AddColumns(New mdFieldmap.FieldMap.Entry() {oField})
        Try
            For Each loRow In Me.Rows
                '' Es werden nur Rows modifiziert, die bereits voll geladen sind -> Nicht die SubRows
                loRow.Value.LoadField(MyBase.DataBlock, oField)
            Next
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fügt eine neue Zeile zum Grid hinzu, sofern das Neuanlegen erlaubt ist.
    ''' </summary>
    Public Function AddRow(Optional oRowIdentifier As clRowIdentifier = Nothing) As clRowIdentifier
        'Allow AddNew-Property von außen möglich machen
        Dim oNewRow As clMasterDetailRow = Nothing
        ' Requires both the add flag and the save right for the table. Otherwise the method
        ' returns Nothing without any side effect.
        If mbAllowAddnew AndAlso mdGlobals.RightsManager.CheckRightSaveAllow(Me.TableID) Then
            Try
                mbBlockUpdates = True

                ' The current row is deselected first, so the new row becomes the only selection.
                If Me.ActiveRow IsNot Nothing Then
                    ' Aktive Zeile abwählen
                    Me.moWrapper.SelectedRow = Nothing
                End If
                If oRowIdentifier Is Nothing Then
                    Dim strKey As String
                    strKey = Nothing
                    ' Prüfen, ob ein Zählerwert vergeben werden kann
                    If Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP Then
                        strKey = MyBase.DataBlock.GetDataEngine.CounterValue(MyBase.DataBlock, Table.KeyField)
                    ElseIf Table.KeyField.FieldType = mdFieldmap.enFieldType.enString AndAlso clAddNewHelper.TableCanUseAutoCounter(Table.TableID) Then
                        strKey = MyBase.DataBlock.GetDataEngine.CounterValue(MyBase.DataBlock, Table.KeyField)
                    End If

                    oRowIdentifier = New clRowIdentifier(strKey, Table.DefaultOwner(FillBase), Table)
                End If

                ' A fully built row that is passed in is used as it is, with its Action unchanged.
                ' Any other identifier is turned into a fresh enAdded row whose fields exclude
                ' display-only fields.
                If TypeOf (oRowIdentifier) Is clMasterDetailRow Then
                    ' Zeile ist bereits voll
                    oNewRow = DirectCast(oRowIdentifier, clMasterDetailRow)
                Else
                    oNewRow = Me.RowFactory(New clRowData(oRowIdentifier, moFields.Where(Function(oField) TypeOf oField IsNot mdFieldmap.clDisplayField)))
                    oNewRow.Action = mdPublicEnums.enRowAction.enAdded
                End If

                If FilterOptions IsNot Nothing Then
                    For Each oItem In FilterOptions
                        If oItem.UseForAddNew Then
                            oNewRow.SetFieldData(oItem.FilterField, oItem.GetControlValue)
                        End If
                    Next
                End If

                Dim cargs As New CancelEventArgs
                RaiseEvent RowAdding(oNewRow, cargs)
                ' A cancelled add returns here. The Finally block still releases the block flag,
                ' and the row is never put into moRows.
                If cargs.Cancel Then Return Nothing

                ' Adding to the bound list may make the wrapper report a selection change. The
                ' lock suppresses that, and the handler is called explicitly just below so that it
                ' runs exactly once.
                Using moSuppressNodeSelectionChanged.Lock
                    moRows.Add(oNewRow)
                End Using
                Me.moWrapper_NodeSelectionChanged(moWrapper, oNewRow)
                RaiseEvent RowAdded(oNewRow)

                ' Control als Changed markieren
                Me.RaiseChanged(Me, oNewRow.FieldData(oNewRow.Table.KeyField))

                ' Re-evaluates MaxRows now that one more row is present.
                Me.UpdateAllowAddNew()
            Catch ex As Exception
                ShowError(ex)
            Finally
                mbBlockUpdates = False
            End Try

            ' The wrapper selection is set only after the block flag has been released.
            moWrapper.SelectedRow = oNewRow

            If Me.FillBase.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerVertrieb AndAlso oNewRow.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt AndAlso oNewRow.Owner <> Me.FillBase.Table.DefaultOwner Then
            End If
            Return oNewRow
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Update AddNew button state depending on existing lines
    ''' </summary>
    Private Sub UpdateAllowAddNew()
        ' Example: with MaxRows = 3 and three rows, adding is switched off. Otherwise adding
        ' depends on ReadOnlyMode and the save right, still limited by the initialized value
        ' inside the setter.
        If mnMaxRows > -1 AndAlso moRows.Count >= mnMaxRows Then
            Me.AllowAddnew = False
        Else
            Me.AllowAddnew = Not ReadOnlyMode AndAlso mdGlobals.RightsManager.CheckRightSaveAllow(Me.TableID)
        End If
    End Sub

    Private Sub UpdateAddNewButton()
        ' The button is not touched before construction has set Initialized.
        If Not Me.Initialized Then Exit Sub

        If mAddnewButton IsNot Nothing Then mAddnewButton.Enabled = Me.AllowAddnew
    End Sub

    ''' <summary>
    ''' ConstantValues has the form "FIELD,value|FIELD,value". Each pair is split at the first comma
    ''' only, so a value may contain commas, and pairs without a comma are skipped.
    ''' </summary>
    Friend Shared Sub AddConstantValues(oDataBlock As clDataBlock, ConstantValues As String, oRow As clRowData)
        If mdTools.IsNotEmpty(ConstantValues) Then

            For Each usDefaultValue In ConstantValues.Split("|"c)
                Dim strKeyValue = usDefaultValue.Split(","c, 2)
                If strKeyValue.Length > 1 Then
                    Select Case strKeyValue(1)
                        ' "@UID" is replaced by the UID from the global settings.
                        Case "@UID"
                            oRow.SetFieldData(New clRowData.clFieldData(strKeyValue(0), mdGlobals.Settings.UID))
                        Case Else
                            ' "@" followed by exactly five characters that form a known field ID
                            ' copies that field's value from the DataBlock. Example:
                            ' "AB123,@CD456" sets AB123 to the DataBlock's value of CD456. Any
                            ' other value is written literally.
                            If strKeyValue(1).StartsWith("@"c) AndAlso strKeyValue(1).Length = 6 AndAlso mdGlobals.FieldMap.ContainsKey(strKeyValue(1).Substring(1, 5)) Then
                                oRow.SetFieldData(New clRowData.clFieldData(strKeyValue(0), oDataBlock.GetFieldData(strKeyValue(1).Substring(1, 5))))
                            Else
                                oRow.SetFieldData(New clRowData.clFieldData(strKeyValue(0), strKeyValue(1)))
                            End If
                    End Select
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Add here any code needed when initializing the custom form in edit mode
    ''' </summary>
    Public Overridable Sub InitCF()

    End Sub

    ''' <summary>
    ''' Hook used to implement IContextDataBlockProvider
    ''' Here we return the datablock of the current detailtable selection.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property InternalGetDataBlock As clDataBlock
        Get
            ' A Static local in an instance property, so the ancestor search with a limit of 10
            ' runs once per control. Its result, found or Nothing, is kept even if the control is
            ' moved to another parent later.
            Static od As ucMasterDetail = mdTools.FindAncestor(Of ucMasterDetail)(Me.Parent, 10)
            If od IsNot Nothing Then
                Return od.DataBlock
            Else
                Return MyBase.InternalGetDataBlock
            End If
        End Get
    End Property


    ''' <summary>
    ''' Implementation of clDataBlock.IFillable.Fill
    ''' </summary>
    ''' <param name="nMode"></param>
    ''' <param name="oIdentifier"></param>
    ''' <remarks></remarks>
    Public Overridable Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oIdentifier As clRowIdentifier, Optional oControlData As Dictionary(Of String, Object) = Nothing) Implements clDataBlock.IFillable.Fill

        ' Every row of the master's DataBlock except this control's own table is cloned into the
        ' local DataBlock. That gives the detail rows their master context, and the local copies
        ' cannot change the master's rows.
        For Each loRowInfo As KeyValuePair(Of mdFieldmap.TableMap.Entry, clRowData) In MyBase.DataBlock.Rows
            If loRowInfo.Key IsNot Me.Table Then
                If Me.DataBlock.Rows.ContainsKey(loRowInfo.Key) Then
                    DataBlock.Rows(loRowInfo.Key) = loRowInfo.Value.Clone
                Else
                    DataBlock.Rows.Add(loRowInfo.Key, loRowInfo.Value.Clone)
                End If
            End If

        Next
        ' The unsaved-row list is taken over from the master's DataBlock.
        DataBlock.ListUnsavedRows = MyBase.DataBlock.ListUnsavedRows
        Me.FillBase = oIdentifier

        Try
            mbBlockUpdates = True

            ' Daten in den Grid einklinken
            If (nMode And clDataBlock.enFillMode.enFillFields) = clDataBlock.enFillMode.enFillFields Then
                ' This must be computed before Requery_internal overwrites moLastSelectedFillBasis
                ' with the new identifier.
                Dim iscurrFillBase As Boolean = moLastSelectedFillBasis IsNot Nothing AndAlso moLastSelectedFillBasis = oIdentifier
                Me.Requery_internal(oIdentifier)

                If Me.moRows.Count > 0 Then
                    If iscurrFillBase Then
                        ' When the same master is filled again, the previously filled row is
                        ' selected again if possible. A different master starts at the first row.
                        moWrapper.SelectedRow = Me.QuerySelectedRow
                    Else
                        moWrapper.SelectedRow = Me.moRows.Item(0)
                    End If

                Else
                    moWrapper.SelectedRow = Nothing
                End If

                Me.DisplayRow(moWrapper.SelectedRow)

                ' Reapplies the add and delete flags, which refreshes the button states and
                ' rechecks the rights.
                ShowRights()
            End If

        Catch

            ' Any exception is swallowed here. The block flag is reset on this error path only;
            ' after a successful load, Requery_internal's Finally has already cleared it.
            mbBlockUpdates = False
        End Try

        mbIsDirty = False
    End Sub

    ''' <summary>
    ''' Leert den Grid und alle angebundenen Objekte.
    ''' </summary>
    Public Overridable Sub Clear() Implements ICustomFormControlClearable.Clear
        ' The selection is cleared before the rows are removed.
        ActiveRow = Nothing
        moRows.Clear()
    End Sub

    ''' <summary>
    ''' If the record is locked for editing, the QuerySelectedRow method gets row to be displayed on LastFilledRow. 
    ''' </summary>
    ''' <param name="row"> row to be selected.</param>
    Public Sub SetLastFilledRow(row As clMasterDetailRow)
        ' Only stores the row. It takes effect when Fill next calls QuerySelectedRow for the same
        ' master.
        moLastfilledRow = row
    End Sub

    ''' <summary>
    ''' Shows a dialog to edit the given record.
    ''' </summary>
    ''' <param name="row">row to be edited.</param>
    ''' <returns>True if edit was not cancelled</returns>
    Public Function EditRow(row As clMasterDetailRow) As Boolean
        ' A clone of the row is put into the base DataBlock under its table, so the dialog works
        ' on that copy.
        Dim cf As frmCustomFormDialog
        cf = New frmCustomFormDialog(MyBase.DataBlock, Me.CustomForm, "Datensatz bearbeiten", "", True, False, Nothing, False, False)
        MyBase.DataBlock.Rows(row.Table) = row.Clone()

        ' On OK, every field value returned by the dialog is written back through SetFieldData,
        ' which marks the row as changed.
        If cf.ShowAndFill(row.Identifier, True) = DialogResult.OK Then
            For Each loFieldData In cf.GetFieldData
                row.SetFieldData(loFieldData)
            Next

            ' If the dialog turned the row that was prepared for adding into a Ready record in the
            ' DataBlock, the row is switched to enChanged, and its original data comes from the
            ' DataBlock, so that Save updates it instead of inserting it again.
            If MyBase.DataBlock.GetRow(row.Table).Identifier = row.Identifier AndAlso MyBase.DataBlock.GetRow(row.Identifier, False, False).Status <> row.Status AndAlso row.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso MyBase.DataBlock.GetRow(row.Table).Status = clRowData.enRowStatus.enReady Then
                row.Action = mdPublicEnums.enRowAction.enChanged
                row.Status = MyBase.DataBlock.GetRow(row.Table).Status
                row.OriginalRow = MyBase.DataBlock.GetRow(row.Table)
                row.RowOriginal = MyBase.DataBlock.GetRow(row.Table)
            End If

            RaiseChanged(Me, row)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the row whose identifier equals the last filled row, or else the first row. With an
    ''' empty list, Item(0) fails, so Fill calls it only when rows exist.
    ''' </summary>
    Friend Overridable Function QuerySelectedRow() As clMasterDetailRow
        If moLastfilledRow IsNot Nothing Then
            For Each d In moRows
                If d.Identifier.Equals(moLastfilledRow.Identifier) Then
                    Return d
                End If
            Next
        End If
        Return moRows.Item(0)
    End Function

    ''' <summary>
    ''' The cache is rebuilt when it is missing or when FillBase's owner text differs from the owner
    ''' it was built for. Rebuilding also clears the data of Table's row in the local DataBlock.
    ''' </summary>
    Public Function GetEmptyData() As List(Of clRowData.clFieldData)
        If moEmptyData Is Nothing OrElse Not mdTypes.MakeText(FillBase.Owner).Equals(mstrEmptyDataOwner) Then
            moEmptyData = New List(Of clRowData.clFieldData)
            DataBlock.GetRow(Table).ClearData()
            mstrEmptyDataOwner = If(FillBase Is Nothing, Nothing, FillBase.Owner)
        End If

        Return moEmptyData
    End Function

    ''' <summary>
    ''' Resolved through the Rows dictionary, so an unknown identifier throws.
    ''' </summary>
    Public Function GetNode(oIdentifier As clRowIdentifier) As clMasterDetailRow
        Return Rows(oIdentifier)
    End Function

    ''' <summary>
    ''' Select a row of the control.
    ''' </summary>
    ''' <param name="oIdentifier">The row to be selected. If Nothing, the selection is cleared.</param>
    Public Sub SelectRow(oIdentifier As clRowIdentifier)
        ' Nothing clears the selection. Any other identifier must match a row, or the dictionary
        ' lookup throws.
        SelectRow(If(oIdentifier Is Nothing, Nothing, Rows(oIdentifier)))
    End Sub

    ''' <summary>
    ''' Select a row by key.
    ''' </summary>
    ''' <param name="strKey"></param>
    Public Sub SelectRow(strKey As String)
        ' An empty key clears the selection. If Table is Nothing, nothing happens at all.
        If String.IsNullOrEmpty(strKey) Then
            SelectRow(CType(Nothing, clRowIdentifier))
        Else
            Dim strOwner As String = Nothing

            ' prüfen, ob Tabelle vorhanden ist
            If Me.Table IsNot Nothing Then
                ' Ownerschlüssel der Tabelle ermitteln
                If Me.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt OrElse Me.Table.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator Then
                    strOwner = FillBase.Owner
                Else
                    strOwner = Me.Table.DefaultOwner
                End If

                ' Zeile anhand Schlüssel und Ownerschlüssel finden
                SelectRow(New clRowIdentifier(strKey, strOwner, Table))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Select a row.
    ''' </summary>
    ''' <param name="oRow"></param>
    Public Sub SelectRow(oRow As clMasterDetailRow)
        ' Ignored until the wrapper exists.
        If moWrapper IsNot Nothing Then moWrapper.SelectedRow = oRow
    End Sub

    ''' <summary>
    ''' Übergibt die Rechte an alle Unterelemente
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowRights()
        ' Assigning the flags to themselves runs the setters again, which rechecks the rights,
        ' applies the initialized limits and updates the buttons.
        Me.AllowAddnew = Me.mbAllowAddnew
        Me.AllowDelete = Me.mbAllowDelete
    End Sub

    ''' <summary>
    ''' Called before OnSelectRow
    ''' </summary>
    ''' <param name="rid"></param>
    Protected Overridable Sub OnDeselectRow(rid As clRowIdentifier)

    End Sub

    ''' <summary>
    ''' Called when a row could be selected. ActiveRow property will be nonempty.
    ''' </summary>
    ''' <param name="rid"></param>
    Protected Overridable Sub OnSelectRow(rid As clRowIdentifier)

    End Sub

    Private Sub AddNewRow()
        ' Click handler for the add button; the returned row is not used.
        Me.AddRow()
    End Sub
    Private Sub DeleteCurrentRow()
        ' A confirmation is asked only when the global setting requires it and the row is Ready,
        ' meaning it is stored. Any answer other than No deletes the row.
        If Me.ActiveRow IsNot Nothing AndAlso (mdGlobals.Settings.DBProps.MasterDetailDeleteWithoutQuestion.Value OrElse Me.ActiveRow.Status <> clRowData.enRowStatus.enReady OrElse MsgBox(_T("Sind Sie sicher, dass Sie diesen Datensatz löschen möchten?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, _T("Löschen")) <> MsgBoxResult.No) Then
            Me.DeleteRow(Me.ActiveRow)
        End If
    End Sub

    ''' <summary>
    ''' The type description provider lets data binding see every FieldMap field as a property named
    ''' "FID" plus its FieldID.
    ''' </summary>
    <System.ComponentModel.TypeDescriptionProviderAttribute(GetType(clMasterDetailRowDescriptionProvider))>
    Public Class clMasterDetailRow
        Inherits clRowData
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Tracks what Save must do: enNone or enFilled do nothing, while enAdded inserts,
        ''' enChanged updates and enDeleted deletes. enAddedDeleted rows are skipped.
        ''' </summary>
        Public Action As mdPublicEnums.enRowAction = mdPublicEnums.enRowAction.enNone
        ''' <summary>
        ''' contains the assigned sub-detail-datablock
        ''' </summary>
        Public SubData As New Dictionary(Of ucMultiRowControl, clMasterDetailRowList)
        ''' <summary>
        ''' Bei 2-Tabellen Multiselect wird der Link Datensatz hier gehalten
        ''' </summary>
        Public LinkRow As clRowData
        ''' <summary>
        ''' Contains the RowData Object of the data it was built from
        ''' </summary>
        Public RowOriginal As clRowData

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' RowOriginal is a clone of the source row, so later edits do not change the baseline that
        ''' Diff and Delete use. Only a row with exactly one sub-row gets a LinkRow.
        ''' </summary>
        Public Sub New(oRow As clRowData)
            MyBase.New(oRow)
            Me.Action = mdPublicEnums.enRowAction.enNone
            ' If Detail record is in database, RowOriginal needs to be set,
            ' otherwise update fails
            Me.RowOriginal = oRow.Clone
            If oRow.SubRows IsNot Nothing AndAlso oRow.SubRows.Count = 1 Then
                Me.LinkRow = oRow.SubRows(0)
            End If
        End Sub

        ''' <summary>
        ''' Lädt das Angegebene Feld sofern dieses nicht bereits geladen ist
        ''' </summary>
        ''' <param name="oDataBlock">Der Datenblock aus dem gefüllt werden soll</param>
        ''' <param name="oField">Das zu ladende Feld</param>
        ''' <remarks>Nur Aufzurufen für Rows die Korrekt geladen sind, um doppelte Entries zu vermeiden, welche beim unüberlegten Anfügen entstehen: Me.Fields nicht blind anfügen</remarks>
        Public Sub LoadField(oDataBlock As clDataBlock, oField As mdFieldmap.FieldMap.Entry)
            ' Loads the value only if the field is missing, through GetDom with DOMFirst for this
            ' row's identifier. This avoids duplicate field entries.
            If Not ContainsField(oField) Then MyBase.SetFieldData(oField, clDataEngine.GetDom(oDataBlock, oField.FieldID, enDOMFunction.DOMFirst, Me.Identifier, True))
        End Sub

        ' Füllen der Rowobjecte aus dem Datablock ohne Action-Status
        Public Sub Fill(oDataBlock As clDataBlock)
            ' Marks the row as filled, re-reads its original from the DataBlock and overwrites its
            ' values with the formatted ones. The fields of the first sub-row (the link record)
            ' are merged into this row as well.
            Me.Action = mdPublicEnums.enRowAction.enFilled
            Me.RowOriginal = oDataBlock.QueryRow(Me.RowOriginal)
            For Each oField In Me.RowOriginal.ToFieldDataArray

                MyBase.SetFieldData(FormattedValue(oField))
            Next

            If Me.SubRows.Count > 0 Then
                For Each oField In oDataBlock.QueryRow(Me.SubRows(0)).ToFieldDataArray
                    MyBase.SetFieldData(FormattedValue(oField))
                Next
            End If

        End Sub

        'Muss einmalig im MasterDetail mit formatierten Daten gefüllt werden.
        Private Shared Function FormattedValue(oFieldData As clRowData.clFieldData) As clRowData.clFieldData
            ' Strings, Doubles and Decimals are replaced by their formatted text, so the grid
            ' shows the same text an entry form would. Other types are passed through unchanged.
            If TypeOf oFieldData.Value Is String OrElse TypeOf oFieldData.Value Is Double OrElse TypeOf oFieldData.Value Is Decimal OrElse TypeOf oFieldData.Value Is Double Then
                Return New clRowData.clFieldData(oFieldData.Field, oFieldData.FormattedText)
            Else
                Return oFieldData
            End If
        End Function

        ''' <summary>
        ''' Sets a Field and Adjust the action to changed
        ''' </summary>
        ''' <param name="oFieldData"></param>
        Public Overloads Sub SetFieldData(oFieldData As clRowData.clFieldData)
            ' The Action becomes enChanged unless the row is added or deleted, in which case those
            ' states are kept. Changed is set even when the field is Nothing, but then no data is
            ' written.
            If Not mdTools.IsOneOf(Me.Action, mdPublicEnums.enRowAction.enAdded, mdPublicEnums.enRowAction.enDeleted, mdPublicEnums.enRowAction.enAddedDeleted) Then
                Me.Action = mdPublicEnums.enRowAction.enChanged
            End If
            Me.Changed = True
            If oFieldData.Field IsNot Nothing Then
                MyBase.SetFieldData(oFieldData)
                ' The property name matches clFieldIDPropertyDescriptor's name, so the bound grid
                ' refreshes just that column.
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("FID" & oFieldData.FieldID))
            End If
        End Sub
        ''' <summary>
        ''' Routed through the field-data overload, so the Action rules and PropertyChanged apply.
        ''' </summary>
        Public Overloads Sub SetFieldData(oField As mdFieldmap.FieldMap.Entry, vValue As Object)
            SetFieldData(New clRowData.clFieldData(oField, vValue))
        End Sub

        ''' <summary>
        ''' Same routing as above, with the field given by its ID.
        ''' </summary>
        Public Overloads Sub SetFieldData(strField As String, vValue As Object)
            SetFieldData(New clRowData.clFieldData(strField, vValue))
        End Sub

        ''' <summary>
        ''' Bulk assignments are split into single calls, so that every field updates the Action and
        ''' raises PropertyChanged.
        ''' </summary>
        Public Overrides Sub SetFieldData(oFields As IEnumerable(Of clRowData.clFieldData))
            For Each oField In oFields
                SetFieldData(oField)
            Next
        End Sub

        ''' <summary>
        ''' Returns the cached sub-row with the given identifier, or queries it from the DataBlock
        ''' and caches it. A new row's Action follows its status: PreparedForAdding gives enAdded,
        ''' Ready gives enFilled.
        ''' </summary>
        Public Function GetSubData(oDataBlock As clDataBlock, oRI As clRowIdentifier) As clMasterDetailRow
            Dim retVal As clMasterDetailRow
            ' A Static local in an instance method, so each row creates one ucMasterDetail that
            ' serves only as its dictionary key.
            Static oSubDataKey As New ucMasterDetail
            If Me.SubData.Count = 0 Then
                Me.SubData.Add(oSubDataKey, New clMasterDetailRowList)
            End If
            retVal = Me.SubData(oSubDataKey).FirstOrDefault(Function(r) r.Identifier.Equals(oRI))
            If retVal Is Nothing Then
                retVal = New clMasterDetailRow(oDataBlock.QueryRow(oRI))
                If retVal.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    retVal.Action = mdPublicEnums.enRowAction.enAdded
                End If
                If retVal.Status = enRowStatus.enReady Then
                    retVal.Action = mdPublicEnums.enRowAction.enFilled
                End If
                Me.SubData(oSubDataKey).Add(retVal)
            End If
            Return retVal
        End Function

    End Class
    ''' <summary>
    ''' Bindable list of detail rows, used as the wrapper's data source and as the value type of
    ''' SubData.
    ''' </summary>
    Public Class clMasterDetailRowList
        Inherits clBindingListView(Of clMasterDetailRow)

        Public Sub New()
            MyBase.New
        End Sub
        Public Sub New(oList As IEnumerable(Of clMasterDetailRow))
            MyBase.New(oList)
        End Sub
        Public Sub New(oToClone As clBindingListView(Of clMasterDetailRow))
            MyBase.New(oToClone)
        End Sub
        ''' <summary>
        ''' Builds a new list through the copy constructor.
        ''' </summary>
        Public Function Clone() As clMasterDetailRowList
            Return New clMasterDetailRowList(Me)
        End Function
        ''' <summary>
        ''' RaiseRefresh liefert sauberen Zugriff auf das protected RefreshList
        ''' </summary>
        Public Event Refresh()
        ''' <summary>
        ''' The protected list refresh is run first and the Refresh event is raised afterwards.
        ''' </summary>
        Public Sub RaiseRefresh()
            MyBase.RefreshList()
            RaiseEvent Refresh()
        End Sub
    End Class
    ''' <summary>
    ''' Returns the same descriptor for every type and instance, so all rows share one property set.
    ''' </summary>
    Public Class clMasterDetailRowDescriptionProvider
        Inherits System.ComponentModel.TypeDescriptionProvider
        Public Overrides Function GetTypeDescriptor(objectType As System.Type, instance As Object) As System.ComponentModel.ICustomTypeDescriptor
            Static oDescriptor As CustomTypeDescriptor = New clMasterDetailRowDescriptor
            Return oDescriptor
        End Function
    End Class
    Public Class clMasterDetailRowDescriptor
        Inherits ComponentModel.CustomTypeDescriptor
        ''' <summary>
        ''' The descriptors are built on the first call, one per FieldMap entry, and cached. Fields
        ''' added to FieldMap afterwards are not exposed.
        ''' </summary>
        Public Overrides Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection
            Static moPropertyDescriptorCollection As System.ComponentModel.PropertyDescriptorCollection = Nothing

            If moPropertyDescriptorCollection Is Nothing Then
                Dim moDescriptors(mdGlobals.FieldMap.Count - 1) As PropertyDescriptor
                Dim c As Integer = 0
                For Each oEntry In mdGlobals.FieldMap.Values
                    moDescriptors(c) = New clFieldIDPropertyDescriptor(oEntry, Nothing)
                    c += 1
                Next
                moPropertyDescriptorCollection = New System.ComponentModel.PropertyDescriptorCollection(moDescriptors)
            End If
            Return moPropertyDescriptorCollection
        End Function
        ''' <summary>
        ''' Attribute filters are ignored; the full cached set is always returned.
        ''' </summary>
        Public Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
            Return Me.GetProperties()
        End Function

        Public Class clFieldIDPropertyDescriptor
            Inherits System.ComponentModel.PropertyDescriptor
            Private moField As mdFieldmap.FieldMap.Entry
            Private mstrLookup As String
            Public Sub New(oField As mdFieldmap.FieldMap.Entry, strLookup As String)
                ' Named "FID" plus the FieldID, which is the same name that SetFieldData passes in
                ' PropertyChanged.
                MyBase.New("FID" & oField.FieldID, Nothing)
                moField = oField
                mstrLookup = strLookup
            End Sub
            Public Overrides ReadOnly Property IsReadOnly As Boolean
                Get
                    Return False
                End Get
            End Property
            Public Overrides Sub SetValue(component As Object, value As Object)
                ' Writes the value through SetFieldData on the row.
                CType(component, clRowData).SetFieldData(moField, value)
            End Sub
            Public Overrides Function CanResetValue(component As Object) As Boolean
                Return False
            End Function
            Public Overrides Sub ResetValue(component As Object)
            End Sub
            Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
                Return False
            End Function
            Public Overrides ReadOnly Property ComponentType As System.Type
                Get
                    Return GetType(clMasterDetailRow)
                End Get
            End Property
            Public Overrides ReadOnly Property PropertyType As System.Type
                Get
                    ' The property type follows the field's .NET type, so the grid can choose a
                    ' suitable column editor.
                    Return moField.GetNETType
                End Get
            End Property
            Public Overrides Function GetValue(component As Object) As Object
                If component Is Nothing OrElse Not TypeOf component Is clRowData Then
                    Return Nothing
                Else
                    Dim oRowData As clRowData = CType(component, clRowData)
                    ' The value is found by the field's index in the row. A slot whose data is
                    ' Nothing returns Nothing without reading the field data.
                    Dim nIndex As Integer = oRowData.Fields.FindIndex(Function(fld) fld.FieldID = moField.FieldID)
                    If oRowData.Data(nIndex) Is Nothing Then
                        Return Nothing
                    Else
                        Return oRowData.FieldData(oRowData.Fields(nIndex)).Value
                    End If
                End If
            End Function
        End Class
    End Class
    ''' <summary>
    ''' Abstract adapter over a grid or combo box. Subclasses bind DataSource, report the selection
    ''' through RaiseNodeSelectionChanged, and apply columns, filters and selection on request.
    ''' </summary>
    Public MustInherit Class clGridOrComboWrapper
        ' Represents a Wrapper class for displaying a row in a selection control like a grid or a combobox
        Public MustOverride Sub Init(oBaseObject As Object)
        Public MustOverride Property SelectedRow As clMasterDetailRow
        Public MustOverride Sub AddColumns(oField As IEnumerable(Of mdFieldmap.FieldMap.Entry))
        ''' <summary>
        ''' Sets the current datasource of the wrapper to the supplied object
        ''' </summary>
        ''' <remarks>Parameter muss nicht zwangsweise vom Typ clMasterDetailRowList sein</remarks>
        Public MustOverride Property DataSource As Object
        ''' <summary>
        ''' Takes all columns and adjusts their width to fit the contents
        ''' </summary>
        Public MustOverride Sub AutoFitColumns()

        Public MustOverride Sub ClearFilter()

        Public MustOverride Sub ResetCurrencyManagerPosition()
        ''' <summary>
        ''' Selects Row
        ''' </summary>
        ''' <param name="clRowIdentifier"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub SelectRow(clRowIdentifier As clRowIdentifier)
        ''' <summary>
        ''' Event for user- or program-initiated selection change
        ''' </summary>
        Public Event NodeSelectionChanged(sender As clGridOrComboWrapper, node As clMasterDetailRow)
        ''' <summary>
        ''' Friend so that derived wrappers in the same assembly can raise the event from their
        ''' control's own selection events.
        ''' </summary>
        Friend Sub RaiseNodeSelectionChanged(node As clMasterDetailRow)
            RaiseEvent NodeSelectionChanged(Me, node)
        End Sub
        Public Event NodeDoubleClick(sender As clGridOrComboWrapper, node As clMasterDetailRow)
        ''' <summary>
        ''' Raised by derived wrappers when a row is double-clicked.
        ''' </summary>
        Friend Sub RaiseNodeDoubleClick(node As clMasterDetailRow)
            RaiseEvent NodeDoubleClick(Me, node)
        End Sub
    End Class
End Class
