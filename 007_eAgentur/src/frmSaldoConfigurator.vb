' A data-pane form for editing the saldo definitions that belong to the record in the fill basis,
' and for testing the selected saldo against the transactions of one Vertrag. Fill loads that
' record's types, type groups, saldos and group references into a new clSaldoConfigurator and
' binds its collections to the grids. Selecting a saldo makes it the configurator's CurrentSaldo,
' and every later edit changes that object. Edits to types, groups or negation then call Recalc to
' refresh the test value and the group and type grids, and most edits report themselves through
' RaiseChanged. Save writes all collections back in one bulk operation, so Fill must have run with
' a real identifier before any handler that uses oSaldoConfigurator or moFillBasis.
Imports eAgentur.Fonds
Imports mdFieldmap
Imports mdPublicEnums
Imports mdTools
Imports mdTypes

Public Class frmSaldoConfigurator
    Inherits frmDataPaneForm

    ''' <summary>
    ''' Stays Nothing until Fill gets an identifier. Its Key is the owner filter for every load and
    ''' the Owner written on every saved object, and its TableID goes to each RaiseChanged call.
    ''' </summary>
    Private moFillBasis As clRowIdentifier
    ''' <summary>
    ''' Rebuilt on every Fill with an identifier, so edits not yet saved are lost when Fill runs
    ''' again.
    ''' </summary>
    Private oSaldoConfigurator As clSaldoConfigurator

    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        SetTitle(_T(""))
    End Sub

    Private Sub frmSaldoConfigurator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If DesignMode = False Then
            ' Passing Nothing here fails the guard in Fill, so the form stays unbound until a
            ' caller fills it with a real identifier.
            Fill(clDataBlock.enFillMode.enFillDescAndLists, Nothing)
        End If
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        If oIdentifier Is Nothing = False Then
            If moFillBasis Is Nothing = True OrElse moFillBasis <> oIdentifier Then
                Dim oConfigurator As New clAccountingMandator(DataBlock, oIdentifier.Key)
            End If
            ' Stored before the configurator is built, because LoadSaldos and LoadList filter by
            ' moFillBasis.Key.
            moFillBasis = oIdentifier.Clone()
            DataBlock.FillControls(Me.Controls, nMode, oIdentifier)
            oSaldoConfigurator = New clSaldoConfigurator(DataBlock, moFillBasis)

            ' LoadSaldos has to run before dgSaldos is bound to Saldos. LoadList reads
            ' cmbVertragsnr and dSaldo, which FillControls has just set.
            LoadSaldos()
            LoadList()
            dgSaldos.DataSource = oSaldoConfigurator.Saldos
            dgSaldos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

            ' The test grid is bound to the configurator itself, whose rows are the
            ' clSaldoConfigTransaction items added by LoadList.
            dgSaldoTest.DataSource = oSaldoConfigurator
        End If
    End Sub

    Private Sub dgSaldos_SelectionChanged(sender As Object, e As EventArgs) Handles dgSaldos.SelectionChanged
        ' The grid can report a selection change with no selected row; the guard skips that case.
        If dgSaldos.SelectedRow Is Nothing = False Then
            ' Set first, because LoadSaldoConfiguration and Recalc both read CurrentSaldo.
            oSaldoConfigurator.CurrentSaldo = CType(dgSaldos.SelectedRow.DataBoundItem, clSaldo)
            LoadSaldoConfiguration()
            Recalc()
        End If
    End Sub

    ''' <summary>
    ''' Needs CurrentSaldo to be set. The value is shown with two decimals in the current culture,
    ''' so 1234.5 appears as "1,234.50" under an English culture.
    ''' </summary>
    Private Sub Recalc()
        txtValue.Text = oSaldoConfigurator.RecalcSaldo().ToString("N2")
        grpSaldoTest.Text = _TF("Saldo '{0}' anhand eines Vertrags prüfen", oSaldoConfigurator.CurrentSaldo.Name)
        ' dgSaldoTest is bound to the configurator, so its bindings are reset after the
        ' recalculation. The group and type grids are then rebound to fresh lists.
        oSaldoConfigurator.ResetBindings()
        dgGroups.DataSource = oSaldoConfigurator.GetGroups()
        dgGroups.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        dgTypes.DataSource = oSaldoConfigurator.GetTypes()
        dgTypes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
    End Sub

    ''' <summary>
    ''' Blocks the CheckedChanged handlers while the checkboxes are set from code. Without it, each
    ''' assignment would write back into ShowAt or Negieren and raise a change.
    ''' </summary>
    Dim bIsLoading As Boolean = False
    Public Sub LoadSaldoConfiguration()
        bIsLoading = True
        ' ShowAt is read as bit positions 0 to 7, one per checkbox. A value of 5 (binary 101)
        ' would check only Vertrag and Produkt.
        Dim iShowAt As Integer = oSaldoConfigurator.CurrentSaldo.ShowAt
        chkShowAtVertrag.Checked = IsBitSet(iShowAt, 0)
        chkShowAtBeteiligung.Checked = IsBitSet(iShowAt, 1)
        chkShowAtProdukt.Checked = IsBitSet(iShowAt, 2)
        chkShowAtKunde.Checked = IsBitSet(iShowAt, 3)
        chkShowAtVermittler.Checked = IsBitSet(iShowAt, 4)
        chkShowAtPerson.Checked = IsBitSet(iShowAt, 5)
        chkShowAtGesellschaft.Checked = IsBitSet(iShowAt, 6)
        chkShowAtFirma.Checked = IsBitSet(iShowAt, 7)
        chkSaldoNegieren.Checked = oSaldoConfigurator.CurrentSaldo.Negieren

        bIsLoading = False
    End Sub

    Private Sub ShowAt_Changed(sender As Object, e As EventArgs) Handles chkShowAtVertrag.CheckedChanged, chkShowAtVermittler.CheckedChanged, chkShowAtProdukt.CheckedChanged, chkShowAtPerson.CheckedChanged, chkShowAtKunde.CheckedChanged, chkShowAtGesellschaft.CheckedChanged, chkShowAtFirma.CheckedChanged, chkShowAtBeteiligung.CheckedChanged
        If bIsLoading = False Then
            Dim oControl As ucCustomFormCheckBox = sender
            ' The enum member chosen for each checkbox must address the same bit that
            ' LoadSaldoConfiguration reads for that checkbox, or the saved state and the displayed
            ' state will differ.
            Dim nShowAt As clSaldo.enShowAt
            If sender Is chkShowAtVertrag Then
                nShowAt = clSaldo.enShowAt.Vertrag
            ElseIf sender Is chkShowAtBeteiligung Then
                nShowAt = clSaldo.enShowAt.Beteiligung
            ElseIf sender Is chkShowAtProdukt Then
                nShowAt = clSaldo.enShowAt.Produkt
            ElseIf sender Is chkShowAtKunde Then
                nShowAt = clSaldo.enShowAt.Kunde
            ElseIf sender Is chkShowAtVermittler Then
                nShowAt = clSaldo.enShowAt.Vermittler
            ElseIf sender Is chkShowAtPerson Then
                nShowAt = clSaldo.enShowAt.Person
            ElseIf sender Is chkShowAtGesellschaft Then
                nShowAt = clSaldo.enShowAt.Gesellschaft
            ElseIf sender Is chkShowAtFirma Then
                nShowAt = clSaldo.enShowAt.Abrechnungsfirma
            End If
            If oControl.Checked = True Then
                oSaldoConfigurator.CurrentSaldo.ShowAt = SetBit(oSaldoConfigurator.CurrentSaldo.ShowAt, nShowAt)
            Else
                oSaldoConfigurator.CurrentSaldo.ShowAt = ClearBit(oSaldoConfigurator.CurrentSaldo.ShowAt, nShowAt)
            End If
            ' Changing visibility does not call Recalc; it only reports the change.
            RaiseChanged(Me, moFillBasis.TableID)
        End If
    End Sub

    Private Sub Negieren_Changed(sender As Object, e As EventArgs) Handles chkSaldoNegieren.CheckedChanged
        If bIsLoading = False Then
            ' Negation affects the computed value, so Recalc follows before the change is
            ' reported.
            oSaldoConfigurator.CurrentSaldo.Negieren = chkSaldoNegieren.Checked
            Recalc()
            RaiseChanged(Me, moFillBasis.TableID)
        End If
    End Sub

    ''' <summary>
    ''' Reads the tables mapped as "61", "6B", "6C" and "6D", each filtered by its owner field equal
    ''' to the fill-basis key. The rows are appended to the matching configurator collections.
    ''' </summary>
    Public Sub LoadSaldos()
        Dim oTableMapTypes As TableMap.Entry = DataBlock.TableMap("61")
        Dim oTableMapTypesGroup As TableMap.Entry = DataBlock.TableMap("6B")
        Dim oTableMapSaldo As TableMap.Entry = DataBlock.TableMap("6C")
        Dim oTableMapGroupReference As TableMap.Entry = DataBlock.TableMap("6D")

        oSaldoConfigurator.Types.AddRange(DataBlock, DataBlock.GetDataEngine().GetListNew(oTableMapTypes, New clSQLQueryNew.clFilter(oTableMapTypes.OwnerField, moFillBasis.Key, WHERE_CLAUSE_LOGIC.LOGIC_AND)).Rows)
        oSaldoConfigurator.TypeGroups.AddRange(DataBlock, DataBlock.GetDataEngine().GetListNew(oTableMapTypesGroup, New clSQLQueryNew.clFilter(oTableMapTypesGroup.OwnerField, moFillBasis.Key, WHERE_CLAUSE_LOGIC.LOGIC_AND)).Rows)
        oSaldoConfigurator.Saldos.AddRange(DataBlock, DataBlock.GetDataEngine().GetListNew(oTableMapSaldo, New clSQLQueryNew.clFilter(oTableMapSaldo.OwnerField, moFillBasis.Key, WHERE_CLAUSE_LOGIC.LOGIC_AND)).Rows)
        oSaldoConfigurator.TypeGroupRef.AddRange(DataBlock, DataBlock.GetDataEngine().GetListNew(oTableMapGroupReference, New clSQLQueryNew.clFilter(oTableMapGroupReference.OwnerField, moFillBasis.Key, WHERE_CLAUSE_LOGIC.LOGIC_AND)).Rows)
    End Sub

    Public Sub LoadList()
        ' Cleared first, so a new Vertrag or date replaces the test transactions instead of adding
        ' to them. With no Vertrag selected the list stays empty.
        oSaldoConfigurator.Clear()
        If IsNotEmpty(cmbVertragsnr.SelectedKey) Then
            Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
            Dim oTableMap As TableMap.Entry = DataBlock.TableMap("60")
            oQuery.From.Table = oTableMap
            oQuery.Fields.AddRange(oTableMap.Fields)
            oQuery.Where.AddSimplePart(DataBlock.FieldMap("60620"), cmbVertragsnr.SelectedKey)
            ' Rows must match the selected Vertrag and the fill-basis key. When a date is set,
            ' only rows whose field 60005 is on or before it are kept, and the result is sorted by
            ' that field.
            oQuery.Where.AddSimplePart(DataBlock.FieldMap("60999"), moFillBasis.Key)

            If dSaldo.DateValue.HasValue = True Then
                oQuery.Where.AddSimplePart("60005", dSaldo.DateValue, enClause_Operator.Clause_EqualorLess)
            End If
            oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap("60005"), True))
            oSaldoConfigurator.AddRange(DataBlock, DataBlock.GetDataEngine().GetListNew(oQuery).Rows)
        End If
    End Sub

    Private Sub VertragsNrDate_Change(sender As Object, e As EventArgs) Handles cmbVertragsnr.Change, dSaldo.Changed
        LoadList()
        ' Recomputes the current saldo against the reloaded transactions.
        Recalc()
    End Sub

    Private Sub AddLedgerAccountGroup(sender As Object, e As EventArgs) Handles cmdAddGroup.Click
        ' Creating a group needs a loaded record; otherwise only a hint is shown.
        If moFillBasis Is Nothing OrElse moFillBasis.IsEmpty() Then
            ShowHint(_T(""))
            Exit Sub
        End If

        Dim oSearchRowIDMap As clRowIdentifier = moFillBasis
        ' The interaction gets the basis unchanged only when its TableID is "24". Otherwise it
        ' gets the same key with the MN table.
        If oSearchRowIDMap.TableID <> "24" Then
            oSearchRowIDMap = New clRowIdentifier(oSearchRowIDMap.Key, eAgentur.xtbl.MN.Table)
        End If

        Using oAction As New clAddSaldoGroupInteraction(New clProgressCallback(0, Me), oSearchRowIDMap)
            oAction.Run()
            If oAction.Progress.Success Then
                ' The new group and its references live only in the configurator until Save writes
                ' them.
                oSaldoConfigurator.TypeGroups.Add(oAction.NewGroup)
                oSaldoConfigurator.TypeGroupRef.AddRange(oAction.NewSaldoGroupReferences)
                ' If none of the new references links the new group to the current saldo, the user
                ' is asked to add it; 1000 is the "Ja" option. RaiseChanged follows whichever
                ' answer is given.
                If oAction.NewSaldoGroupReferences.Find(Function(oGroup) oGroup.Group = oAction.NewGroup.ID AndAlso oGroup.Saldo = oSaldoConfigurator.CurrentSaldo.ID) Is Nothing = True Then
                    If ShowInfo(_T(""), _T(""), Nothing, Nothing, {_Option("Ja", 1000), _Option("Nein", 2000)}) = 1000 Then
                        oSaldoConfigurator.AddGroupToSaldo(oAction.NewGroup.ID)
                        Recalc()
                    End If
                    RaiseChanged(Me, moFillBasis.TableID)
                End If
                Recalc()
            Else
                ' A failed run with an empty error message shows nothing.
                If oAction.Progress.GetErrorMessage().Length > 0 Then ShowInfo(_T(""), oAction.ErrorTitle, oAction.Progress.GetErrorMessage)
            End If
        End Using
    End Sub

    Private Sub cmdNewSaldo_Click(sender As Object, e As EventArgs) Handles cmdNewSaldo.Click
        If moFillBasis Is Nothing OrElse moFillBasis.IsEmpty() Then
            ShowHint(_T(""))
            Exit Sub
        End If

        Dim oSearchRowIDMap As clRowIdentifier = moFillBasis
        If oSearchRowIDMap.TableID <> "24" Then
            oSearchRowIDMap = New clRowIdentifier(oSearchRowIDMap.Key, eAgentur.xtbl.MN.Table)
        End If

        Using oAction As New clAddSaldoInteraction(New clProgressCallback(0, Me), oSearchRowIDMap)
            oAction.Run()
            If oAction.Progress.Success Then
                ' The new saldo is selected and scrolled into view. It is stored only when Save
                ' runs.
                oSaldoConfigurator.Saldos.Add(oAction.NewSaldo)
                dgSaldos.SelectedItem = oAction.NewSaldo
                dgSaldos.ScrollToSelection()
            Else
                If oAction.Progress.GetErrorMessage().Length > 0 Then ShowInfo(_T(""), oAction.ErrorTitle, oAction.Progress.GetErrorMessage)
            End If
        End Using
    End Sub

    Private Sub dgTypes_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles dgTypes.AddIndividualColumns
        If bBefore = False Then
            ' Added after the standard columns (bBefore False). Clicking a row's button removes
            ' that row's type from the current saldo by ID, recalculates and reports the change.
            dgTypes.AddColumn("", "RemoveTransactionType", Nothing, New Action(Of DataGridViewRow)(
                               Sub(oRow As DataGridViewRow)
                                   Dim oType As clFondsTransactionType = oRow.DataBoundItem
                                   oSaldoConfigurator.RemoveTypeFromSaldo(oType.ID)
                                   Recalc()
                                   RaiseChanged(Me, moFillBasis.TableID)
                               End Sub),
                                "delete,16", "", 9999)
        End If
    End Sub
    Private Sub dgGroups_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles dgGroups.AddIndividualColumns
        If bBefore = False Then
            ' Same pattern as the type grid, but it removes the row's group from the current
            ' saldo.
            dgGroups.AddColumn("", "RemoveTransactionTypeGroup", Nothing, New Action(Of DataGridViewRow)(
                               Sub(oRow As DataGridViewRow)
                                   Dim oType As clFondsTransactionTypeGroup = oRow.DataBoundItem
                                   oSaldoConfigurator.RemoveGroupFromSaldo(oType.ID)
                                   Recalc()
                                   RaiseChanged(Me, moFillBasis.TableID)
                               End Sub),
                                "delete,16", "", 9999)
        End If
    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Try
            Dim oBulk As New clRowObjectsBulk
            ' Each object is given the fill-basis key as Owner before it is queued, so every saved
            ' row belongs to the current record. Deleted group references are queued for deletion.
            For Each oGroupRef As clSaldoGroupReference In oSaldoConfigurator.TypeGroupRef
                oGroupRef.Owner = moFillBasis.Key
                oGroupRef.SaveBulk(oBulk)
            Next
            For Each oGroupRef As clSaldoGroupReference In oSaldoConfigurator.TypeGroupRef.Deleted
                oGroupRef.Owner = moFillBasis.Key
                oGroupRef.DeleteBulk(oBulk)
            Next

            For Each oGroup As clFondsTransactionTypeGroup In oSaldoConfigurator.TypeGroups
                oGroup.Owner = moFillBasis.Key
                oGroup.SaveBulk(oBulk)
            Next

            For Each oType As clFondsTransactionType In oSaldoConfigurator.Types
                oType.Owner = moFillBasis.Key
                oType.SaveBulk(oBulk)
            Next

            For Each oType As clSaldo In oSaldoConfigurator.Saldos
                oType.Owner = moFillBasis.Key
                oType.SaveBulk(oBulk)
            Next

            ' Everything queued is saved in one call. Any exception is caught and shown here and
            ' not rethrown, so the caller does not see the failure.
            oBulk.Save(DataBlock,,,, oSaveSession)
        Catch ex As Exception
            ShowError(ex, _T("Objekte konnten nicht gespeichert werden"))
        End Try
    End Sub

    Private Sub dgSaldoConfig_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgSaldoTest.CellClick
        ' Columns 4 to 7 toggle a type in the current saldo: columns 4 and 5 use Konto with
        ' SaldoKto, and columns 6 and 7 use Gegenkonto with SaldoGko. Clicking column 6 on a row
        ' whose SaldoGko is False adds the Gegenkonto type.
        If IsOneOf(e.ColumnIndex, {4, 5, 6, 7}) AndAlso e.RowIndex >= 0 AndAlso dgSaldoTest.RowCount >= e.RowIndex Then
            Dim oRow As clSaldoConfigurator.clSaldoConfigTransaction = dgSaldoTest.CurrentRow.DataBoundItem
            Dim nTypeID As Integer = 0
            Dim bKeepType As Boolean = False
            If IsOneOf(e.ColumnIndex, {4, 5}) Then
                nTypeID = oRow.Konto
                bKeepType = oRow.SaldoKto
            End If
            If IsOneOf(e.ColumnIndex, {6, 7}) Then
                nTypeID = oRow.Gegenkonto
                bKeepType = oRow.SaldoGko
            End If
            If bKeepType = True Then
                oSaldoConfigurator.RemoveTypeFromSaldo(nTypeID)
            Else
                ' A non-empty return value means the type was refused. The message is shown and no
                ' recalculation or change event follows.
                Dim sError As String = oSaldoConfigurator.AddTypeToSaldo(nTypeID)
                If IsNotEmpty(sError) = True Then
                    ShowInfo(_T(""), sError)
                    Exit Sub
                End If
            End If
            Recalc()
            RaiseChanged(Me, moFillBasis.TableID)
            Exit Sub
        End If
    End Sub

    Private Sub AddLedgerAccount(sender As Object, e As EventArgs) Handles cmdAddType.Click
        ShowInfo(_T(""), _T(""))

        Dim oAskBox As New frmComboBoxBox(DataBlock)
        Dim sResult As String = ""
        Dim lsCurrentGroups As New System.Collections.Generic.List(Of String)
        For Each oGroup In oSaldoConfigurator.GetGroups
            lsCurrentGroups.Add(oGroup.ID.ToString())
        Next

        ' The current saldo's group IDs are appended as an exclusion to the list filter. With
        ' groups 3 and 7 the filter ends in "&6166B,!3,7"; with no groups nothing is appended.
        If oAskBox.Ask(_T(""), _T(""), "list,61|listfilter,6166B,>0" & If(lsCurrentGroups.Count > 0, "&6166B,!" & String.Join(",", lsCurrentGroups.ToArray()), ""), Nothing, sResult, frmComboBoxBox.enComboBoxData.enIsTag, Me, frmComboBoxBox.enStyle.enCombo) = True Then
            ' The chosen tag is converted with MakeInt and used as the type ID. Errors are handled
            ' as in the test-grid click.
            Dim sError As String = oSaldoConfigurator.AddTypeToSaldo(MakeInt(sResult))
            If IsNotEmpty(sError) = True Then
                ShowInfo(_T(""), sError)
                Exit Sub
            End If
            Recalc()
            RaiseChanged(Me, moFillBasis.TableID)
            Exit Sub
        End If


    End Sub

End Class
