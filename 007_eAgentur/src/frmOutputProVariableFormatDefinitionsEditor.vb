' Edits the list of variable format definitions stored as XML in a database setting. On load the
' XML is parsed into a definitions object, and its items are copied into a binding list that the
' grid shows. Selecting a row shows that item's fields in four text boxes, and typing in them
' writes the changes back to the selected item. Add and delete change both the binding list and
' the definitions object so the two stay in step. Save and the OK button both write the
' definitions object back into the setting as XML.
Public Partial Class frmOutputProVariableFormatDefinitionsEditor
    Inherits frmManagedForm

    Private mcolVariableFormatDefinitionItems As New clBindingListView(Of clOutputProService.clVariableFormatDefinition)
    Private moVariableFormatDefinitions As clOutputProService.clVariableFormatDefinitions
    Private moCurrentItem As clOutputProService.clVariableFormatDefinition

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        SetTitle(_T(""))

        Me.Icon = IconStore.GetImageAsIcon("change", 16)

        ' LoadConfig must run before the AddRange below, because moVariableFormatDefinitions is
        ' only assigned there.
        LoadConfig()

        ' The grid is bound to a separate binding list filled from the definitions collection, so
        ' every later add or remove has to be applied to both.
        mcolVariableFormatDefinitionItems.AddRange(moVariableFormatDefinitions.VariableFormatDefinition)
        dgvDefinitions.DataSource = mcolVariableFormatDefinitionItems
        dgvDefinitions.AutoFitColumns()
    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        Settings.DBProps.OutputProVariableFormatDefinitions.StringValue = moVariableFormatDefinitions.GetXML()
    End Sub

    Private Sub dgvDefinitions_SelectionChanged(sender As Object, e As EventArgs) Handles dgvDefinitions.SelectionChanged
        If (dgvDefinitions.SelectedRow IsNot Nothing) Then
            ' DataBoundItem is the same object that the definitions collection holds, so edits
            ' made through the text boxes change what GetXML later writes.
            moCurrentItem = CType(dgvDefinitions.SelectedRow.DataBoundItem, clOutputProService.clVariableFormatDefinition)
            DisplayElement(moCurrentItem)
        Else
            ClearElement()
        End If
    End Sub

    Private Sub btnAddDefinition_Click() Handles btnAddDefinition.Click

        moCurrentItem = New clOutputProService.clVariableFormatDefinition()
        mcolVariableFormatDefinitionItems.Add(moCurrentItem)
        moVariableFormatDefinitions.VariableFormatDefinition.Add(moCurrentItem)

        ' Finds the new item's row by reference and selects it. This raises SelectionChanged,
        ' which shows the item's empty fields.
        For Each oRow As DataGridViewRow In dgvDefinitions.Rows
            If (oRow.DataBoundItem Is moCurrentItem) Then
                dgvDefinitions.SelectedRow = oRow
                Exit Sub
            End If
        Next
    End Sub

    Private Sub btnDeleteDefinition_Click() Handles btnDeleteDefinition.Click
        If (dgvDefinitions.SelectedRow IsNot Nothing) Then
            ' moCurrentItem is the item behind the selected row, because SelectionChanged sets it
            ' whenever a row is selected.
            mcolVariableFormatDefinitionItems.Remove(moCurrentItem)
            moVariableFormatDefinitions.VariableFormatDefinition.Remove(moCurrentItem)
            If dgvDefinitions.RowCount > 0 Then
                dgvDefinitions.SelectFirstRow(False)
            Else
                ClearElement()
                dgvDefinitions.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set while DisplayElement or ClearElement fills the text boxes, so the TextChanged handlers
    ''' do not write those values back. Without it, clearing the boxes would blank the current
    ''' item's fields.
    ''' </summary>
    Private bOnFill As Boolean = False

    Public Sub txtKey_TextChanged() Handles txtKey.TextChanged
        If moCurrentItem IsNot Nothing AndAlso Not bOnFill Then
            moCurrentItem.Key = txtKey.Text
        End If
    End Sub

    Public Sub txtDescription_TextChanged() Handles txtDescription.TextChanged
        If moCurrentItem IsNot Nothing AndAlso Not bOnFill Then
            moCurrentItem.Description = txtDescription.Text
        End If
    End Sub

    Public Sub txtFormat_TextChanged() Handles txtFormat.TextChanged
        If moCurrentItem IsNot Nothing AndAlso Not bOnFill Then
            moCurrentItem.Format = txtFormat.Text
        End If
    End Sub

    Public Sub txtSufix_TextChanged() Handles txtSufix.TextChanged
        If moCurrentItem IsNot Nothing AndAlso Not bOnFill Then
            moCurrentItem.Suffix = txtSufix.Text
        End If
    End Sub

    Public Sub btnOk_Click() Handles btnOk.Click
        Settings.DBProps.OutputProVariableFormatDefinitions.StringValue = moVariableFormatDefinitions.GetXML()
    End Sub

    Private Sub LoadConfig()
        ' Replaces any earlier definitions object with one parsed from the setting's Value.
        moVariableFormatDefinitions = clOutputProService.clVariableFormatDefinitions.FromXML(Settings.DBProps.OutputProVariableFormatDefinitions.Value)

    End Sub

    Private Sub ClearElement()

        Me.InvokeIfRequired(
            Sub()
                bOnFill = True

                txtKey.Text = String.Empty
                txtDescription.Text = String.Empty
                txtFormat.Text = String.Empty
                txtSufix.Text = String.Empty

                bOnFill = False
            End Sub)

    End Sub

    Private Sub DisplayElement(oItem As clOutputProService.clVariableFormatDefinition)
        ' Uses the same guard as ClearElement, so showing an item does not mark its fields as
        ' edited.
        bOnFill = True

        txtKey.Text = oItem.Key
        txtDescription.Text = oItem.Description
        txtFormat.Text = oItem.Format
        txtSufix.Text = oItem.Suffix

        bOnFill = False
    End Sub

End Class
