''' <summary>
''' Values for a fund calculation of type "Import/neue Werte": one value per holding (or contract)
''' of the run, typed in or read from a CSV file (holding; contract; amount). After OK
''' mTransactions holds the rows with a value.
''' </summary>
Public Class frmWerteFondsCalcImport

    ''' <summary>
    ''' One imported value
    ''' </summary>
    Public Class clImportValue
        Public Property BeteiligungsNr As String
        Public Property VertragsNr As String
        Public Property BuchungsSumme As Decimal?
    End Class

    Public mTransactions As New clBindingListView(Of clImportValue)
    Private moProduct As clRowIdentifier
    Private moDetails As clFondsCalcItem
    Private moParent As Form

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
    ''' The dialog for the holdings (and contracts) of a run; Nothing when the product does not exist
    ''' </summary>
    Public Shared Function CreateInstance(oDataBlock As clDataBlock, oParent As Form, riProduct As clRowIdentifier, oDetails As clFondsCalcItem,
                                          lstHoldings As List(Of String), lstContracts As List(Of String)) As frmWerteFondsCalcImport
        If riProduct Is Nothing OrElse Not oDataBlock.GetDataEngine().CheckIDExists(riProduct) Then Return Nothing
        Dim oDlg As New frmWerteFondsCalcImport(oDataBlock)
        oDlg.moProduct = riProduct
        oDlg.moDetails = oDetails
        oDlg.moParent = oParent
        Dim bContracts As Boolean = oDetails IsNot Nothing AndAlso oDetails.BerechnungsEbene = xtbl.VT.TableID
        For Each strHolding In lstHoldings
            oDlg.mTransactions.Add(New clImportValue With {.BeteiligungsNr = strHolding})
        Next
        If bContracts Then
            ' At contract level each contract gets a row of its own, under its holding.
            For Each strContract In lstContracts
                Dim rdContract = oDataBlock.QueryRow(New clRowIdentifier(strContract, riProduct.Key, xtbl.VT.Table), False)
                oDlg.mTransactions.Add(New clImportValue With {.BeteiligungsNr = rdContract.FieldData("20680", Nothing).ValueString, .VertragsNr = strContract})
            Next
        End If
        Return oDlg
    End Function

    Public Function RunDialog() As DialogResult
        SetTitle(_TF("Werte importieren: {0} {1}", moProduct.Key, moDetails?.Name))
        data.AddColumn(_T("Beteiligung", Nothing), "BeteiligungsNr", GetType(String), "")
        data.AddColumn(_T("Vertrag", Nothing), "VertragsNr", GetType(String), "")
        data.AddColumn(_T("Betrag", Nothing), "BuchungsSumme", GetType(Decimal), "N2")
        data.DataSource = mTransactions
        Dim nResult = ShowDialogWithPos(moParent)
        Dim lstFilled = mTransactions.Where(Function(v) nResult = DialogResult.OK AndAlso v.BuchungsSumme.HasValue).ToList()
        mTransactions = New clBindingListView(Of clImportValue)(lstFilled)
        Return nResult
    End Function

    ''' <summary>
    ''' Reads "holding;contract;amount" lines; each sets the amount of its row, a line for an
    ''' unknown holding or contract is reported and skipped.
    ''' </summary>
    Private Sub cmdImport_Click(sender As Object, e As EventArgs) Handles cmdImport.Click
        Using dlg As New OpenFileDialog With {.Filter = "CSV (*.csv;*.txt)|*.csv;*.txt"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim lstUnknown As New List(Of String)
            For Each strLine In IO.File.ReadAllLines(dlg.FileName, System.Text.Encoding.Default)
                Dim arrParts = strLine.Split(";"c)
                If arrParts.Length < 3 Then Continue For
                Dim nValue As Decimal
                If Not Decimal.TryParse(arrParts(2).Trim, nValue) Then Continue For
                Dim strHolding = arrParts(0).Trim, strContract = arrParts(1).Trim
                Dim oRow = mTransactions.FirstOrDefault(Function(v) v.BeteiligungsNr = strHolding AndAlso MakeText(v.VertragsNr) = strContract)
                If oRow Is Nothing Then
                    lstUnknown.Add(strLine)
                Else
                    oRow.BuchungsSumme = nValue
                End If
            Next
            data.Refresh()
            If lstUnknown.Count > 0 Then ShowHint(_T("Diese Zeilen passen zu keiner Beteiligung der Berechnung:", Nothing) & vbNewLine & String.Join(vbNewLine, lstUnknown))
        End Using
    End Sub

End Class
