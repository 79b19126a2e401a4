''' <summary>
''' A condition in the where panel of ucSqlDesigner: field, comparison and values (values split by
''' ";"), or the SQL of a custom condition; NOT, AND/OR to the next condition, bracket level.
''' </summary>
Public Class ucWhereStrip
    Inherits UserControl
    Implements ISqlCondition

    ''' <summary>
    ''' RemoveRequested comes only from the X button, and the strip does not take itself out of its
    ''' panel. Changed goes through OnChanged and is held back while the constructor fills the
    ''' controls.
    ''' </summary>
    Public Event RemoveRequested(sender As ISqlCondition) Implements ISqlCondition.RemoveRequested
    Public Event Changed(sender As ISqlCondition) Implements ISqlCondition.Changed

    ''' <summary>
    ''' A name's index here is its entry's index in cboCondition. The constructor adds items in this
    ''' order, and the selection handler maps an index back through this array, so index 3 stands
    ''' for BETWEEN. Inserting a name shifts every later mapping.
    ''' </summary>
    Private Shared ReadOnly garrConditionNames As String() = {"NONE", "EQUALS", "ONE_OF", "BETWEEN", "GREATER_THAN", "GREATER_EQUALS", "LESS_THAN", "LESS_EQUALS", "BEGINNS_WITH", "ENDS_WITH", "CONTAINS", "ONLY_EMPTY", "EMPTY", "IS_NULL", "IN_RADIUS_OF", "IN_STATE"}

    Private ReadOnly moCondition As clSqlDesignerSelectedConditionBase
    ''' <summary>
    ''' Nothing for a custom SQL condition; the constructor and the value handler branch on it.
    ''' </summary>
    Private ReadOnly moFieldCondition As clSqlDesignerSelectedCondition
    Private WithEvents btnBrackets As New Button With {.Width = 40}
    Private WithEvents chkNot As New CheckBox With {.Text = "NOT", .AutoSize = True}
    Private WithEvents lblField As New Label With {.AutoSize = False, .Width = 160, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    Private WithEvents cboCondition As New ComboBox With {.Width = 110, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents txtValues As New TextBox With {.Width = 200}
    Private WithEvents cboCombination As New ComboBox With {.Width = 60, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents btnRemove As New Button With {.Text = "X", .Width = 28}
    Private ReadOnly pnlLine As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
    ''' <summary>
    ''' True until the end of the constructor, so setting the initial values neither writes them
    ''' back into the condition nor raises Changed.
    ''' </summary>
    Private mbLoading As Boolean = True

    Public Sub New(DataBlock As clDataBlock, condition As clSqlDesignerSelectedConditionBase, bShowSqlName As Boolean)
        moCondition = condition
        moFieldCondition = TryCast(condition, clSqlDesignerSelectedCondition)
        pnlLine.Controls.AddRange({btnBrackets, chkNot, lblField, cboCondition, txtValues, cboCombination, btnRemove})
        Controls.Add(pnlLine)
        Height = 30
        Width = 720
        cboCombination.Items.AddRange([Enum].GetNames(GetType(clSqlDesignerSelectedConditionBase.CombinationOperator)))
        ' The box holds the enum names, so a selection only shows when the condition's SQL text
        ' equals one of them.
        cboCombination.SelectedItem = condition.GetCombinationStatusAsSql()
        chkNot.Checked = condition.GetNegationState()
        If moFieldCondition IsNot Nothing Then
            Dim oField As mdFieldmap.FieldMap.Entry = moFieldCondition.GetField()
            lblField.Text = If(bShowSqlName, oField.RealFieldName, oField.FriendlyName)
            For Each strName As String In garrConditionNames
                cboCondition.Items.Add(clSqlDesignerSelectedCondition.FieldCondition.GetConditionStatusFromString(strName).GetAsFriendlyName())
            Next
            ' A comparison whose name is not in the array falls back to index 0, NONE.
            cboCondition.SelectedIndex = Math.Max(0, Array.IndexOf(garrConditionNames, moFieldCondition.GetCondition().GetName()))
            ' Values appear in their stored order: with "B" at order 1 and "A" at order 2, the box
            ' reads "B;A".
            txtValues.Text = String.Join(";", moFieldCondition.GetConditionValues().OrderBy(Function(v) v.GetOrder()).Select(Function(v) v.GetValue()))
        Else
            lblField.Text = _T("Erweiterte Bedingung", Nothing)
            cboCondition.Visible = False
            txtValues.Width = 310
            txtValues.Text = DirectCast(condition, clSqlDesignerSelectedCustomCondition).GetCustomSql()
        End If
        UpdateBtnBrackets()
        UpdateInset()
        mbLoading = False
    End Sub

    Public ReadOnly Property Condition As clSqlDesignerSelectedConditionBase Implements ISqlCondition.Condition
        Get
            Return moCondition
        End Get
    End Property

    Public Sub UpdateBtnBrackets()
        ' Level 0 shows "( )"; a higher level shows one opening bracket per level, so level 2
        ' reads "((".
        btnBrackets.Text = If(moCondition.GetBracketLevel() = 0, "( )", New String("("c, moCondition.GetBracketLevel()))
    End Sub

    Public Sub UpdateInset()
        ' Indents the row 16 pixels per bracket level; level 3 gives 48.
        pnlLine.Padding = New Padding(moCondition.GetBracketLevel() * 16, 0, 0, 0)
    End Sub

    Private Sub OnChanged()
        If Not mbLoading Then RaiseEvent Changed(Me)
    End Sub

    Private Sub btnBrackets_Click(sender As Object, e As EventArgs) Handles btnBrackets.Click
        ' Each click raises the level by one; this control offers no way to lower it.
        moCondition.SetBracketLevel(moCondition.GetBracketLevel() + 1)
        UpdateBtnBrackets()
        UpdateInset()
        OnChanged()
    End Sub

    Private Sub chkNot_CheckedChanged(sender As Object, e As EventArgs) Handles chkNot.CheckedChanged
        moCondition.SetNegationState(chkNot.Checked)
        OnChanged()
    End Sub

    Private Sub cboCondition_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCondition.SelectedIndexChanged
        ' For field conditions only: a custom condition's combo stays empty and hidden, so this
        ' handler does not fire for it.
        If mbLoading OrElse cboCondition.SelectedIndex < 0 Then Return
        moFieldCondition.SetCondition(clSqlDesignerSelectedCondition.FieldCondition.GetConditionStatusFromString(garrConditionNames(cboCondition.SelectedIndex)))
        OnChanged()
    End Sub

    Private Sub txtValues_TextChanged(sender As Object, e As EventArgs) Handles txtValues.TextChanged
        If mbLoading Then Return
        If moFieldCondition IsNot Nothing Then
            ' Each edit rebuilds all values from the text. For example, "1; 5" gives "1" and "5",
            ' trimmed, in that order, all as STRING. An empty box still yields one empty value,
            ' since splitting an empty string gives one element.
            moFieldCondition.ClearValues()
            For Each strValue As String In txtValues.Text.Split(";"c)
                moFieldCondition.AddValue(strValue.Trim(), clSqlDesignerSelectedConditionBase.ValueType.STRING)
            Next
        Else
            DirectCast(moCondition, clSqlDesignerSelectedCustomCondition).SetCustomSql(txtValues.Text)
        End If
        OnChanged()
    End Sub

    Private Sub cboCombination_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCombination.SelectedIndexChanged
        If mbLoading Then Return
        ' Parses the selected enum name back into the operator.
        moCondition.SetCombinationOperator(CType([Enum].Parse(GetType(clSqlDesignerSelectedConditionBase.CombinationOperator), CStr(cboCombination.SelectedItem)), clSqlDesignerSelectedConditionBase.CombinationOperator))
        OnChanged()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        RaiseEvent RemoveRequested(Me)
    End Sub
End Class
