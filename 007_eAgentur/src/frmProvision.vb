''' <summary>
''' Commission calculation run (Provisionsberechnung): the temporary commissions of the contracts
''' (CalcTempProvision) and the overall commission of the distributor's carer tree
''' (CalcTempProvision2) up to a key date, limited by the filters given. Only one run at a time: the
''' window holds the commission calculation lock while it is open.
''' </summary>
Public Class frmProvision

    Private mLock As clSessionInfo.clLockAction = Nothing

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

    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmProvision
        Return CType(GetSingletonFormInstance(GetType(frmProvision), New Object() {DataBlock}, False), frmProvision)
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        SetTitle(_T("Provisionsberechnung", Nothing))
        Dim oSQL As New clSQLQueryNew(xtbl.AF.Table, enSqlFlags.None)
        oSQL.Sort.Add(xtbl.AF.FirmaID)
        cboCompany.Items.Clear()
        For Each oRow In oSQL.GetRows(DataBlock)
            cboCompany.Items.Add(oRow.Key)
        Next
        If cboCompany.Items.Count > 0 Then cboCompany.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Takes the commission calculation lock; False (after a warning) when another session holds it
    ''' </summary>
    Public Function CheckLock() As Boolean
        If mLock Is Nothing Then
            mLock = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enProvCalc, Settings.DBProps.UID.Value)
        End If
        If mLock.LockAction() Then Return True
        mLock.ShowWarnMessage(Nothing)
        mLock = Nothing
        Return False
    End Function

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        If mLock IsNot Nothing Then
            mLock.ReleaseAction()
            mLock = Nothing
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Private Shared Function Limit(oText As TextBox) As String
        Return If(IsEmpty(oText.Text), Nothing, oText.Text.Trim)
    End Function

    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click
        Dim oCompany As clCompany = Nothing
        If cboCompany.SelectedItem IsNot Nothing Then oCompany = New clCompany(DataBlock, CStr(cboCompany.SelectedItem))
        If oCompany Is Nothing AndAlso Not radContract.Checked Then
            ShowHint(_T("Bitte eine Vertriebsfirma wählen.", Nothing))
            Return
        End If
        Dim dStichtag As Date = dtpStichtag.Value.Date
        Using oProgress As New clProgressCallback(1, Me)
            If Not radOverall.Checked Then
                CalcTempProvision(oProgress, dStichtag, oCompany, Limit(txtBetreuer), Limit(txtVertrag), Limit(txtProdukt), Limit(txtTarif),
                                  Limit(txtZahlfirma), Limit(txtProvType), Limit(txtTransaction), DataBlock)
            End If
            If Not radContract.Checked Then
                CalcTempProvision2(oProgress, dStichtag, oCompany, Limit(txtBetreuer), Limit(txtVertrag), Limit(txtProdukt), Limit(txtTarif), DataBlock)
            End If
            oProgress.Done(True)
        End Using
        ShowHint(_T("Die Provisionsberechnung ist abgeschlossen.", Nothing))
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
