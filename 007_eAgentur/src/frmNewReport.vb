Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Dialog "neuen Bericht erstellen": ein leerer Bericht des gewählten Typs oder eine Vorlage vom
''' Update-Server, in einer bestehenden oder neuen Berichtskategorie (Tabelle 97).
''' </summary>
Public Class frmNewReport
    Inherits eAgentur.frmManagedForm

    ''' <summary>Die Berichtsvorlagen auf dem Update-Server: ein Zip mit index.xml und den Berichts-XMLs.</summary>
    Private Const mstrBaseReportsURL As String = "t90/index.zip"

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        Initialized = True
        PictureBox1.Image = IconStore.GetImage(xtbl.RE.Table.Icon, 48, clIconStore.enIconState.NormalIcon)
        ' The checked radio button of each group carries the value that AddReport stores.
        radioActiveReport.Tag = mdReport.enReportType.enRT_ActiveReports
        radioWord.Tag = mdReport.enReportType.enRT_Word
        radioQuery.Tag = mdReport.enReportType.enRT_Query
        radioPDF.Tag = mdReport.enReportType.enRT_PDFMerge
        radioHTML.Tag = mdReport.enReportType.enRT_HTMLMerge
        radioMetareport.Tag = mdReport.enReportType.enRT_MetaReport
        radioSimpleRtfOrDocx.Tag = mdReport.enReportType.enRT_SimpleRtfOrDocx
        radioCustomer.Tag = mdReport.enReportCategory.enRC_Customer
        radioContract.Tag = mdReport.enReportCategory.enRC_Contract
        radioCarer.Tag = mdReport.enReportCategory.enRC_Carer
        radioProspect.Tag = mdReport.enReportCategory.enRC_Prospect
        radioOther.Tag = mdReport.enReportCategory.enRC_None
    End Sub

    ''' <summary>
    ''' Shows the dialog with the categories of table 97; the category selected in the explorer is
    ''' preset.
    ''' </summary>
    Public Function ShowInputBox() As DialogResult
        cboCategory.Items.AddRange(GetCategories(DataBlock).ToArray())
        If Not DataBlock("97000").Empty Then cboCategory.SelectedItem = DataBlock("97000").ValueString
        UpdateOkEnabledState()
        Return ShowDialogWithPos()
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        gridReports.SearchTextBoxControl = ucGridSearchTextbox
        TranslateControl(Me)
        SetTitle(_T("neuen Bericht erstellen", Nothing))
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub

    Private Shared Function GetCategories(oDataBlock As clDataBlock) As List(Of String)
        Dim sqlCategories As New clSQLQueryNew(xtbl.RG.Table)
        sqlCategories.Fields.Add(oDataBlock.FieldMap.Item("97000"))
        Return (From rdCategory In sqlCategories.GetRowDataList(oDataBlock) Select rdCategory.Key Order By Key).ToList()
    End Function

    ''' <summary>
    ''' Saves the new report: a blank one of the checked type and category, or the selected template;
    ''' a new category is created first. Returns Nothing when nothing could be saved.
    ''' </summary>
    Public Function AddReport() As clRowIdentifier
        Try
            Dim strCategory As String = If(chkNewCategory.Checked, txtNewCategory.Text.Trim(), MakeText(cboCategory.SelectedItem))
            If chkNewCategory.Checked AndAlso Not GetCategories(DataBlock).Contains(strCategory) Then
                Dim oCategory As New clRowData(New clRowIdentifier(strCategory, xtbl.RG.Table.DefaultOwner(), xtbl.RG.Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
                oCategory.Save(DataBlock, Nothing, Nothing)
            End If

            Dim oReport As clRowData
            If tcOptions.SelectedTab Is tpDownload Then
                If gridReports.SelectedRows.Count = 0 Then Return Nothing
                oReport = CType(gridReports.SelectedRows(0).Tag, clRowData)
            Else
                oReport = New clRowData(xtbl.RE.Table)
                oReport.SetFieldData("90801", CheckedValue(groupType), False)
                oReport.SetFieldData("90005", CheckedValue(groupQuery), False)
            End If
            ' Set last, so the entered name and category replace those of a template.
            oReport.SetFieldData("90001", txtName.Text.Trim(), False)
            oReport.SetFieldData("90697", strCategory, False)
            ImportForeignReport(DataBlock, oReport)
            Return oReport.Identifier
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

    Private Shared Function CheckedValue(oGroup As Control) As Integer
        Return CInt(oGroup.Controls.OfType(Of RadioButton)().First(Function(rb) rb.Checked).Tag)
    End Function

    ''' <summary>
    ''' Saves a report row from elsewhere (an exported file or a template) as a new report of this
    ''' database: it gets a new ID and the default owner, and carries the new identifier afterwards.
    ''' </summary>
    Public Shared Sub ImportForeignReport(oDataBlock As clDataBlock, oReport As clRowData)
        oReport.Key = xtbl.RE.Table.GetCounterValue(oDataBlock)
        oReport.Owner = xtbl.RE.Table.DefaultOwner()
        oReport.Status = clRowData.enRowStatus.enPreparedForAdding
        oReport.Save(oDataBlock, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Fetches the template list into gridReports, each row's Tag the report row; only templates
    ''' of the given categories (90697), or all when lstCategories is Nothing.
    ''' </summary>
    Public Sub DownloadList(lstCategories As List(Of String))
        gridReports.Rows.Clear()
        Dim dicFiles = mdZipUnZip.GetZipContents(New MemoryStream(mdEService.CreateWebClient().DownloadData(mdEService.BaseAddress & mstrBaseReportsURL)), Nothing)
        If Not dicFiles.ContainsKey("index.xml") Then
            Throw New mimevel.common.Exceptions.MimevelException(_TF("Die heruntergeladene Datei enthält keine index.xml auf oberster Ebene: {0}", String.Join(", ", dicFiles.Keys)))
        End If
        Dim oDoc As New XmlDocument
        oDoc.Load(New MemoryStream(dicFiles("index.xml")))
        For Each oElement As XmlElement In oDoc.DocumentElement.ChildNodes.OfType(Of XmlElement)()
            If oElement.Name <> "report" Then Continue For
            Dim oRow As New clRowData(xtbl.RE.Table)
            oRow.FromValidXML(Encoding.UTF8.GetString(dicFiles(oElement.GetAttribute("file"))))
            Dim strCategory As String = oRow.FieldData("90697").ValueString
            If lstCategories IsNot Nothing AndAlso Not lstCategories.Contains(strCategory) Then Continue For
            Dim oGridRow As New DataGridViewRow
            oGridRow.CreateCells(gridReports, IconStore.GetImageSmall(xtbl.RE.Table.Icon), oRow.FieldData("90001").ValueString, strCategory)
            oGridRow.Tag = oRow
            gridReports.Rows.Add(oGridRow)
        Next
    End Sub

    ''' <summary>
    ''' Loads the report named strName from the template server into this database; Nothing when
    ''' the server has no such report.
    ''' </summary>
    Public Shared Function DownloadReport(oDataBlock As clDataBlock, strName As String) As clRowIdentifier
        Using frm As New frmNewReport(oDataBlock)
            frm.DownloadList(Nothing)
            For Each oGridRow As DataGridViewRow In frm.gridReports.Rows
                Dim oReport = DirectCast(oGridRow.Tag, clRowData)
                If oReport.FieldData("90001").ValueString = strName Then
                    ImportForeignReport(oDataBlock, oReport)
                    Return oReport.Identifier
                End If
            Next
        End Using
        Return Nothing
    End Function

    Private Sub cmdDownloadList_Click(sender As Object, e As EventArgs) Handles cmdDownloadList.Click
        Try
            DownloadList(Nothing)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Sub gridReports_SelectionChanged(sender As Object, e As EventArgs) Handles gridReports.SelectionChanged
        If gridReports.SelectedRows.Count > 0 Then txtName.Text = MakeText(gridReports.SelectedRows(0).Cells(1).Value)
    End Sub

    Private Sub chkNewCategory_CheckedChanged(sender As Object, e As EventArgs) Handles chkNewCategory.CheckedChanged
        txtNewCategory.Visible = chkNewCategory.Checked
        cboCategory.Visible = Not chkNewCategory.Checked
        UpdateOkEnabledState()
    End Sub

    Private Sub Input_Changed(sender As Object, e As EventArgs) Handles txtName.TextChanged, txtNewCategory.TextChanged, cboCategory.SelectedIndexChanged, tcOptions.SelectedIndexChanged, gridReports.SelectionChanged
        UpdateOkEnabledState()
    End Sub

    ''' <summary>OK needs a name, a category and, on the template tab, a selected template.</summary>
    Private Sub UpdateOkEnabledState()
        cmdOK.Enabled = IsNotEmpty(txtName.Text.Trim()) AndAlso
            If(chkNewCategory.Checked, IsNotEmpty(txtNewCategory.Text.Trim()), cboCategory.SelectedItem IsNot Nothing) AndAlso
            (tcOptions.SelectedTab IsNot tpDownload OrElse gridReports.SelectedRows.Count > 0)
    End Sub
End Class
