''' <summary>
''' Explorer page of a report (table 90) with its query: the SQL of field 90003 in the query
''' analyzer, where it can be edited and run. A change of the query elsewhere in the explorer
''' (ReportFieldChanged) is shown at once.
''' </summary>
Public Class frmBerichtAbfrage
    Inherits frmDataPaneForm

    Private WithEvents moQueryAnalyzer As ucQueryAnalyzer
    Private mstrLoadedQuery As String

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        Text = _T("Abfrage")
        Name = TypeName(Me)
        moQueryAnalyzer = New ucQueryAnalyzer(DataBlock) With {.Dock = DockStyle.Fill}
        If Not RightsManager.CheckRight("fnQueryDesignerShowSql", "") Then moQueryAnalyzer.HideSqlEditor()
        Controls.Add(moQueryAnalyzer)
        Initialized = True
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        MyBase.Fill(nMode, oIdentifier)
        If oIdentifier Is Nothing Then Exit Sub
        mstrLoadedQuery = DataBlock.FieldData(xtbl.RE.Query).ValueString
        moQueryAnalyzer.SetQuery(mstrLoadedQuery)
    End Sub

    ''' <summary>
    ''' Takes an edited query into the report row.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Dim strQuery As String = moQueryAnalyzer.GetQuery()
        If FillBase Is Nothing OrElse strQuery = mstrLoadedQuery Then Exit Sub
        DataBlock.GetRow(FillBase, False, False).SetFieldData(xtbl.RE.Query, strQuery, False)
        mstrLoadedQuery = strQuery
    End Sub

    Public Sub ReportFieldChanged(ByVal Sender As Object, ByVal e As clRowData.clFieldData)
        If e.Field Is Nothing OrElse e.Field.FieldID <> xtbl.RE.Query OrElse Sender Is Me Then Exit Sub
        mstrLoadedQuery = e.ValueString
        moQueryAnalyzer.SetQuery(mstrLoadedQuery)
    End Sub
End Class
