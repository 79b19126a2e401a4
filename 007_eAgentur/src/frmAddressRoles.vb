' Shows the rows of table B0 whose B06B0 field points at the opened address, and keeps one shared
' set of usage bits (field B0892, slots 0 to 5) split between that address and its sub rows. Fill
' sets the shared row identifier, configures the master-detail through InitializeDialog, and loads
' UsageController, which records which row owns each bit. Grid events, the add wizard, the edit
' dialog and the EA_Changed handler on the neighbouring address form all send B0892 changes
' through the controller. The controller clears bits on the rows that lost them, and CalcFields
' rebuilds the display fields of each row it touches.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Linq
Imports System.ComponentModel
Imports eAgentur.mdPublicEnums
Imports eAgentur.clRowData
Imports eAgentur.clLookupList
Imports garveLin.mdFieldmap
Imports eAgentur.clSQLQueryNew
Imports eAgentur.Agenturen
Imports eAgentur.AgenturBasis
Imports mimevel.interfaces
Imports mimevel.common.Exceptions
Imports eAgentur.Net.Tools
#End Region

Public Class frmAddressRoles

    Inherits frmDataPaneForm

    ''' <summary>
    ''' Passed to mdRoles as its list fields in InitializeDialog. Every field in AdditionalFields is
    ''' read by CalcFields to build the display columns B0500 to B0504.
    ''' </summary>
    Public ListFields As String = "B0500,B0501,B0813,B0503,B0406,B0407,B0720,B0620,B0504,B0889,B0896,B0898,B0000,B0895"
    Public AdditionalFields As String = String.Join(",", "B0892", "B0890", "B0870", "B0871", "B0805", "B0804", "B0807", "B0809", "B0810", "B0808", "B0893", "B0887")
    Public SortFields As String = "B0891,B0000"
    ''' <summary>
    ''' Becomes mdRoles.WhereFilter. InitializeDialog adds an OR group that contains only
    ''' ParentCondition, so the rows shown depend on where ParentCondition.Identifier points.
    ''' </summary>
    Public Filter As New clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
    Public BeteiligungsAddressenFilter As New clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

    ''' <summary>
    ''' Both conditions start with no identifier. Fill points them at moFillBasis before any data is
    ''' loaded. MainRowCondition is how BeforeSave and Fill recognise the opened address itself.
    ''' </summary>
    Public ParentCondition As New clConditionRowIdentifier(Nothing, "B06B0", "B0999")
    Public MainRowCondition As New clConditionRowIdentifier(Nothing, "B0000", "B0999")

    ''' <summary>
    ''' Clone of the identifier passed to Fill. Many handlers compare against it to tell the opened
    ''' address's own row apart from the other rows.
    ''' </summary>
    Private moFillBasis As clRowIdentifier

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub


    ''' <summary>
    ''' Passes the explorer to the base form, then runs the same designer setup as the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub

    ''' <summary>
    ''' Copy of DataBlock (rows included) made on each Fill. EditRoleRow reads its B0891 to choose
    ''' the dialog title.
    ''' </summary>
    Private moDataBlock As clDataBlock
    ''' <summary>
    ''' Created once per form and reused by every Fill. Because of this, SetMainField stays assigned
    ''' after the first successful hookup.
    ''' </summary>
    Private UsageController As New clAddressUsageController

    ''' <summary>
    ''' Translates all controls before setting the localized title, so the title is not overwritten
    ''' by the control translation.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        SetTitle(_T("Allgemein", Nothing))
    End Sub

    ''' <summary>
    ''' Fills in a fixed order: configure the grid, set the identifiers, clone the data block, fill
    ''' controls, rebuild the controller's sub rows and main row, sync missing fields, then Init.
    ''' Init must run last because it reads the SubRows and MainRow just assigned.
    ''' </summary>
    Public Overrides Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oIdentifier As clRowIdentifier)
        ' A missing identifier or empty key leaves the form as it was, and the controller is not
        ' touched.
        If oIdentifier Is Nothing OrElse IsEmpty(oIdentifier.Key) Then Exit Sub

        ' Fill can run before the Load event. An empty CustomForm on mdRoles shows the grid is not
        ' configured yet, and InitializeDialog's own guard keeps the second call harmless.
        If IsEmpty(mdRoles.CustomForm) Then
            InitializeDialog()
        End If

        moFillBasis = oIdentifier.Clone
        ParentCondition.Identifier = moFillBasis
        MainRowCondition.Identifier = moFillBasis

        ' The clone is kept for EditRoleRow. Filling controls uses the original identifier.
        moDataBlock = DataBlock.Clone("frmAddressRoles_Edit", clDataBlock.enCloneFlags.Rows)

        moDataBlock.FillControls(Me.Controls, nMode, oIdentifier)

        ' Rebuilds the sub row list from scratch. It skips the opened address's row and any row
        ' whose B0891 type gives a nonzero DOMCount for the B9810/B9811/B9812 filter, so those
        ' rows never take part in bit sharing.
        UsageController.SubRows.Clear()
        UsageController.SubRows.AddRange(From x In (From x In mdRoles.Rows
                                                    Where (x.Value.Identifier <> MainRowCondition.Identifier AndAlso Not MakeBool(DataBlock.GetDom("B9000", enDOMFunction.DOMCount, "B9000," & x.Value.FieldData("B0891").ValueInteger & "&(B9810,1|B9811,1)&B9812,0")))) Select x.Value)
        UsageController.MainRow = DataBlock.GetRow(moFillBasis)
        ' AddShipmentChangeHandler is what assigns SetMainField. Once it has found the shipment
        ' controls, later fills do not attach it again.
        If UsageController.SetMainField Is Nothing Then
            AddShipmentChangeHandler()
        End If

        ' Copies onto the grid's own main row every field it lacks from the data block row, so
        ' CalcFields and BeforeSave see complete data. Fields it already has keep their grid
        ' values.
        If mdRoles.Rows.ContainsKey(UsageController.MainRow) Then
            Dim oMDMainRow = mdRoles.Rows(UsageController.MainRow)
            For Each oField In UsageController.MainRow.Fields
                If Not oMDMainRow.ContainsField(oField.FieldID) Then
                    oMDMainRow.SetFieldData(UsageController.MainRow.FieldData(oField.FieldID))
                End If
            Next
        End If

        UsageController.Init()
    End Sub

    ''' <summary>
    ''' At design time no dialog configuration is done.
    ''' </summary>
    Private Sub frmAddressRoles_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not DesignMode Then
            InitializeDialog()
        End If
    End Sub

    ''' <summary>
    ''' Configures mdRoles once per form instance. The Static flag keeps calls from both Fill and
    ''' Load from adding ParentCondition to Filter twice.
    ''' </summary>
    Private Sub InitializeDialog()
        Static bInitialized As Boolean = False

        If bInitialized Then Exit Sub
        bInitialized = True

        Dim oParentFilter As clFilter

        Dim oFilterBeteiligungsebenen As New clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oFilterBeteiligungsebenen.AddSimplePart("B0720", "", enClause_Operator.Clause_NotEqual)

        Dim oFilterVertragsebenen As New clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oFilterVertragsebenen.AddSimplePart("B0720", "", enClause_Operator.Clause_NotEqual)
        oFilterVertragsebenen.AddSimplePart("B0620", "", enClause_Operator.Clause_NotEqual)

        ' The OR group holds a single part, so the list is limited to rows matching
        ' ParentCondition.
        oParentFilter = New clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        oParentFilter.Parts.Add(ParentCondition)

        Filter.Parts.Add(oParentFilter)

        mdRoles.CustomForm = "Adresse_Rollen"
        mdRoles.TableID = "B0"
        mdRoles.ListFields = Me.ListFields
        mdRoles.SortFields = Me.SortFields
        mdRoles.AdditionalFields = Me.AdditionalFields
        mdRoles.WhereFilter = Filter
        mdRoles.ShowWholeTable = False
        mdRoles.AllowAddnew = True
        mdRoles.AllowDelete = True
        mdRoles.SuppressRowEditInListMode = True

        ' Handlers are registered only after every mdRoles property has been set.
        RegisterEvents(mdRoles)
    End Sub

    ''' <summary>
    ''' The opened address's own row is removed from the rows this master-detail saves, so only the
    ''' linked rows are written through it.
    ''' </summary>
    Private Sub mdRoles_BeforeSave(ByVal sender As System.Object, ByVal e As ucMasterDetail.clMasterDetailSaveEventArgs) Handles mdRoles.BeforeSave

        e.Rows.Remove(Function(x) x.Identifier = MainRowCondition.Identifier)

    End Sub

    ''' <summary>
    ''' Param column: opens the edit dialog for any row except the opened address's own row, which
    ''' the neighbouring form edits.
    ''' </summary>
    Private Sub mdRoles_AddIndividualColumns(ByVal grid As ucDataGridView) Handles mdRoles.AddIndividualColumns
        grid.AddColumn("Param", "Param", Nothing,
                       Sub(oRow As DataGridViewRow)
                           Dim oRowData As ucMultiRowControl.clMasterDetailRow = oRow.DataBoundItem
                           If oRowData.Identifier <> moFillBasis Then
                               EditRoleRow(Me, mdRoles, oRowData, moDataBlock)
                           End If
                       End Sub,
                       "edit,16", "", 0)

        ' Link column: for the opened address's row it switches to the first tab. For other rows
        ' it follows the ID in B0895.
        Dim oColumn As ucDataGridView.clButtonColumn = grid.AddColumn("Link", "Link", Nothing,
                       Sub(oRow As DataGridViewRow)
                           Dim oRowData As ucMultiRowControl.clMasterDetailRow = oRow.DataBoundItem
                           If oRowData.Identifier = moFillBasis Then
                               DataPane.tabData.SelectedIndex = 0
                           Else
                               Dim sRole As String = oRowData.FieldData("B0895").ValueString
                               If Not IsEmpty(sRole) Then
                                   ' In this software variant, the table xtbl.MO is searched for a
                                   ' row whose H06B0 equals B0895. If one exists, the app
                                   ' navigates there. If none exists, the person is opened in a
                                   ' quick edit dialog instead.
                                   If mdGlobals.Software = enSoftware.enDalmeRia Then
                                       Dim rowDataAddress As clSQLQueryNew = New clSQLQueryNew(xtbl.MO.Table)
                                       rowDataAddress.Where.AddSimplePart("H06B0", sRole)
                                       Dim rowData As clRowData = rowDataAddress.GetFirstRowData(Me.DataBlock)
                                       If rowData Is Nothing Then
                                           ' GetRow is called with True here, so a person row is
                                           ' produced even if it was not loaded before. The
                                           ' dialog's Save runs only on OK.
                                           Dim oPerson As clRowData = DataBlock.GetRow(New clRowIdentifier(sRole, oRowData.Owner, xtbl.AD.Table), True)
                                           Dim oCustomForm As New frmCustomFormDialog(DataBlock, "Address_SingleAddressQuick", _TF("Person bearbeiten (ID {0})", oPerson.Key), "", True, False, "man")
                                           If oCustomForm.ShowAndFill(oPerson, True, Nothing, ParentForm) = DialogResult.OK Then
                                               oCustomForm.Save()
                                           End If
                                       Else
                                           clMRUList.Navigate(DataBlock, rowData.Identifier, Nothing)
                                       End If
                                   Else
                                       clMRUList.Navigate(DataBlock, New clRowIdentifier(sRole, oRowData.Owner, xtbl.AD.Table), Nothing)
                                   End If
                               End If
                           End If
                       End Sub,
                       "vorwaerts,16", "", 1)
        ' The Link button is enabled only when B0895 has a value, which matches the IsEmpty check
        ' in the click handler.
        oColumn.Enabled =
            Function(oRow As DataGridViewRow) IsNotEmpty(DirectCast(oRow.DataBoundItem, ucMultiRowControl.clMasterDetailRow).FieldData("B0895").ValueString)
    End Sub

    Private Sub mdRoles_AddColumnsFinished(ByVal grid As ucDataGridView) Handles mdRoles.AddColumnsFinished
        If grid.Columns.Contains("B0620") Then
            ' The tag string on the B0620 column is read by the grid. It names B0720 as the
            ' related field for that column.
            grid.Columns("B0620").Tag = "ownerfid,B0720"
        End If
    End Sub
    ''' <summary>
    ''' Only the opened address's row gets custom painting: DarkCyan when selected, LimeGreen
    ''' otherwise. All other rows keep the default drawing.
    ''' </summary>
    Private Sub mdRoles_DataGridViewDrawCell(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles mdRoles.DataGridViewDrawCell
        ' Header rows (index below 0) and cells another handler has already painted are left
        ' alone.
        If e.RowIndex < 0 OrElse e.Handled Then Exit Sub

        Dim oRow As DataGridViewRow = DirectCast(sender, ucDataGridView).Rows(e.RowIndex)
        Try
            If Not DirectCast(oRow.DataBoundItem, ucMultiRowControl.clMasterDetailRow).Identifier = moFillBasis Then Exit Sub
            Dim bSelected As Boolean = oRow.Selected


            ' Only the background is filled here. The next call paints the other parts over it,
            ' and setting Handled stops the grid from repainting the default background.
            If (e.PaintParts And DataGridViewPaintParts.Background) <> 0 Then
                If bSelected Then
                    e.Graphics.FillRectangle(Brushes.DarkCyan, e.CellBounds)
                Else
                    e.Graphics.FillRectangle(Brushes.LimeGreen, e.CellBounds)
                End If
            End If

            e.Paint(e.ClipBounds, e.PaintParts And Not DataGridViewPaintParts.Background)
            e.Handled = True
        Catch exIndexoutOfRange As IndexOutOfRangeException
        Catch ex As Exception
            ' An IndexOutOfRangeException from the row lookup is ignored without logging. Any
            ' other error is logged, and the cell is then drawn normally.
            LogException("frmAddressRoles => mdRoles.DataGridViewDrawCell.", ex)
        End Try

    End Sub


    ''' <summary>
    ''' A new row is linked to the opened address and starts with no usage bits. The creation wizard
    ''' then runs under a session lock. OK registers the row's bits and checks for duplicates.
    ''' Cancel removes the row again.
    ''' </summary>
    Private Sub mdRoles_RowAdded(ByVal oRole As ucMultiRowControl.clMasterDetailRow) Handles mdRoles.RowAdded

        oRole.SetFieldData("B06B0", moFillBasis.Key)
        oRole.SetFieldData("B0892", 0)


        Dim strWizard As String = "Main_WizardCreateRole"

        ' The lock key is the wizard name plus the row key. A new GUID is used when the key is
        ' empty, so unsaved rows never share a lock.
        Dim lock As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine(), clSessionInfo.enLockAction.enWizard, xtbl.VA.Table.DefaultOwner, strWizard & "_" & If(IsEmpty(oRole.Key), Guid.NewGuid.ToString, oRole.Key))
        ' If the lock is not granted, the row stays in the grid without the wizard and without
        ' joining the usage controller.
        If Not lock.LockAction(8) Then
            lock.ShowWarnMessage()
            Exit Sub
        End If

        Try
            ' The wizard works on a fresh data block that holds only this row. Changes land in
            ' oRole itself.
            Dim oDataBlock As clDataBlock = DataBlock.GetDataEngine().GetNewDataBlock("frmMain:btnAddRole")
            oDataBlock.Rows(oRole.Table) = oRole

            Using oWizard As New frmWizard(oDataBlock, strWizard)
                Select Case oWizard.ShowDialogWithPos(Me)
                    Case DialogResult.OK
                        ' AddSubRow hands the wizard's B0892 bits to this row and takes them away
                        ' from their previous owners. Only then is the duplicate check run against
                        ' the updated grid.
                        UsageController.AddSubRow(oRole)
                        CalcFields(oRole)

                        ' A return of 1000 means the user chose to keep editing this row. 2000 has
                        ' already stripped the bits from the other row inside CheckAddressUsage.
                        Select Case CheckAddressUsage(Me, mdRoles, oRole.Identifier, oRole)
                            Case 1000
                                EditRoleRow(Me, mdRoles, oRole, moDataBlock)
                        End Select
                    Case DialogResult.Cancel
                        ' Deleting is forced on for a moment because SelectionChanged may have
                        ' turned it off. The previous setting is then restored.
                        Dim bAllowDelete As Boolean = mdRoles.AllowDelete
                        mdRoles.AllowDelete = True
                        mdRoles.DeleteRow(oRole)
                        mdRoles.AllowDelete = bAllowDelete
                End Select
            End Using
        Catch ex As Exception
            LogException("frmAddressRoles => mdRoles.RowAdded.", ex)
        Finally
            ' The lock was granted before the Try was entered. Releasing it in Finally frees it
            ' even when the wizard throws.
            If lock.Success Then lock.ReleaseAction()
        End Try

    End Sub
    ''' <summary>
    ''' Hands the deleted row's bits back to the opened address before the row leaves the
    ''' controller.
    ''' </summary>
    Private Sub mdRoles_RowDeleted(ByVal oRowData As ucMultiRowControl.clMasterDetailRow) Handles mdRoles.RowDeleted

        UsageController.RemoveSubRow(oRowData)

    End Sub

    ''' <summary>
    ''' Handles a field edit in the grid. A B0892 edit on a tracked sub row is shared out through
    ''' the controller, and every row that lost bits gets its display rebuilt. The active row is
    ''' always recalculated.
    ''' </summary>
    Private Sub mdRoles_EA_Changed(ByVal oMD As Object, ByVal oFD As clFieldData) Handles mdRoles.EA_Changed


        If String.IsNullOrEmpty(oFD.FieldID) Then
            Exit Sub
        End If

        If oFD.FieldID.Equals("B0892") Then
            If UsageController.SubRows.Contains(mdRoles.ActiveRow) Then
                For Each x In UsageController.SubRowChanged(mdRoles.ActiveRow, oFD).Distinct
                    ' The main row is skipped because SetBit has already updated it through
                    ' SetMainField.
                    If x.Compare(UsageController.MainRow.Identifier) Then
                        Continue For
                    End If
                    CalcFields(mdRoles.Rows(x))
                Next
            End If
        End If
        CalcFields(mdRoles.ActiveRow)
    End Sub

    ''' <summary>
    ''' The opened address's row can never be deleted from this grid. Deleting is allowed only for
    ''' other selected rows.
    ''' </summary>
    Private Sub mdRoles_SelectionChanged(oMD As Object) Handles mdRoles.SelectionChanged
        mdRoles.AllowDelete = mdRoles.ActiveRow IsNot Nothing AndAlso mdRoles.ActiveRow.Identifier <> moFillBasis
    End Sub

    ''' <summary>
    ''' Tracks which row owns each of the usage bits 0 to nMax in B0892. After Init, every slot has
    ''' exactly one owner: a sub row or, by default, MainRow. A change to one row's bits moves
    ''' ownership and rewrites the bits on the rows that lost them.
    ''' </summary>
    Public Class clAddressUsageController

        ''' <summary>
        ''' Highest bit index handled. Loops run from 0 to nMax inclusive, so six bits (values up to
        ''' 63) are tracked.
        ''' </summary>
        Dim nMax As Integer = 5

        ''' <summary>
        ''' Stops nested calls. While SubRowChanged is distributing bits, a nested call returns an
        ''' empty array.
        ''' </summary>
        Dim moLockSubRowChanged As New clAutoLock()
        ''' <summary>
        ''' Maps bit index to the identifier of the row that owns it. Init fills every key from 0 to
        ''' nMax, and the indexers in the change methods rely on that.
        ''' </summary>
        Dim Usage As New Dictionary(Of Integer, clRowIdentifier)

        Public MainRow As clRowData
        ''' <summary>
        ''' Pushes a new B0892 value to the opened address's form. It must be assigned before SetBit
        ''' targets MainRow, or SetBit throws.
        ''' </summary>
        Public SetMainField As Action(Of clFieldData)
        Public SubRows As New List(Of ucMultiRowControl.clMasterDetailRow)

        ''' <summary>
        ''' Builds ownership from the current B0892 values. Rows with B0720 or B0620 set are
        ''' ignored. If two sub rows claim the same bit, the later one in SubRows wins. Example: a
        ''' sub row with 5 (binary 101) owns slots 0 and 2, and slots 1 and 3 to 5 fall to MainRow.
        ''' </summary>
        Public Sub Init()

            Usage.Clear()

            For Each oMDRow In SubRows

                If oMDRow.ContainsField("B0720") AndAlso Not oMDRow.FieldData("B0720").Empty Then
                    Continue For
                End If

                If oMDRow.ContainsField("B0620") AndAlso Not oMDRow.FieldData("B0620").Empty Then
                    Continue For
                End If

                Dim nVal As Integer = oMDRow.FieldData("B0892").ValueInteger
                For i As Integer = 0 To nMax
                    If IsBitSet(nVal, i) Then Usage(i) = oMDRow.Identifier.Clone
                Next
            Next

            For i As Integer = 0 To nMax
                If Not Usage.ContainsKey(i) Then Usage(i) = MainRow.Identifier.Clone()
            Next

        End Sub

        ''' <summary>
        ''' The row is added first and then its current bits are claimed, so rows that lose those
        ''' bits are rewritten straight away.
        ''' </summary>
        Public Sub AddSubRow(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow)

            SubRows.Add(oMDRow)
            SubRowChanged(oMDRow, oMDRow.FieldData("B0892"))
        End Sub

        Public Sub RemoveSubRow(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow)

            ' Clearing the bits first makes SubRowChanged return every slot this row owned to
            ' MainRow, and the row's own value matches that before it is removed from the list.
            oMDRow.SetFieldData("B0892", 0)

            SubRowChanged(oMDRow, oMDRow.FieldData("B0892"))

            SubRows.Remove(oMDRow)
        End Sub


        ''' <summary>
        ''' Same as SubRowChanged, but for the opened address. Bits it sets are taken from their
        ''' owners. For bits it clears that it still owns, its mask is rebuilt from Usage. Returns
        ''' the identifiers of every row whose bits were rewritten.
        ''' </summary>
        Public Function MainRowChanged(ByVal ParentForm As frmManagedForm, ByVal oFD As clFieldData) As clRowIdentifier()
            Dim aryReturn As New List(Of clRowIdentifier)

            ' It uses its own lock, separate from SubRowChanged, so a main-row change can still
            ' cause sub row updates.
            If moLockMainRowChanged.IsLocked Then
                Return {}
            End If
            Using moLockMainRowChanged.Lock
                Dim nVal As Integer = oFD.ValueInteger
                For i As Integer = 0 To nMax
                    If IsBitSet(nVal, i) Then
                        If Usage(i) = MainRow.Identifier Then
                            Continue For
                        End If

                        Dim oSaveRow = Usage(i)
                        Usage(i) = MainRow.Identifier

                        SetBit(oSaveRow)

                        aryReturn.Add(oSaveRow)
                    ElseIf Usage(i) = MainRow.Identifier Then
                        SetBit(MainRow)

                        aryReturn.Add(MainRow)
                    End If
                Next
            End Using

            Return aryReturn.ToArray
        End Function

        ''' <summary>
        ''' Re-entry guard for MainRowChanged only.
        ''' </summary>
        Private moLockMainRowChanged As New clAutoLock()

        ''' <summary>
        ''' Shares out oFD's bits for one sub row and returns the rows that were rewritten. Example:
        ''' Usage(0) is MainRow and Usage(1) is row X, and the sub row sets 3. Slot 0 is taken from
        ''' MainRow and slot 1 from X, and both of those rows get their masks rebuilt and are
        ''' returned.
        ''' </summary>
        Public Function SubRowChanged(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow, ByVal oFD As clFieldData) As clRowIdentifier()
            Dim aryReturn As New List(Of clRowIdentifier)

            If moLockSubRowChanged.IsLocked Then
                Return Array.Empty(Of clRowIdentifier)()
            End If


            ' Rows linked to a product (B0720) or contract (B0620) do not take part in sharing,
            ' which matches Init.
            If (oMDRow.ContainsField("B0720") AndAlso Not oMDRow.FieldData("B0720").Empty()) OrElse (oMDRow.ContainsField("B0620") AndAlso Not oMDRow.FieldData("B0620").Empty) Then
                Return aryReturn.ToArray
            End If

            Using moLockSubRowChanged.Lock
                Dim nVal As Integer = oFD.ValueInteger
                For i As Integer = 0 To nMax
                    ' A set bit already owned by this row needs no change. A cleared bit it owned
                    ' goes back to MainRow.
                    If IsBitSet(nVal, i) Then
                        If Usage(i) = oMDRow.Identifier Then
                            Continue For
                        End If

                        Dim oSaveRow = Usage(i)
                        Usage(i) = oMDRow.Identifier

                        SetBit(oSaveRow)

                        aryReturn.Add(oSaveRow)
                    ElseIf Usage(i) = oMDRow.Identifier Then
                        Usage(i) = MainRow

                        SetBit(MainRow)

                        aryReturn.Add(MainRow)
                    End If
                Next
            End Using

            Return aryReturn.ToArray
        End Function

        ''' <summary>
        ''' Rebuilds one row's mask from Usage. For example, owning slots 2 to 5 gives 4+8+16+32 =
        ''' 60. The mask is written to the sub row (and its display recalculated), or sent to the
        ''' opened address through SetMainField. An identifier that is neither is ignored.
        ''' </summary>
        Public Sub SetBit(ByVal ri As clRowIdentifier)
            Dim nBits As Integer = 0
            For i As Integer = 0 To nMax
                If Usage(i) = ri Then nBits = mdTools.SetBit(nBits, i)
            Next

            Dim oMDRow As ucMultiRowControl.clMasterDetailRow = SubRows.Find(Function(r) r.Identifier = ri)
            If oMDRow IsNot Nothing Then
                oMDRow.SetFieldData("B0892", nBits)
                CalcFields(oMDRow)
            ElseIf MainRow.Identifier = ri Then
                If SetMainField IsNot Nothing Then
                    SetMainField(New clFieldData("B0892", nBits))
                Else
                    ' Reached only when MainRow needs a new mask and AddShipmentChangeHandler
                    ' found no shipment controls.
                    Throw New MimevelException("Delegate for SetMainField is not set")
                End If
            End If

        End Sub


    End Class

    ''' <summary>
    ''' Links this form to a sibling address form in the same data pane stack. That form's B0892
    ''' edits feed MainRowChanged, and SetMainField lets the controller write the mask back into its
    ''' shipment grid and usage text box.
    ''' </summary>
    Private Sub AddShipmentChangeHandler()
        If TypeOf ParentForm Is frmDataPaneStack Then
            ' Each panel of the stack's first control is searched. A panel counts only if its
            ' first control is a custom form.
            For Each oPanel As Panel In ParentForm.Controls(0).Controls
                If oPanel.Controls.Count > 0 AndAlso TypeOf oPanel.Controls(0) Is frmCustomForm Then
                    Dim frmAddress As frmCustomForm = oPanel.Controls(0)
                    ' Only custom forms whose name starts with address_singleaddress, in any case,
                    ' are linked.
                    If frmAddress.CustomForm.CustomFormName.StartsWithCI("address_singleaddress") Then
                        AddHandler frmAddress.EA_Changed,
                            Sub(o As Object, oField As clFieldData)
                                ' The active row is listed together with every row MainRowChanged
                                ' rewrote. Distinct keeps any row from being recalculated twice.
                                If oField.FieldID = "B0892" Then
                                    For Each oRowIdentifier As clRowIdentifier In Append(Of clRowIdentifier)(New clRowIdentifier() {mdRoles.ActiveRow}, UsageController.MainRowChanged(frmAddress, oField)).Distinct
                                        CalcFields(mdRoles.Rows(oRowIdentifier))
                                    Next
                                End If
                                ' Every field edit on the address form, not only B0892, is copied
                                ' to its row in this grid so the displayed values stay current.
                                Try
                                    If UsageController.MainRow IsNot Nothing AndAlso mdRoles.Rows.ContainsKey(UsageController.MainRow) Then
                                        mdRoles.Rows(UsageController.MainRow).SetFieldData(oField)
                                        CalcFields(mdRoles.Rows(UsageController.MainRow))
                                    End If
                                Catch ex As Exception
                                    LogException("frmAddressRoles.EA_Changed", ex)
                                End Try
                            End Sub
                        ' The shipment frame may sit inside nested group boxes, so the search is
                        ' recursive. Without it, MainRow bits cannot be written back and a hint is
                        ' shown.
                        Dim oShipmentFrame As ucCustomForm = FindAddressShipmentCustomForm(frmAddress.CustomForm)
                        If oShipmentFrame IsNot Nothing Then
                            If oShipmentFrame.Name = "cfAddressShipment" AndAlso oShipmentFrame.Controls.ContainsKey("frmShipment") Then
                                Dim oShipmentFrameControl As Control = oShipmentFrame.Controls("frmShipment")
                                If oShipmentFrameControl IsNot Nothing Then
                                    If oShipmentFrameControl.Controls.ContainsKey("txtUsage") AndAlso oShipmentFrameControl.Controls.ContainsKey("dgvShipment") Then
                                        Dim oTextBox As Control = oShipmentFrameControl.Controls("txtUsage")
                                        Dim oDataGrid As ucCustomDataGridView = oShipmentFrameControl.Controls("dgvShipment")
                                        ' nValue is read once, when the handler is hooked up.
                                        ' After that the closure keeps it up to date on every
                                        ' SetMainField call.
                                        Dim nValue As Integer = MakeInt(oTextBox.Text)
                                        ' Each checkbox column's DataPropertyName is its bit
                                        ' index. Example: a mask of 5 ticks the columns for bits 0
                                        ' and 2 and unticks the others. The text box then receives
                                        ' the updated value, and the main grid row is synced.
                                        UsageController.SetMainField = Sub(oFieldData As clFieldData)

                                                                           For Each oCell As DataGridViewCell In oDataGrid.Rows(0).Cells
                                                                               If TypeOf oCell Is DataGridViewCheckBoxCell Then
                                                                                   oCell.Value = IsBitSet(MakeInt(oFieldData.Value), MakeInt(oCell.OwningColumn.DataPropertyName))
                                                                                   If MakeBool(oCell.Value) Then
                                                                                       nValue = SetBit(nValue, MakeInt(oCell.OwningColumn.DataPropertyName))
                                                                                   Else
                                                                                       nValue = ClearBit(nValue, MakeInt(oCell.OwningColumn.DataPropertyName))
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                           oTextBox.Text = nValue.ToString
                                                                           Try
                                                                               If mdRoles.Rows.ContainsKey(UsageController.MainRow) Then
                                                                                   mdRoles.Rows(UsageController.MainRow).SetFieldData(oFieldData)
                                                                                   CalcFields(mdRoles.Rows(UsageController.MainRow))
                                                                               End If
                                                                           Catch ex As Exception
                                                                               LogException("frmAddressRoles.SetMainField", ex)
                                                                           End Try
                                                                       End Sub
                                    End If
                                End If
                            End If
                        Else
                            ShowHint(_TF("Auf der CustomForm {0} fehlt eine ChildCustomform mit der CustomForm cfAddressShipment, dadurch können die Adressbits nicht korrekt gesetzt werden.", frmAddress.CustomForm.CustomFormName))
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first ucCustomForm named cfAddressShipment. It descends
    ''' only into ucCustomFormGroupBox children and returns Nothing when nothing is found.
    ''' </summary>
    Private Function FindAddressShipmentCustomForm(oControl As Control) As ucCustomForm
        For Each oChildControl As Control In oControl.Controls
            If TypeOf oChildControl Is ucCustomForm AndAlso DirectCast(oChildControl, ucCustomForm).Name = "cfAddressShipment" Then
                Return oChildControl
            ElseIf TypeOf oChildControl Is ucCustomFormGroupBox Then
                Dim oResult = FindAddressShipmentCustomForm(oChildControl)
                If oResult IsNot Nothing Then
                    Return oResult
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Edits a copy of the row in a dialog, loops while checks ask for another pass, and then sends
    ''' each changed field through the master-detail's change handler. Field changes arrive as
    ''' change events, not as a direct row overwrite.
    ''' </summary>
    Private Sub EditRoleRow(ByVal oParentWindow As Form, ByVal oMasterDetail As ucMasterDetail, ByVal oEditedRow As ucMultiRowControl.clMasterDetailRow, ByVal oDataBlock As clDataBlock)
        Dim strWizard As String = "Address_EditRole"

        ' Editing a clone keeps oEditedRow unchanged until the Diff is taken, which is what makes
        ' the comparison possible.
        Dim oTempRow As clRowData = oEditedRow.Clone
        oDataBlock.Rows(oTempRow.Table) = oTempRow


        Dim strTitle As String
        ' The title depends on whether B0891 in moDataBlock equals 50. "Neu" stands in for the ID
        ' when B0000 is null.
        strTitle = If(moDataBlock("B0891").ValueInteger = 50, _T("Adresse bearbeiten"), _T("Adressverknüpfung bearbeiten"))

        strTitle &= " (ID " & Coalesce(oDataBlock("B0000").ValueStringNullable, _T("Neu")) & ")"

        Dim CheckHolding As Boolean = False
        ' CheckHolding is reset on each pass. Setting it to true reopens the dialog with the
        ' values entered so far.
        Do
            CheckHolding = False

            Using oWizard As New frmCustomFormDialog(oDataBlock, strWizard, strTitle, "", True, True, Nothing)
                If oWizard.ShowAndFill(oTempRow, True, Nothing, oParentWindow) = DialogResult.OK Then

                    ' A row with no data yet is loaded into the data block before its fields are
                    ' read.
                    If oTempRow.Status = clRowData.enRowStatus.enEmpty Then
                        oDataBlock.GetRow(oTempRow.Identifier, True)
                    End If

                    Dim aryFieldData = oWizard.GetFieldData()
                    Dim oNewRow As New clRowData
                    oNewRow.SetFieldData(aryFieldData)
                    oNewRow.Status = clRowData.enRowStatus.enPreparedForAdding

                    Dim nVerwendungAnschrift As Integer = oNewRow.FieldData("B0892").ValueInteger
                    ' Warnings about missing product or contract fields make the loop run again,
                    ' so the user can fill them in.
                    CheckHolding = CheckHoldingAndContract(oDataBlock, oNewRow.FieldData("B0891").ValueInteger, oNewRow)


                    ' On 1000 the entered data is written into the data block row, and the dialog
                    ' reopens without applying anything to the grid.
                    Select Case CheckAddressUsage(Me, mdRoles, oEditedRow.Identifier, oNewRow)
                        Case 1000
                            oDataBlock.GetRow(oEditedRow.Identifier).SetFieldData(aryFieldData)
                            CheckHolding = True
                            Continue Do
                    End Select

                    oTempRow.SetFieldData(aryFieldData)


                    ' When nothing changed and no repeat was requested, the loop ends without
                    ' raising any change event.
                    Dim oDiff As clRowData = oEditedRow.Diff(oTempRow, True)
                    If oDiff.Fields.Count = 0 AndAlso Not CheckHolding Then
                        Exit Do
                    End If


                    ' Each changed field goes through Control_EA_Changed, so B0892 changes are
                    ' shared out as if typed in the grid.
                    For Each oField In oDiff.ToFieldDataArray()
                        oMasterDetail.Control_EA_Changed(oParentWindow, oField)
                    Next
                Else
                    Exit Do
                End If
            End Using
        Loop While CheckHolding
    End Sub

    ''' <summary>
    ''' Looks for another row that already uses some of oRow's B0892 bits at the same level, and
    ''' asks the user what to do. Returns 1000 (keep editing), 2000 (bits removed from the other
    ''' row) or 0 (no conflict, or no choice made).
    ''' </summary>
    Private Function CheckAddressUsage(ByVal oParentWindow As System.Windows.Forms.Form, ByVal oMasterDetail As ucMasterDetail, ByVal oCurrentIdentifier As clRowIdentifier, ByVal oRow As clRowData) As Integer
        Dim nUsage As Integer = oRow.FieldData("B0892").ValueInteger
        ' The row's type is loaded from xtbl.TA. Its B9810 and B9811 flags decide which duplicate
        ' search runs.
        Dim oRowType As clRowData = DataBlock.QueryRow(New clRowIdentifier(oRow.FieldData("B0891").ValueString, xtbl.TA.Table))

        ' This branch needs B9811 to be false and the next one needs it true, so at most one
        ' search runs per call.
        If oRowType.FieldData("B9810").ValueBoolean AndAlso Not oRowType.FieldData("B9811").ValueBoolean Then
            Dim oFoundRow As ucMultiRowControl.clMasterDetailRow = FindBetAddressesWithUsage(oMasterDetail, oCurrentIdentifier, oRow.FieldData("B0891").ValueStringNullable, nUsage, oRow.FieldData("B0720").ValueStringNullable, oRow.FieldData("B0620").ValueStringNullable)
            If oFoundRow IsNot Nothing Then
                Select Case mdTools.ShowInfo(oParentWindow, _T("Doppelte Adressverwendung"), _T("Es existiert bereits eine Anschrift mit der gleichen Verwendung auf der gleichen Beteiligungsebene"), Nothing, _TF("Adresse {0}", oFoundRow.Identifier.Key), {_Option(_T("Verwendung dieser Anschrift weiter bearbeiten"), 1000), _Option(_T("Verwendung aus anderer Anschrift entfernen"), 2000)})
                    Case 1000 'Also Bearbeiteten wieder editieren
                        Return 1000
                    Case 2000
                        Dim nOldUsage As Integer = oFoundRow.FieldData("B0892").ValueInteger
                        ' Only the overlapping bits are cleared. Example: the other row has 6
                        ' (110) and the new usage is 2 (010), so the other row keeps 4 (100).
                        oFoundRow.SetFieldData("B0892", nOldUsage And Not nUsage)
                        RaiseChanged(Me, oFoundRow.FieldData("B0892"))
                        CalcFields(oFoundRow)
                        Return 2000
                    Case Else
                        Return 0
                End Select
            End If
        End If
        If oRowType.FieldData("B9811").ValueBoolean Then
            Dim oFoundRow As ucMultiRowControl.clMasterDetailRow = FindContractAddressesWithUsage(oMasterDetail, oCurrentIdentifier, oRow.FieldData("B0891").ValueStringNullable, nUsage, oRow.FieldData("B0720").ValueStringNullable, oRow.FieldData("B0620").ValueStringNullable)
            If oFoundRow IsNot Nothing Then
                Select Case mdTools.ShowInfo(oParentWindow, _T("Doppelte Adressverwendung"), _T("Es existiert bereits eine Anschrift mit der gleichen Verwendung auf der gleichen Vertragsebene"), Nothing, _TF("Adresse {0}", oFoundRow.Identifier.Key), {_Option(_T("Verwendung dieser Anschrift weiter bearbeiten"), 1000), _Option(_T("Verwendung aus anderer Anschrift entfernen"), 2000)})
                    Case 1000 'Also Bearbeiteten wieder editieren
                        Return 1000
                    Case 2000
                        Dim nOldUsage As Integer = oFoundRow.FieldData("B0892").ValueInteger
                        oFoundRow.SetFieldData("B0892", nOldUsage And Not nUsage)
                        RaiseChanged(Me, oFoundRow.FieldData("B0892"))
                        CalcFields(oFoundRow)
                        Return 2000
                End Select
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Warns and returns True when the type given by nVerwendungAnschrift requires B0720 (when
    ''' B9810 is set) or B0620 (when B9811 is set without B9810) and that field is empty. Returns
    ''' False otherwise.
    ''' </summary>
    Public Function CheckHoldingAndContract(ByVal oDataBlock As clDataBlock, ByVal nVerwendungAnschrift As Integer, ByVal oRow As clRowData) As Boolean
        Dim bCanForHoldingBeSet As Boolean = CanForHoldingBeSet(oDataBlock, nVerwendungAnschrift)
        Dim bCanForContractBeSet As Boolean = CanForContractBeSet(oDataBlock, nVerwendungAnschrift)

        Dim aryInfos As New List(Of String)
        If bCanForHoldingBeSet OrElse bCanForContractBeSet Then
            If bCanForHoldingBeSet Then
                If IsEmpty(oRow.FieldData("B0720").ValueString) Then aryInfos.Add(_T("Bei dieser Adresse muss ein Produkt gesetzt sein."))
            End If
            ' If both flags are set, only the B0720 requirement is checked.
            If bCanForContractBeSet AndAlso Not bCanForHoldingBeSet Then
                If IsEmpty(oRow.FieldData("B0620").ValueString) Then aryInfos.Add(_T("Bei dieser Adresse muss ein Vertrag gesetzt sein."))
            End If
            If aryInfos.Count > 0 Then
                ShowInfo(_T("Felder nicht gesetzt"), _TF("Beim ausgewählten Adresstyp {0} sollten einige Felder gesetzt sein.", oDataBlock.GetDomFirst("B9800", New String() {"B9000", nVerwendungAnschrift.ToString}).ToString), String.Join(vbNewLine, aryInfos))
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the first row, other than ridSkip, whose type is in the queried list (B9810 true,
    ''' B9811 false, kind role or other, same owner). The row must overlap nVerwendungBitmask, have
    ''' the same B0720 and have an empty B0620. Example: 6 And 2 = 2 is a match, and 4 And 2 = 0 is
    ''' not.
    ''' </summary>
    Private Shared Function FindBetAddressesWithUsage(ByVal oMasterDetail As ucMasterDetail, ByVal ridSkip As clRowIdentifier, ByVal strTyp As String, ByVal nVerwendungBitmask As Integer, ByVal strProdukt As String, ByVal strVertragsNr As String) As ucMultiRowControl.clMasterDetailRow

        ' A contract number here only triggers a hint. The search still runs.
        If IsNotEmpty(strVertragsNr) Then
            ShowHint(_T("Die Vertragsnummer der hier nicht gesetzt sein."))
        End If

        Dim aryMostAddressesOnBeteEbene As New clSQLQueryNew(xtbl.TA.Table)
        aryMostAddressesOnBeteEbene.Fields.Add("B9000")
        aryMostAddressesOnBeteEbene.Where.AddSimplePart("B9811", False)
        aryMostAddressesOnBeteEbene.Where.AddSimplePart("B9810", True)
        aryMostAddressesOnBeteEbene.Where.Parts.Add(New clConditionIn("B9805", {clAddress.enAddressArt.enRole, clAddress.enAddressArt.enOther}))
        aryMostAddressesOnBeteEbene.Where.AddSimplePart("B9999", ridSkip.Owner)

        Dim mostAddressesOnBeteEbene As New List(Of Integer)
        For Each row In oMasterDetail.DataBlock.GetDataEngine().GetListFromQuery(aryMostAddressesOnBeteEbene)

            mostAddressesOnBeteEbene.Add(MakeInt(row))
        Next

        'Check for duplicates
        Dim foundRows = (From x In oMasterDetail.Rows.Values
                         Where x.Identifier <> ridSkip AndAlso
                               x.FieldData("B0891").ValueInteger.IsAnyOf(mostAddressesOnBeteEbene.ToArray) AndAlso
                               (x.FieldData("B0892").ValueInteger And nVerwendungBitmask) <> 0 AndAlso
                               x.FieldData("B0720").ValueStringNullable = strProdukt AndAlso
                               x.FieldData("B0620").Empty
                         Select x).FirstOrDefault()

        ' Nothing means no conflicting row. VB string "=" treats Nothing and "" as equal when
        ' product values are compared.
        Return foundRows
    End Function

    ''' <summary>
    ''' Contract-level version: the types are those with B9811 true, and a match also needs the same
    ''' B0620 as strVertragsNr.
    ''' </summary>
    Private Shared Function FindContractAddressesWithUsage(ByVal oMasterDetail As ucMasterDetail, ByVal ridSkip As clRowIdentifier, ByVal strTyp As String, ByVal nVerwendungBitmask As Integer, ByVal strProdukt As String, ByVal strVertragsNr As String) As ucMultiRowControl.clMasterDetailRow

        Dim aryMostAddressesOnBeteEbene As New clSQLQueryNew(xtbl.TA.Table)
        aryMostAddressesOnBeteEbene.Fields.Add("B9000")
        aryMostAddressesOnBeteEbene.Where.AddSimplePart("B9811", True)
        aryMostAddressesOnBeteEbene.Where.Parts.Add(New clConditionIn("B9805", {clAddress.enAddressArt.enRole, clAddress.enAddressArt.enOther}))

        aryMostAddressesOnBeteEbene.Where.AddSimplePart("B9999", ridSkip.Owner)

        Dim mostAddressesOnBeteEbene As New List(Of Integer)
        For Each row In oMasterDetail.DataBlock.GetDataEngine().GetListFromQuery(aryMostAddressesOnBeteEbene)
            mostAddressesOnBeteEbene.Add(MakeInt(row))
        Next

        'Check for duplicates
        Dim foundRows = (From x In oMasterDetail.Rows.Values
                         Where x.Identifier <> ridSkip AndAlso
                               x.FieldData("B0891").ValueInteger.IsAnyOf(mostAddressesOnBeteEbene.ToArray) AndAlso
                               (x.FieldData("B0892").ValueInteger And nVerwendungBitmask) <> 0 AndAlso
                               x.FieldData("B0720").ValueStringNullable = strProdukt AndAlso
                               x.FieldData("B0620").ValueStringNullable = strVertragsNr
                         Select x).FirstOrDefault()

        Return foundRows
    End Function

    ''' <summary>
    ''' Reads B9810 from the first B9 entry whose B9000 equals the given value. CanForContractBeSet
    ''' reads B9811 the same way.
    ''' </summary>
    Public Shared Function CanForHoldingBeSet(ByVal oDataBlock As clDataBlock, ByVal nVerwendungAnschrift As Integer) As Boolean
        Return MakeBool(oDataBlock.GetDomFirst("B9810", New String() {"B9000", nVerwendungAnschrift.ToString}))
    End Function

    Public Shared Function CanForContractBeSet(ByVal oDataBlock As clDataBlock, ByVal nVerwendungAnschrift As Integer) As Boolean
        Return MakeBool(oDataBlock.GetDomFirst("B9811", New String() {"B9000", nVerwendungAnschrift.ToString}))
    End Function

    ''' <summary>
    ''' Adds the suffix only when the argument has a value. Otherwise it returns an empty string, so
    ''' no stray separators appear.
    ''' </summary>
    Private Shared Function AIFAINE(ByVal strArgument As String, ByVal strAdditional As String) As String
        If IsNotEmpty(strArgument) Then
            Return strArgument & strAdditional
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Rebuilds the display fields B0500 to B0504 from the row's stored fields. Call it after any
    ''' change to B0892, B0893 or the address fields. A Nothing row is ignored.
    ''' </summary>
    Public Shared Sub CalcFields(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow)
        If oMDRow Is Nothing Then Exit Sub
        oMDRow.SetFieldData("B0500", LookupList.GetDescription("B9", oMDRow.FieldData("B0891").ValueString))

        Dim strAnredeTitel As String = oMDRow.FieldData("B0890").ValueStringNullable
        Dim strKopfname As String = oMDRow.FieldData("B0870").ValueStringNullable
        Dim strZusatz As String = oMDRow.FieldData("B0871").ValueStringNullable
        Dim strVornameTitel As String = oMDRow.FieldData("B0805").ValueStringNullable
        Dim strNachnameVorsatz As String = oMDRow.FieldData("B0804").ValueStringNullable
        ' B0890 wins when it is set. Otherwise parts are joined with spaces. Example: B0870 "A",
        ' empty B0871, B0805 "B" and B0804 "C" give "A B C".
        oMDRow.SetFieldData("B0501", Coalesce(strAnredeTitel, AIFAINE(strKopfname, " ") & AIFAINE(strZusatz, " ") & AIFAINE(strVornameTitel, " ") & strNachnameVorsatz))

        Dim strStrasse As String = oMDRow.FieldData("B0807").ValueStringNullable
        Dim strHausnummer As String = oMDRow.FieldData("B0809").ValueStringNullable
        Dim strHnrZus As String = oMDRow.FieldData("B0810").ValueStringNullable
        Dim strPostfach As String = oMDRow.FieldData("B0808").ValueStringNullable
        ' Example: street "X", number "5" and no suffix or post box give "X, 5 ", ending with a
        ' space.
        oMDRow.SetFieldData("B0502", AIFAINE(strStrasse, ", ") & AIFAINE(strHausnummer, " ") & AIFAINE(strHnrZus, " ") & strPostfach)

        Dim nVerwendung As Integer = oMDRow.FieldData("B0892").ValueInteger
        Dim nKopieVerwendung As Integer = oMDRow.FieldData("B0893").ValueInteger
        Dim strVerwendung As String = ""
        Dim strVerwendungKopie As String = ""
        ' Each lookup key is a bit index. Example: usage 1 and copy usage 2 give "Cap0,
        ' Cap1(Kopie)", where Cap0 and Cap1 are the captions for keys 0 and 1.
        For Each oEntry As clLookupList.clLookupEntry In LookupList.GetList(FieldMap("B0892").Lookup)

            If IsBitSet(nVerwendung, MakeInt(oEntry.Key)) Then
                strVerwendung = strVerwendung & If(IsNotEmpty(strVerwendung), ", ", "") & oEntry.Caption
            End If
            If IsBitSet(nKopieVerwendung, MakeInt(oEntry.Key)) Then
                strVerwendungKopie = strVerwendungKopie & If(IsNotEmpty(strVerwendungKopie), ", ", "") & oEntry.Caption & "(Kopie)"
            End If
        Next
        ' The separator is added only when both lists have entries.
        If IsNotEmpty(strVerwendung) AndAlso IsNotEmpty(strVerwendungKopie) Then strVerwendung &= ", "
        oMDRow.SetFieldData("B0503", strVerwendung & strVerwendungKopie)

        oMDRow.SetFieldData("B0504", LookupList.GetDescription(FieldMap("B0887").Lookup, oMDRow.FieldData("B0887").ValueString))
    End Sub

End Class
