' Loads an XML column list into a DataTable that is bound to an editable grid, and writes the
' edited rows back as a "MainColumns" element with one "column" child per row.
' LoadColumnConfiguration fills the rows and GetColumnConfiguration reads them back, so the read
' returns only what the last load supplied plus the user's edits. Each committed cell edit raises
' Changed. ProzessColumnConfiguration does not touch the grid and works on the XML alone.
Imports System.Xml.Linq

''' <summary>
''' Page "column configuration" of frmSqlDesignerPanel: name, caption, format, width and visibility
''' of each column of the query, as the designer's column configuration ("MainColumns").
''' </summary>
Public Class ucSqlDesignerColumnConfigurator
    Inherits UserControl

    Public Event Changed(Sender As Object, e As EventArgs)

    Public WithEvents UcDataGridView1 As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
    Private ReadOnly moColumns As New DataTable

    Public Sub New()
        ' Name is read-only, and the grid allows no added or deleted rows, so the user can change
        ' only caption, format, width and visibility of the loaded columns.
        moColumns.Columns.Add("Name", GetType(String)).ReadOnly = True
        moColumns.Columns.Add("FriendlyName", GetType(String))
        moColumns.Columns.Add("Format", GetType(String))
        moColumns.Columns.Add("Width", GetType(Integer))
        moColumns.Columns.Add("Visible", GetType(Boolean))
        UcDataGridView1.DataSource = moColumns
        Controls.Add(UcDataGridView1)
    End Sub

    Public Sub LoadColumnConfiguration(xColumns As XElement)
        ' Clearing first makes a repeated load replace the rows instead of appending them; a
        ' Nothing argument leaves the table empty.
        moColumns.Rows.Clear()
        If xColumns Is Nothing Then Return
        For Each xColumn As XElement In xColumns.Elements()
            ' A column without a Visible attribute is loaded as visible; the attribute goes
            ' through MakeBool only when it is present.
            moColumns.Rows.Add(xColumn.Attribute("Name")?.Value, xColumn.Attribute("FriendlyName")?.Value, xColumn.Attribute("Format")?.Value,
                               MakeInt(xColumn.Attribute("Width")?.Value), If(xColumn.Attribute("Visible") Is Nothing, True, MakeBool(xColumn.Attribute("Visible").Value)))
        Next
    End Sub

    Public Function GetColumnConfiguration() As XElement
        Dim xColumns As New XElement("MainColumns")
        For Each oRow As DataRow In moColumns.Rows
            ' Name, Width and Visible are always written; FriendlyName and Format are written only
            ' as non-empty text, so a cleared caption drops the attribute.
            Dim xColumn As New XElement("column", New XAttribute("Name", oRow("Name")), New XAttribute("Width", oRow("Width")), New XAttribute("Visible", oRow("Visible")))
            If IsNotEmpty(MakeText(oRow("FriendlyName"))) Then xColumn.SetAttributeValue("FriendlyName", oRow("FriendlyName"))
            If IsNotEmpty(MakeText(oRow("Format"))) Then xColumn.SetAttributeValue("Format", oRow("Format"))
            xColumns.Add(xColumn)
        Next
        Return xColumns
    End Function

    ''' <summary>
    ''' Prepares a designer column configuration for the result grid, which knows no Visible
    ''' attribute: a hidden column gets width 0.
    ''' </summary>
    Public Shared Sub ProzessColumnConfiguration(xColumns As XElement)
        If xColumns Is Nothing Then Return
        For Each xColumn As XElement In xColumns.Elements()
            ' Only an explicit false hides a column; a missing Visible leaves it unchanged.
            ' Example: Visible="false" Width="120" becomes Width="0", and the Visible attribute
            ' stays.
            If xColumn.Attribute("Visible") IsNot Nothing AndAlso Not MakeBool(xColumn.Attribute("Visible").Value) Then
                xColumn.SetAttributeValue("Width", 0)
            End If
        Next
    End Sub

    Private Sub UcDataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles UcDataGridView1.CellValueChanged
        ' Raised once per committed cell value, so a listener re-reads the configuration after
        ' each edit.
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub
End Class
