''' <summary>
''' Value batch (Stapelwerte): fund values (xTbl: WE) of an accounting mandator typed in row by row
''' and saved together.
''' </summary>
Public Class frmStapelWerte

    Public Enum enStapelBuchungMode
        enNew = 0
    End Enum

    ''' <summary>
    ''' Its Key appears in the title and goes into the identifier of every new row.
    ''' </summary>
    Private moAccountingMandator As clRowIdentifier
    ''' <summary>
    ''' The grid's rows, each a clFondsValue over a clRowData of the WE table.
    ''' </summary>
    Private mlstValues As New clBindingListView(Of clFondsValue)

    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock, riAccountingMandator As clRowIdentifier)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        moAccountingMandator = riAccountingMandator
        Initialized = True
    End Sub

    ''' <summary>
    ''' Asks for the accounting mandator; Nothing when none was chosen
    ''' </summary>
    Public Shared Function CreateInstance(oDataBlock As clDataBlock, oParent As Form) As frmStapelWerte
        ' SelectedAccountingMandator is read inside the Using block, before the chooser is
        ' disposed.
        Using dlg As New frmChooseAccountingMandator(oDataBlock, Nothing)
            ' A cancelled chooser and an OK without a mandator both show a notice and return
            ' Nothing, so callers must check for Nothing.
            If dlg.ShowDialog(oParent) <> DialogResult.OK OrElse dlg.SelectedAccountingMandator Is Nothing Then
                mdTools.ShowInfo(_T("Kein Buchungsmandant ausgewählt", Nothing), Nothing)
                Return Nothing
            End If
            Return New frmStapelWerte(oDataBlock, dlg.SelectedAccountingMandator)
        End Using
    End Function

    Public Sub RunDialog(nMode As enStapelBuchungMode)
        SetTitle(_TF("Werte erfassen {0}", moAccountingMandator.Key))
        ' The data property names bind the columns to the clFondsValue properties of the same
        ' name.
        data.AddColumn(_T("Vertrag", Nothing), "VertragsNr", GetType(String), "")
        data.AddColumn(_T("Beteiligung", Nothing), "BeteiligungsNr", GetType(String), "")
        data.AddColumn(_T("Wertart", Nothing), "WertArt", GetType(String), "")
        data.AddColumn(_T("Wertart-Zusatz", Nothing), "WertArtZusatz", GetType(String), "")
        data.AddColumn(_T("Anlass", Nothing), "Anlass", GetType(String), "")
        data.AddColumn(_T("Datum", Nothing), "BuchungsDatum", GetType(Date), "d")
        ' The amount is bound to the nullable property, so a row left without an amount keeps
        ' Nothing, which cmdSave uses to skip it.
        data.AddColumn(_T("Betrag", Nothing), "BuchungsSummeNullable", GetType(Decimal), "N2")
        data.AddColumn(_T("Beleg-Nr.", Nothing), "BelegNr", GetType(String), "")
        data.AddColumn(_T("Text", Nothing), "BuchungsText", GetType(String), "")
        data.DataSource = mlstValues
        ' The batch starts with one empty row.
        AddRow()
        ShowWithPos(mdForm.GetRunningMainForm)
    End Sub

    ''' <summary>
    ''' A new value of the mandator, dated today
    ''' </summary>
    Private Sub AddRow()
        ' A counter value is fetched for every added row, including rows later dropped without an
        ' amount.
        Dim oRow As New clRowData(New clRowIdentifier(xtbl.WE.Table.GetCounterValue(DataBlock), moAccountingMandator.Key, xtbl.WE.Table))
        ' Marks the row as a new one that is not stored yet.
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        mlstValues.Add(New clFondsValue(DataBlock, oRow) With {.BuchungsDatum = Date.Today})
    End Sub

    Private Sub cmdNewRow_Click(sender As Object, e As EventArgs) Handles cmdNewRow.Click
        AddRow()
    End Sub

    ''' <summary>
    ''' Saves the rows with an amount in one bulk and starts a new batch
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        ' EndEdit commits the cell being edited, so its value is in the list before the amounts
        ' are checked.
        data.EndEdit()
        Dim oBulk As New clRowObjectsBulk
        Dim nCount As Integer = 0
        ' ToList takes a snapshot first; with 3 rows of which 2 have an amount, 2 are added to the
        ' bulk and nCount is 2.
        For Each oValue In mlstValues.Where(Function(v) v.BuchungsSummeNullable.HasValue).ToList()
            oValue.SaveBulk(oBulk)
            nCount += 1
        Next
        ' All collected values are written in a single Save call.
        oBulk.Save(DataBlock)
        ShowHint(_TF("Es wurden {0} Werte gespeichert.", nCount))
        ' Rows without an amount are dropped along with the saved ones, and the new batch starts
        ' with one fresh row.
        mlstValues.Clear()
        AddRow()
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
