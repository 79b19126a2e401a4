''' <summary>
''' Selection of open items (OPOS): lists the open items of a filter and returns the ticked ones in
''' DataTrans.
''' </summary>
Public Class frmOposAuswahl

    Private mlstTrans As New List(Of clOposTransaction)
    Private mnAmount As Decimal = 0D

    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        Initialized = True
    End Sub

    ''' <summary>
    ''' The listed items; after OK only the ticked ones
    ''' </summary>
    Public ReadOnly Property DataTrans As List(Of clOposTransaction)
        Get
            Return mlstTrans
        End Get
    End Property

    ''' <summary>
    ''' Lists the items and lets the user tick them.
    ''' </summary>
    ''' <param name="bFilterOposWithoutSollTransaction">only items without a receivable (Sollbuchung)</param>
    ''' <param name="bCheckAll">tick every listed item at the start</param>
    ''' <param name="oFilter">company, product, holding or contract (clRowIdentifier) or the ID of an accounting mandator; Nothing: all</param>
    ''' <param name="nTransaction">only the items of this transaction set</param>
    ''' <param name="bOnlyOpen">only open items, else also closed ones</param>
    ''' <param name="nAmount">an amount to match: the items with this open sum are ticked</param>
    Public Function RunDialog(oParent As Form, bFilterOposWithoutSollTransaction As Boolean, bCheckAll As Boolean, oFilter As Object, nTransaction As Integer?,
                              Optional bOnlyOpen As Boolean = True, Optional nAmount As Decimal = 0D) As DialogResult
        Dim riFilter As clRowIdentifier = Nothing
        If TypeOf oFilter Is clRowIdentifier Then
            riFilter = DirectCast(oFilter, clRowIdentifier)
        ElseIf IsNotEmpty(oFilter) Then
            riFilter = New clRowIdentifier(CStr(oFilter), xtbl.MN.Table)
        End If

        mnAmount = nAmount
        mlstTrans = clOposTransaction.QueryOpos(DataBlock, bFilterOposWithoutSollTransaction, nTransaction, riFilter, Nothing, Nothing, Nothing, Nothing, Nothing, bOnlyOpen, Nothing, Nothing)
        For Each oTrans In mlstTrans
            If bCheckAll OrElse (nAmount <> 0D AndAlso oTrans.SummeOffen = nAmount) Then oTrans.Checked = True
        Next

        SetTitle(If(bOnlyOpen, _T("offene Posten auswählen", Nothing), _T("Posten auswählen", Nothing)))
        data.AddColumn("", "Checked", GetType(Boolean), "")
        data.AddColumn(_T("Beteiligung", Nothing), "BeteiligungsNr", GetType(String), "")
        data.AddColumn(_T("Vertrag", Nothing), "VertragsNr", GetType(String), "")
        data.AddColumn(_T("Transaktion", Nothing), "Transaction", GetType(Integer), "")
        data.AddColumn(_T("Text", Nothing), "BuchungsText", GetType(String), "")
        data.AddColumn(_T("Fällig", Nothing), "DueDate", GetType(Date), "d")
        data.AddColumn(_T("offen", Nothing), "SummeOffen", GetType(Decimal), "N2")
        data.AddColumn(_T("gesamt", Nothing), "SummeGesamt", GetType(Decimal), "N2")
        data.AddColumn(_T("Währung", Nothing), "Currency", GetType(String), "")
        data.DataSource = New clBindingListView(Of clOposTransaction)(mlstTrans)
        ShowSum()

        Dim nResult = ShowDialogWithPos(oParent)
        If nResult = DialogResult.OK Then mlstTrans = mlstTrans.FindAll(Function(oTrans) oTrans.Checked)
        Return nResult
    End Function

    Private Sub data_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles data.CellValueChanged
        ShowSum()
    End Sub

    Private Sub data_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles data.CurrentCellDirtyStateChanged
        ' A ticked box is committed at once so that the sum follows it.
        If data.IsCurrentCellDirty Then data.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>
    ''' Shows the open sum of the ticked items, and the amount to match when one is given
    ''' </summary>
    Private Sub ShowSum()
        Dim nSum As Decimal = mlstTrans.Where(Function(oTrans) oTrans.Checked).Sum(Function(oTrans) oTrans.SummeOffen)
        lblSum.Text = _TF("Summe ausgewählt: {0:N2}", nSum) & If(mnAmount <> 0D, " / " & _TF("Betrag: {0:N2}", mnAmount), "")
    End Sub

End Class
