''' <summary>
''' Filters rows by export state. When mctrExported is checked, rows need an export date on or after
''' a lower bound, or within the given day, and optionally the given export user. Otherwise the
''' export date must be empty. SetExported resets the inputs and the checkbox, and focused edits
''' raise RaiseChanged.
''' </summary>
Public Class ucStapelBuchungFilterExported
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim oWC As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oWC.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        Dim dtExport As Date? = MakedateNullable(mctrExportDate.Text, Nothing)
        Dim strExportUser As String = MakeText(mctrExportUser.Text)

        Dim fmExportDate As FieldMap.Entry = FieldMap.Item("60803") 'AusgebenDate
        Dim fmExportUser As FieldMap.Entry = FieldMap.Item("60804") 'AusgebenUser
        'for importiert/nicht
        If mctrExported.Checked Then
            'Exp. Date
            If dtExport.HasValue Then
                ' Between spans the whole calendar day of the entered date, from its 00:00:00 to
                ' 23:59:59, because the upper bound is the next day minus one second.
                oWC.Parts.Add(New clSQLQueryNew.clConditionBetween(New clRowData.clFieldData(fmExportDate, dtExport.Value.Date), _
                                                                           New clRowData.clFieldData(
                                                                               fmExportDate, dtExport.Value.Date.AddDays(1).AddSeconds(-1))))
            Else
                'use >= 1.1.1900, if checkbox "export" only is checked
                oWC.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(fmExportDate, New DateTime(1900, 1, 1)), enClause_Operator.Clause_EqualorGreater))
            End If
            'Exp. User 
            If Not String.IsNullOrEmpty(strExportUser) Then
                ' The user must match exactly, with no LIKE wildcards, unlike the text filters.
                oWC.AddSimplePart(New clRowData.clFieldData(fmExportUser, strExportUser))
            End If
        Else
            'for the other side, exported must be empty
            oWC.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(fmExportDate, Nothing), enClause_Operator.Clause_IS))
        End If

        Return oWC.GetSQL
    End Function
    Public Sub SetExported(bExported As Boolean)
        ' Date and user are cleared before setting the checkbox, so a preset never keeps earlier
        ' criteria.
        mctrExportDate.Text = ""
        mctrExportUser.Text = ""
        mctrExported.Checked = bExported
    End Sub

    Public Sub New()
        ' Das Formular-Design wird über diesen Aufruf benötigt.
        InitializeComponent()


    End Sub

    Private Sub ParametersChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mctrNotExported.CheckedChanged, mctrExported.CheckedChanged, mctrExportDate.Changed, mctrExportUser.TextChanged
        If CType(sender, System.Windows.Forms.Control).Focused Then RaiseChanged()
    End Sub
End Class
