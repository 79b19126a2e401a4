''' <summary>
''' Explorer page of a report (table 90) with its sub-reports: the header report (field 90006)
''' and the footer report (field 90007), each chosen from the reports of category header or footer.
''' </summary>
Public Class frmBerichtKopfFuss
    Inherits frmDataPaneForm

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        Text = _T("Unterberichte")
        Name = TypeName(Me)
        Initialized = True
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        MyBase.Fill(nMode, oIdentifier)
        If oIdentifier Is Nothing Then Exit Sub
        Dim oQuery As New clSQLQueryNew(xtbl.RE.Table)
        oQuery.Fields.AddRange({"90000", "90001", "90005"})
        Dim oReports = DataBlock.GetDataEngine.GetDataTableFromQuery(oQuery)
        LoadCombo(cboHeader, oReports, mdReport.enReportCategory.enRC_Header, DataBlock.FieldData("90006").ValueString)
        LoadCombo(cboFooter, oReports, mdReport.enReportCategory.enRC_Footer, DataBlock.FieldData("90007").ValueString)
    End Sub

    ''' <summary>
    ''' The first entry is empty: no sub-report. The stored report stays selectable even when it
    ''' no longer carries the category.
    ''' </summary>
    Private Sub LoadCombo(cbo As ComboBox, oReports As DataTable, eCategory As mdReport.enReportCategory, strSelectedID As String)
        Dim lstItems As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("", "")}
        For Each oRow As DataRow In oReports.Rows
            Dim strID As String = MakeText(oRow(0))
            If mdTools.CheckBit(MakeInt(oRow(2)), eCategory) OrElse strID = strSelectedID Then
                lstItems.Add(New KeyValuePair(Of String, String)(strID, MakeText(oRow(1))))
            End If
        Next
        cbo.DisplayMember = "Value"
        cbo.ValueMember = "Key"
        cbo.DataSource = lstItems
        cbo.SelectedValue = MakeText(strSelectedID)
    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        If FillBase Is Nothing Then Exit Sub
        Dim oRow = DataBlock.GetRow(FillBase, False, False)
        For Each oEntry In {("90006", cboHeader), ("90007", cboFooter)}
            Dim strID As String = MakeText(oEntry.Item2.SelectedValue)
            If strID <> oRow.FieldData(oEntry.Item1).ValueString Then oRow.SetFieldData(oEntry.Item1, If(strID = "", Nothing, strID), False)
        Next
    End Sub
End Class
