''' <summary>
''' A selected field in the select panel of ucSqlDesigner: its column name, sort, aggregate
''' function and group by, and a button to remove it.
''' </summary>
Public Class ucSqlSelectedField
    Inherits UserControl
    Implements ISqlSelectedField

    ''' <summary>
    ''' The control never removes itself; the listener decides what removal means.
    ''' </summary>
    Public Event RemoveRequested(sender As ISqlSelectedField) Implements ISqlSelectedField.RemoveRequested
    Public Event Changed(sender As ISqlSelectedField) Implements ISqlSelectedField.Changed

    Protected ReadOnly moField As clSqlDesignerSelectedFieldBase
    Protected ReadOnly mbShowSqlName As Boolean
    Protected WithEvents lblName As New Label With {.AutoSize = False, .Width = 160, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    Protected WithEvents txtColumnName As New TextBox With {.Width = 120}
    Protected WithEvents cboSort As New ComboBox With {.Width = 60, .DropDownStyle = ComboBoxStyle.DropDownList}
    Protected WithEvents btnAggregate As New ComboBox With {.Width = 70, .DropDownStyle = ComboBoxStyle.DropDownList}
    Protected WithEvents btnGroupBy As New CheckBox With {.Text = "GROUP BY", .AutoSize = True}
    Protected WithEvents btnSettings As New Button With {.Text = "...", .Width = 28, .Visible = False}
    Protected WithEvents btnRemove As New Button With {.Text = "X", .Width = 28}
    ''' <summary>
    ''' While true, the control handlers ignore changes made by code, so filling the controls from
    ''' the field neither writes back into the field nor raises Changed.
    ''' </summary>
    Private mbLoading As Boolean

    Public Sub New(field As clSqlDesignerSelectedFieldBase, bShowSqlName As Boolean)
        moField = field
        mbShowSqlName = bShowSqlName
        Dim pnlLine As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        pnlLine.Controls.AddRange({lblName, txtColumnName, cboSort, btnAggregate, btnGroupBy, btnSettings, btnRemove})
        Controls.Add(pnlLine)
        Height = 30
        Width = 640
        ' The combo items are the enum names. The preselection below finds an item only if the
        ' field's SQL text equals one of those names; otherwise nothing is selected.
        cboSort.Items.AddRange([Enum].GetNames(GetType(clSqlDesignerSelectedFieldBase.SortStatus)))
        btnAggregate.Items.AddRange([Enum].GetNames(GetType(clSqlDesignerSelectedFieldBase.AggregateFunktion)))
        ' The guard covers the preselection, whose SelectedIndexChanged and CheckedChanged would
        ' otherwise set the same values back and report a change.
        mbLoading = True
        cboSort.SelectedItem = field.GetSelectedSortStatusAsSql()
        btnAggregate.SelectedItem = field.GetSelectedAggregateFunctionAsSql()
        btnGroupBy.Checked = field.IsGroupBy()
        mbLoading = False
        ' This keeps the check box in step when group-by changes on the field from elsewhere. The
        ' CheckedChanged handler then sees equal values and returns, so nothing loops.
        AddHandler field.GroupByStateChangedUI, Sub(s, e) btnGroupBy.Checked = field.IsGroupBy()
        UpdateColumnName()
    End Sub

    Public ReadOnly Property SelectedField As clSqlDesignerSelectedFieldBase Implements ISqlSelectedField.SelectedField
        Get
            Return moField
        End Get
    End Property

    ''' <summary>Shows the column name after a change of the field's configuration.</summary>
    Public Sub UpdateColumnName()
        ' The guard keeps the TextChanged handler from writing the field's own name back as a
        ' customization.
        mbLoading = True
        txtColumnName.Text = moField.GetCustomizedColumnName()
        mbLoading = False
        UpdateDisplayedName()
    End Sub

    Public Overridable Sub UpdateDisplayedName()
        Dim oField As clSqlDesignerSelectedField = TryCast(moField, clSqlDesignerSelectedField)
        ' For a clSqlDesignerSelectedField, the label shows the inner field's RealFieldName or
        ' FriendlyName, depending on mbShowSqlName. Any other field shows GetColumnName.
        lblName.Text = If(oField IsNot Nothing, If(mbShowSqlName, oField.moField.RealFieldName, oField.moField.FriendlyName), moField.GetColumnName())
    End Sub

    Protected Sub OnChanged()
        RaiseEvent Changed(Me)
    End Sub

    ''' <summary>
    ''' This is an empty hook, and the settings button is hidden by default. A subclass overrides it
    ''' and shows the button.
    ''' </summary>
    Protected Overridable Sub OnButtonSettingsClicked()
    End Sub

    Private Sub txtColumnName_TextChanged(sender As Object, e As EventArgs) Handles txtColumnName.TextChanged
        If mbLoading Then Return
        moField.SetCustomizedColumnName(txtColumnName.Text)
        OnChanged()
    End Sub

    Private Sub cboSort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSort.SelectedIndexChanged
        If mbLoading Then Return
        moField.SetSortStatus(moField.GetSortStatusAsEnum(CStr(cboSort.SelectedItem)))
        ' Choosing a direction other than NONE on a field with priority 0 gives it the next free
        ' priority. An existing priority is kept, and switching back to NONE leaves the priority
        ' as it is.
        If moField.GetSortStatus() <> clSqlDesignerSelectedFieldBase.SortStatus.NONE AndAlso moField.GetSortPriority() = 0 Then moField.SetNextFreeSortPriority()
        OnChanged()
    End Sub

    Private Sub btnAggregate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles btnAggregate.SelectedIndexChanged
        If mbLoading Then Return
        moField.SetAggregateFunction(moField.GetAggregateFunctionAsEnum(CStr(btnAggregate.SelectedItem)))
        ' The label is refreshed after the aggregate is set, because it is built from the field.
        UpdateDisplayedName()
        OnChanged()
    End Sub

    Private Sub btnGroupBy_CheckedChanged(sender As Object, e As EventArgs) Handles btnGroupBy.CheckedChanged
        ' Returning on equal values stops a check set by the GroupByStateChangedUI handler from
        ' being written back or reported as a user change.
        If mbLoading OrElse btnGroupBy.Checked = moField.IsGroupBy() Then Return
        moField.SetGroupByStatus(btnGroupBy.Checked)
        OnChanged()
    End Sub

    Private Sub btnSettings_Click(sender As Object, e As EventArgs) Handles btnSettings.Click
        OnButtonSettingsClicked()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        RaiseEvent RemoveRequested(Me)
    End Sub
End Class
