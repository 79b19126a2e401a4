''' <summary>
''' Manages the address roles of one record in two master-detail grids and keeps a per-bit usage
''' mask consistent across their rows. Fill clones the record's identifier into moFillBasis and
''' points ParentCondition and MainRowCondition at it. It also clones the data block for the dialogs
''' and hands the grid's rows to the nested clAddressUsageController, which gives each usage bit 0
''' to nMax exactly one owning row. InitializeDialog runs once, from Load or from Fill. It builds
''' both where-filters, wires the grid events and links the main address tab so that main-row usage
''' edits flow both ways. The add and edit handlers reopen a custom-form dialog until required
''' fields are present and duplicate usages are resolved, and CalcFields then rebuilds the display
''' columns.
''' </summary>
Public Class frmAdresseRollen
    Inherits frmDataPaneForm

    ''' <summary>
    ''' Basis (Mutter) für die Anlage
    ''' </summary>
    Private moFillBasis As clRowIdentifier

    ''' <summary>
    ''' Columns of ucMasterDetail. B0500 to B0504 are the values that CalcFields writes.
    ''' </summary>
    Public ListFields As String = "B0500,B0501,B0502,B0503,B0504,B0889,B0896,B0898,B0000,B0895"
    ''' <summary>
    ''' Column list for ucBetAdressenMasterDetail. It adds B0720 and B0620, which that grid's rows
    ''' are filtered on and compared on in the duplicate check.
    ''' </summary>
    Public ListFieldsBetNr As String = "B0500,B0720,B0620,B0501,B0502,B0503,B0504,B0889,B0896,B0000,B0895"
    ''' <summary>
    ''' Extra fields loaded with each row. They are the inputs CalcFields reads to build B0501 to
    ''' B0504.
    ''' </summary>
    Public AdditionalFields As String = String.Join(",", "B0892", "B0890",
                                     "B0870", "B0871", "B0805", "B0804",
                                     "B0807", "B0809", "B0810", "B0808",
                                     "B0893", "B0887")
    ''' <summary>
    ''' Both grids sort by the address type B0891 first, then by B0000.
    ''' </summary>
    Public SortFields As String = "B0891,B0000"
    ''' <summary>
    ''' Custom form used by the add and edit dialogs. The grids themselves are given
    ''' "Adresse_Rollen" in InitializeDialog.
    ''' </summary>
    Public CustomForm As String = "Adresse_Einzeladresse"
    ''' <summary>
    ''' Where-filter of ucMasterDetail, filled once in InitializeDialog.
    ''' </summary>
    Public Filter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
    ''' <summary>
    ''' Where-filter of ucBetAdressenMasterDetail, filled once in InitializeDialog.
    ''' </summary>
    Public BeteiligungsAddressenFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
    ''' <summary>
    ''' Both conditions get their Identifier from moFillBasis in Fill. These same objects are added
    ''' to the filters in InitializeDialog, so updating Identifier retargets both grids' filters
    ''' without rebuilding them.
    ''' </summary>
    Public ParentCondition As clSQLQueryNew.clConditionRowIdentifier = New clSQLQueryNew.clConditionRowIdentifier(Nothing, "B06B0", "B0999")
    Public MainRowCondition As clSQLQueryNew.clConditionRowIdentifier = New clSQLQueryNew.clConditionRowIdentifier(Nothing, "B0000", "B0999")
    ''' <summary>
    ''' Clone of DataBlock made in Fill. Before opening a dialog, each add or edit handler stores
    ''' the row being edited into its Rows, so that the dialog shows that row.
    ''' </summary>
    Private oDataBlock As clDataBlock


    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        Initialized = True
    End Sub

#Region "Fill"
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)

        SetTitle(_T("Allgemein"))
    End Sub

    ''' <summary>
    ''' Only acts when an identifier with a non-empty key is passed; otherwise the previous state is
    ''' kept.
    ''' </summary>
    Public Overloads Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)

        If Not oIdentifier Is Nothing AndAlso Not mdTools.IsEmpty(oIdentifier.Key) Then
            ' When Fill runs before Load, the grid has no custom form yet, so the grids are set up
            ' here first.
            If String.IsNullOrEmpty(Me.ucMasterDetail.CustomForm) Then
                InitializeDialog()
            End If
            ' Cloned so that later changes to the caller's identifier do not shift the filters or
            ' the main-row checks.
            moFillBasis = oIdentifier.Clone()
            ParentCondition.Identifier = moFillBasis
            MainRowCondition.Identifier = moFillBasis
            oDataBlock = DataBlock.Clone("frmAdresseRollen_Edit", clDataBlock.enCloneFlags.Rows)
            oDataBlock.FillControls(Controls, nMode, oIdentifier)
            ' UsageController based on ucMasterDetail

            UsageController.SubRows.Clear()
            ' Sub rows are all grid rows except the main row. Rows are also left out when the DOM
            ' count over B9000 for "(B9810,1|B9811,1)&B9000,<row type>&B9812,0" converts to True.
            ' Only these rows and the main row can own usage bits.
            UsageController.SubRows.AddRange(Me.ucMasterDetail.Rows.Where(Function(x) x.Value.Identifier <> MainRowCondition.Identifier AndAlso Not mdTypes.MakeBool(DataBlock.GetDom("B9000", enDOMFunction.DOMCount, "(B9810,1|B9811,1)&B9000," & CType(x.Value.FieldData("B0891").ValueInteger, String) & "&B9812,0"))).Select(Function(x) x.Value))
            UsageController.MainRow = DataBlock.GetRow(moFillBasis)

            'take main fields from haupt-row to only-bet-row
            If Me.ucMasterDetail.Rows.ContainsKey(UsageController.MainRow) Then
                Dim MainRow As ucMultiRowControl.clMasterDetailRow = Me.ucMasterDetail.Rows(UsageController.MainRow)

                For Each FM As FieldMap.Entry In UsageController.MainRow.Fields
                    If Not MainRow.ContainsField(FM.FieldID) Then
                        MainRow.SetFieldData(UsageController.MainRow.FieldData(FM.FieldID))
                    End If
                Next
            End If

            ' Must come after SubRows and MainRow are set, because Init derives bit ownership from
            ' both.
            UsageController.Init()
        End If

    End Sub

#End Region

#Region " BeforeSave "

    Public Sub ucMasterDetail_BeforeSave(ByVal sender As Object, ByVal e As ucMasterDetail.clMasterDetailSaveEventArgs) Handles ucMasterDetail.BeforeSave
        ' The main row is listed in the grid only to show its usages, so it is removed from the
        ' rows the grid saves.
        e.Rows.Remove(Function(x As ucMultiRowControl.clMasterDetailRow) x.Identifier = MainRowCondition.Identifier)
    End Sub


    Public Sub ucMasterDetail_AfterSave() Handles ucMasterDetail.AfterSave
    End Sub

#End Region

    Private Sub frmAddressRoles_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ' Skipped in the designer, because the setup touches the data pane tabs and the grids'
        ' data.
        If Not DesignMode Then
            InitializeDialog()
        End If

    End Sub

    ' initialized vorher setzem sonst geht es wieder rekursiv

    Private Sub InitializeDialog()
        ' A Static local keeps its value per form instance, so the setup body and the AddHandler
        ' calls run once, whether triggered by Fill or by Load.
        Static Initialized As Boolean = False
        If Not Initialized Then
            Initialized = True

            ' Combined effect of the parts added to Filter: (B06B0 or B0000 matches moFillBasis)
            ' AND NOT (B0720 <> "" OR (B0720 <> "" AND B0620 <> "")). So the first grid takes this
            ' record's rows whose B0720 is not set.
            Dim BetFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND) ' Adressen die noch nicht in anderer Bet sind
            BetFilter.AddSimplePart("B0720", "", enClause_Operator.Clause_NotEqual)
            Dim VertragFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND) ' Adressen die noch nicht im anderen Vertrag sind
            VertragFilter.AddSimplePart("B0720", "", enClause_Operator.Clause_NotEqual)
            VertragFilter.AddSimplePart("B0620", "", enClause_Operator.Clause_NotEqual)

            Dim otherBetFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR) ' Adressen die noch nicht in anderer Bet sind
            otherBetFilter.Parts.Add(BetFilter)
            otherBetFilter.Parts.Add(VertragFilter)
            Dim NotOtherBetsFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
            NotOtherBetsFilter.Parts.Add(ParentCondition) ' oder welche von mutter
            NotOtherBetsFilter.Parts.Add(MainRowCondition) ' oder unsere

            Filter.Parts.Add(NotOtherBetsFilter) ' außer aus anderen Bet/Vertr  eigene Bet
            ' The NOT wraps SQL text produced here, once. otherBetFilter has only fixed parts, so
            ' that text does not depend on moFillBasis.
            Filter.Parts.Add(New clSQLQueryNew.clConditionNOT(otherBetFilter.GetSQL))

            Me.ucMasterDetail.CustomForm = "Adresse_Rollen"
            Me.ucMasterDetail.TableID = "B0"

            Me.ucMasterDetail.ListFields = ListFields
            Me.ucMasterDetail.SortFields = SortFields
            Me.ucMasterDetail.AdditionalFields = AdditionalFields

            Me.ucMasterDetail.WhereFilter = Filter
            Me.ucMasterDetail.ShowWholeTable = False
            Me.ucMasterDetail.AllowAddnew = True
            Me.ucMasterDetail.AllowDelete = True
            Me.ucMasterDetail.SuppressRowEditInListMode = True
            AddHandler Me.ucMasterDetail.AddIndividualColumns, AddressOf ucMasterDetail_AddColumn
            AddHandler Me.ucMasterDetail.DataGridViewDrawCell, AddressOf ucMasterDetail_DataGridViewDrawCell
            AddHandler Me.ucMasterDetail.RowDeleted, AddressOf ucMasterDetail_RowDeleted
            AddHandler Me.ucMasterDetail.RowAdded, AddressOf ucMasterDetail_RowAdded
            AddHandler Me.ucMasterDetail.EA_Changed, AddressOf ucMasterDetail_EA_Changed
            AddHandler Me.ucMasterDetail.SelectionChanged, AddressOf ucMasterDetail_SelectionChanged
            RegisterEvents(Me.ucMasterDetail)

            ' =====================================================================

            BeteiligungsAddressenFilter.Parts.Add(NotOtherBetsFilter) ' Adressen nue aus der Bet selber
            ' Same parent/own condition as the first grid, but with the positive otherBetFilter.
            ' The two grids therefore split the record's rows by whether B0720 is set.
            BeteiligungsAddressenFilter.Parts.Add(otherBetFilter) ' Adressen nue aus der Bet selber

            Me.ucBetAdressenMasterDetail.CustomForm = "Adresse_Rollen"
            Me.ucBetAdressenMasterDetail.TableID = "B0"

            Me.ucBetAdressenMasterDetail.ListFields = ListFieldsBetNr
            Me.ucBetAdressenMasterDetail.SortFields = SortFields
            Me.ucBetAdressenMasterDetail.AdditionalFields = AdditionalFields

            Me.ucBetAdressenMasterDetail.WhereFilter = BeteiligungsAddressenFilter
            Me.ucBetAdressenMasterDetail.ShowWholeTable = False
            Me.ucBetAdressenMasterDetail.AllowAddnew = True
            Me.ucBetAdressenMasterDetail.AllowDelete = True
            Me.ucBetAdressenMasterDetail.SuppressRowEditInListMode = True
            AddHandler Me.ucBetAdressenMasterDetail.AddIndividualColumns, AddressOf ucBetAddressenMasterDetail_AddColumn
            ' The tag is applied after the columns exist, and only when the grid shows B0620.
            AddHandler Me.ucBetAdressenMasterDetail.AddColumnsFinished, Sub(grid As ucDataGridView)
                                                                            If grid.Columns.Contains("B0620") Then
                                                                                grid.Columns("B0620").Tag = "ownerfid,B0720"
                                                                            End If
                                                                        End Sub
            AddHandler Me.ucBetAdressenMasterDetail.RowAdded, AddressOf ucBetAddressenMasterDetail_RowAdded
            AddHandler Me.ucBetAdressenMasterDetail.EA_Changed, AddressOf ucBetAddressenMasterDetail_EA_Changed
            RegisterEvents(Me.ucBetAdressenMasterDetail)

            ' ----------------------------------------------
            ' 28-01-2010
            ' ----------------------------------------------
            For Each page As TabPage In DataPane.tabData.TabPages
                If page.Controls.Count > 0 AndAlso TypeOf page.Controls(0) Is frmCustomForm Then
                    Dim child As frmCustomForm = CType(page.Controls(0), frmCustomForm)
                    If child.CustomForm.CustomFormName.StartsWithCI("adresse_einzeladresse") Then
                        ' This is how the controller writes a recomputed main-row mask: into the
                        ' tab's form and, when present, into the grid's main-row entry. A failure
                        ' is logged rather than raised.
                        UsageController.SetMainField = Sub(f As clRowData.clFieldData)
                                                           child.CustomForm.SetFieldData(f)
                                                           Try
                                                               If Me.ucMasterDetail.Rows.ContainsKey(UsageController.MainRow) Then
                                                                   Me.ucMasterDetail.Rows(UsageController.MainRow).SetFieldData(f)
                                                               End If
                                                           Catch ex As Exception
                                                               mdLogger.LogException("frmAdresseRollen.SetMainField", ex)
                                                           End Try
                                                       End Sub
                        ' Carries edits on the main address form back to the grid. A B0892 change
                        ' lets the controller move bits to or from the main row, then the active
                        ' row and each affected row are recomputed. Every field is also copied to
                        ' the grid's main-row entry, and its display columns are rebuilt.
                        AddHandler child.EA_Changed, Sub(s, f)
                                                         If f.FieldID = "B0892" Then
                                                             ' Distinct keeps a row from being recomputed twice
                                                             ' when the active row is also among the rows that
                                                             ' changed.
                                                             For Each i As clRowIdentifier In Enumerable.Distinct(mdTools.Append(New clRowIdentifier() {Me.ucMasterDetail.ActiveRow}, UsageController.MainRowChanged(child, f)))
                                                                 CalcFields(Me.ucMasterDetail.Rows(i))
                                                             Next
                                                         End If
                                                         Try
                                                             If UsageController.MainRow IsNot Nothing Then
                                                                 If Me.ucMasterDetail.Rows.ContainsKey(UsageController.MainRow) Then
                                                                     Me.ucMasterDetail.Rows(UsageController.MainRow).SetFieldData(f)
                                                                     CalcFields(Me.ucMasterDetail.Rows(UsageController.MainRow))
                                                                 End If
                                                             End If
                                                         Catch ex As Exception
                                                             mdLogger.LogException("frmAdresseRollen.EA_Changed", ex)
                                                         End Try
                                                     End Sub
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Returns the first row in oMasterDetail, other than ridSkip, that collides with the given
    ''' usage. Its type must be a candidate type, its B0892 must share a bit with
    ''' nVerwendungBitmask, and its B0720 and B0620 must equal strProdukt and strVertragsNr.
    ''' Example: masks 6 and 2 share bit 1 (6 And 2 = 2). Returns Nothing when no row matches.
    ''' </summary>
    Private Shared Function FindBetAddressesWithUsage(ByVal oMasterDetail As ucMasterDetail, ridSkip As clRowIdentifier, strTyp As String, nVerwendungBitmask As Integer, strProdukt As String, strVertragsNr As String) As ucMultiRowControl.clMasterDetailRow
        Dim liTyp As New List(Of Integer)
        ' With a B0720 value, the candidate types come from the B9000 values of table TA for
        ' ridSkip's owner with B9805 in enRole or enOther. With a contract number, those with
        ' B9811 true are taken; otherwise, those with B9811 false and B9810 true.
        If mdTools.IsNotEmpty(strProdukt) Then
            Dim oQuery As New clSQLQueryNew(eAgentur.xtbl.TA.Table, enSqlFlags.None)
            If mdTools.IsNotEmpty(strVertragsNr) Then
                oQuery.Fields.Add("B9000")
                oQuery.Where.AddSimplePart("B9811", True)
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B9805", New clAddress.enAddressArt() {clAddress.enAddressArt.enRole, clAddress.enAddressArt.enOther}))
                oQuery.Where.AddSimplePart("B9999", ridSkip.Owner)
            Else
                oQuery.Fields.Add("B9000")
                oQuery.Where.AddSimplePart("B9811", False)
                oQuery.Where.AddSimplePart("B9810", True)
                oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B9805", New clAddress.enAddressArt() {clAddress.enAddressArt.enRole, clAddress.enAddressArt.enOther}))
                oQuery.Where.AddSimplePart("B9999", ridSkip.Owner)
            End If


            For Each item In oMasterDetail.DataBlock.GetDataEngine.GetListFromQuery(oQuery)
                liTyp.Add(mdTypes.MakeInt(item))
            Next
        Else
            ' Without B0720, only the edited row's own type is a candidate.
            liTyp.Add(mdTypes.MakeInt(strTyp))
        End If

        ' VB string comparison treats Nothing and "" as equal, so an empty B0720 or B0620 matches
        ' a missing one.
        Return (From x In oMasterDetail.Rows.Values
                Where x.Identifier <> ridSkip AndAlso
                CType(x, clRowData).FieldData("B0891").ValueInteger.IsAnyOf(liTyp.ToArray()) AndAlso
                (CInt(CType(x, clRowData).FieldData("B0892").ValueInteger) And nVerwendungBitmask) <> 0 AndAlso
                CType(x, clRowData).FieldData("B0720").ValueStringNullable = strProdukt AndAlso
                CType(x, clRowData).FieldData("B0620").ValueStringNullable = strVertragsNr
                Select x).FirstOrDefault()
    End Function


    ''' <summary>
    ''' Adds a row in the second grid. The row is preset with the parent key, an empty usage mask
    ''' and the dispatch type, then edited in a dialog that reopens until accepted cleanly. Cancel
    ''' deletes the row.
    ''' </summary>
    Private Sub ucBetAddressenMasterDetail_RowAdded(ByVal oNewRow As ucMultiRowControl.clMasterDetailRow)
        oNewRow.SetFieldData("B06B0", moFillBasis.Key)
        oNewRow.SetFieldData("B0892", 0)
        oNewRow.SetFieldData("B0891", clAddress.enAddressType.enDispatchAddressForShareLevel)

        ' Stored in oDataBlock so that the dialog opened on its identifier edits this row.
        oDataBlock.Rows(oNewRow.Table) = oNewRow

        Dim finished As Boolean = True

        Do
            finished = True
            Using form As New frmCustomFormDialog(oDataBlock, CustomForm, _T("Neue Adresse verknüpfen"), Help:=True)
                If form.ShowAndFill(oNewRow.Identifier, True, ParentWindow:=Me) = DialogResult.OK Then
                    ' FD is what gets written back to rows; FDT only feeds the lookup by field ID.
                    Dim FD As List(Of clRowData.clFieldData) = form.GetFieldData
                    Dim FDT As List(Of clRowData.clFieldData) = form.GetFieldData
                    Dim FieldData As Dictionary(Of String, clRowData.clFieldData) = FDT.ToDictionary(Function(x) x.FieldID)
                    Dim nNewVerwendung As Integer = FieldData("B0892").ValueInteger

                    ' True from the check means a required field is missing. finished then stays
                    ' False and the dialog reopens.
                    finished = Not CheckHoldingAndContract(oDataBlock, FieldData("B0891").ValueInteger, FieldData)

                    ' Looks for collisions among the other rows of the second grid, skipping the
                    ' new row itself.
                    Dim OtherRow As ucMultiRowControl.clMasterDetailRow = FindBetAddressesWithUsage(ucBetAdressenMasterDetail, oNewRow.Identifier, FieldData("B0891").ValueStringNullable, nNewVerwendung, FieldData("B0720").ValueStringNullable, FieldData("B0620").ValueStringNullable)

                    If Not OtherRow Is Nothing Then
                        ' Result 1000 keeps the entries in oDataBlock and reopens the dialog.
                        ' Result 2000 falls through and strips the colliding bits from the other
                        ' row. Any other result keeps both usages and only applies the entries.
                        Select Case mdTools.ShowInfo(Me, _T("Doppelte Adressverwendung"), _T("Es existiert bereits eine Anschrift mit der gleichen Verwendung auf der gleichen Beteiligungs- oder Vertragsebene"), CStr(Nothing), _TF("Adresse {0}", OtherRow.Identifier.Key), {_T("Verwendung dieser Anschrift weiter bearbeiten"), _T("Verwendung aus anderer Anschrift entfernen")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information)
                            Case 1000
                                oDataBlock.GetRow(oNewRow.Identifier).SetFieldData(FD)
                                finished = False
                                ' Continue Do jumps to the Loop Until test, which sees finished =
                                ' False and reopens the dialog.
                                Continue Do
                            Case 2000
                            Case Else
                                GoTo jump1
                        End Select

                        'remove Verwendung
                        Dim oldUsage = CType(OtherRow, clRowData).FieldData("B0892").ValueInteger
                        ' Clears only the bits the new row claims. Example: other mask 7 and new
                        ' mask 2 give 7 And Not 2 = 5, leaving bits 0 and 2.
                        OtherRow.SetFieldData("B0892", oldUsage And Not nNewVerwendung)
                        CalcFields(OtherRow)
                    End If
jump1:
                    ' Also applied when the field check failed; the next pass then shows these
                    ' values.
                    oNewRow.SetFieldData(FD)
                    CalcFields(oNewRow)
                Else
                    ' Cancel deletes the row. finished is still True, so the loop ends.
                    Me.ucBetAdressenMasterDetail.DeleteRow(oNewRow)
                End If
            End Using

        Loop Until finished
    End Sub

    ''' <param name="oParentWindow">The parent of the edit field.</param>
    Private Sub EditRoleRow(ByVal oParentWindow As Form, ByVal oMasterDetail As eAgentur.ucMasterDetail, ByVal oEditedRow As eAgentur.ucMultiRowControl.clMasterDetailRow, ByVal oDataBlock As clDataBlock, strCustomForm As String, ByVal strCaption As String, bCheckBetContractSet As Boolean)
        ' Edits a clone, so the grid row changes only through the per-field diff at the end.
        Dim Bearbeitung As clRowData = oEditedRow.Clone()
        oDataBlock.Rows(Bearbeitung.Table) = Bearbeitung

        ' Appends B0000 of the data block's current row, or "Neu" when B0000 is empty.
        strCaption += " (ID " & mdTools.Coalesce({oDataBlock.FieldData("B0000").ValueStringNullable, _T("Neu")}) & ")"

        Dim finished As Boolean = True

        Do
            finished = True
            Using form As New frmCustomFormDialog(oDataBlock, strCustomForm, strCaption, Help:=True)
                If form.ShowAndFill(Bearbeitung, True, ParentWindow:=oParentWindow) = DialogResult.OK Then
                    If Bearbeitung.Status = clRowData.enRowStatus.enEmpty Then oDataBlock.GetRow(Bearbeitung.Identifier, True)
                    Dim FD As List(Of clRowData.clFieldData) = form.GetFieldData()
                    Dim FDT As List(Of clRowData.clFieldData) = form.GetFieldData()
                    Dim FieldData As Dictionary(Of String, clRowData.clFieldData) = FDT.ToDictionary(Function(x) x.FieldID)
                    Dim nNewVerwendung As Integer = FieldData("B0892").ValueInteger

                    ' Only the second grid passes True; first-grid roles are not checked for B0720
                    ' or B0620.
                    If bCheckBetContractSet Then
                        finished = Not CheckHoldingAndContract(oDataBlock, FieldData("B0891").ValueInteger, FieldData)
                    End If

                    Dim OtherRow As ucMultiRowControl.clMasterDetailRow = Nothing

                    ' Duplicates are searched only in the second grid. In the first grid, the
                    ' usage controller moves bits when the B0892 change arrives.
                    If oMasterDetail Is Me.ucBetAdressenMasterDetail Then
                        ' find other row in same masterdetail with same Bet and Vertrag selection
                        OtherRow = FindBetAddressesWithUsage(oMasterDetail, oEditedRow.Identifier, FieldData("B0891").ValueStringNullable, nNewVerwendung, FieldData("B0720").ValueStringNullable, FieldData("B0620").ValueStringNullable)
                    End If

                    If Not OtherRow Is Nothing Then
                        ' Same choices as when adding: 1000 reopens with the entries kept, 2000
                        ' strips the shared bits from the other row, anything else applies the
                        ' entries unchanged.
                        Select Case mdTools.ShowInfo(oParentWindow, _T("Doppelte Adressverwendung"), _T("Es existiert bereits eine Anschrift mit der gleichen Verwendung auf der gleichen Beteiligungs- oder Vertragsebene"), CStr(Nothing), _TF("Adresse {0}", OtherRow.Identifier.Key), {_T("Verwendung dieser Anschrift weiter bearbeiten"), _T("Verwendung aus anderer Anschrift entfernen")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information)
                            Case 1000
                                oDataBlock.GetRow(oEditedRow.Identifier).SetFieldData(FD)
                                finished = False
                                Continue Do
                            Case 2000
                            Case Else
                                GoTo jump1
                        End Select

                        'remove Verwendung
                        Dim oldUsage = CType(OtherRow, clRowData).FieldData("B0892").ValueInteger
                        OtherRow.SetFieldData("B0892", oldUsage And Not nNewVerwendung)
                        CalcFields(OtherRow)
                    End If
jump1:
                    Bearbeitung.SetFieldData(FD)

                    ' Holds only the fields that differ between the original row and the edited
                    ' clone.
                    Dim Diff As clRowData = oEditedRow.Diff(Bearbeitung)

                    ' Nothing changed and nothing is missing: close without raising any change.
                    If Diff.Fields.Count = 0 AndAlso finished Then
                        Exit Do
                    End If

                    ' Each changed field is passed to Control_EA_Changed one by one, instead of
                    ' overwriting the row directly.
                    For Each oFD As clRowData.clFieldData In Diff.ToFieldDataArray()
                        oMasterDetail.Control_EA_Changed(oParentWindow, oFD)
                    Next

                End If
            End Using
        Loop Until finished
    End Sub

    ''' <summary>
    ''' Shows a message and returns True when required fields are missing; otherwise returns False.
    ''' B0720 is required when the type allows the holding level. B0620 is required only when the
    ''' type allows the contract level but not the holding level. Example: holding allowed and B0720
    ''' set, B0620 empty gives False.
    ''' </summary>
    Public Function CheckHoldingAndContract(oDataBlock As clDataBlock, nVerwendungAnschrift As Integer, oFieldDataDict As Dictionary(Of String, clRowData.clFieldData)) As Boolean
        Dim listProposals As New List(Of String)

        Dim bCanHoldingBeSet As Boolean = frmAdresseRollen.CanForHoldingBeSet(oDataBlock, nVerwendungAnschrift)
        Dim bCanContractBeSet As Boolean = frmAdresseRollen.CanForContractBeSet(oDataBlock, nVerwendungAnschrift)

        If bCanHoldingBeSet Then
            If mdTools.IsEmpty(oFieldDataDict("B0720").ValueString) Then
                listProposals.Add(_T("Bei dieser Adresse muss ein Produkt gesetzt sein."))
            End If
        End If
        If bCanContractBeSet Then
            If Not bCanHoldingBeSet Then
                If mdTools.IsEmpty(oFieldDataDict("B0620").ValueString) Then
                    listProposals.Add(_T("Bei dieser Adresse muss ein Vertrag gesetzt sein."))
                End If
            End If
        End If

        If listProposals.Count > 0 Then
            ' The message names the type by its B9800 value, looked up by B9000.
            ShowInfo(_T("Felder nicht gesetzt"), _TF("Beim ausgewählten Adresstyp {0} sollten einige Felder gesetzt sein.", oDataBlock.GetDomFirst("B9800", {"B9000", nVerwendungAnschrift.ToString()}).ToString()), String.Join(vbCrLf, listProposals.ToArray))
            Return True
        End If
        Return False
    End Function

    Public Shared Function CanForHoldingBeSet(oDataBlock As clDataBlock, nVerwendungAnschrift As Integer) As Boolean
        ' Reads B9810 via GetDomFirst, keyed by B9000 equal to the type, and converts it to
        ' Boolean.
        Return mdTypes.MakeBool(oDataBlock.GetDomFirst("B9810", {"B9000", nVerwendungAnschrift.ToString()}))
    End Function

    Public Shared Function CanForContractBeSet(oDataBlock As clDataBlock, nVerwendungAnschrift As Integer) As Boolean
        ' Same lookup as CanForHoldingBeSet, but reading B9811.
        Return mdTypes.MakeBool(oDataBlock.GetDomFirst("B9811", {"B9000", nVerwendungAnschrift.ToString()}))
    End Function

    ''' <summary>
    ''' Returns strArgument followed by strAdditional, or an empty string when strArgument is empty,
    ''' so separators only follow parts that are present. Example: ("A", ", ") gives "A, ", and ("",
    ''' ", ") gives "".
    ''' </summary>
    Private Shared Function AIFAINE(ByVal strArgument As String, strAdditional As String) As String
        If IsNotEmpty(strArgument) Then
            Return strArgument & strAdditional
        Else
            Return String.Empty
        End If
    End Function
#Region "events"
    ''' <summary>
    ''' Berechnete Werte der MD-Tabelle
    ''' </summary>
    Public Shared Sub CalcFields(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow)
        ' A Nothing row is ignored.
        If Not oMDRow Is Nothing Then
            ' B0500 shows the description of the row's type B0891 from lookup list "B9".
            oMDRow.SetFieldData("B0500", LookupList.GetDescription("B9", oMDRow.FieldData("B0891").ValueString))
            ' Joins B0870, B0871, B0805 and B0804 with single spaces, skipping empty parts.
            ' Example: "", "A", "B", "C" gives "A B C". Coalesce then chooses between B0890 and
            ' this text for B0501.
            Dim res As String = AIFAINE(oMDRow.FieldData("B0870").ValueStringNullable(), " ") & AIFAINE(oMDRow.FieldData("B0871").ValueStringNullable(), " ") & AIFAINE(oMDRow.FieldData("B0805").ValueStringNullable(), " ") & oMDRow.FieldData("B0804").ValueStringNullable()
            oMDRow.SetFieldData("B0501", Coalesce({oMDRow.FieldData("B0890").ValueStringNullable(), res}))
            ' B0502 is B0807 followed by ", ", B0809 and B0810 each followed by a space, then
            ' B0808. Example: "A", "B", "", "D" gives "A, B D".
            oMDRow.SetFieldData("B0502", AIFAINE(oMDRow.FieldData("B0807").ValueStringNullable(), ", ") & AIFAINE(oMDRow.FieldData("B0809").ValueStringNullable(), " ") & AIFAINE(oMDRow.FieldData("B0810").ValueStringNullable(), " ") & oMDRow.FieldData("B0808").ValueStringNullable())

            Dim nBetAnschrVerw As Integer = oMDRow.FieldData("B0892").ValueInteger
            Dim nBetAnschrKoVerw As Integer = oMDRow.FieldData("B0893").ValueInteger
            Dim str As String = ""
            Dim str2 As String = ""

            ' B0503 lists the captions of the B0892 lookup entries whose key bit is set in B0892,
            ' then those set in B0893 with "(Kopie)" appended. Example: P and Q set in B0892 and R
            ' in B0893 give "P, Q, R(Kopie)".
            For Each FM As clLookupList.clLookupEntry In mdGlobals.LookupList.GetList(mdGlobals.FieldMap("B0892").Lookup)
                If mdTools.IsBitSet(nBetAnschrVerw, mdTypes.MakeInt(FM.Key)) Then
                    str &= If(IsNotEmpty(str), ", ", "") & FM.Caption
                End If
                If mdTools.IsBitSet(nBetAnschrKoVerw, mdTypes.MakeInt(FM.Key)) Then
                    str2 &= If(IsNotEmpty(str2), ", ", "") & FM.Caption & "(Kopie)"
                End If
            Next
            ' The joining comma is added only when both parts are non-empty.
            If IsNotEmpty(str) AndAlso IsNotEmpty(str2) Then
                str = str & ", "
            End If
            oMDRow.SetFieldData("B0503", str & str2)

            ' B0504 shows the lookup description of B0887.
            oMDRow.SetFieldData("B0504", mdGlobals.LookupList.GetDescription(mdGlobals.FieldMap("B0887").Lookup, oMDRow.FieldData("B0887").ValueString))
        End If

    End Sub

    Private Sub ucMasterDetail_AddColumn(ByVal grid As ucDataGridView)
        ' The Param button opens the edit dialog for the clicked row. The Link button navigates to
        ' the address whose key is in B0895.
        grid.AddColumn("Param", "Param", Nothing, Sub(oRow As DataGridViewRow) ucMasterDetail_EditBridge(oRow), "edit,16", "", 0, "")

        Dim lc As ucDataGridView.clButtonColumn = CType(grid.AddColumn("Link", "Link", Nothing,
            Sub(oRow As DataGridViewRow)
                Dim RowData As ucMultiRowControl.clMasterDetailRow = CType(oRow.DataBoundItem, ucMultiRowControl.clMasterDetailRow)

                ' main row -> goto tab overview
                If RowData.Identifier = moFillBasis Then
                    DataPane.tabData.SelectedIndex = 0
                    Return
                End If

                Dim strAdreeseKey As String = CType(RowData, clRowData).FieldData("B0895").ValueString
                If IsNotEmpty(strAdreeseKey) Then
                    ' Navigates to the AD table row with that key, under the clicked row's owner.
                    clMRUList.Navigate(DataBlock, New clRowIdentifier(strAdreeseKey, RowData.Owner, xtbl.AD.Table))
                End If
            End Sub, "vorwaerts,16", "", 1, ""), ucDataGridView.clButtonColumn)

        ' The Link button is enabled only for rows that have a B0895 value.
        lc.Enabled =
            Function(oRow As DataGridViewRow)
                Dim RowData As ucMultiRowControl.clMasterDetailRow = CType(oRow.DataBoundItem, ucMultiRowControl.clMasterDetailRow)
                Return IsNotEmpty(CType(RowData, clRowData).FieldData("B0895").ValueString)
            End Function

    End Sub
    ''' <summary>
    ''' Bearbeiten des (Mutter-)Vertragspartners
    ''' </summary>
    Private Sub ucMasterDetail_EditBridge(ByVal oRow As DataGridViewRow)
        Dim Row As eAgentur.ucMultiRowControl.clMasterDetailRow = DirectCast(oRow.DataBoundItem, eAgentur.ucMultiRowControl.clMasterDetailRow)

        ' main row -> goto tab overview
        If Row.Identifier = moFillBasis Then
            DataPane.tabData.SelectedIndex = 0
            Return
        End If

        Dim caption As String
        ' The caption follows B0891 of oDataBlock's current row, not the clicked row's field.
        If CInt(oDataBlock("B0891").ValueInteger) = clAddress.enAddressType.enSpouse Then
            caption = _T("Adresse bearbeiten")
        Else
            caption = _T("Adressverknüpfung bearbeiten")
        End If

        ' False: rows of the first grid get no B0720/B0620 check.
        EditRoleRow(Me, Me.ucMasterDetail, Row, oDataBlock, Me.CustomForm, caption, False)
    End Sub
    Private Sub ucBetAddressenMasterDetail_AddColumn(ByVal grid As ucDataGridView)
        grid.AddColumn("Param", "Param", Nothing,
            Sub(oRow As DataGridViewRow)
                Dim RowData As ucMultiRowControl.clMasterDetailRow = CType(oRow.DataBoundItem, ucMultiRowControl.clMasterDetailRow)
                Dim caption As String = _T("Adressverknüpfung bearbeiten")
                ' True: rows of the second grid must pass CheckHoldingAndContract, and their
                ' duplicates are checked.
                EditRoleRow(Me, Me.ucBetAdressenMasterDetail, RowData, oDataBlock, CustomForm, caption, True)
            End Sub, "edit,16", "", 0, "")
    End Sub
    Private Sub ucMasterDetail_DataGridViewDrawCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Header cells (row index -1) and cells already handled by another handler are skipped.
        If e.RowIndex >= 0 AndAlso Not e.Handled Then
            Dim row As DataGridViewRow = CType(sender, ucDataGridView).Rows(e.RowIndex)
            Try
                Dim RowData As eAgentur.ucMultiRowControl.clMasterDetailRow = DirectCast(row.DataBoundItem, eAgentur.ucMultiRowControl.clMasterDetailRow)
                ' Only the main row gets a custom background: dark cyan when selected, lime green
                ' otherwise.
                If RowData.Identifier = moFillBasis Then
                    Dim selected As Boolean = row.Selected
                    If (DataGridViewPaintParts.Background And e.PaintParts) <> 0 Then
                        If selected Then
                            e.Graphics.FillRectangle(Brushes.DarkCyan, e.CellBounds)
                        Else
                            e.Graphics.FillRectangle(Brushes.LimeGreen, e.CellBounds)
                        End If
                    End If

                    ' Paints every other part normally, without the background, so the fill stays
                    ' visible.
                    e.Paint(e.ClipBounds, e.PaintParts And (Not DataGridViewPaintParts.Background))
                    ' Handled stops the grid's default painting from covering the fill.
                    e.Handled = True
                End If
            Catch ex As System.IndexOutOfRangeException
            Catch ex As Exception
                mdLogger.LogException("frmAdresseRollen => ucMasterDetail.DataGridViewDrawCell.", ex)
            End Try
        End If
    End Sub

    Private Sub ucMasterDetail_RowDeleted(ByVal oRowData As ucMultiRowControl.clMasterDetailRow)
        ' Hands the deleted row's usage bits back to the main row before the controller drops it.
        UsageController.RemoveSubRow(oRowData)
    End Sub

    ''' <summary>
    ''' Adds a row to the first grid. The user picks a link (spouse type), an extra address (type
    ''' enAddress, with B0804 and B0805 copied from the main row) or cancel.
    ''' </summary>
    Private Sub ucMasterDetail_RowAdded(ByVal oRowData As ucMultiRowControl.clMasterDetailRow)
        oRowData.SetFieldData("B06B0", moFillBasis.Key)
        oRowData.SetFieldData("B0892", 0)

        Dim nChoice As Integer = ShowInfo(_T("Verknüpfung oder Anschrift"), _T("Möchten Sie eine Verknüpfung oder eine weitere Anschrift hinzufügen?"), Nothing, Nothing, {_T("Verknüpfung hinzufügen (z.B. Ehegatten, Postbevollmächtigten, Gesellschafter)"), _T("Anschrift hinzufügen (z.B. Zweitwohnsitz)"), _T("Abbruch")})
        Select Case nChoice
            Case 1000
                oRowData.SetFieldData("B0891", clAddress.enAddressType.enSpouse)
            Case 2000
                ' An empty main row is reloaded from DataBlock so that B0804 and B0805 can be
                ' copied from it.
                If UsageController.MainRow.Status = clRowData.enRowStatus.enEmpty Then
                    UsageController.MainRow = DataBlock.GetRow(UsageController.MainRow.Identifier)
                End If
                oRowData.SetFieldData("B0891", clAddress.enAddressType.enAddress)
                oRowData.SetFieldData("B0804", UsageController.MainRow.FieldData("B0804"))
                oRowData.SetFieldData("B0805", UsageController.MainRow.FieldData("B0805"))
            Case 3000
                ' SelectionChanged may have disabled deletion, so it is enabled for this call only
                ' and the previous setting restored.
                Dim bAllowDelete As Boolean = Me.ucMasterDetail.AllowDelete
                Me.ucMasterDetail.AllowDelete = True
                Me.ucMasterDetail.DeleteRow(oRowData)
                Me.ucMasterDetail.AllowDelete = bAllowDelete
                Return
        End Select

        ' Stored in oDataBlock so that the dialog edits this row.
        oDataBlock.Rows(oRowData.Table) = oRowData
        Dim caption As String = If(oRowData.FieldData("B0891").ValueInteger <> clAddress.enAddressType.enSpouse, _T("Neue Anschrift anlegen"), _T("Neue Adresse verknüpfen"))

        Using form As New frmCustomFormDialog(oDataBlock, CustomForm, caption, Help:=True)
            If form.ShowAndFill(oRowData, True, ParentWindow:=Me) = DialogResult.OK Then
                oRowData.SetFieldData(form.GetFieldData())
                ' AddSubRow lets the new row claim the bits in its B0892, rewriting their former
                ' owners' masks.
                UsageController.AddSubRow(oRowData)
                CalcFields(oRowData)
                Return
            End If
            ' Cancelling the dialog removes the half-created row, under the same temporary delete
            ' permission as above.
            Dim bOldAllowDelete As Boolean = Me.ucMasterDetail.AllowDelete
            Me.ucMasterDetail.AllowDelete = True
            Me.ucMasterDetail.DeleteRow(oRowData)
            Me.ucMasterDetail.AllowDelete = bOldAllowDelete
        End Using
    End Sub

    ''' <summary>
    ''' A B0892 change reassigns bits through SubRowChanged. The main row and every row whose mask
    ''' was rewritten are recomputed, and Distinct avoids repeats. Every change recomputes the
    ''' active row.
    ''' </summary>
    Private Sub ucMasterDetail_EA_Changed(ByVal oMD As Object, ByVal oFD As clRowData.clFieldData)
        If Not String.IsNullOrEmpty(oFD.FieldID) Then
            Select Case oFD.FieldID
                Case "B0892"
                    For Each ri As clRowIdentifier In Enumerable.Distinct(mdTools.Append(New clRowIdentifier() {Me.ucMasterDetail.Rows(UsageController.MainRow)}, UsageController.SubRowChanged(Me.ucMasterDetail.ActiveRow, oFD)))
                        CalcFields(Me.ucMasterDetail.Rows(ri))
                    Next
            End Select
            CalcFields(Me.ucMasterDetail.ActiveRow)
        End If
    End Sub

    Private Sub ucMasterDetail_SelectionChanged(ByVal oMD As Object)
        ' The main row cannot be deleted; deletion is allowed only while a non-main row is active.
        Me.ucMasterDetail.AllowDelete = Me.ucMasterDetail.ActiveRow IsNot Nothing AndAlso Me.ucMasterDetail.ActiveRow.Identifier <> moFillBasis
    End Sub

    Private Sub ucBetAddressenMasterDetail_EA_Changed(ByVal oMD As Object, ByVal oFD As clRowData.clFieldData)
        If Not String.IsNullOrEmpty(oFD.FieldID) Then
            ' The second grid has no usage controller, so only the active row's display columns
            ' are rebuilt.
            CalcFields(Me.ucBetAdressenMasterDetail.ActiveRow)
        End If
    End Sub

    ''' <summary>
    ''' One controller per form, filled in Fill and shared by all the handlers above.
    ''' </summary>
    Private UsageController As New clAddressUsageController

    ''' <summary>
    ''' Tracks which row owns each usage bit 0 to nMax among the main row and the sub rows. Handing
    ''' a bit to one row takes it away from its former owner, whose B0892 is rewritten by SetBit.
    ''' </summary>
    Public Class clAddressUsageController
        ''' <summary>
        ''' Bits 0 to 5 are tracked, six in all. Higher bits are never moved, and SetBit drops them
        ''' when it rewrites a mask.
        ''' </summary>
        Private nMax As Integer = 5
        ''' <summary>
        ''' Maps a bit index to the identifier of its owning row. After Init, every index 0 to nMax
        ''' has an entry, which the lookups in MainRowChanged, SubRowChanged and SetBit rely on.
        ''' </summary>
        Private Usage As New Dictionary(Of Integer, clRowIdentifier)

        Public MainRow As clRowData
        ''' <summary>
        ''' Assigned in InitializeDialog. Used by SetBit to write the main row's mask.
        ''' </summary>
        Public SetMainField As Action(Of clRowData.clFieldData)
        ''' <summary>
        ''' Filled in Fill; changed through AddSubRow and RemoveSubRow.
        ''' </summary>
        Public SubRows As New List(Of ucMultiRowControl.clMasterDetailRow)


        ''' <summary>
        ''' Extract initial usage
        ''' </summary>
        Public Sub Init()
            ' Sub rows are scanned in list order, so when two rows share a bit, the later one owns
            ' it. Bits no sub row has go to the main row.
            Usage.Clear()
            For Each Row As ucMultiRowControl.clMasterDetailRow In SubRows
                Dim bm As Integer = CType(Row, clRowData).FieldData("B0892").ValueInteger

                For n As Integer = 0 To nMax
                    If IsBitSet(bm, n) Then
                        Usage(n) = Row.Identifier.Clone
                    End If
                Next
            Next
            For n As Integer = 0 To nMax
                If Not Usage.ContainsKey(n) Then Usage(n) = MainRow.Identifier.Clone
            Next
        End Sub

        Public Sub AddSubRow(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow)
            SubRows.Add(oMDRow)
            ' The new row's bits move to it, and their former owners' masks are rewritten.
            SubRowChanged(oMDRow, oMDRow.FieldData("B0892"))
        End Sub

        Public Sub RemoveSubRow(ByVal oMDRow As ucMultiRowControl.clMasterDetailRow)
            ' Zeroing the mask while the row is still in SubRows returns each of its bits to the
            ' main row.
            oMDRow.SetFieldData("B0892", 0)
            SubRowChanged(oMDRow, oMDRow.FieldData("B0892"))
            SubRows.Remove(oMDRow)
        End Sub

        Private moLockMainRowChanged As New mdTools.clAutoLock


        ''' <summary>
        ''' Applies a new main-row mask and returns the rows whose masks were rewritten. A set bit
        ''' owned elsewhere moves to the main row. A cleared bit the main row owns has no new owner,
        ''' so it stays, the main-row mask is rewritten with it still set, and the user is told to
        ''' set it on a role instead.
        ''' </summary>
        Public Function MainRowChanged(ParentForm As frmManagedForm, oFD As clRowData.clFieldData) As clRowIdentifier()
            Dim rv As New List(Of clRowIdentifier)

            ' Returns no rows while a change is being applied, so a change event raised by writing
            ' back a mask is not processed again.
            If moLockMainRowChanged.IsLocked Then Return {}
            Dim bMainRowLostUsage As Boolean = False

            Using moLockMainRowChanged.Lock
                Dim nVerw As Integer = oFD.ValueInteger

                For n As Integer = 0 To nMax
                    If IsBitSet(nVerw, n) Then
                        If Usage(n) <> Me.MainRow.Identifier Then
                            Dim moved As clRowIdentifier = Usage(n)
                            Usage(n) = Me.MainRow.Identifier
                            SetBit(moved)
                            rv.Add(moved)
                        End If
                    Else
                        If Usage(n) = Me.MainRow.Identifier Then
                            bMainRowLostUsage = True
                            SetBit(Me.MainRow)
                            rv.Add(Me.MainRow)
                        End If
                    End If
                Next
            End Using

            ' The message is shown only after the lock is released.
            If bMainRowLostUsage Then
                ParentForm.ShowInfo(_T("Pflege von Verwendungen"), _T("Bitte setzen Sie die entsprechende Verwendung in der gewünschten Rolle. Die Änderung wird nicht gespeichert."))
            End If

            Return rv.ToArray
        End Function

        Private moLockSubRowChanged As New mdTools.clAutoLock

        ''' <summary>
        ''' Applies a sub row's new mask and returns the rows whose masks were rewritten. Set bits
        ''' move to this row from their owners, and bits it owned but now lacks return to the main
        ''' row. Example: with bit 0 on Main and bit 2 on A, row B setting bits 0 and 2 takes both,
        ''' and the masks of Main and A are rewritten without them.
        ''' </summary>
        Public Function SubRowChanged(oMDRow As ucMultiRowControl.clMasterDetailRow, oFD As clRowData.clFieldData) As clRowIdentifier()
            Dim rv As New List(Of clRowIdentifier)

            If moLockSubRowChanged.IsLocked Then Return New clRowIdentifier() {}
            Using moLockSubRowChanged.Lock
                Dim nVerw As Integer = oFD.ValueInteger

                For n As Integer = 0 To nMax
                    If IsBitSet(nVerw, n) Then
                        If Usage(n) <> oMDRow.Identifier Then
                            Dim moved As clRowIdentifier = Usage(n)
                            Usage(n) = oMDRow.Identifier
                            SetBit(moved)
                            rv.Add(moved)
                        End If
                    Else
                        If Usage(n) = oMDRow.Identifier Then
                            Usage(n) = Me.MainRow
                            SetBit(Me.MainRow)
                            rv.Add(Me.MainRow)
                        End If
                    End If
                Next
            End Using

            Return rv.ToArray
        End Function

        ''' <summary>
        ''' Rebuilds the mask of ri from Usage, then writes it to the matching sub row and refreshes
        ''' that row's display, or writes it to the main row through SetMainField. Example: bits 0
        ''' and 2 owned by A give A a mask with exactly bits 0 and 2.
        ''' </summary>
        Public Sub SetBit(ri As clRowIdentifier)
            ' calc Verwendung 
            Dim Verwendung As Integer = 0
            For n As Integer = 0 To nMax
                If (Usage(n) = ri) Then Verwendung = mdTools.SetBit(Verwendung, n)
            Next

            ' find row
            Dim x As ucMultiRowControl.clMasterDetailRow = Me.SubRows.Find(Function(r) r.Identifier = ri)
            If Not x Is Nothing Then
                x.SetFieldData("B0892", Verwendung)
                CalcFields(x)
            Else
                ' probably mainrow
                If (Me.MainRow.Identifier = ri) Then
                    SetMainField(New clRowData.clFieldData("B0892", Verwendung))
                End If
            End If
        End Sub

    End Class
#End Region

End Class
