''' <summary>
''' Test run of a commission (Provision) or receivable (Sollstellung) script for one contract, or of
''' a fund calculation for its recipients: the run takes place in test mode, nothing is saved, and
''' the results are listed.
''' </summary>
Public Class frmProvTest

    Public Enum enRunType
        enProvCalc
        enSollstellung
        enBerechnungenUndTransaktionen
    End Enum

    Private mnRunType As enRunType = enRunType.enProvCalc
    Private moProgress As clProgressCallback = Nothing

    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        dtpStichtag.Value = Date.Today
        Initialized = True
    End Sub

    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmProvTest
        Return CType(GetSingletonFormInstance(GetType(frmProvTest), New Object() {DataBlock}, False), frmProvTest)
    End Function

    ''' <summary>
    ''' Progress of the next run; without one the run makes its own
    ''' </summary>
    Public Property Progress As clProgressCallback
        Get
            Return moProgress
        End Get
        Set(value As clProgressCallback)
            moProgress = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the window for a kind of test run. The contract fields are only offered for the
    ''' commission and receivable tests; a fund calculation passes its recipients to RunProcedure.
    ''' </summary>
    Public Overloads Sub Show(nRunType As enRunType, Optional owner As IWin32Window = Nothing)
        mnRunType = nRunType
        Select Case nRunType
            Case enRunType.enProvCalc
                SetTitle(_T("Provisionsberechnung testen", Nothing))
            Case enRunType.enSollstellung
                SetTitle(_T("Sollstellung testen", Nothing))
            Case Else
                SetTitle(_T("Berechnungen und Transaktionen testen", Nothing))
        End Select
        Dim bContractInput As Boolean = nRunType <> enRunType.enBerechnungenUndTransaktionen
        txtVertragsNr.Enabled = bContractInput
        txtOwner.Enabled = bContractInput
        cmdRun.Enabled = bContractInput
        If Not Visible Then
            If owner Is Nothing Then MyBase.Show() Else MyBase.Show(owner)
        End If
    End Sub

    Private Sub cmdRun_Click(sender As Object, e As EventArgs) Handles cmdRun.Click
        If IsEmpty(txtVertragsNr.Text) OrElse IsEmpty(txtOwner.Text) Then
            ShowHint(_T("Bitte Vertrags-Nr. und Produkt angeben.", Nothing))
            Return
        End If
        RunProcedure(mnRunType, {New clRowIdentifier(txtVertragsNr.Text.Trim, txtOwner.Text.Trim, xtbl.VT.Table)}, Nothing)
    End Sub

    ''' <summary>
    ''' Runs the test for each item on its own, in test mode, and lists each result
    ''' </summary>
    Public Sub RunProcedure(nRunType As enRunType, arrItems() As clRowIdentifier, oCalcItem As clFondsCalcItem)
        mnRunType = nRunType
        Dim sb As New System.Text.StringBuilder
        Dim oProgress = If(moProgress, New clProgressCallback(arrItems.Length, Me))
        For Each oRI In arrItems
            sb.AppendLine(_TF("{0} / {1}:", oRI.Key, oRI.Owner))
            Try
                Dim oResult As Object
                Select Case nRunType
                    Case enRunType.enProvCalc
                        Dim oData As New mdProvision.clProvMassActionRunner.ProvRunnerData With {
                            .Stichtag = dtpStichtag.Value.Date,
                            .Type = mdProvision.clProvMassActionRunner.enCalcMode.enTempProv}
                        oResult = New mdProvision.clProvMassAction(DataBlock, oProgress.SubProgress(1), {oRI}, oData, True).Start()
                    Case enRunType.enSollstellung
                        Dim oData As New mdSollTransactions.clSollCalcMassActionRunner.SollCalcRunnerData
                        oData.AddDetail(New mdSollTransactions.clSollCalcMassActionRunner.SollCalcRunnerData.SollCalcRunnerDataDetail With {
                            .Stichtag = dtpStichtag.Value.Date, .Fonds = oRI.Owner}, Nothing)
                        oResult = New mdSollTransactions.clSollCalcMassAction(DataBlock, oProgress.SubProgress(1), {oRI}, oData, True).Start()
                    Case Else
                        oResult = New clFondsCalcMassAction(DataBlock, oProgress.SubProgress(1), {oRI}, oCalcItem, True, Nothing).Start()
                End Select
                AppendResult(sb, oResult, "  ")
            Catch ex As Exception
                sb.AppendLine("  " & _T("Fehler", Nothing) & ": " & ex.Message)
            End Try
        Next
        moProgress = Nothing
        txtResult.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' Lists a result: rows by their filled fields, lists item by item, other values as text
    ''' </summary>
    Private Sub AppendResult(sb As System.Text.StringBuilder, oResult As Object, strIndent As String)
        If oResult Is Nothing Then
            sb.AppendLine(strIndent & _T("kein Ergebnis", Nothing))
        ElseIf TypeOf oResult Is clProvision Then
            AppendRow(sb, DirectCast(oResult, clProvision).GetRow(), strIndent)
        ElseIf TypeOf oResult Is clRowObjectsBase Then
            AppendRow(sb, DirectCast(oResult, clRowObjectsBase).Row, strIndent)
        ElseIf TypeOf oResult Is clRowData Then
            AppendRow(sb, DirectCast(oResult, clRowData), strIndent)
        ElseIf TypeOf oResult Is Collections.IEnumerable AndAlso Not TypeOf oResult Is String Then
            Dim nCount As Integer = 0
            For Each oItem In DirectCast(oResult, Collections.IEnumerable)
                nCount += 1
                sb.AppendLine(strIndent & nCount & ".")
                AppendResult(sb, oItem, strIndent & "  ")
            Next
            If nCount = 0 Then sb.AppendLine(strIndent & _T("kein Ergebnis", Nothing))
        Else
            sb.AppendLine(strIndent & oResult.ToString())
        End If
    End Sub

    Private Sub AppendRow(sb As System.Text.StringBuilder, oRow As clRowData, strIndent As String)
        For Each oField In oRow.ToFieldDataArray()
            If Not oField.Empty Then sb.AppendLine(strIndent & oField.Field.FriendlyName & ": " & oField.ValueString)
        Next
    End Sub

End Class
