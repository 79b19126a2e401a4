''' <summary>
''' Explorer page for entering the values of a plan (P0) or a time series (I0): a grid of the items
''' (rows) against the view periods of one or two reasons (columns). The values are held, spread over
''' the data periods, recalculated and saved by the planning engine clPlanSim. The menu commands of
''' the time series and plan modules act on the cells selected here (ucDataExplorer.GetPage).
''' </summary>
Public Class frmPlanEingabe
    Inherits frmDataPaneForm

    Public Calculator As clPlanSim
    Private moPlan As clRowIdentifier
    Private mnDataIntervall As clCalcTerms.enCalcTermTypes = clCalcTerms.enCalcTermTypes.enMonthly
    Private ReadOnly marrIntervalls As clCalcTerms.enCalcTermTypes() = CType([Enum].GetValues(GetType(clCalcTerms.enCalcTermTypes)), clCalcTerms.enCalcTermTypes())
    Private mbLoading As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.Initialized = True
    End Sub

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        For Each nType In marrIntervalls
            AnsichtsIntervall.Items.Add(mdTools.GetDescription(nType))
        Next
        Me.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        Me.SetTitle(_T("Planeingabe", Nothing))
    End Sub

    ''' <summary>Reads the plan's interval, periods and reasons and loads its items into the grid.</summary>
    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        If Calculator IsNot Nothing AndAlso Calculator.Dirty Then Save()
        Dim bNewPlan As Boolean = moPlan Is Nothing OrElse moPlan.Key <> oIdentifier.Key OrElse moPlan.Owner <> oIdentifier.Owner
        moPlan = oIdentifier.Clone
        If bNewPlan Then
            Dim oPlan As New clPlan(DataBlock, moPlan)
            mbLoading = True
            mnDataIntervall = If(oPlan.Intervall, clCalcTerms.enCalcTermTypes.enMonthly)
            AnsichtsIntervall.SelectedIndex = Array.IndexOf(marrIntervalls, mnDataIntervall)
            txtPeriods.Value = Math.Max(txtPeriods.Minimum, Math.Min(txtPeriods.Maximum, If(oPlan.Perioden, 12)))
            Navigator.Intervall = mnDataIntervall
            cboReason1.LoadWithArray(oPlan.PossibleReasons)
            cboReason2.LoadWithArray(oPlan.PossibleReasons, True)
            cboReason1.SelectedKey = oPlan.Anlass
            cboReason2.SelectedKey = oPlan.Anlass2
            mbLoading = False
        End If
        LoadCalculator()
        Filled = True
    End Sub

    ''' <summary>Builds the planning engine for the plan with the settings of the page and shows it.</summary>
    Private Sub LoadCalculator()
        If moPlan Is Nothing Then Exit Sub
        Dim nView As clCalcTerms.enCalcTermTypes = marrIntervalls(Math.Max(0, AnsichtsIntervall.SelectedIndex))
        Dim liReasons As New List(Of String)
        For Each strReason In {cboReason1.SelectedKey, cboReason2.SelectedKey}
            If IsNotEmpty(strReason) AndAlso Not liReasons.Contains(strReason) Then liReasons.Add(strReason)
        Next
        Using oProgress As New clProgressCallback(1)
            Calculator = New clPlanSim(DataBlock, oProgress, moPlan, mnDataIntervall, nView,
                                       New clCalcTerms(nView, Navigator.CurrentDate).FirstDate, MakeInt(txtPeriods.Value), liReasons.ToArray)
        End Using
        FillGrid()
    End Sub

    ''' <summary>One row per item in the order of the structure, one column per reason and view period; each column is bound by its caption, so Export writes the captions that Import reads back.</summary>
    Private Sub FillGrid()
        mbLoading = True
        DataGrid.Rows.Clear()
        DataGrid.Columns.Clear()
        DataGrid.AddColumn(Of DataGridViewColumn)(_T("Nr."), "PartKey", _T("Nr."), GetType(String), "").ReadOnly = True
        With DataGrid.AddColumn(Of DataGridViewColumn)(_T("Posten"), "PartName", _T("Posten"), GetType(String), "")
            .ReadOnly = True
            .Frozen = True
        End With
        Dim nReasons = Calculator.Intervalls.Reasons.Count
        For nReason = 0 To nReasons - 1
            For nView = 0 To Calculator.Intervalls.ViewColumns.Count - 1
                Dim strCaption = Calculator.Intervalls.ViewColumns(nView) & If(nReasons > 1, " " & Calculator.Intervalls.Reasons(nReason), "")
                DataGrid.AddColumn(Of DataGridViewColumn)(strCaption, $"C{nReason}_{nView}", strCaption, GetType(clPlanCell), "")
            Next
        Next
        For Each oPart In SortedParts()
            Dim arrValues As New List(Of Object) From {oPart.Key, New String(" "c, 2 * oPart.Level) & oPart.Name}
            For nReason = 0 To nReasons - 1
                For nView = 0 To Calculator.Intervalls.ViewColumns.Count - 1
                    arrValues.Add(oPart.GetCell(nReason, nView))
                Next
            Next
            oPart.ShowLimitLight = chkShowLimit.Checked
            Dim nRow = DataGrid.Rows.Add(arrValues.ToArray)
            DataGrid.Rows(nRow).Tag = oPart
            For nCol = 2 To DataGrid.Columns.Count - 1
                Dim oCell = CType(DataGrid.Rows(nRow).Cells(nCol).Value, clPlanCell)
                DataGrid.Rows(nRow).Cells(nCol).ReadOnly = oCell.Calculated OrElse oPart.External OrElse MakeBool(oCell.Locked)
            Next
        Next
        mbLoading = False
    End Sub

    Private Function SortedParts() As IEnumerable(Of clPlanPartUI)
        Return Calculator.Parts.OrderBy(Function(p) MakeText(p.Sort), StringComparer.Ordinal)
    End Function

    ''' <summary>Back to the order of the structure after the user sorted a column.</summary>
    Public Sub SortReset()
        If Calculator IsNot Nothing Then FillGrid()
    End Sub

    ''' <summary>The plan cells selected in the grid; with none selected, the current cell.</summary>
    Private Function SelectedCells() As List(Of clPlanCell)
        Dim liCells = DataGrid.SelectedCells.Cast(Of DataGridViewCell).Select(Function(c) TryCast(c.Value, clPlanCell)).Where(Function(c) c IsNot Nothing).ToList
        If liCells.Count = 0 AndAlso TypeOf DataGrid.CurrentCell?.Value Is clPlanCell Then liCells.Add(CType(DataGrid.CurrentCell.Value, clPlanCell))
        Return liCells
    End Function

    ''' <summary>A value typed into a cell is spread over its periods by clPlanCell; the items that use it are recalculated.</summary>
    Private Sub DataGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGrid.CellValueChanged
        If e.RowIndex < 0 OrElse mbLoading Then Exit Sub
        Dim oCell = TryCast(DataGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, clPlanCell)
        If oCell IsNot Nothing Then RecalcCells({oCell})
    End Sub

    Private Sub RecalcCells(colCells As IEnumerable(Of clPlanCell))
        Dim oErrors As New clMassError(Of clPlanPoint)
        Calculator.Recalc(Nothing, colCells.SelectMany(Function(c) c.GetDependentPoints()).ToList, oErrors)
        ShowErrors(oErrors)
    End Sub

    Private Sub ShowErrors(oErrors As clMassError(Of clPlanPoint))
        DataGrid.Invalidate()
        If oErrors.HasErrors Then oErrors.ShowDialog(GetRunningMainForm, _T("Fehler bei der Berechnung"))
    End Sub

    ''' <summary>Writes the changed values of all internal items in one bulk save.</summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        If Calculator Is Nothing OrElse Not Calculator.Dirty Then Exit Sub
        DataGrid.EndEdit()
        Dim oBulk As New clRowObjectsBulk
        For Each oPart In Calculator.Parts.Where(Function(p) p.CanSave)
            oPart.SaveBulk(oBulk)
        Next
        oBulk.Save(DataBlock, , , , oSaveSession)
        DataGrid.Invalidate()
    End Sub

    Public Sub Recalc(sender As Object)
        If Calculator Is Nothing Then Exit Sub
        Dim oErrors As New clMassError(Of clPlanPoint)
        Using oProgress As New clProgressCallback(1)
            Calculator.Recalc(oProgress, Nothing, oErrors)
        End Using
        ShowErrors(oErrors)
    End Sub

    ''' <summary>Recalculates the formula items in the periods of the view only.</summary>
    Public Sub RecalcView(sender As Object)
        If Calculator Is Nothing Then Exit Sub
        Dim colPoints = Calculator.Parts.SelectMany(Function(p) Enumerable.Range(0, Calculator.Intervalls.Reasons.Count).SelectMany(
            Function(r) Calculator.Intervalls.DateToViewColumns.Keys.Select(Function(i) p.GetPoint(r, i)))).ToList
        Dim oErrors As New clMassError(Of clPlanPoint)
        Calculator.Recalc(Nothing, colPoints, oErrors)
        ShowErrors(oErrors)
    End Sub

    ''' <summary>Reads the reasons with a data source anew from the accounting, for the periods from dStart to dEnd.</summary>
    Public Sub ImportSources(sender As Object, dStart As Date, dEnd As Date)
        ImportSources(Calculator?.Parts, dStart, dEnd)
    End Sub

    Private Sub ImportSources(colParts As IEnumerable(Of clPlanPartUI), dStart As Date, dEnd As Date)
        If colParts Is Nothing Then Exit Sub
        Dim oErrors As New clMassError(Of clPlanPoint)
        For Each oPart In colParts
            oPart.ImportFromSource(dStart, dEnd, oErrors)
        Next
        Calculator.Recalc(Nothing, Nothing, oErrors)
        ShowErrors(oErrors)
    End Sub

    ''' <summary>Accounting import: the sources of the items in the selected rows (all items when none is selected), over the whole data span.</summary>
    Public Sub ImportSpecial(sender As Object)
        If Calculator Is Nothing Then Exit Sub
        Dim colParts = SelectedCells.Select(Function(c) c.PlanPart).Distinct.ToList
        ImportSources(If(colParts.Count > 0, colParts, Calculator.Parts), Calculator.Intervalls.DataStart, Calculator.Intervalls.DataEnd)
    End Sub

    ''' <summary>Writes the grid to an Excel file.</summary>
    Public Sub Export(sender As Object)
        If Calculator Is Nothing Then Exit Sub
        DataGrid.ExportData()
    End Sub

    ''' <summary>
    ''' Reads values from an Excel or CSV file in the layout of Export: the item number in the first
    ''' column, one column per grid column with its caption.
    ''' </summary>
    Public Sub Import(sender As Object)
        If Calculator Is Nothing Then Exit Sub
        Dim strFilename As String = String.Empty
        If Not New clCommonDialog().VBGetOpenFileName(strFilename, , True, , , , "Excel (*.xlsx;*.csv)|*.xlsx;*.csv") Then Exit Sub
        Dim oImport As New clCSVImport(strFilename, Nothing, Nothing, Nothing, True)
        oImport.Parse(DataBlock)
        Dim dtImport As DataTable = oImport.Recordset
        Dim liChanged As New List(Of clPlanCell)
        mbLoading = True
        For Each oRow As DataGridViewRow In DataGrid.Rows
            Dim oPart = CType(oRow.Tag, clPlanPartUI)
            Dim drImport = dtImport.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) MakeText(r(0)) = oPart.Key)
            If drImport Is Nothing Then Continue For
            For nCol = 2 To DataGrid.Columns.Count - 1
                Dim strCaption = DataGrid.Columns(nCol).HeaderText
                If Not dtImport.Columns.Contains(strCaption) OrElse oRow.Cells(nCol).ReadOnly Then Continue For
                Dim oCell = CType(oRow.Cells(nCol).Value, clPlanCell)
                oCell.Value = MakeDecimalNullable(drImport(strCaption), Nothing, 10)
                liChanged.Add(oCell)
            Next
        Next
        mbLoading = False
        RecalcCells(liChanged)
    End Sub

    ''' <summary>Posts (journalizes) the bookings of the selected cells; unsaved values are saved first.</summary>
    Public Sub JournalTransactions(sender As Object)
        Save()
        For Each oCell In SelectedCells()
            oCell.JournalTransactions(DataBlock)
        Next
        FillGrid()
    End Sub

    ''' <summary>Approves the bookings of the selected cells; unsaved values are saved first.</summary>
    Public Sub ApproveTransactions(sender As Object)
        Save()
        For Each oCell In SelectedCells()
            oCell.ApproveTransactions()
        Next
        DataGrid.Invalidate()
    End Sub

    ''' <summary>Copies the values of the selected cells into the same period of the other reason shown.</summary>
    Public Sub CopyTransactions(sender As Object)
        If Calculator Is Nothing OrElse Calculator.Intervalls.Reasons.Count < 2 Then Exit Sub
        For Each oCell In SelectedCells()
            Dim oTarget = oCell.PlanPart.GetCell(1 - oCell.Anlass, oCell.ViewIndex)
            If Not oTarget.Calculated AndAlso Not MakeBool(oTarget.Locked) Then oTarget.Value = oCell.Value
        Next
        DataGrid.Invalidate()
    End Sub

    ''' <summary>Deletes the values of the selected cells; their bookings are deleted on saving.</summary>
    Public Sub DeleteTransactions(sender As Object)
        If Calculator Is Nothing Then Exit Sub
        Dim liCells = SelectedCells.Where(Function(c) Not c.Calculated AndAlso Not MakeBool(c.Locked)).ToList
        For Each oCell In liCells
            For Each oEntry In Calculator.Intervalls.DateToViewColumns.Where(Function(kv) kv.Value = oCell.ViewIndex)
                oCell.PlanPart.GetPoint(oCell.Anlass, oEntry.Key).Value = Nothing
            Next
        Next
        RecalcCells(liCells)
    End Sub

    ''' <summary>Shows or hides the limit lights of the cells.</summary>
    Private Sub chkShowLimit_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowLimit.CheckedChanged
        If Calculator Is Nothing Then Exit Sub
        For Each oPart In Calculator.Parts
            oPart.ShowLimitLight = chkShowLimit.Checked
        Next
        DataGrid.Invalidate()
    End Sub

    ''' <summary>Another period, view interval, number of periods or reason: changed values are saved, then the plan is loaded anew.</summary>
    Private Sub Settings_Changed() Handles AnsichtsIntervall.SelectedIndexChanged, txtPeriods.ValueChanged, cboReason1.SelectedIndexChanged, cboReason2.SelectedIndexChanged, Navigator.Navigated
        If mbLoading OrElse Calculator Is Nothing Then Exit Sub
        If Calculator.Dirty Then Save()
        LoadCalculator()
    End Sub
End Class
