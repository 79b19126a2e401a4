''' <summary>
''' Import von Kunden/Verträgen, Buchungen oder beliebigen Tabellen aus CSV-, Excel- oder
''' Kontoauszugsdateien: Datei lesen, Spalten den Feldern zuordnen, Rechte wählen, importieren.
''' </summary>
Public Class frmImport
    Inherits frmManagedForm

    ''' <summary>
    ''' Only enBuchungen goes to ImportTransactions; enKundeVertrag and enAllTables both use
    ''' ImportData.
    ''' </summary>
    Public Enum enImportType
        enKundeVertrag
        enBuchungen
        enAllTables
    End Enum

    Private mnType As enImportType
    ''' <summary>
    ''' Data read last; Nothing until a file is read or data is passed in, and cmdImport_Click does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private moData As DataTable
    ''' <summary>
    ''' Mapping table edited in grdColumns: "Spalte" holds the source column name, "Feld" the field
    ''' ID it is imported into, empty meaning not imported.
    ''' </summary>
    Private ReadOnly moColumns As New DataTable

    Public Shared Function GetInstance(oDataBlock As clDataBlock) As frmImport
        Return New frmImport(oDataBlock)
    End Function

    Private Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        InitializeComponent()
        moColumns.Columns.Add("Spalte")
        moColumns.Columns.Add("Feld")
        grdColumns.DataSource = moColumns
        TranslateControl(Me)
    End Sub

    ''' <summary>Öffnet den Import für die gewählte Art; die Datei wählt der Benutzer.</summary>
    Public Sub ShowImport(nType As enImportType, oParent As IWin32Window)
        mnType = nType
        ' A product can only be entered for a customer/contract import.
        txtProduct.Enabled = nType = enImportType.enKundeVertrag
        ShowDialog(oParent)
    End Sub

    ''' <summary>Öffnet den Import mit schon gelesenen Daten (z.B. aus dem Query Analyzer).</summary>
    Public Sub ShowImport(oParent As IWin32Window, oData As DataTable, bAllTables As Boolean)
        ' Passing bAllTables False selects the customer/contract import.
        mnType = If(bAllTables, enImportType.enAllTables, enImportType.enKundeVertrag)
        txtProduct.Enabled = Not bAllTables
        SetData(oData)
        ShowDialog(oParent)
    End Sub

    ''' <summary>
    ''' The preview and the mapping rows are rebuilt in the order of the source columns;
    ''' AutoAssignColumns pre-fills the fields it recognises, all other rows get an empty field.
    ''' Nothing clears both.
    ''' </summary>
    Private Sub SetData(oData As DataTable)
        moData = oData
        grdPreview.DataSource = oData
        moColumns.Rows.Clear()
        If oData Is Nothing Then Return
        Dim dictAssigned = clImport.AutoAssignColumns(DataBlock, oData)
        For Each oCol As DataColumn In oData.Columns
            moColumns.Rows.Add(oCol.ColumnName, If(dictAssigned.ContainsKey(oCol.ColumnName), dictAssigned(oCol.ColumnName), ""))
        Next
        lblStatus.Text = _TF("{0} Datensätze gelesen", oData.Rows.Count)
    End Sub

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        Using oDialog As New OpenFileDialog With {.Filter = "CSV/Excel/Kontoauszug|*.csv;*.txt;*.xlsx;*.xls;*.sta;*.camt;*.xml|Alle Dateien|*.*"}
            ' A cancelled dialog returns before parsing, so the data read before stays.
            If oDialog.ShowDialog(Me) <> DialogResult.OK Then Return
            txtFile.Text = oDialog.FileName
        End Using
        Try
            ' Delimiter and header flag come from the form; decimal point and quote come from the
            ' database properties for CSV output.
            Dim oCsv As New clCSVImport With {.FileName = txtFile.Text, .Delimiter = txtDelimiter.Text, .HasHeader = chkHasHeader.Checked,
                                              .DecimalPoint = Settings.DBProps.CSvOutputDecimalPoint.Value, .Quote = Settings.DBProps.CSvOutputQuote.Value}
            ' A parse error is shown and SetData is not reached, so the previous data stays
            ' loaded.
            oCsv.Parse(DataBlock)
            SetData(oCsv.Recordset)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Function GetColumnAssignment() As Dictionary(Of String, String)
        ' Rows with an empty field are left out; the key is the source column name, which a
        ' DataTable keeps unique.
        Return moColumns.Rows.Cast(Of DataRow)().Where(Function(oRow) IsNotEmpty(oRow("Feld"))).ToDictionary(Function(oRow) CStr(oRow("Spalte")), Function(oRow) CStr(oRow("Feld")))
    End Function

    ''' <summary>Rechte je Tabelle der zugeordneten Felder.</summary>
    Private Function GetRights(dictColumns As Dictionary(Of String, String)) As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        ' One entry per table: field IDs the field map does not know are ignored, and every table
        ' gets the same add/update flags from the check boxes. Example: fields of customers and
        ' contracts give two entries.
        Dim dictRights As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)
        For Each strFieldID In dictColumns.Values.Where(Function(s) DataBlock.FieldMap.ContainsKey(s))
            Dim oTable = DataBlock.FieldMap(strFieldID).Table
            If Not dictRights.ContainsKey(oTable) Then dictRights.Add(oTable, New clImport.clImportRights(chkAllowAdd.Checked, chkAllowUpdate.Checked))
        Next
        Return dictRights
    End Function

    Private Sub cmdImport_Click(sender As Object, e As EventArgs) Handles cmdImport.Click
        If moData Is Nothing Then Return
        Try
            Dim dictColumns = GetColumnAssignment()
            Dim dictRights = GetRights(dictColumns)
            ' Progress runs over the number of read rows.
            Dim oProgress As New clProgressCallback(moData.Rows.Count)
            Dim bSuccess As Boolean
            Using SetHourglass(Me)
                If mnType = enImportType.enBuchungen Then
                    bSuccess = clImport.ImportTransactions(DataBlock, dictRights, moData, dictColumns, oProgress, True, Nothing, chkAutoConnect.Checked)
                Else
                    ' The last flag tells ImportData whether any column is mapped to field
                    ' "20003".
                    bSuccess = clImport.ImportData(DataBlock, dictRights, moData, dictColumns, oProgress, txtProduct.Text, dictColumns.ContainsValue("20003"), New clImport.clImportConfiguration())
                End If
            End Using
            ' The success message only follows a successful import; exceptions are shown instead.
            If bSuccess Then ShowImportMessageSuccess(dictRights, moData)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>Meldet je Tabelle, wie viele Datensätze angelegt und geändert wurden.</summary>
    Public Shared Sub ShowImportMessageSuccess(oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), oData As DataTable)
        ' CountAdd and CountUpdate are read from the rights objects after the import, so the
        ' dictionary given to the import has to be passed here. Example line: "Kunden: 3 neu, 1
        ' geändert".
        Dim strDetails = String.Join(vbCrLf, oRights.Select(Function(kvp) _TF("{0}: {1} neu, {2} geändert", kvp.Key.FriendlyName, kvp.Value.CountAdd, kvp.Value.CountUpdate)))
        mdTools.ShowInfo(_T("Import"), _TF("{0} Datensätze importiert.", If(oData Is Nothing, 0, oData.Rows.Count)), strDetails)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub
End Class
