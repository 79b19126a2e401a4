''' <summary>
''' Combines up to three LIKE conditions with AND, one for each non-empty text box, so each entered
''' text may occur anywhere in its field. Edits in a focused box raise RaiseChanged.
''' </summary>
Public Class ucStapelBuchungFilterDescription
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim oWC As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oWC.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        Dim sDescription As String = MakeText(mtxtDescription.Text)
        Dim sComment As String = MakeText(mtxtComment.Text)
        Dim sDocumentNr As String = MakeText(mtxtDocumentNr.Text)

        ' Wrapping the text in % gives a substring match: "abc" becomes "%abc%". An empty box adds
        ' no condition, and with all boxes empty the filter has no parts.
        If IsNotEmpty(sDescription) Then
            oWC.AddSimplePart("60003", "%" & sDescription & "%", enClause_Operator.Clause_Like)
        End If

        If IsNotEmpty(sComment) Then
            oWC.AddSimplePart("60806", "%" & sComment & "%", enClause_Operator.Clause_Like)
        End If

        If IsNotEmpty(sDocumentNr) Then
            oWC.AddSimplePart("60808", "%" & sDocumentNr & "%", enClause_Operator.Clause_Like)
        End If

        Return oWC.GetSQL
    End Function

    Public Sub New()

        ' Das Formular-Design wird über diesen Aufruf benötigt.
        InitializeComponent()
    End Sub

    Private Sub ParametersChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mtxtDescription.TextChanged, mtxtComment.TextChanged, mtxtDocumentNr.TextChanged
        ' Programmatic text changes are ignored because only a focused box raises the change.
        If CType(sender, System.Windows.Forms.Control).Focused Then RaiseChanged()
    End Sub
End Class
