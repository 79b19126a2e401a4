''' <summary>
''' Builds a WHERE fragment that restricts rows by a subquery when either mctrExtern or mctrIntern
''' is checked. SetExtern presets a choice, and user edits notify the owner through RaiseChanged.
''' </summary>
Public Class ucStapelBuchungFilterAccountType
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim oWC As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        If mctrExtern.Checked OrElse mctrIntern.Checked Then
            Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
            oSQL.Fields.Add("61000")
            ' The subquery correlates by equating the two mapped fields. It then keeps only rows
            ' whose "61002" equals mctrExtern.Checked, so with only mctrIntern checked it compares
            ' against False.
            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap.Item("61999").GetSQL, FieldMap.Item("60999").GetSQL, enClause_Operator.Clause_Equals))
            oSQL.Where.AddSimplePart("61002", mctrExtern.Checked)

            ' With mctrExtern checked, a row matches if either field is in the subquery (60661 IN
            ' (...) OR 60008 IN (...)). Otherwise both fields must match.
            oWC.Logic = If(mctrExtern.Checked, WHERE_CLAUSE_LOGIC.LOGIC_OR, WHERE_CLAUSE_LOGIC.LOGIC_AND)

            oWC.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap.Item("60661"), oSQL))
            oWC.Parts.Add(New clSQLQueryNew.clConditionIn(FieldMap.Item("60008"), oSQL))
        End If

        Return oWC.GetSQL
    End Function
    Public Sub SetExtern(bExtern As Boolean)
        If bExtern Then mctrExtern.Checked = True Else mctrIntern.Checked = True
    End Sub
    Public Sub New()

        ' Das Formular-Design wird über diesen Aufruf benötigt.
        InitializeComponent()
    End Sub

    Private Sub ParametersChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mctrIntern.CheckedChanged, mctrExtern.CheckedChanged
        ' Only a focused sender raises the change, so programmatic changes such as SetExtern do
        ' not notify.
        If CType(sender, System.Windows.Forms.Control).Focused Then RaiseChanged()
    End Sub
End Class
