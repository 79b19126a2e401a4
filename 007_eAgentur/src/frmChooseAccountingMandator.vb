''' <summary>
''' Shows a dialog in which the user picks one accounting mandator, or checks several, from a filter
''' tree whose rows depend on the mandator type chosen in a combo box. OnLoad fills the type list,
''' preselects a type and row from the item passed to the constructor or from the last saved choice,
''' and can close the dialog with OK at once. Changing the type or either checkbox rebuilds the tree
''' through InitFilterTree. The selection properties return the chosen rows: the single one is saved
''' as a per-table user setting, and the checked list is expanded with related rows.
''' </summary>
Public Class frmChooseAccountingMandator
    ''' <summary>
    ''' This initializer takes the item selected in the main explorer, but the constructor then
    ''' overwrites it with oId, even when oId is Nothing.
    ''' </summary>
    Private moMainItem As clRowIdentifier = frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Call mdLocalizer.TranslateControl(Me)

        SetTitle(_T("Buchhaltungsmandant auswählen", Nothing))

        If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
            ' The upper bound of Length - 2 gives one row fewer than there are tables, because
            ' "21" is skipped below. For example, tables "21", "2A", "23" give bounds 0..1, which
            ' is two rows. Column 3 is sized but never filled.
            Dim laData(TableMap.AccountingMandatorTables.Length - 2, 3) As String

            Dim i As Integer = 0
            For Each lsTable As String In TableMap.AccountingMandatorTables
                If lsTable <> "21" Then
                    laData(i, 0) = lsTable
                    laData(i, 1) = lsTable
                    laData(i, 2) = _T(TableMap.Item(lsTable).FriendlyName, Nothing)
                    i += 1
                End If
            Next

            cboAccountingMandatorType.LoadWithArray(laData, False, Nothing)
        Else
            ' Every table gets a row here. Columns 0 and 1 both hold the table ID and column 2
            ' holds its translated friendly name.
            Dim laData(TableMap.AccountingMandatorTables.Length - 1, 3) As String

            Dim i As Integer = 0
            For Each lsTable As String In TableMap.AccountingMandatorTables
                laData(i, 0) = lsTable
                laData(i, 1) = lsTable
                laData(i, 2) = _T(TableMap.Item(lsTable).FriendlyName, Nothing)
                i += 1
            Next

            cboAccountingMandatorType.LoadWithArray(laData, False, Nothing)
        End If

        ' Each branch sets the type key before selecting a row, because the tree's rows depend on
        ' that key through InitFilterTree.
        If moMainItem IsNot Nothing Then
            Select Case moMainItem.TableID
                Case "20", "21", "80"
                    ' With multi-product assignment on, the owner row in table "21" is looked up
                    ' and its field 2162A is used as a GS key, so the 2A-level mandator is
                    ' preselected instead. If the field is empty, no row is selected.
                    If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
                        cboAccountingMandatorType.SelectedKey = "2A"
                        Dim loQuery As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                        loQuery.Fields.Add("2162A")
                        loQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(moMainItem.Owner, moMainItem.Owner, "21")))
                        Dim lsGS As String = DataBlock.GetDataEngine.GetStrFromQuery(loQuery, False, Nothing)
                        If IsNotEmpty(lsGS) Then
                            filtertreeAccountingMandator.SelectItem(New clRowIdentifier(lsGS, xtbl.GS.Table), True, True, False)
                        End If
                    Else
                        cboAccountingMandatorType.SelectedKey = "21"
                        filtertreeAccountingMandator.SelectItem(New clRowIdentifier(moMainItem.Owner, moMainItem.Owner, "21"), True, True, False)
                        ' Without multi-product assignment, the owner is already the answer. The
                        ' dialog therefore closes with OK during load, and the caller reads
                        ' SelectedAccountingMandator without any user input.
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    End If
                Case "23", "50"
                    cboAccountingMandatorType.SelectedKey = "23"
                    If moMainItem.TableID = "23" Then
                        filtertreeAccountingMandator.SelectItem(moMainItem, True, True, False)
                    Else
                        ' The setting key names match those saved by SelectedAccountingMandator
                        ' ("AskAccountingMandator" plus the table ID), so the last choice for that
                        ' table is restored.
                        Dim lsCusID As String = Settings.LoadDBSetting("AskAccountingMandator23", "", True, clSettings.enSettingType.enUserSetting)
                        If IsNotEmpty(lsCusID) Then
                            filtertreeAccountingMandator.SelectItem(New clRowIdentifier(lsCusID, xtbl.AF.Table), True, True, False)
                        End If
                    End If
                Case "B0", "10", "2A"
                    cboAccountingMandatorType.SelectedKey = "2A"
                    If moMainItem.TableID = "2A" Then
                        filtertreeAccountingMandator.SelectItem(moMainItem, True, True, False)
                    Else
                        Dim lsCusID As String = Settings.LoadDBSetting("AskAccountingMandator2A", "", True, clSettings.enSettingType.enUserSetting)
                        If IsNotEmpty(lsCusID) Then
                            filtertreeAccountingMandator.SelectItem(New clRowIdentifier(lsCusID, xtbl.GS.Table), True, True, False)
                        End If
                    End If
                Case Else
                    cboAccountingMandatorType.SelectedKey = "21"
                    Dim lsCusID As String = Settings.LoadDBSetting("AskAccountingMandator21", "", True, clSettings.enSettingType.enUserSetting)
                    If IsNotEmpty(lsCusID) Then
                        ' The stored key is passed as both key and owner.
                        filtertreeAccountingMandator.SelectItem(New clRowIdentifier(lsCusID, lsCusID, xtbl.PR.Table), True, True, False)
                    End If
            End Select

        Else
            ' With no main item, type "21" is preselected and no row is selected.
            cboAccountingMandatorType.SelectedKey = "21"
        End If

        ' The old-mandators checkbox only appears when at least one 24000 row has 24899 set to 1.
        ' Otherwise, the "24899,0" filter applied in InitFilterTree hides nothing.
        chkOldAccountingMandators.Visible = MakeInt(clDataEngine.GetDom_int(DataBlock, "24000", enDOMFunction.DOMCount, Nothing, "24899,1", Nothing, True)) > 0
        ' ShowOpenSolltransactionCount must be set before the form loads, or the checkbox stays
        ' hidden.
        chkOnlyWithOpenSolltransactions.Visible = mbShowOpenSolltransactionCount
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oId As clRowIdentifier)
        MyBase.New(oDataBlock, False)

        InitializeComponent()
        ' Initialized is set only after InitializeComponent has built the controls.
        Initialized = True
        moMainItem = oId
    End Sub

    ''' <summary>
    ''' Reading this property has a side effect: each read stores the selected row's key under
    ''' "AskAccountingMandator" plus its table ID, which OnLoad later reads back. The property
    ''' returns Nothing when no row is selected, and nothing is saved in that case.
    ''' </summary>
    Public ReadOnly Property SelectedAccountingMandator As clRowIdentifier
        Get
            Dim loOID As clRowIdentifier = filtertreeAccountingMandator.SelectedItem
            If loOID IsNot Nothing Then
                Settings.SaveDBSetting("AskAccountingMandator" & loOID.TableID, loOID.Key, True, True, clSettings.enSettingType.enUserSetting, Nothing)
            End If

            Return loOID
        End Get
    End Property

    ''' <summary>
    ''' Unlike SelectedAccountingMandator, this property saves no setting.
    ''' </summary>
    Public ReadOnly Property SelectedAccountingMandators As clRowIdentifier()
        Get
            If mbAllowMultiSelect = False Then
                Throw New ArgumentException(_TF("Abruf mehrere Buchhaltungsmandanten mit AllowMultiSelect=false ist nicht erlaubt"))
            End If

            ' Only rows checked for the current type key are returned.
            Dim loOID As List(Of clRowIdentifier) = filtertreeAccountingMandator.CheckedIdentifiers(cboAccountingMandatorType.SelectedKey)
            ' For type "2A" with multi-product assignment on, every PR row whose 2162A holds one
            ' of the checked keys is appended. For example, checking keys A and B returns A, B and
            ' all PR rows that point to A or B. If nothing is checked, the query is skipped.
            If cboAccountingMandatorType.SelectedKey = "2A" AndAlso Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value AndAlso loOID.Count > 0 Then
                Dim loQuery As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                loQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("2162A", loOID.Select(Function(oGSID) oGSID.Key)))

                loOID.AddRange(loQuery.GetRowDataList(DataBlock))
            End If

            Return loOID.ToArray
        End Get
    End Property

    ''' <summary>
    ''' This field is read in InitFilterTree to turn checkboxes on, so it must be set before the
    ''' form loads.
    ''' </summary>
    Private mbAllowMultiSelect As Boolean = False
    Public WriteOnly Property AllowMultiSelect As Boolean
        Set(value As Boolean)
            mbAllowMultiSelect = value
        End Set
    End Property

    Private mbShowOpenSolltransactionCount As Boolean = False
    Public WriteOnly Property ShowOpenSolltransactionCount As Boolean
        Set(value As Boolean)
            mbShowOpenSolltransactionCount = value
        End Set
    End Property

    ''' <summary>
    ''' All three handlers rebuild the whole tree, and they discard InitFilterTree's result.
    ''' </summary>
    Private Sub cboAccountingMandatorType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboAccountingMandatorType.SelectedIndexChanged
        InitFilterTree()
    End Sub

    Private Sub chkOldAccountingMandators_CheckedChanged(sender As Object, e As EventArgs) Handles chkOldAccountingMandators.CheckedChanged
        InitFilterTree()
    End Sub

    Private Sub chkOnlyWithOpenSolltransactions_CheckedChanged(sender As Object, e As EventArgs) Handles chkOnlyWithOpenSolltransactions.CheckedChanged
        InitFilterTree()
    End Sub


    ''' <summary>
    ''' The tree is built from tab levels for the current type key. Type "21" adds two levels, "2A"
    ''' first and then "21"; the other types add one level each. When the open-transaction count is
    ''' shown, a count field is added and used for sorting. The function returns whether a row is
    ''' still selected after the rebuild.
    ''' </summary>
    Private Function InitFilterTree() As Boolean
        Dim loTabLevels As New List(Of ucDataExplorer.TabLevel)

        Select Case cboAccountingMandatorType.SelectedKey
            Case "21"
                Dim loTabLevel As New ucDataExplorer.TabLevel
                loTabLevel.Table = "2A"
                If mbShowOpenSolltransactionCount Then
                    loTabLevel.Fields = {"2A000", "B0870", "24500", "24899"}
                    loTabLevel.SortFields = {"24500"}
                Else
                    loTabLevel.Fields = {"2A000", "B0870", "24899"}
                End If
                ' Unless old mandators are requested, only rows with 24899 equal to 0 are shown.
                If chkOldAccountingMandators.Checked = False Then
                    loTabLevel.StaticFilter = "24899,0"
                End If
                loTabLevels.Add(loTabLevel)

                Dim loTabLevelFR As New ucDataExplorer.TabLevel
                loTabLevelFR.Table = "21"
                If mbShowOpenSolltransactionCount Then
                    loTabLevelFR.Fields = {"21000", "21001", "21501", "24899"}
                    loTabLevelFR.SortFields = {"21501"}
                Else
                    loTabLevelFR.Fields = {"21000", "21001", "24899"}
                End If
                If chkOldAccountingMandators.Checked = False Then
                    loTabLevelFR.StaticFilter = "24899,0"
                End If
                If mbShowOpenSolltransactionCount AndAlso chkOnlyWithOpenSolltransactions.Checked Then
                    ' Filters are joined with "+". With old mandators hidden, this gives
                    ' "24899,0+21501,>0"; otherwise the filter is just "21501,>0".
                    loTabLevelFR.StaticFilter &= If(IsNotEmpty(loTabLevelFR.StaticFilter), "+", "") & "21501,>0"
                End If
                loTabLevels.Add(loTabLevelFR)
            Case "2A"
                Dim loTabLevel As New ucDataExplorer.TabLevel
                loTabLevel.Table = "2A"
                If mbShowOpenSolltransactionCount Then
                    loTabLevel.Fields = {"2A000", "B0870", "24500", "24899"}
                    loTabLevel.SortFields = {"24500"}
                Else
                    loTabLevel.Fields = {"2A000", "B0870", "24899"}
                End If
                If chkOldAccountingMandators.Checked = False Then
                    loTabLevel.StaticFilter = "24899,0"
                End If
                If mbShowOpenSolltransactionCount AndAlso chkOnlyWithOpenSolltransactions.Checked Then
                    loTabLevel.StaticFilter &= If(IsNotEmpty(loTabLevel.StaticFilter), "+", "") & "24500,>0"
                End If
                loTabLevels.Add(loTabLevel)

            Case "23"
                Dim loTabLevel As New ucDataExplorer.TabLevel
                loTabLevel.Table = "23"
                If mbShowOpenSolltransactionCount Then
                    loTabLevel.Fields = {"23000", "B0870", "B0871", "24500", "24899"}
                    loTabLevel.SortFields = {"24500"}
                Else
                    loTabLevel.Fields = {"23000", "B0870", "B0871", "24899"}
                End If
                If chkOldAccountingMandators.Checked = False Then
                    loTabLevel.StaticFilter = "24899,0"
                End If
                If mbShowOpenSolltransactionCount AndAlso chkOnlyWithOpenSolltransactions.Checked Then
                    loTabLevel.StaticFilter &= If(IsNotEmpty(loTabLevel.StaticFilter), "+", "") & "24500,>0"
                End If
                loTabLevels.Add(loTabLevel)

            Case Else
                ' This case also covers an empty key. The tree is then left unchanged and the
                ' function returns False.
                ShowHint(_T("Status inkonsistent. Fehler 878.", Nothing))
                Return False
        End Select

        Call filtertreeAccountingMandator.InitTree(loTabLevels.ToArray(), Nothing, Nothing, True)
        ' CheckBoxes is set after InitTree on each rebuild, so the multi-select mode applies to
        ' the new tree.
        filtertreeAccountingMandator.CheckBoxes = mbAllowMultiSelect

        Return filtertreeAccountingMandator.SelectedItem IsNot Nothing
    End Function
End Class
