''' <summary>
''' One distributor's page of the commission pay-out (frmProvPayOut): the commission sums of its
''' intermediaries in the settlement period, with the payment file, the statements and the removal
''' of the ticked ones.
''' </summary>
Public Class ucProvAbrechnungTab4

    ''' <summary>
    ''' Passed to every load, payment, print and delete call of this page.
    ''' </summary>
    Private ReadOnly DataBlock As clDataBlock
    Public ReadOnly Company As clCompany
    Public ReadOnly Currency As String
    Private ReadOnly moCalcTerm As clCalcTerms
    ''' <summary>
    ''' Every button handler returns at once while this is Nothing.
    ''' </summary>
    Private moPayList As clCarerSumList

    ''' <summary>
    ''' Leaves the data block, company and pay list unset, so the page stays empty and the buttons
    ''' do nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <param name="bRemoveTab">set when the distributor has nothing to pay in the period</param>
    Public Sub New(oDataBlock As clDataBlock, strCalcTerm As String, strCompany As String, ByRef bRemoveTab As Boolean, strCurrency As String)
        InitializeComponent()
        DataBlock = oDataBlock
        Company = New clCompany(oDataBlock, strCompany)
        Currency = strCurrency
        moCalcTerm = New clCalcTerms(strCalcTerm)
        ' Each column's key names the row property it binds to once DataSource is set. The
        ' unlabelled Boolean column holds the tick per intermediary.
        data.AddColumn("", "Checked", GetType(Boolean), "")
        data.AddColumn(_T("Vermittler", Nothing), "BeNr", GetType(String), "")
        data.AddColumn(_T("Vortrag", Nothing), "Vortrag", GetType(Decimal), "N2")
        data.AddColumn(_T("Netto", Nothing), "Netto", GetType(Decimal), "N2")
        data.AddColumn(_T("Brutto", Nothing), "Brutto", GetType(Decimal), "N2")
        data.AddColumn(_T("Abschlag", Nothing), "Abschlag", GetType(Decimal), "N2")
        data.AddColumn(_T("Auszahlung", Nothing), "Auszahlung", GetType(Decimal), "N2")
        data.AddColumn(_T("Status", Nothing), "Status", GetType(String), "")
        LoadPayList()
        ' Worked out after loading: no list or an empty list both mean the caller should remove
        ' the tab.
        bRemoveTab = moPayList Is Nothing OrElse moPayList.Count = 0
    End Sub

    Private Sub LoadPayList()
        moPayList = clCarerSumList.GetPayList(DataBlock, Company, moCalcTerm, Nothing, Currency)
        ' Binding the list replaces the grid's rows on each reload.
        data.DataSource = moPayList
    End Sub

    Private Sub cmdPaymentFile_Click(sender As Object, e As EventArgs) Handles cmdPaymentFile.Click
        If moPayList Is Nothing Then Return
        Dim oFile = moPayList.CreateSEPA(DataBlock, Me)
        If oFile IsNot Nothing Then frmPaymentFile.LoadDialog(DataBlock, oFile, Company.ShortName, frmParent:=FindForm())
        ' Only redraws the grid after the payment step; the list is not reloaded.
        data.Refresh()
    End Sub

    Private Sub cmdPrint_Click(sender As Object, e As EventArgs) Handles cmdPrint.Click
        If moPayList Is Nothing Then Return
        Dim oList = moPayList.GetPrintList()
        ' Nothing to print returns silently. When some statements show a difference, the user must
        ' confirm before printing continues.
        If oList.PrintList.Count = 0 Then Return
        If oList.Problems > 0 AndAlso MsgBox(_TF("{0} Abrechnungen haben eine Differenz. Trotzdem drucken?", oList.Problems), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return
        Using dlg As New frmProvPrintOut(DataBlock)
            dlg.Fill(Company, oList.PrintList.Count)
            ' A cancelled dialog or one without a template prints nothing and skips the refresh.
            If dlg.ShowDialog(FindForm()) <> DialogResult.OK OrElse dlg.TemplatePrintJob Is Nothing Then Return
            clProvPrintOutWorker.RunPrintOut(DataBlock, moPayList, moCalcTerm, Company, ucProgress.Progress, dlg.TemplatePrintJob, oList.PrintList)
        End Using
        data.Refresh()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click
        If moPayList Is Nothing Then Return
        If MsgBox(_T("Sollen die Provisionen der ausgewählten Vermittler gelöscht werden?", Nothing), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return
        moPayList.DeleteProv(DataBlock, Me)
        ' Deleting reloads the list from the data, unlike printing and payment, which only redraw
        ' it.
        LoadPayList()
    End Sub

End Class
