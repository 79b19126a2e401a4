''' <summary>
''' Builds an AND-joined SQL filter that limits rows to a creation-date range and, optionally, to an
''' exact creator name. Empty date bounds fall back to wide defaults, so the range condition is
''' always added. SetValues fills all three controls at once.
''' </summary>
Public Class ucStapelBuchungFilterCreated
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim filter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        filter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        ' For example, an untouched Until box gives 2100-12-31, which the next two steps turn into
        ' 2100-12-31 23:59:59 so the whole last day is covered.
        Dim dCreatedFrom As Date = If(Me.mctrCreatedFrom.IsEmpty, New Date(1900, 1, 1), Me.mctrCreatedFrom.DateValue.Value)
        Dim dCreatedUntil As Date = If(Me.mctrCreatedUntil.IsEmpty, New Date(2100, 12, 31), Me.mctrCreatedUntil.DateValue.Value)
        dCreatedUntil = dCreatedUntil.AddDays(1)
        dCreatedUntil = dCreatedUntil.AddSeconds(-1)

        Dim fldCreate As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60903")
        Dim fldUser As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60904")

        filter.Parts.Add(New clSQLQueryNew.clConditionBetween(New clRowData.clFieldData(fldCreate, dCreatedFrom), New clRowData.clFieldData(fldCreate, dCreatedUntil)))
        If Not String.IsNullOrEmpty(Me.mctrCreator.Text) Then
            filter.AddSimplePart(New clRowData.clFieldData(fldUser, Me.mctrCreator.Text))
        End If

        Return filter.GetSQL
    End Function

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Overrides Sub SetValues(dDate As Date, strUser As String)
        Me.mctrCreatedFrom.Text = dDate.ToShortDateString
        Me.mctrCreatedUntil.Text = dDate.ToShortDateString
        Me.mctrCreator.Text = strUser
    End Sub

    Private Sub ParametersChanged(sender As Object, e As EventArgs) _
    Handles mctrCreator.TextChanged, mctrCreatedUntil.Changed, mctrCreatedFrom.Changed
        ' Only a focused control raises the event, so the text changes made by SetValues do not
        ' send a change notification.
        If CType(sender, Control).Focused Then Me.RaiseChanged()
    End Sub
End Class
