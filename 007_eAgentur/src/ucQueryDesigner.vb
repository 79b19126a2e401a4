''' <summary>
''' Condition step of the classic query designer (frmQueryDesigner): the WHERE part of the query,
''' edited as SQL with field IDs; a double click on a field of the list inserts its ID. It is a
''' part of the query's WHERE filter.
''' </summary>
Public Class ucQueryDesigner
    Inherits UserControl
    Implements ISQL

    ''' <summary>The tables offered in the designer, with their fields.</summary>
    Public ReadOnly PossibleTablesForTree As New Dictionary(Of mdFieldmap.TableMap.Entry, List(Of mdFieldmap.FieldMap.Entry))
    Public ReadOnly PossibleFields As New List(Of mdFieldmap.FieldMap.Entry)

    Private WithEvents txtWhere As New ucCodeMax With {.Dock = DockStyle.Fill, .Language = "SQL"}
    Private WithEvents lstFields As New ListBox With {.Dock = DockStyle.Left, .Width = 260}

    Public Sub New()
        Controls.Add(txtWhere)
        Controls.Add(lstFields)
    End Sub

    ''' <summary>Offers every table that is not hidden in the report designer, with its fields.</summary>
    Public Sub Init()
        PossibleTablesForTree.Clear()
        PossibleFields.Clear()
        lstFields.Items.Clear()
        For Each oTable In mdGlobals.TableMap.Values.Where(Function(t) Not t.IsHiddenInReportDesigner).OrderBy(Function(t) t.FriendlyName)
            PossibleTablesForTree.Add(oTable, oTable.Fields.ToList())
            PossibleFields.AddRange(oTable.Fields)
            For Each oField In oTable.Fields
                lstFields.Items.Add(New KeyValuePair(Of String, String)(oField.FieldID, oTable.FriendlyName & ": " & oField.FriendlyName))
            Next
        Next
        lstFields.DisplayMember = "Value"
    End Sub

    Public Sub SetSQL(oDataBlock As clDataBlock, strWhere As String)
        txtWhere.Text = MakeText(strWhere)
    End Sub

    Public Function GetSQL() As String Implements ISQL.GetSQL
        If String.IsNullOrWhiteSpace(txtWhere.Text) Then Return ""
        Return "(" & txtWhere.Text & ")"
    End Function

    Private Sub lstFields_DoubleClick(sender As Object, e As EventArgs) Handles lstFields.DoubleClick
        If lstFields.SelectedItem Is Nothing Then Return
        txtWhere.ReplaceSelectionBlock(DirectCast(lstFields.SelectedItem, KeyValuePair(Of String, String)).Key)
    End Sub
End Class
