''' <summary>
''' A dialog that creates a new process row, in one of three ways chosen by the selected tab: an
''' empty row, a copy of an existing process, or an import of a downloaded template. ShowInputBox
''' fills the controls from the data block's current A0 row, preselects that row in the copy combo
''' and makes the name unique before showing the dialog modally. The caller then calls AddProcess to
''' save the process. Downloading fills colProcessTemplates, which the grid is bound to, and
''' clicking a grid row stores that template's rows in moDownloadedRows, which AddProcess imports on
''' the download tab. Name uniqueness is enforced by querying the A0 table for the proposed name and
''' appending two-digit suffixes until no row matches.
''' </summary>
Public Class frmNewProcess
    Inherits frmManagedForm

    ''' <summary>
    ''' Row type for the template grid. The ColumnStyle attributes set the header, width and
    ''' freezing of the visible columns, while NoColumn keeps File and TemplateRows out of the grid
    ''' but still carried with each row, so a click can retrieve the rows to import.
    ''' </summary>
    Friend Class clProcessTemplates
        <mdColumnStyle.ColumnStyle("", "", 30, "", Frozen:=True)>
        Public Property Icon As Image
        <mdColumnStyle.ColumnStyle("Name", "", 150, "", Frozen:=True)>
        Public Property Name As String
        <mdColumnStyle.ColumnStyle("Beschreibung", "", 250, "")>
        Public Property Description As String
        <mdColumnStyle.NoColumn>
        Public Property File As String
        <mdColumnStyle.NoColumn>
        Public Property TemplateRows As IEnumerable(Of clRowData)

        Friend Sub New(oIcon As Image, strName As String, strDescription As String, strFile As String, colTemplateRows As IEnumerable(Of clRowData))
            Me.Icon = oIcon
            Me.Name = strName
            Me.Description = strDescription
            Me.File = strFile
            Me.TemplateRows = colTemplateRows
        End Sub

    End Class

    ''' <summary>
    ''' Bound to gridProcesss in OnLoad and filled only through AddProcessRow.
    ''' </summary>
    Private colProcessTemplates As New clBindingListView(Of clProcessTemplates)

    ''' <summary>
    ''' Relative path appended to the update server base address in cmdDownloadList_Click.
    ''' </summary>
    Private mstrBaseProcesssURL As String = "tA0/index.zip"
    ''' <summary>
    ''' Rows of the template last clicked in the grid; AddProcess imports these on the download tab,
    ''' so they stay Nothing until a row has been clicked.
    ''' </summary>
    Private moDownloadedRows As IEnumerable(Of clRowData) = Nothing
    ''' <summary>
    ''' The A0 row within moDownloadedRows, used to propose the template's name.
    ''' </summary>
    Private moDownloadedRow As clRowData = Nothing

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)
        InitializeComponent()
        Me.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.gridProcesss.SearchTextBoxControl = Me.ucGridSearchTextbox
        Me.gridProcesss.DataSource = colProcessTemplates
        mdLocalizer.TranslateControl(Me)
        Me.SetTitle(_T("Neuen Prozess erstellen", Nothing))
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
        Dim grfx As Graphics = e.Graphics
        Dim oPen As New Pen(Color.LightGray)
        ' Draws a one-pixel light gray line along the panel's bottom edge; Height - 1 keeps it
        ' inside the client area.
        grfx.DrawLine(oPen, 0, Me.Panel1.Height - 1, Me.Panel1.Width, Me.Panel1.Height - 1)
    End Sub


    Public Function ShowInputBox() As System.Windows.Forms.DialogResult

        ' Fills all controls from the current A0 row, then selects that same row in the copy combo
        ' so the copy tab starts with the current process.
        Me.DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, Me.DataBlock.GetRow("A0", False))

        Me.cboProcesss.SelectedKey = Me.DataBlock.GetUniqueID("A0")

        ' Runs before the dialog opens, so the name box never opens empty or holding a name that
        ' already exists.
        Me.ValidateName()

        Return Me.ShowDialogWithPos(CType(Nothing, Form))

    End Function

    ''' <summary>
    ''' Saves the new process according to the selected tab and returns its row. Each branch writes
    ''' the trimmed name text into A0800. An unknown tab, or any exception (which is shown to the
    ''' user), yields Nothing.
    ''' </summary>
    Public Function AddProcess() As clRowIdentifier

        Try

            If Me.tcOptions.SelectedTab Is Me.tpEmptyProcess Then
                'A0 mit dem Namen in der Datenbank erstellen
                Dim oRowId As clRowIdentifier = New clRowIdentifier(Me.DataBlock.GetDataEngine.CounterValue(Me.DataBlock, Me.DataBlock.FieldMap("A0000")), xtbl.PZ.Table.DefaultOwner(), xtbl.PZ.Table)
                Dim oRow As New clRowData(oRowId)
                oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                oRow.SetFieldData(Me.DataBlock.FieldMap("A0800"), Me.txtName.Text.Trim)
                clDataEngine.AddNewData(Me.DataBlock, oRow, Nothing, Nothing)

                Return oRow

            ElseIf Me.tcOptions.SelectedTab Is Me.tpCopy Then

                ' A copy is made by exporting the selected process to an XML package and importing
                ' it again, so the import creates new rows; the name is then overwritten and saved
                ' with UpdateData because the row already exists after the import.
                Dim strPackage As String = clProcess.ExportProcess(Me.DataBlock, Me.cboProcesss.SelectedRow)
                Dim oRow As clRowData = clProcess.ImportProcess(Me.DataBlock, clRowData.RowListFromValidXML(strPackage, True))
                oRow.SetFieldData(Me.DataBlock.FieldMap("A0800"), Me.txtName.Text.Trim)
                clDataEngine.UpdateData(Me.DataBlock, oRow, Nothing, Nothing)

                Return oRow

            ElseIf Me.tcOptions.SelectedTab Is Me.tpDownload Then
                ' moDownloadedRows is set by gridProcesss_CellClick.
                Dim oRow As clRowData = clProcess.ImportProcess(Me.DataBlock, Me.moDownloadedRows)
                oRow.SetFieldData(Me.DataBlock.FieldMap("A0800"), Me.txtName.Text.Trim)
                clDataEngine.UpdateData(Me.DataBlock, oRow, Nothing, Nothing)

                Return oRow

            Else
                Return Nothing

            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
            Return Nothing
        End Try

    End Function

    Private Sub txtName_LostFocus(sender As Object, e As System.EventArgs) Handles txtName.LostFocus


        Me.ValidateName()


    End Sub

    ''' <summary>
    ''' Replaces an empty name with the translated default and, if that name already exists in A0,
    ''' with the first free variant from FindName.
    ''' </summary>
    Private Sub ValidateName()

        If String.IsNullOrEmpty(Me.txtName.Text) Then
            Me.txtName.Text = _T("Neuer Prozess", Nothing)
        End If

        If Me.CheckUniqueName(Me.txtName.Text) = False Then
            Me.txtName.Text = FindName(Me.txtName.Text)
        End If


    End Sub

    ''' <summary>
    ''' Queries A0 for rows whose A0800 equals the exact name; True means no row matched.
    ''' </summary>
    Private Function CheckUniqueName(strName As String) As Boolean

        Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
        oQuery.From.Table = Me.DataBlock.TableMap("A0")
        oQuery.Fields.Add(Me.DataBlock.FieldMap("A0800"))

        oQuery.Where.AddSimplePart(New clRowData.clFieldData(Me.DataBlock.FieldMap("A0800"), strName))

        Dim oRows As clDataEngine.clGetListData = Me.DataBlock.GetDataEngine.GetListNew(oQuery, -1, 0)

        Return oRows.Rows.Count = 0

    End Function

    Private Function FindName(strName As String) As String

        ' Tries suffixes 01 through 99 in order, e.g. "Neuer Prozess" becomes "Neuer Prozess 01",
        ' or "Neuer Prozess 02" if 01 is taken; each attempt is one database query.
        For i = 1 To 99
            Dim strNewName As String = strName & " " & i.ToString("00")
            If Me.CheckUniqueName(strNewName) Then
                Return strNewName

            End If
        Next
        Return Nothing

    End Function

    Private Sub cmdDownloadList_Click(sender As Object, e As System.EventArgs) Handles cmdDownloadList.Click

        Me.gridProcesss.Rows.Clear()

        Me.cmdDownloadList.Enabled = False
        ' Downloads the archive synchronously, reads index.xml from it and adds one template for
        ' each process element, using the element's file attribute to find the matching entry in
        ' the same archive.
        Dim arrZip As Byte() = mdEService.CreateWebClient().DownloadData("https://updates.vendor.example/update/" & Me.mstrBaseProcesssURL)
        Dim colContents As Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(New IO.MemoryStream(arrZip), Nothing)

        Dim oDoc As New Xml.XmlDocument
        oDoc.Load(New IO.MemoryStream(colContents.Item("index.xml")))

        For Each oNode As Xml.XmlElement In oDoc.DocumentElement.ChildNodes

            Select Case oNode.Name

                Case "process"
                    Me.AddProcessRow(colContents.Item(oNode.Attributes("file").Value), oNode.Attributes("file").Value)

            End Select

        Next

        ' When the license check passes, a built-in template found by its description among the
        ' default entries is added, and the grid is sorted by the name column (index 1).
        If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) Then
            Dim oPrFolder As clDefaultEntries.clDefaultElement = clDefaultEntries.LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb, False).ToList().Find(Function(oElem) oElem.Description = "Vorgangsbearbeitung (Prozess)")

            Me.AddProcessRow(oPrFolder.Rows, "Vorgangsbearbeitung.xml")

            Me.gridProcesss.Sort(Me.gridProcesss.Columns(1), System.ComponentModel.ListSortDirection.Ascending)

        End If

        If Me.gridProcesss.Rows.Count > 0 Then

            Me.gridProcesss.AutoFitColumns()

            ' Simulates a click on the first row, so a template is selected and its name proposed
            ' without any user action.
            gridProcesss_CellClick(Me.gridProcesss, New DataGridViewCellEventArgs(1, 0))

        End If


    End Sub

    Public Sub AddProcessRow(oRows As IEnumerable(Of clRowData), strFile As String)

        Dim oRow As clRowData = Nothing
        ' The first A0 row of the template supplies its name and description.
        For Each oCurrentRow As clRowData In oRows
            If oCurrentRow.Table.TableID = "A0" Then
                oRow = oCurrentRow
                Exit For
            End If
        Next

        Dim oIcon As Image = Nothing
        oIcon = mdGlobals.IconStore.GetImageSmall("process")

        Dim strName As String = oRow.FieldData(Me.DataBlock.FieldMap("A0800"), Nothing).ValueStringNullable
        Dim strDescription As String = oRow.FieldData(Me.DataBlock.FieldMap("A0801"), Nothing).ValueStringNullable
        If Not strFile.Contains("|") Then
            'Die Dokumente mit einem Pipe-Zeichen im Zip-Namen sind nur Zertifikate und können nicht importiert werden.
            Me.colProcessTemplates.Add(New clProcessTemplates(oIcon, strName, strDescription, strFile, oRows))
        End If

    End Sub
    ''' <summary>
    ''' Overload for raw archive entries that decodes the bytes as UTF-8 XML into rows.
    ''' </summary>
    Public Sub AddProcessRow(data As Byte(), strFile As String)

        Me.AddProcessRow(clRowData.RowListFromValidXML(System.Text.Encoding.UTF8.GetString(data), True), strFile)

    End Sub

    Private Sub gridProcesss_CellClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles gridProcesss.CellClick

        ' Ignores header clicks, which report row index -1.
        If e.RowIndex >= 0 AndAlso e.RowIndex < Me.gridProcesss.Rows.Count Then

            Dim oRow As DataGridViewRow = gridProcesss.Rows(e.RowIndex)
            Me.moDownloadedRows = CType(oRow.DataBoundItem, clProcessTemplates).TemplateRows

            For Each oDataRow As clRowData In Me.moDownloadedRows
                If oDataRow.Table.TableID = "A0" Then
                    Me.moDownloadedRow = oDataRow
                    Exit For
                End If

            Next

            ' Proposes the template's own name; ValidateName then makes it unique against the
            ' existing processes.
            Me.txtName.Text = Me.moDownloadedRow.FieldData(Me.DataBlock.FieldMap("A0800"), Nothing).ValueStringNullable

            Me.ValidateName()
        End If

    End Sub
End Class
