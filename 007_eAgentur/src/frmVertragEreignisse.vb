' Shows the events linked to the current record and its parent rows, and lets the user add, edit,
' view, re-edit, export and delete them. Fill resolves the parent row IDs and product lists
' through clArchiveManager, keeps the parent identifiers for the add actions, loads events through
' GetEvents into moItems and rebuilds the add-option list. GetEvents merges rows from three query
' helpers (GetEKs, GetEVs, GetEBs) into one sorted list. Adding and editing both go through
' ShowItemEditDialog, which copies event properties into the data block, shows
' frmEditEventItemDialog and writes changed fields and sub-events back. Save persists every listed
' item and deletes the removed ones together with their dependent rows, while broker notifications
' trigger list refills.
Option Explicit On

Imports eAgentur.Net.Tools
Imports System.ComponentModel

Public Class frmVertragEreignisse
    Inherits frmDataPaneForm
    Implements ICustomFormRelatedSavable, INotificationListener

    ''' <summary>
    ''' List bound to gridEvents. Fill replaces it on every call, and Save works through both its
    ''' items and its Deleted collection.
    ''' </summary>
    Private moItems As New clBindingListView(Of clEvent)
    ''' <summary>
    ''' Starts as True. Fill forces it to True for its duration and restores the value it found, so
    ''' nested Fill calls keep the outer state.
    ''' </summary>
    Private mbBlockUpdates As Boolean = True

    ''' <summary>
    ''' Parent identifiers found by Fill. All four are reset at the start of each Fill and stay
    ''' Nothing when no parent of that table exists. The add actions return these directly instead
    ''' of asking the user for a target.
    ''' </summary>
    Private mriCustomer As clRowIdentifier = Nothing
    Private mriContract As clRowIdentifier = Nothing
    Private mriCarer As clRowIdentifier = Nothing
    Private mriAddress As clRowIdentifier = Nothing

    ''' <summary>
    ''' Button texts for the add dialog, rebuilt by CreateAddEventOptions on each Fill. Each entry
    ''' carries a numeric result code that btnAdd_Click maps to an action.
    ''' </summary>
    Private mcolAddOptions As New List(Of String)

    ''' <summary>
    ''' Translates the controls, sets tooltips and the title after the base load. When central
    ''' events are enabled, it also shows an info message through ShowInfoOnce.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        ToolTips.SetToolTip(btDelete, _T(""))
        ToolTips.SetToolTip(btDelete, _T(""))
        ToolTips.SetToolTip(btReEditDocument, _T(""))
        ToolTips.SetToolTip(btExport, _T(""))

        Me.SetTitle(_T(""))

        If Settings.DBProps.UseCentralEvents.Value Then
            ShowInfoOnce(Me, _T(""))
        End If

    End Sub

    ''' <summary>
    ''' Without a data explorer the re-edit button keeps its designer visibility.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitializeComponentInternal()
        Me.Initialized = True
    End Sub

    ''' <summary>
    ''' Shows the re-edit button only when the archive keeps an additional editable document. This
    ''' matches the ".editable" file check in UpdateCanReEditDocumentButton.
    ''' </summary>
    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)

        Me.InitializeComponentInternal()
        Me.Initialized = True

        btReEditDocument.Visible = Settings.DBProps.ArchiveKeepAdditionalEditableDocument.Value
    End Sub

    ''' <summary>
    ''' Search box styling is applied only for non-system themes.
    ''' </summary>
    Private Sub frmVertragEreignisse_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not clTheme.IsSystemTheme Then
            SearchTextBox.Styling()
        End If
    End Sub

    Private Sub InitializeComponentInternal()
        InitializeComponent()

        btAdd.Image = IconStore.GetImage("add", 16, clIconStore.enIconState.NormalIcon)
        btDelete.Image = IconStore.GetImage("delete", 16, clIconStore.enIconState.NormalIcon)
        btReEditDocument.Image = IconStore.GetImage("word", 16, clIconStore.enIconState.NormalIcon)
        btExport.Image = IconStore.GetImage("document", 16, clIconStore.enIconState.NormalIcon)

        gridEvents.SearchTextBoxControl = SearchTextBox

        clNotificationBroker.Register(clEvent.cstrListChanged, Me)
    End Sub

    ''' <summary>
    ''' Runs in two passes. First every item still in moItems is saved without updating its file
    ''' hash. Then each deleted event is handled, and the EM rows that reference it must be removed
    ''' before the event row itself. The oSaveSession argument is not used.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing) Implements ICustomFormRelatedSavable.Save
        For Each oEvent As clEvent In moItems
            oEvent.SaveWithoutFileHashUpdate(Nothing, Nothing)
        Next

        For Each oEvent As clEvent In moItems.Deleted
            Dim oSubEventSQL As New clSQLQueryNew(xtbl.EM.Table, enSqlFlags.None)
            ' Matches EM rows whose three listed fields refer to the deleted event's identifier.
            oSubEventSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oEvent.Identifier, "7J800", "7J801", "7J802"))

            ' A fresh bulk container is used per deleted event, so each event's dependent rows are
            ' saved in their own batch. An event with no dependent rows produces an empty batch.
            Dim orowsSubEvents As New clRowObjectsBulk

            For Each oSubEventRow As clRowData In oSubEventSQL.GetRowDataList(DataBlock)
                oSubEventRow.DeleteBulk(orowsSubEvents)
            Next

            orowsSubEvents.Save(DataBlock, Nothing, Nothing, True, Nothing)

            ' The event row is deleted only after its dependent rows have been saved as deleted.
            oEvent.Delete()
        Next
    End Sub


    ''' <summary>
    ''' Loads an event row into the data block, then loads or selects the parent rows it points to,
    ''' so later field reads resolve against them. Events of table 72 load the row named by field
    ''' 72610, and table 71 loads the row named by 71650. Table 70 selects contract, customer and
    ''' parent customer in that order. Any other table ID only loads the event row.
    ''' </summary>
    Public Shared Sub SetParentRowIDsInDataBlock(oDataBlock As clDataBlock, riEvent As clRowIdentifier)
        oDataBlock.GetRow(riEvent, False, False)

        If riEvent.TableID = "72" Then
            ' Uses the event's owner together with the key stored in the event's own field.
            Dim riParentCustomer As New clRowIdentifier(oDataBlock("72610").ValueString, riEvent.Owner, xtbl.KU.Table)
            oDataBlock.GetRow(riParentCustomer, False, False)
        ElseIf riEvent.TableID = "70" Then
            Dim riContract As New clRowIdentifier(oDataBlock("70620").ValueString, riEvent.Owner, xtbl.VT.Table)
            Dim riCustomer As New clRowIdentifier(oDataBlock("70610").ValueString, riEvent.Owner, xtbl.BN.Table)
            Dim riParentCustomer As clRowIdentifier

            If Not riContract.IsEmpty Then
                ' Must come before the customer fallback below, because that fallback reads 20610
                ' from the data block after the contract row has been selected.
                oDataBlock.SetUniqueID(riContract)
            End If

            ' Customer fallback: an event with a contract but no customer key takes the key from
            ' field 20610.
            If riCustomer.IsEmpty AndAlso Not riContract.IsEmpty Then
                riCustomer.Key = oDataBlock("20610").ValueString
            End If

            If Not riCustomer.IsEmpty Then
                oDataBlock.SetUniqueID(riCustomer)
            End If

            ' Coalesce takes 80710 and falls back to 20710 when it is empty. The customer key is
            ' reused, so an empty customer key leaves this identifier empty and it is skipped.
            riParentCustomer = New clRowIdentifier(riCustomer.Key, Coalesce(oDataBlock("80710").ValueString, oDataBlock("20710").ValueString), xtbl.KU.Table)
            If Not riParentCustomer.IsEmpty Then
                oDataBlock.SetUniqueID(riParentCustomer)
            End If
        ElseIf riEvent.TableID = "71" Then
            Dim riCarer = New clRowIdentifier(oDataBlock("71650").ValueString, riEvent.Owner, xtbl.BE.Table)
            oDataBlock.GetRow(riCarer, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Captures the current grid selection before reloading and computes the products and parent
    ''' IDs used by the queries. It rebinds the grid to a new list and restores the selection,
    ''' falling back to the first row. The add options are rebuilt last.
    ''' </summary>
    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        Dim bTmpSuppressEvents As Boolean

        ' The previous value is kept so an outer caller's blocking state survives this call.
        bTmpSuppressEvents = mbBlockUpdates
        mbBlockUpdates = True

        ' Clearing first means a parent missing from this record cannot leave a stale identifier
        ' from the previous one.
        ClearCurrentIdentifiers()

        '20190201 list of relevant products
        Dim colProducts As List(Of String) = clArchiveManager.GetProductList(DataBlock, oIdentifier)

        'list of selected events, to select them if found
        Dim arrSelectedIDs As clRowIdentifier() = gridEvents.SelectedIdentifiers

        'get parent row IDs of the event or file
        Dim arrParentRowIDs As IEnumerable(Of clRowIdentifier) = clArchiveManager.GetParentRowIDs(DataBlock, oIdentifier)

        '20210119 if call form address events -> add all possible events from other tables
        '20211001: also claim documents, table 50
        If oIdentifier.TableID = "B0" Then
            ' Only parents of tables 10 and 50 add their products. Duplicates are not removed, so
            ' a product can appear twice in the joined IN list, which does not change the result.
            For Each oParentIdentifier As clRowIdentifier In arrParentRowIDs
                Select Case oParentIdentifier.TableID
                    Case "10"
                        colProducts.AddRange(clArchiveManager.GetProductList(DataBlock, oParentIdentifier))
                    Case "50"
                        colProducts.AddRange(clArchiveManager.GetProductList(DataBlock, oParentIdentifier))
                End Select
            Next
        End If

        ' The base fill runs after the product and parent lookups, which use only the identifier
        ' passed in.
        MyBase.Fill(nMode, oIdentifier)

        ' For a B0 fill, the fill identifier itself is the address and the other three identifiers
        ' stay Nothing. Otherwise each parent sets the field for its table, and a later parent of
        ' the same table overwrites an earlier one.
        If oIdentifier IsNot Nothing AndAlso oIdentifier.TableID = "B0" Then
            mriAddress = oIdentifier
        Else
            For Each oParentID In arrParentRowIDs
                Dim tableID = oParentID.TableID
                Select Case tableID
                    Case "B0"
                        mriAddress = oParentID
                    Case "10"
                        mriCustomer = oParentID
                    Case "20"
                        mriContract = oParentID
                    Case "50"
                        mriCarer = oParentID
                End Select
            Next
        End If

        ' The column configuration is set before DataSource, so binding uses the configured
        ' columns.
        gridEvents.ColumnConfiguration = Configuration.GetConfig("MainColumns")

        ' Products are joined with commas, and GetEVs turns them into an IN list. For example
        ' {"A","B"} becomes "A,B", then IN ('A','B'). An empty product list becomes "", and GetEVs
        ' then returns Nothing, so no table-70 events are listed.
        moItems = GetEvents(DataBlock, arrParentRowIDs, chkShowChilds.Checked, String.Join(",", colProducts.ToArray))
        gridEvents.DataSource = moItems

        'restore selected ids
        gridEvents.SelectedIdentifiers = arrSelectedIDs

        'select first row if nothing is selected
        If gridEvents.SelectedItem Is Nothing Then
            ' Reached when none of the previously selected identifiers exist in the new list, or
            ' nothing was selected before.
            gridEvents.SelectFirstRow(False)
        End If

        ' Restored before CreateAddEventOptions, which does not depend on the flag.
        mbBlockUpdates = bTmpSuppressEvents

        ' Needs the product list with the additions made for address fills, so it runs after the
        ' event queries.
        CreateAddEventOptions(arrParentRowIDs, colProducts)
    End Sub

    ''' <summary>
    ''' The set of options depends on which parent tables are present and on whether any product
    ''' applies. For example, parents {"B0","10"} with no products give Adresse (1000), Kunde (3000)
    ''' and Abbrechen (10000). Abbrechen is always added last.
    ''' </summary>
    Private Sub CreateAddEventOptions(arrParentRowIDs As IEnumerable(Of clRowIdentifier), colProducts As List(Of String))
        mcolAddOptions.Clear()

        Dim strParents As New List(Of String)
        strParents.AddRange(arrParentRowIDs.Select(Function(oId) oId.TableID))

        ' Any one of these parent tables is enough for the address option.
        If strParents.Any(Function(strTableId) strTableId.IsAnyOf("10", "80", "20", "B0", "H0", "50")) Then
            mcolAddOptions.Add(_Option("Adresse", 1000))
        End If

        If strParents.Contains("50") Then
            mcolAddOptions.Add(_Option("Vermittler", 2000))
        End If

        '20210826: Change due to task 17500
        If strParents.Contains("10") Then
            mcolAddOptions.Add(_Option("Kunde", 3000))
        End If

        ' Having at least one product enables this option even without a matching parent. The same
        ' holds for the contract option below.
        If strParents.Contains("80") OrElse colProducts.Count > 0 Then
            mcolAddOptions.Add(_Option("Beteiligung", 4000))
        End If

        '2021 11 28: Here Vertrag is added because Kunde info is present
        '20210826: Change due to task 17500
        If strParents.Contains("20") OrElse colProducts.Count > 0 Then
            mcolAddOptions.Add(_Option("Vertrag", 5000))
        End If

        ' The mandatory-document and complaint options appear only when products exist.
        If colProducts.Count > 0 Then
            mcolAddOptions.Add(_Option("Pflicht-Dokument", 6000))
        End If

        If colProducts.Count > 0 Then
            mcolAddOptions.Add(_Option("Beschwerde", 7000))
        End If

        mcolAddOptions.Add(_Option("Abbrechen", 10000))
    End Sub

    ''' <summary>
    ''' Called at the start of every Fill.
    ''' </summary>
    Private Sub ClearCurrentIdentifiers()
        mriCustomer = Nothing
        mriContract = Nothing
        mriCarer = Nothing
        mriAddress = Nothing
    End Sub

    ''' <summary>
    ''' Scrolls the selected row into view and refreshes the delete button for the new selection.
    ''' </summary>
    Public Sub SelectRow(ri As clRowIdentifier)
        gridEvents.SelectedIdentifier = ri
        gridEvents.EnsureVisible(gridEvents.SelectedRow)

        UpdateDeleteButton()
    End Sub

    ''' <summary>
    ''' Toggling refills with the current FillBase. The checkbox value reaches every query helper as
    ''' bIncludeChilds.
    ''' </summary>
    Private Sub chkShowChilds_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowChilds.CheckedChanged
        Fill(clDataBlock.enFillMode.enFillAll, FillBase)
    End Sub

    ''' <summary>
    ''' After each rebind, the button states are recomputed for whatever row is selected now.
    ''' </summary>
    Private Sub gridEvents_DataBindingComplete(sender As Object, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles gridEvents.DataBindingComplete
        UpdateCanReEditDocumentButton()
        UpdateDeleteButton()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example O'Neil
    ''' becomes O''Neil. A Nothing value is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeSqlValue(strValue As String) As String
        If strValue Is Nothing Then Return Nothing
        Return strValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Queries EK rows for a customer key (riKU), an address key (riAD) or both. Both together are
    ''' combined with OR. Returns Nothing when neither is given. Rows are restricted to the owner
    ''' and to 72801 = 0. They are also restricted by the rights filter, and optionally to children
    ''' and to one source record. They are sorted descending on three fields.
    ''' </summary>
    Private Shared Function GetEKs(oDataBlock As clDataBlock, riKU As clRowIdentifier, riAD As clRowIdentifier, riEx As clRowIdentifier, bIncludeChilds As Boolean) As DataRowCollection
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
        oSQL.From.Table = xtbl.EK.Table

        If riAD IsNot Nothing AndAlso riKU IsNot Nothing Then
            oSQL.Where.Parts.Add(New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, New ISQL() {
                New clSQLQueryNew.clCondition("72610", riKU.Key),
                New clSQLQueryNew.clCondition("726B0", riAD.Key)
            }))
        ElseIf riAD IsNot Nothing Then
            oSQL.Where.AddSimplePart("726B0", riAD.Key)
        ElseIf riKU IsNot Nothing Then
            oSQL.Where.AddSimplePart("72610", riKU.Key)
        Else
            Return Nothing
        End If

        ' When both identifiers are given, the owner of riKU is used for the whole query,
        ' including the address branch of the OR.
        oSQL.Where.AddSimplePart("72999", If(riKU, riAD).Owner)
        oSQL.Where.AddSimplePart("72801", 0)

        ' The rights condition is added only when it parses to a non-empty expression.
        Dim strCondition As String = RightsManager.GetFilterCondition("72")
        If Not String.IsNullOrEmpty(strCondition) Then
            Dim oCC As New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(oDataBlock, strCondition, Nothing, Nothing))
            If Not String.IsNullOrEmpty(oCC.Expression) Then
                oSQL.Where.Parts.Add(oCC)
            End If
        End If

        If Not bIncludeChilds Then
            ' IsNull maps a missing source table to '', so rows without a source stay included.
            ' Only rows sourced from tables 70 or 72 are excluded.
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNOT("IsNull(EK_SourceTable, '') IN ('70', '72')"))
        End If

        ' riEx restricts the result to events whose source table, key and owner equal the given
        ' identifier.
        If riEx IsNot Nothing Then
            oSQL.Where.AddSimplePart("72806", riEx.TableID)
            oSQL.Where.AddSimplePart("72807", riEx.Key)
            oSQL.Where.AddSimplePart("72808", riEx.Owner)
        End If

        oSQL.Sort.Add("72002", False)
        oSQL.Sort.Add("72903", False)
        oSQL.Sort.Add("72000", False)

        ' Returns the Rows collection of a new table, so callers can check Count directly.
        Return oDataBlock.DataEngine.GetDataTableFromQuery(oSQL, True, Nothing, -1).Rows
    End Function

    ''' <summary>
    ''' Same pattern as GetEKs for EB rows of one riBE identifier. A missing identifier returns
    ''' Nothing. Without children, only rows sourced from table 71 are excluded.
    ''' </summary>
    Private Shared Function GetEBs(oDataBlock As clDataBlock, riBE As clRowIdentifier, riEx As clRowIdentifier, bIncludeChilds As Boolean) As DataRowCollection
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
        oSQL.From.Table = xtbl.EB.Table

        If riBE Is Nothing Then Return Nothing
        oSQL.Where.AddSimplePart("71650", riBE.Key)
        oSQL.Where.AddSimplePart("71999", riBE.Owner)
        oSQL.Where.AddSimplePart("71801", 0)

        If Not bIncludeChilds Then
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNOT("IsNull(EB_SourceTable, '') IN ('71')"))
        End If

        If riEx IsNot Nothing Then
            oSQL.Where.AddSimplePart("71806", riEx.TableID)
            oSQL.Where.AddSimplePart("71807", riEx.Key)
            oSQL.Where.AddSimplePart("71808", riEx.Owner)

        End If

        Dim strCondition As String = RightsManager.GetFilterCondition("71")
        If Not String.IsNullOrEmpty(strCondition) Then
            Dim oCC As New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(oDataBlock, strCondition, Nothing, Nothing))
            If Not String.IsNullOrEmpty(oCC.Expression) Then
                oSQL.Where.Parts.Add(oCC)
            End If
        End If

        oSQL.Sort.Add("71002", False)
        oSQL.Sort.Add("71903", False)
        oSQL.Sort.Add("71000", False)

        Return oDataBlock.DataEngine.GetDataTableFromQuery(oSQL, True, Nothing, -1).Rows
    End Function

    ''' <summary>
    ''' Builds raw SQL for EV rows. Returns Nothing when no products are given or when neither
    ''' identifier is present. The condition matches the event's own columns or the joined
    ''' contract's columns: by customer owner and key, and also by riVT's owner when riVT has an
    ''' empty key. When riVT has a key, the contract branch matches on contract owner and number
    ''' instead. All values pass through EscapeSqlValue.
    ''' </summary>
    Private Shared Function GetEVs(oDataBlock As clDataBlock, riKU As clRowIdentifier, riVT As clRowIdentifier, riEx As clRowIdentifier, bIncludeChilds As Boolean, strProducts As String) As DataRowCollection
        If String.IsNullOrEmpty(strProducts) Then Return Nothing

        If riKU Is Nothing AndAlso riVT Is Nothing Then Return Nothing

        Dim strCondition As String

        If riVT Is Nothing Then
            strCondition = String.Format("((IsNull(EV_t70t10owner, '') = '{0}' AND IsNull(EV_MgNr, '') = '{1}')                      " & vbCrLf &
                "        OR (VT_t20t10owner = '{0}' AND VT_MgNr = '{1}'))", EscapeSqlValue(riKU.Owner), EscapeSqlValue(riKU.Key))
        Else
            If String.IsNullOrEmpty(riVT.Key) Then
                strCondition = String.Format("((IsNull(EV_t70t10owner, '') = '{0}' AND IsNull(EV_MgNr, '') = '{1}' AND EV_Owner = '{2}') " & vbCrLf &
                    "        OR (VT_t20t10owner = '{0}' AND VT_MgNr = '{1}' AND VT_Owner = '{2}'))", EscapeSqlValue(riKU.Owner), EscapeSqlValue(riKU.Key), EscapeSqlValue(riVT.Owner))
            Else
                strCondition = String.Format("((IsNull(EV_t70t10owner, '') = '{0}' AND IsNull(EV_MgNr, '') = '{1}' AND EV_Owner = '{2}') " & vbCrLf &
                    "        OR (VT_Owner = '{2}' AND VT_VertragsNr = '{3}'))", EscapeSqlValue(riKU.Owner), EscapeSqlValue(riKU.Key), EscapeSqlValue(riVT.Owner), EscapeSqlValue(riVT.Key))
            End If
        End If

        If Not bIncludeChilds Then
            ' Appended as text, so it applies to the whole parenthesised condition built above.
            strCondition += vbNewLine & "    AND IsNull(EV_SourceTable, '') NOT IN ('70', '72')"
        End If

        If riEx IsNot Nothing Then
            ' Mirrors the riEx restriction of GetEKs, using the EV source columns.
            strCondition += vbNewLine & String.Format("    AND EV_SourceTable = '{0}' AND EV_SourceID = '{1}' AND EV_SourceOwner = '{2}'", EscapeSqlValue(riEx.TableID), EscapeSqlValue(riEx.Key), EscapeSqlValue(riEx.Owner))
        End If

        Dim strFinalCondition As String

        ' Rights filters of tables 70 and 20 are both ANDed on, each only when the setting is
        ' non-empty.
        Dim strRightsCondition As String = RightsManager.GetFilterCondition("70")
        If Not String.IsNullOrEmpty(strRightsCondition) Then
            Dim strVertragsCondition As String = New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(oDataBlock, strRightsCondition, Nothing, Nothing)).Expression

            If Not String.IsNullOrEmpty(strCondition) Then
                strCondition += vbNewLine & " AND (" & strVertragsCondition & " )"
            End If

        End If

        strRightsCondition = RightsManager.GetFilterCondition("20")
        If Not String.IsNullOrEmpty(strRightsCondition) Then
            Dim strVertragsCondition As String = New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(oDataBlock, strRightsCondition, Nothing, Nothing)).Expression

            If Not String.IsNullOrEmpty(strCondition) Then
                strCondition += vbNewLine & " AND (" & strVertragsCondition & " )"
            End If

        End If

        ' 20210513 - get events for each product:
        strFinalCondition = String.Format("SELECT crm_EV_EreignisseVertrag.*
FROM crm_EV_EreignisseVertrag
LEFT OUTER JOIN Agentur_VT_Vertraege ON VT_VertragsNr = EV_Key AND VT_Owner = EV_Owner
WHERE EV_IsProperty = 0 AND EV_Owner IN ('" & EscapeSqlValue(strProducts).Replace(",", "','") & "')
    AND {0}
ORDER BY EV_TerminBeginn DESC, EV_Created DESC, EV_ID DESC", strCondition)

        ' Runs a full SELECT. It left-joins contracts on key and owner, so the VT_ columns are
        ' null for events without a contract. It keeps EV_IsProperty = 0 and owners from the
        ' product list, with commas replaced after escaping, for example "A,B" becomes 'A','B'.
        ' The SQL order is later replaced by the sort in GetEvents.
        Return oDataBlock.DataEngine.GetDataTableFromQuery(strFinalCondition, True, Nothing, -1).Rows
    End Function

    ''' <summary>
    ''' Sorts parent IDs by table, then runs the query helpers and wraps each row in a clEvent
    ''' tagged "72", "70" or "71". It returns a list sorted by StartDate and then Created, both
    ''' descending.
    ''' </summary>
    Public Shared Function GetEvents(oDataBlock As clDataBlock, arrParentRowIDs As IEnumerable(Of clRowIdentifier), bIncludeChilds As Boolean, strProducts As String) As clBindingListView(Of clEvent)
        Dim oItems As New clBindingListView(Of clEvent)
        Dim arrAllRowsAD As New List(Of clRowIdentifier)
        Dim arrAllRowsBE As New List(Of clRowIdentifier)
        Dim riAD As clRowIdentifier = Nothing
        Dim riVT As clRowIdentifier = Nothing
        Dim riCase As clRowIdentifier = Nothing

        For Each oRowID As clRowIdentifier In arrParentRowIDs
            ' A Nothing entry is classified by mdFieldmap.DummyRow's table ID instead of throwing.
            Select Case (If(oRowID, mdFieldmap.DummyRow.Identifier).TableID)
                Case "10" 'akte adresse
                    arrAllRowsAD.Add(oRowID)
                Case "B0" 'adresse
                    ' B0, 20 and event-table parents are kept singly, so the last one of each
                    ' table wins. Tables 10 and 50 are kept as lists.
                    riAD = oRowID
                Case "20" 'vertrag
                    riVT = oRowID
                Case "50"
                    arrAllRowsBE.Add(oRowID)
                Case "72", "70", "71"
                    ' An event-table parent becomes riCase, which every helper receives as riEx.
                    ' This limits all results to events sourced from that event.
                    riCase = oRowID
                Case "80"
                    '20200128 - beteiligungen not relevant here
            End Select
        Next

        '20200207: beteiligung als Akte, kunde
        If arrAllRowsAD.Count < 2 Then
            Dim riSingleAD As clRowIdentifier = Nothing
            If arrAllRowsAD.Any Then
                riSingleAD = arrAllRowsAD(0)
            End If
            Dim oDSEk As System.Data.DataRowCollection = GetEKs(oDataBlock, riSingleAD, riAD, riCase, bIncludeChilds)
            Dim odsEv As System.Data.DataRowCollection = GetEVs(oDataBlock, riSingleAD, riVT, riCase, bIncludeChilds, strProducts)
            'Get all events for Address/Customer
            If oDSEk IsNot Nothing AndAlso oDSEk.Count > 0 Then
                For Each row As DataRow In oDSEk
                    oItems.Add(New clEvent(oDataBlock, New clRowData("72", row)))
                Next
            End If
            If odsEv IsNot Nothing AndAlso odsEv.Count > 0 Then
                For Each row As DataRow In odsEv
                    oItems.Add(New clEvent(oDataBlock, New clRowData("70", row)))
                Next
            End If

        Else
            Dim oDSEk As System.Data.DataRowCollection

            'Get all events for Address/Customer 
            oDSEk = GetEKs(oDataBlock, Nothing, riAD, riCase, bIncludeChilds)
            If oDSEk IsNot Nothing AndAlso oDSEk.Count > 0 Then
                For Each row As DataRow In oDSEk
                    oItems.Add(New clEvent(oDataBlock, New clRowData("72", row)))
                Next
            End If

            'Get all events for Contract
            For Each oRowID As clRowIdentifier In arrAllRowsAD
                oDSEk = GetEKs(oDataBlock, oRowID, Nothing, riCase, bIncludeChilds)
                Dim oDSEv As System.Data.DataRowCollection = GetEVs(oDataBlock, oRowID, riVT, riCase, bIncludeChilds, strProducts)
                If oDSEk IsNot Nothing AndAlso oDSEk.Count > 0 Then
                    For Each row As DataRow In oDSEk
                        oItems.Add(New clEvent(oDataBlock, New clRowData("72", row)))
                    Next
                End If
                If oDSEv IsNot Nothing AndAlso oDSEv.Count > 0 Then
                    For Each row As DataRow In oDSEv
                        oItems.Add(New clEvent(oDataBlock, New clRowData("70", row)))
                    Next
                End If
            Next

        End If

        ' Get all events for Carer
        For Each oRowID As clRowIdentifier In arrAllRowsBE
            ' One EB query is made per "50" parent, in both branches.
            Dim oDS As System.Data.DataRowCollection = GetEBs(oDataBlock, oRowID, riCase, bIncludeChilds)
            If oDS IsNot Nothing AndAlso oDS.Count > 0 Then
                For Each row As DataRow In oDS
                    oItems.Add(New clEvent(oDataBlock, New clRowData("71", row)))
                Next
            End If
        Next

        ' Because rows from several queries are concatenated, the final order comes from this
        ' in-memory sort. The properties are looked up by name on clEvent.
        Dim lstSorting As New List(Of System.ComponentModel.ListSortDescription)

        lstSorting.Add(New System.ComponentModel.ListSortDescription(TypeDescriptor.GetProperties(GetType(clEvent)).Find("StartDate", False), System.ComponentModel.ListSortDirection.Descending))
        lstSorting.Add(New System.ComponentModel.ListSortDescription(TypeDescriptor.GetProperties(GetType(clEvent)).Find("Created", False), System.ComponentModel.ListSortDirection.Descending))

        oItems.ApplySort(New System.ComponentModel.ListSortDescriptionCollection(lstSorting.ToArray))

        Return oItems
    End Function

    ''' <summary>
    ''' Builds the custom form name from a table prefix and a class suffix. For example, a table 72
    ''' complaint targeting B0 gives "Adresse_EreignisBeschwerde". An unlisted table gives no
    ''' prefix, and any class other than complaint gives "Ereignis".
    ''' </summary>
    Private Shared Function GetEventCustomForm(oEvent As clEvent) As String
        Dim strResult As String = ""

        Select Case oEvent.TableID
            Case "70"
                strResult = "Vertrag_"
            Case "72"
                If oEvent.TargetTable.TableID = "B0" Then
                    strResult = "Adresse_"
                Else
                    strResult = "Kunde_"
                End If
            Case "71"
                strResult = "Mitarbeiter_"
        End Select

        Select Case oEvent.EventClass
            Case clEvent.enEventClass.enEvent, clEvent.enEventClass.enMandatoryDoc
                strResult += "Ereignis"
            Case clEvent.enEventClass.enComplaint
                strResult += "EreignisBeschwerde"
            Case Else
                strResult += "Ereignis"
        End Select


        Return strResult
    End Function

    ''' <summary>
    ''' Builds a localized title from the class description and the event's target. An unlisted
    ''' table gives an empty title.
    ''' </summary>
    Private Shared Function GetEventDialogTitle(oEvent As clEvent) As String
        Dim strDescription As String = GetDescription(oEvent.EventClass)
        Dim strTitle As String = String.Empty

        Select Case oEvent.TableID
            Case "72"
                strTitle = _TF("{0} zum Kunden {1}", strDescription, oEvent.TargetID)
            Case "70"
                If String.IsNullOrEmpty(oEvent.TargetID) Then
                    strTitle = _TF("{0} zur Beteiligung ", strDescription, oEvent.TargetOwner)
                Else
                    strTitle = _TF("{0} zum Vertrag {1}/{2})", strDescription, oEvent.TargetID, oEvent.TargetOwner)
                End If
            Case "71"
                strTitle = _TF("{0} zum Vermittler {1}", strDescription, oEvent.TargetID)
        End Select

        Return strTitle
    End Function

    ''' <summary>
    ''' Copies the event into the data block, shows the edit dialog and, on OK, applies only changed
    ''' fields, adds sub-events to oItems and fills in missing target keys. The event's
    ''' InitialFillFinished state is carried around the dialog.
    ''' </summary>
    Public Shared Function ShowItemEditDialog(oDataBlock As clDataBlock, oEvent As clEvent, oItems As clBindingListView(Of clEvent), Optional frmParent As frmManagedForm = Nothing) As DialogResult
        Dim strCustomNameSuffix As String = GetEventCustomForm(oEvent)
        Dim strTitle As String = GetEventDialogTitle(oEvent)

        Dim oFrm As New frmEditEventItemDialog(oDataBlock, strCustomNameSuffix, strTitle, "", True)
        Dim odctActive As New Dictionary(Of String, Object)

        Dim oID As clRowIdentifier
        Dim oSP As FieldID

        Dim nResult As DialogResult

        ' Captured before the rows are loaded and the properties copied. It is put back on the
        ' data block's row just before the dialog opens and copied back to the event afterwards.
        Dim dctOld = oEvent.Row.InitialFillFinished
        oDataBlock.GetRow(oEvent.Identifier, False, False)

        ' Context rows are loaded only for table-70 events, and only while the KU row is prepared
        ' for adding.
        If oEvent.TableID = "70" AndAlso oDataBlock.GetRow(xtbl.KU.Table, False).Status = clRowData.enRowStatus.enPreparedForAdding Then
            oDataBlock.GetRow(oEvent.Target, False, False)

            ' For a contract target with an empty key, a non-empty 70610 loads the KU row from it.
            ' It then jumps past the target-based loads.
            If oEvent.TargetTable.TableID = "20" Then
                If mdTools.IsEmpty(oEvent.Target.Key) Then
                    If Not oEvent.GetFieldData("70610", Nothing).Empty Then
                        oID = New clRowIdentifier(oEvent.GetFieldData("70610", Nothing).ValueString, xtbl.KU.Table) : oDataBlock.GetRow(oID, False, False)
                        GoTo EnsureTarget
                    End If
                End If
                ' Both rows are keyed by the target row's 20610. The first lives in table "80"
                ' under the event's owner, and the second in KU.
                oID = New clRowIdentifier(oDataBlock.GetRow(oEvent.Target, False, False).FieldData("20610", Nothing).ValueString, oEvent.Owner, "80") : oDataBlock.GetRow(oID, False, False)
                oID = New clRowIdentifier(oDataBlock.GetRow(oEvent.Target, False, False).FieldData("20610", Nothing).ValueString, xtbl.KU.Table) : oDataBlock.GetRow(oID, False, False)
            ElseIf TypeOf oEvent Is clEvent.clEvent_BN AndAlso Not oEvent.FieldIsEmpty("70610", Nothing) Then
                oID = New clRowIdentifier(oEvent.GetFieldData("70610", Nothing).ValueString, xtbl.KU.Table) : oDataBlock.GetRow(oID, False, False)
            Else
                oID = New clRowIdentifier(oDataBlock.GetRow(oEvent.Target, False, False).FieldData("20610", Nothing).ValueString, xtbl.KU.Table) : oDataBlock.GetRow(oID, False, False)
            End If
        End If
EnsureTarget:

        ' Each property whose FieldIDs attribute has an entry for the event's table is copied into
        ' the data block and into the preset values for the dialog.
        For Each oPI As System.Reflection.PropertyInfo In oEvent.GetType.GetProperties

            For Each attr As Attribute In oPI.GetCustomAttributes(False)
                If TypeOf attr Is FieldIDs Then
                    oSP = CType(attr, FieldIDs).GetAttribute(oEvent.TableID)

                    ' IDs that are set are always "gets" so oSP.CanGet is enough
                    If Not oSP Is Nothing AndAlso oSP.CanGet AndAlso oSP.GetID.StartsWith(oEvent.TableID) AndAlso oEvent.Table.FieldMap.ContainsKey(oSP.GetID) Then
                        Dim value = oPI.GetValue(oEvent, Nothing)

                        'Date.MinValue is set as default from the db, so some dates in events are set to "01.01.0001"
                        If TypeOf value Is Date AndAlso MakeDate(value, Nothing) = Date.MinValue Then
                            ' Turning the value into Nothing lets the dialog show an empty date
                            ' rather than the minimum date.
                            value = Nothing
                        End If

                        ' The key is the real field name without its first three characters, for
                        ' example "EV_Created" becomes "Created". Dictionary.Add throws if two
                        ' properties map to the same key.
                        odctActive.Add(oEvent.Table.FieldMap(oSP.GetID).RealFieldName.Substring(3), value)
                        ' Writes to SetID, which can differ from the GetID checked above.
                        oDataBlock.SetFieldData(oSP.SetID, value)
                    End If

                End If
            Next
        Next

        ' Added after the loop, so a property that already produced the owner key makes this Add
        ' throw.
        odctActive.Add(oEvent.Table.OwnerField.RealFieldName.Substring(3), oEvent.Owner)

        oDataBlock.Rows(oEvent.Table).InitialFillFinished = dctOld

        ' The dialog closes through frmEditEventItemDialog.OnFormClosing before this returns.
        nResult = oFrm.ShowAndFill(oEvent.Identifier, True, odctActive, frmParent)

        oEvent.Row.InitialFillFinished = oDataBlock.Rows(oEvent.Table).InitialFillFinished

        If nResult = Windows.Forms.DialogResult.OK Then
            '20200407 - always save fields from frmCustomFormDialog
            '20200929 - changing only modified fields
            For Each oFD As clRowData.clFieldData In oFrm.GetFieldData
                ' Only fields of the event's own table are applied. Fields equal to the event's
                ' current value are skipped, so they are not reported as changed.
                If oFD.FieldID.StartsWith(oEvent.TableID) Then
                    If Not clRowData.FieldDataEqual(oFD, oEvent.GetFieldData(oFD.FieldID, Nothing), False) Then
                        oEvent.SetField(oFD)
                        If frmParent IsNot Nothing Then
                            frmParent.RaiseChanged(frmParent, oFD)
                        End If
                    End If
                End If
            Next

            'create possible sub-events
            For Each oSubEvent As clEvent In oFrm.GetSubEvents
                ' Sub-events without a target take the current KU key and owner (table 70) or the
                ' AD key (table 72) from the data block.
                If oSubEvent.TableID = "70" AndAlso mdTools.IsEmpty(oSubEvent.TargetID) Then
                    oSubEvent.SetField("70610", oDataBlock.GetUniqueID(xtbl.KU.Table))
                    oSubEvent.SetField("70710", oDataBlock.GetOwner(xtbl.KU.Table))
                End If
                If oSubEvent.TableID = "72" AndAlso mdTools.IsEmpty(oSubEvent.TargetID) Then
                    oSubEvent.SetField("726B0", oDataBlock.GetUniqueID(xtbl.AD.Table))
                End If
                ' Each sub-event is inserted at index 0 of the list passed in.
                oItems.Insert(0, oSubEvent)
            Next

            ' The edited event gets the same target fallback as its sub-events.
            If oEvent.TableID = "70" AndAlso mdTools.IsEmpty(oEvent.TargetID) Then
                oEvent.SetField("70610", oDataBlock.GetUniqueID(xtbl.KU.Table))
                oEvent.SetField("70710", oDataBlock.GetOwner(xtbl.KU.Table))
            End If
            If oEvent.TableID = "72" AndAlso mdTools.IsEmpty(oEvent.TargetID) Then
                oEvent.SetField("726B0", oDataBlock.GetUniqueID(xtbl.AD.Table))
            End If
        End If

        Return nResult
    End Function

    ''' <summary>
    ''' Dialog used by ShowItemEditDialog. On closing it pushes its fields into the data block and
    ''' may store the current Outlook email. On OK it refreshes the 822 file hash field in its own
    ''' field list.
    ''' </summary>
    Public Class frmEditEventItemDialog
        Inherits frmCustomFormDialog

        Public Sub New(oDataBlock As clDataBlock, strCustomFormName As String,
                strTitle As String,
                Optional strInitTag As String = "",
                Optional bShowOKCancel As Boolean = False)
            MyBase.New(oDataBlock, strCustomFormName, strTitle, strInitTag, bShowOKCancel, True, Nothing, False, False)
        End Sub

        ''' <summary>
        ''' The base handler runs first. Fields are copied to the data block on every close,
        ''' including cancel.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)

            'Save the fields to the datablock
            For Each oFD As clRowData.clFieldData In Me.GetFieldData
                Me.DataBlock.SetFieldData(oFD)
            Next

            If Me.DialogResult = Windows.Forms.DialogResult.OK AndAlso clEmailMessage.CurrentOutlookEmail IsNot Nothing Then
                Dim strEMailSubject As String = String.Empty

                For Each oFD As clRowData.clFieldData In Me.GetFieldData()
                    ' The subject comes from field 809 of the fill base table, for example "70809"
                    ' for a table-70 fill base.
                    If oFD.FieldID = Me.moCF.FillBase.TableID & "809" Then
                        strEMailSubject = oFD.ValueString
                    End If
                Next

                clEmailMessage.SaveCurrentOutlookEmail(Me.DataBlock, Me.moCF.FillBase, False, Nothing, strEMailSubject)

                For Each oFD As clRowData.clFieldData In Me.GetFieldData
                    ' After the email is saved, field 007 is replaced with the data block's
                    ' current value. Exit For is required because changing the list during For
                    ' Each would throw on the next iteration.
                    If oFD.FieldID = Me.moCF.FillBase.TableID & "007" Then
                        Me.GetFieldData.Remove(oFD)
                        Me.GetFieldData.Add(Me.DataBlock(oFD.FieldID))
                        Exit For
                    End If
                Next
            End If

            'make sure the filehash in .822 is added, otherwise possible changes can't be saved
            If Me.DialogResult = DialogResult.OK Then
                ' RemoveAll followed by Add leaves exactly one 822 entry holding the hash just
                ' computed.
                Dim strSpecialField = Me.moCF.FillBase.TableID & "822"
                clArchiveManager.UpdateFileHash(DataBlock.Rows(moCF.FillBase.Table))

                Me.GetFieldData.RemoveAll(Function(x As clRowData.clFieldData) x.FieldID = strSpecialField)
                Me.GetFieldData.Add(Me.DataBlock(strSpecialField))
            End If
        End Sub

        ''' <summary>
        ''' Turns the fill base row's sub rows into new events. Each event starts from the parent
        ''' row, is overwritten field by field from the sub row, and then filled from it. The sub
        ''' rows are cleared afterwards, so a second call returns an empty list. An invalid fill
        ''' base also returns an empty list.
        ''' </summary>
        Friend Function GetSubEvents() As IEnumerable(Of clEvent)
            Dim colResult As New List(Of clEvent)

            If Not IsValidIdentifier(moCF.FillBase) Then Return colResult

            Dim oRow = Me.DataBlock.GetRow(moCF.FillBase.Table, False)
            For Each oSub As clRowData In oRow.SubRows
                Dim oNewEvent = New clEvent(Me.DataBlock, oRow)

                For Each oFM In oSub.Fields
                    oNewEvent.SetField(oSub.FieldData(oFM, Nothing))
                Next

                oNewEvent.FillObject(oSub)

                colResult.Add(oNewEvent)
            Next

            oRow.SubRows.Clear()

            Return colResult
        End Function
    End Class

    '20171110: new method to add a new event from NotificationMessage 
    Private Sub AddAndEditNewItem(oRecipient As clRowIdentifier, nEventClass As clEvent.enEventClass)
        ' A cancelled or empty target picker passes Nothing here, and then nothing is created.
        If oRecipient Is Nothing Then Exit Sub

        Dim oItem As clEvent = clEvent.Factory(DataBlock, oRecipient)

        ' The key is taken from the table counter before the dialog, so the identifier is complete
        ' while editing.
        oItem.Key = oItem.Table.GetCounterValue(DataBlock)
        oItem.EventClass = nEventClass

        ' Sub-events created in the dialog go into moItems through ShowItemEditDialog. The new
        ' event itself is inserted only on OK.
        If ShowItemEditDialog(DataBlock, oItem, moItems, Me) = Windows.Forms.DialogResult.OK Then
            moItems.Insert(0, oItem)
            gridEvents.Refresh()

            RaiseChanged(Me, oItem.TableID)

            SelectRow(oItem.Identifier)
        End If
    End Sub

    ''' <summary>
    ''' First resolves the customer, through mriCustomer or a picker, and returns Nothing without
    ''' one. For "80" and "10" it either returns mriContract or asks for a product among the
    ''' customer's products and builds an identifier in table "80". For "20" it returns a known
    ''' contract or lets the user pick one. Any other table ID returns Nothing.
    ''' </summary>
    Private Function AskEVTarget(strTableID As String) As clRowIdentifier
        Dim riTargetEBEK As clRowIdentifier = AskEBEKTarget("10", "72")

        If riTargetEBEK Is Nothing Then Return Nothing

        Select Case strTableID
            Case "80", "10"
                If mriContract IsNot Nothing AndAlso String.IsNullOrEmpty(mriContract.Key) Then
                    Return mriContract
                End If
                ' For products {"A","B"} the filter tag is "filter,21999,A,B". An empty selection
                ' falls through and returns Nothing.
                Dim strProduct As String = frmComboBoxBox.AskProduct(DataBlock, Me, Nothing, "filter,21999," & String.Join(",", clArchiveManager.GetProductList(DataBlock, riTargetEBEK).ToArray))
                If IsNotEmpty(strProduct) Then
                    Return New clRowIdentifier(riTargetEBEK.Key, strProduct, "80")
                End If

            Case "20"
                If mriContract IsNot Nothing AndAlso IsNotEmpty(mriContract.Key) Then
                    Return mriContract
                End If
                'select vertrag
                Dim oFrm As New frmComboBoxBox(DataBlock)
                Dim strValue As String = Nothing
                ' The tag lists table 20, filtered to the products and to 20610 equal to the
                ' customer key. For products {"A","B"} and customer key K1 this is
                ' "list,20|listall,1|filter,20999,A,B+20610,K1".
                If oFrm.Ask(_T(""),
                            _T(""), "list,20|listall,1|filter,20999," & String.Join(",", clArchiveManager.GetProductList(DataBlock, riTargetEBEK).ToArray) & "+20610," & riTargetEBEK.Key, Nothing, strValue,
                            frmComboBoxBox.enComboBoxData.enIsTag, Me, frmComboBoxBox.enStyle.enCombo, True, "", Nothing) Then
                    Return oFrm.SelectedIdentifier
                End If
        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a target for a new event. Only the pairs (10, 72) and (50, 71) are accepted, and any
    ''' other pair throws ArgumentException. A known identifier is returned without asking.
    ''' Otherwise a picker shows rows of the target table with the address's key and owner. Without
    ''' an address it returns Nothing before any check.
    ''' </summary>
    Private Function AskEBEKTarget(strTargetTable As String, strEventTable As String) As clRowIdentifier
        If mriAddress Is Nothing Then Return Nothing

        Dim oFRM As New frmComboBoxBox(DataBlock)
        Dim strPart As String = String.Empty

        Select Case strEventTable
            Case "72"
                Select Case strTargetTable
                    Case "10"
                        If mriCustomer IsNot Nothing Then Return mriCustomer
                        strPart = _T("")
                    Case Else
                        Throw New ArgumentException("tableid " + strTargetTable + " is not valid for this method")
                End Select
            Case "71"
                Select Case strTargetTable
                    Case "50"
                        If mriCarer IsNot Nothing Then Return mriCarer
                        strPart = _T("")
                    Case Else
                        Throw New ArgumentException("tableid " + strTargetTable + " is not valid for this method")
                End Select
            Case Else
                Throw New ArgumentException("eventtableid " + strEventTable + " is not valid for this method")
        End Select

        Dim strDescription As String = _TF(" für Ereignis auswählen", strPart)
        Dim strValue As String = Nothing

        ' For target 10, address key K1 and owner O, the tag is "list,10|filter,106B0,K1+10999,O".
        If oFRM.Ask(strDescription, strPart, "list," & strTargetTable & "|filter," & strTargetTable & "6B0," & mriAddress.Key & "+" & strTargetTable & "999," & mriAddress.Owner,
                    Nothing, strValue, frmComboBoxBox.enComboBoxData.enIsTag, Me, frmComboBoxBox.enStyle.enCombo, True, "", Nothing) Then
            Return oFRM.SelectedIdentifier
        End If

        Return Nothing
    End Function

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btAdd.Click
        ' The return value is the code of the button chosen from mcolAddOptions. 10000 (Abbrechen)
        ' and any unlisted code do nothing.
        Select Case mdTools.ShowInfo(Me, _T(""), _T(""), "", Nothing, mcolAddOptions.ToArray, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
            Case 1000
                AddAndEditNewItem(mriAddress, clEvent.enEventClass.enEvent)
            Case 2000
                'search intermediary
                AddAndEditNewItem(AskEBEKTarget("50", "71"), clEvent.enEventClass.enEvent)
            Case 3000
                'search customer
                AddAndEditNewItem(AskEBEKTarget("10", "72"), clEvent.enEventClass.enEvent)
            Case 4000 '"Beteiligung"
                AddAndEditNewItem(AskEVTarget("80"), clEvent.enEventClass.enEvent)
            Case 5000 '"vertrag"
                AddAndEditNewItem(AskEVTarget("20"), clEvent.enEventClass.enEvent)
            Case 6000 'pflicht-dokument verlangen 
                ' Passes the fill base's table, so only fills of tables 80, 10 or 20 can produce a
                ' target here.
                AddAndEditNewItem(AskEVTarget(FillBase.TableID), clEvent.enEventClass.enMandatoryDoc)
            Case 7000
                ' Uses mriCustomer without a picker, so a record without that parent creates
                ' nothing.
                AddAndEditNewItem(mriCustomer, clEvent.enEventClass.enComplaint)
        End Select
    End Sub

    ''' <summary>
    ''' Removes the selected event after a rights check and a confirmation. Save later deletes what
    ''' is in moItems.Deleted, including dependent EM rows.
    ''' </summary>
    Private Sub btDelete_Click(sender As Object, e As EventArgs) Handles btDelete.Click
        Dim oItem As clEvent = CType(gridEvents.SelectedItem, clEvent)
        Dim oParentRowIDs As IEnumerable(Of clRowIdentifier)
        Dim strAllProducts As String
        Dim arrListOfChildEvents As clBindingListView(Of clEvent)

        If oItem Is Nothing Then Exit Sub

        ' Both the save right and the delete right are required, the same check UpdateDeleteButton
        ' uses.
        If Not RightsManager.CheckRightSaveAllow(oItem.TableID) OrElse
            Not RightsManager.CheckRightDeleteAllow(oItem.TableID) Then
            ShowHint(_TF("Sie haben nicht die Berichtigung ein Ereignis aus der Tabelle {0} zu löschen.", oItem.Table.FriendlyName))

            Exit Sub
        End If

        oParentRowIDs = clArchiveManager.GetParentRowIDs(DataBlock, oItem.Identifier)

        ' The products come from a BN identifier built from the data block's field 10000 and the
        ' item's owner.
        strAllProducts = String.Join(",", clArchiveManager.GetProductList(DataBlock, New clRowIdentifier(MakeText(DataBlock.FieldValue(DataBlock.FieldMap("10000"))), oItem.Owner, xtbl.BN.Table)).ToArray)
        arrListOfChildEvents = GetEvents(DataBlock, oParentRowIDs, True, strAllProducts)
        If arrListOfChildEvents.Count > 0 Then
            ' Button code 1000 is the first button. Only then are the events found for the item's
            ' parents marked for deletion with the item.
            If ShowInfo(_T(""), _T(""), Nothing, Nothing, New String() {_T(""), _T("")}) = 1000 Then
                moItems.Deleted.AddRange(GetEvents(DataBlock, oParentRowIDs, True, strAllProducts))
                moItems.Remove(oItem)

                RaiseChanged(Me, oItem.TableID)
            End If
        Else
            ' This setting skips the confirmation when no related events are found.
            If Not Settings.DBProps.MasterDetailDeleteWithoutQuestion.Value Then
                If mdTools.ShowInfo(ParentForm, _T(""), _T(""),
                            Nothing, Nothing, New String() {_T(""), _T("")}, TaskDialog.TaskDialogIcon.Warning, False, -1, -1) = 1000 Then
                    moItems.Remove(oItem)

                    RaiseChanged(Me, oItem.TableID)
                End If
            Else
                moItems.Remove(oItem)
                RaiseChanged(Me, oItem.TableID)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Any exception from the export dialog is shown to the user instead of propagating.
    ''' </summary>
    Private Sub btExport_Click(sender As Object, e As EventArgs) Handles btExport.Click
        Try
            'show the custom form parameter dialog
            Use(New frmCustomFormDialog(DataBlock, "Zusatzfunktionen_EreignisExport", _T(""), "", False, False, Nothing, False, False)).ShowAndFill(FillBase, True, Nothing, Nothing)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try


    End Sub

    ''' <summary>
    ''' Adds two button columns after the standard ones, since bBefore is False. The edit column is
    ''' always enabled. The view column is enabled only when the event has a file name.
    ''' </summary>
    Private Sub gridEvents_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles gridEvents.AddIndividualColumns
        Dim clmHistory As ucDataGridView.clButtonColumn

        If Not bBefore Then

            'Add Button Column Edit 
            clmHistory = CType(gridEvents.AddColumn(_T(""), "EditData", Nothing,
                                Sub(oRow As DataGridViewRow)
                                    If ShowItemEditDialog(DataBlock, CType(oRow.DataBoundItem, clEvent), moItems, Me) = Windows.Forms.DialogResult.OK Then
                                        gridEvents.Refresh()
                                    End If
                                End Sub, "edit,16", "", 1, ""), ucDataGridView.clButtonColumn)

            clmHistory.Enabled = Function(oRow As DataGridViewRow) True

            'Add Button Column View
            clmHistory = CType(gridEvents.AddColumn(_T(""), "ViewData", Nothing,
                                    Sub(oRow As DataGridViewRow)
                                        Dim evEvent As clEvent = CType(oRow.DataBoundItem, clEvent)

                                        ' Stored events open through the archive manager. Events
                                        ' still prepared for adding show their local file
                                        ' directly.
                                        If evEvent.Row.Status <> clRowData.enRowStatus.enPreparedForAdding Then
                                            Use(New clArchiveManager(DataBlock, CType(oRow.DataBoundItem, clEvent).Identifier)).OpenArchiveDocument(False)
                                        Else
                                            ' The local existence check is skipped when the
                                            ' default archive storage setting is "S3".
                                            If Settings.DBProps.DefaultArchiveStorage.Value <> "S3" Then
                                                If Not IO.File.Exists(FixPath(evEvent.Filename)) Then
                                                    ShowInfo(_T(""), _TF("Die Datei {0} vom Datensatz {1} konnte nicht gefunden werden.",
                                                                          FixPath(evEvent.Filename),
                                                                          evEvent.Identifier.Serialize), Nothing, Nothing, Nothing)
                                                    Return
                                                End If
                                            End If
                                            ShowFile(evEvent.Filename)
                                        End If
                                    End Sub, "vorwaerts,16", "", 2, ""), ucDataGridView.clButtonColumn)

            clmHistory.Enabled = Function(oRow As DataGridViewRow) IsNotEmpty(CType(oRow.DataBoundItem, clEvent).Filename)
        End If

    End Sub

    Private Sub gridEvents_SelectionChanged(sender As Object, e As EventArgs) Handles gridEvents.SelectionChanged
        If gridEvents.SelectedItem IsNot Nothing Then
            ' Keeps SelectedIdentifier in step with the selected item, or Nothing when nothing is
            ' selected.
            gridEvents.SelectedIdentifier = CType(gridEvents.SelectedItem, clEvent).Identifier
        Else
            gridEvents.SelectedIdentifier = Nothing
        End If

        UpdateCanReEditDocumentButton()
        UpdateDeleteButton()
    End Sub

    ''' <summary>
    ''' Enabled only when a companion file with the ".editable" suffix exists next to the event's
    ''' file, for example "x.docx" needs "x.docx.editable".
    ''' </summary>
    Private Sub UpdateCanReEditDocumentButton()
        Dim bEnabled As Boolean = False
        Dim oEvent As clEvent = CType(gridEvents.SelectedItem, clEvent)

        If oEvent IsNot Nothing AndAlso IsNotEmpty(oEvent.Filename) Then
            bEnabled = IO.File.Exists(FixPath(oEvent.Filename) & ".editable")
        End If

        btReEditDocument.Enabled = bEnabled
    End Sub

    Private Sub UpdateDeleteButton()
        Dim oEvent As clEvent = CType(gridEvents.SelectedItem, clEvent)

        If oEvent IsNot Nothing Then
            btDelete.Enabled = RightsManager.CheckRightSaveAllow(oEvent.TableID) AndAlso RightsManager.CheckRightDeleteAllow(oEvent.TableID)
        Else
            btDelete.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the editable companion of the selected row's file, then refills completely. The button
    ''' is enabled only with a selected row.
    ''' </summary>
    Private Sub btReEditDocument_Click(sender As Object, e As EventArgs) Handles btReEditDocument.Click
        frmPrintPreview.ShowInitWithExistingDocument(FixPath(FixPath(CType(gridEvents.SelectedRows(0).DataBoundItem, clEvent).Filename)) & ".editable")

        Fill(clDataBlock.enFillMode.enFillAll, FillBase)
    End Sub

    '20171110: notifications from Clientdata
    Public Sub Notify(strEvent As String, strSubEvent As String, arrArgument As Object()) Implements INotificationListener.Notify
        ' Ignores notifications until the form has a handle, is visible and has a fill base.
        If Not Me.IsHandleCreated OrElse Not Me.Visible OrElse FillBase Is Nothing Then
            Exit Sub
        End If

        ' BeginInvoke runs the check later on the UI thread, so visibility is tested again inside.
        BeginInvoke(New Action(Sub()
                                   If Not Visible Then Exit Sub

                                   ' Refills only the lists, and only for a "NewItem" on the
                                   ' list-changed channel whose clArchiveManager argument targets
                                   ' table 10, 80, 20 or 50, unless a debug flag disables this.
                                   ' AndAlso keeps the cast from running for other events.
                                   If strEvent = clEvent.cstrListChanged AndAlso strSubEvent = "NewItem" AndAlso (Not IsDebugFlagTrue("DISABLE_95208_EVENT_LIST_REFRESH_ON_PRINT", False)) AndAlso (CType(arrArgument(0), clArchiveManager)).Target.TableID.IsAnyOf("10", "80", "20", "50") Then
                                       Fill(clDataBlock.enFillMode.enFillLists, FillBase)
                                   End If
                               End Sub))
    End Sub

End Class
