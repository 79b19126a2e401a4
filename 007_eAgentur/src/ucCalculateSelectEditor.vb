''' <summary>
''' Editor of the formula of a calculated field (frmCalculateSelectEditor): the SQL expression, and
''' the fields of the query that a double click inserts into it.
''' </summary>
Public Class ucCalculateSelectEditor
    Inherits UserControl

    ''' <summary>Asks the designer for the selected fields; it answers with SetSelectedFields.</summary>
    Public Event RequestAllSelectedTables(sender As ucCalculateSelectEditor)

    Private WithEvents txtFormula As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private WithEvents lstArguments As New ListBox With {.Dock = DockStyle.Bottom, .Height = 110}

    Public Sub New(strFormel As String)
        Controls.Add(txtFormula)
        Controls.Add(lstArguments)
        txtFormula.Text = strFormel
    End Sub

    Public Sub FillArguments()
        lstArguments.Items.Clear()
        RaiseEvent RequestAllSelectedTables(Me)
    End Sub

    ''' <summary>Offers the SQL names of the selected table fields as arguments.</summary>
    Public Sub SetSelectedFields(colFields As IEnumerable(Of clSqlDesignerSelectedFieldBase))
        lstArguments.Items.Clear()
        For Each oField In colFields.OfType(Of clSqlDesignerSelectedField)()
            lstArguments.Items.Add(oField.GetSqlName(True))
        Next
    End Sub

    Public Function GetFormula() As String
        Return txtFormula.Text
    End Function

    Private Sub lstArguments_DoubleClick(sender As Object, e As EventArgs) Handles lstArguments.DoubleClick
        If lstArguments.SelectedItem Is Nothing Then Return
        txtFormula.SelectedText = CStr(lstArguments.SelectedItem)
        txtFormula.Focus()
    End Sub
End Class
