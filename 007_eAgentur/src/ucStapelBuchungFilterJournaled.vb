''' <summary>
''' Builds an AND-joined SQL filter on journaling state. With the Journaled box checked, it matches
''' rows that have a journal date, optionally narrowed to one day and one user. Otherwise it matches
''' rows whose journal date IS null. SetJournaled clears the date and user and sets the checkbox.
''' </summary>
Public Class ucStapelBuchungFilterJournaled
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim filter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        filter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        Dim dJournalDate As Date? = mdTypes.MakedateNullable(Me.mctrJournalDate.Text, Nothing)
        Dim strJournalUser As String = mdTypes.MakeText(Me.mctrJournalUser.Text)

        Dim fldJournalDate As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60801")
        Dim fldJournalUser As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60802")

        If Me.mctrJournaled.Checked Then
            If dJournalDate.HasValue Then
                ' The value is cut to midnight, so a time of 14:20 still gives the range 00:00:00
                ' to 23:59:59 of the same day.
                filter.Parts.Add(New clSQLQueryNew.clConditionBetween(New clRowData.clFieldData(fldJournalDate, dJournalDate.Value.Date), New clRowData.clFieldData(fldJournalDate, dJournalDate.Value.Date.AddDays(1).AddSeconds(-1))))
            Else
                ' Without a date, any journal date on or after 1900-01-01 matches, which leaves
                ' out rows that have no journal date.
                filter.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(fldJournalDate, New Date(1900, 1, 1)), mdPublicEnums.enClause_Operator.Clause_EqualorGreater))
            End If
            If Not String.IsNullOrEmpty(strJournalUser) Then filter.AddSimplePart(New clRowData.clFieldData(fldJournalUser, strJournalUser))
        Else
            ' Unchecked means not journaled. The user box is ignored here, and mctrNotJournaled is
            ' never read by GetSQL.
            filter.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(fldJournalDate, Nothing), mdPublicEnums.enClause_Operator.Clause_IS))
        End If

        Return filter.GetSQL
    End Function

    Public Sub SetJournaled(bJournaled As Boolean)
        Me.mctrJournalDate.Text = ""
        Me.mctrJournalUser.Text = ""
        Me.mctrJournaled.Checked = bJournaled
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub ParametersChanged(sender As Object, e As EventArgs) _
    Handles mctrJournalUser.TextChanged, mctrJournalDate.Changed, mctrNotJournaled.CheckedChanged, mctrJournaled.CheckedChanged
        If CType(sender, Control).Focused Then Me.RaiseChanged()
    End Sub
End Class
