''' <summary>
''' Bank account assignment (Kontoverbindungen zuordnen): the bank accounts (xTbl: KV) of the
''' customer of the selected customer, contract or holding, and their usages (xTbl: ZK) for the
''' record, with purpose, validity and mandate. An account is assigned by adding a usage.
''' </summary>
Public Class frmFrameBankAccounts

    Private moRecord As clRowIdentifier
    ''' <summary>
    ''' Customer number that both queries in RefreshData filter on; ShowWithPos sets it in every
    ''' accepted case and copies it into each new usage.
    ''' </summary>
    Private mstrKundenNr As String
    ''' <summary>
    ''' Contract number and product stay Nothing unless the window was opened for a contract; while
    ''' set, they narrow the usage query and are copied into new usages.
    ''' </summary>
    Private mstrVertragsNr As String
    Private mstrProdukt As String
    ''' <summary>
    ''' The same instance is bound to dataUsages, so edits made in the grid are what cmdSave_Click
    ''' saves; RefreshData always replaces both together.
    ''' </summary>
    Private mlstUsages As New clBindingListView(Of clBankAccountUsage)

    ''' <summary>
    ''' Constructor without a data block: no grid columns are added here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        ' Columns are defined once, before any data source is bound in RefreshData.
        AddColumns()
        Initialized = True
    End Sub

    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmFrameBankAccounts
        ' GetSingletonFormInstance is called for this form type with DataBlock as the constructor
        ' argument array, and its result is cast to this class.
        Return CType(GetSingletonFormInstance(GetType(frmFrameBankAccounts), New Object() {DataBlock}, False), frmFrameBankAccounts)
    End Function

    Private Sub AddColumns()
        ' Each column binds by property name to clBankAccountLight or clBankAccountUsage; the
        ' format "d" shows dates as short dates.
        dataAccounts.AddColumn(_T("Inhaber", Nothing), "KontoInhaber", GetType(String), "")
        dataAccounts.AddColumn("IBAN", "IBAN", GetType(String), "")
        dataAccounts.AddColumn("BIC", "BIC", GetType(String), "")
        dataAccounts.AddColumn(_T("Bank", Nothing), "Bank", GetType(String), "")
        dataAccounts.AddColumn(_T("Währung", Nothing), "Waehrung", GetType(String), "")
        dataAccounts.AddColumn(_T("Sperrgrund", Nothing), "Sperrgrund", GetType(String), "")
        dataUsages.AddColumn(_T("Kontoverbindung", Nothing), "KontoVerbindung", GetType(String), "")
        dataUsages.AddColumn(_T("Vertrag", Nothing), "VertragsNr", GetType(String), "")
        dataUsages.AddColumn(_T("Zweck", Nothing), "Zweck", GetType(Integer), "")
        dataUsages.AddColumn(_T("gültig ab", Nothing), "ValidFrom", GetType(Date), "d")
        dataUsages.AddColumn(_T("gültig bis", Nothing), "ValidUntil", GetType(Date), "d")
        dataUsages.AddColumn(_T("Verwendungszweck", Nothing), "Verwendungszweck", GetType(String), "")
        dataUsages.AddColumn(_T("Mandatsreferenz", Nothing), "MandateReference", GetType(String), "")
        dataUsages.AddColumn(_T("Mandat vom", Nothing), "MandateSigned", GetType(Date), "d")
    End Sub

    ''' <summary>
    ''' Shows the accounts and usages of the customer behind riRecord (customer, contract or holding)
    ''' </summary>
    Public Overloads Sub ShowWithPos(riRecord As clRowIdentifier)
        moRecord = riRecord
        ' Cleared first so a contract shown earlier does not narrow the query or end up in new
        ' usages when the window is reused for a customer or holding.
        mstrVertragsNr = Nothing
        mstrProdukt = Nothing
        ' The customer is resolved from the record: a KU key is the customer number itself, a VT
        ' row is loaded as a contract, and a table "80" row is read as a holding whose customer is
        ' taken.
        Select Case riRecord.TableID
            Case xtbl.KU.TableID
                mstrKundenNr = riRecord.Key
            Case xtbl.VT.TableID
                Dim oContract As New clContract(DataBlock, riRecord)
                mstrKundenNr = oContract.KundenNr
                mstrVertragsNr = oContract.VertragsNr
                ' The contract's Owner is kept as the product; it becomes the "19720" filter and
                ' the Produkt of new usages.
                mstrProdukt = oContract.Owner
            Case "80"
                mstrKundenNr = New clHolding(DataBlock, riRecord).GetCustomer().KundenNr
            Case Else
                ' Other tables only get a hint; the return comes before the title, the refresh and
                ' the showing, so the window is left as it was.
                ShowHint(_T("Bankverbindungen können nur Kunden, Verträgen und Beteiligungen zugeordnet werden.", Nothing))
                Return
        End Select
        SetTitle(_TF("Bankverbindungen {0}", riRecord.Key))
        RefreshData()
        MyBase.ShowWithPos()
    End Sub

    Private Sub RefreshData()
        Dim oAccounts As New clSQLQueryNew(xtbl.KV.Table, enSqlFlags.None)
        oAccounts.Where.AddSimplePart(xtbl.KV.MgNr, mstrKundenNr)
        dataAccounts.DataSource = New clBindingListView(Of clBankAccountLight)(oAccounts.GetRows(DataBlock).Select(Function(rd) New clBankAccountLight(DataBlock, rd)).ToList())

        Dim oUsages As New clSQLQueryNew(xtbl.ZK.Table, enSqlFlags.None)
        ' For a customer or holding, only the customer filter applies, so usages of every contract
        ' of that customer are listed.
        oUsages.Where.AddSimplePart("19610", mstrKundenNr)
        If mstrVertragsNr IsNot Nothing Then
            oUsages.Where.AddSimplePart("19620", mstrVertragsNr)
            oUsages.Where.AddSimplePart("19720", mstrProdukt)
        End If
        ' A new list is created on each refresh; assigning it to mlstUsages and to the grid keeps
        ' the saved list and the shown list the same.
        mlstUsages = New clBindingListView(Of clBankAccountUsage)(oUsages.GetRows(Of clBankAccountUsage)(DataBlock, Function(db, rd) New clBankAccountUsage(db, rd)))
        dataUsages.DataSource = mlstUsages
    End Sub

    Private Sub cmdAssign_Click(sender As Object, e As EventArgs) Handles cmdAssign.Click
        ' With no current account row, TryCast yields Nothing and the click does nothing.
        Dim oAccount = TryCast(dataAccounts.CurrentRow?.DataBoundItem, clBankAccountLight)
        If oAccount Is Nothing Then Return
        Dim oUsage As New clBankAccountUsage(DataBlock)
        ' The key is drawn from the ZK counter before saving; the usage is open-ended, valid from
        ' today until the last possible date.
        oUsage.Key = xtbl.ZK.Table.GetCounterValue(DataBlock)
        oUsage.KundenNr = mstrKundenNr
        oUsage.VertragsNr = mstrVertragsNr
        oUsage.Produkt = mstrProdukt
        oUsage.KontoVerbindung = oAccount.Key
        oUsage.ValidFrom = Date.Today
        oUsage.ValidUntil = Date.MaxValue.Date
        ' Saved at once rather than added to mlstUsages, then the reload shows it from the
        ' database.
        oUsage.Save()
        RefreshData()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        ' Every usage in the list is saved, edited or not, and the lists are then reloaded from
        ' the database.
        For Each oUsage In mlstUsages
            oUsage.Save()
        Next
        RefreshData()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click
        Dim oUsage = TryCast(dataUsages.CurrentRow?.DataBoundItem, clBankAccountUsage)
        If oUsage Is Nothing Then Return
        ' The current usage is deleted directly in the database; the reload removes it from the
        ' grid.
        oUsage.Delete()
        RefreshData()
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
