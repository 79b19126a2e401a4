''' <summary>
''' Steuerung der Wiedervorlagen: listet die Wiedervorlageregeln (Tabelle 77), führt die gewählte
''' Regel sofort aus oder prüft alle Regeln und fälligen Prozessschritte wie der Hintergrundlauf.
''' strProcessID schränkt Liste und Prüfung auf einen Prozess ein, strTargetTableID die Liste auf
''' eine Zieltabelle.
''' </summary>
Public Class frmWiedervorlageSteuerung

    Private ReadOnly mstrProcessID As String
    Private ReadOnly mstrTargetTableID As String

    Public Sub New(oDataBlock As clDataBlock, strProcessID As String, strTargetTableID As String)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        mstrProcessID = strProcessID
        mstrTargetTableID = strTargetTableID
        SetTitle(_T("Wiedervorlagen steuern"))
        mdLocalizer.TranslateControl(Me)
        FillRules()
        Me.Initialized = True
    End Sub

    Private Sub FillRules()
        Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        If IsNotEmpty(mstrProcessID) Then oFilter.AddSimplePart(xtbl.WR.ProcessID, mstrProcessID)
        If IsNotEmpty(mstrTargetTableID) Then oFilter.AddSimplePart(xtbl.WR.TargetTable, mstrTargetTableID)
        gridRules.DataSource = DataBlock.GetDataEngine.GetListNew(xtbl.WR.Table, oFilter).Rows.ConvertAll(Function(oRow) New clWiederVorlageRegel(DataBlock, oRow))
    End Sub

    Private ReadOnly Property SelectedRule As clWiederVorlageRegel
        Get
            Return TryCast(gridRules.CurrentRow?.DataBoundItem, clWiederVorlageRegel)
        End Get
    End Property

    Private Sub btnExecute_Click(sender As Object, e As EventArgs) Handles btnExecute.Click
        If SelectedRule Is Nothing Then Return
        Try
            Using oProgress As New clProgressCallback(1000, Me)
                SelectedRule.Execute(oProgress)
            End Using
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub btnCheckAll_Click(sender As Object, e As EventArgs) Handles btnCheckAll.Click
        Try
            mdWiedervorlage.CheckProcesses(DataBlock, mstrProcessID)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        FillRules()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class
