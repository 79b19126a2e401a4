' Creates a new campaign row in one of three ways, chosen by the selected tab: from a campaign
' type plus optional caller defaults, as a copy of an existing campaign, or from a campaign
' definition downloaded as a zip. ShowInputBox fills the controls and shows the dialog, and
' AddCampaign reads the selected tab and controls when it is called, saves the row and returns its
' identifier or Nothing. cmdDownloadList_Click unpacks the zip, reads index.xml and hands each
' campaign entry to AddCampaignRow, which stores the parsed row in the grid row's Tag for
' AddCampaign to clone. Name validation and the type selection together decide whether OK is
' enabled.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports eAgentur.xtbl

Public Class frmNewCampaign
    Inherits eAgentur.frmManagedForm

    ''' <summary>
    ''' Caller defaults; when set, OnLoad removes the copy and download tabs, and AddCampaign copies
    ''' its fields, except special fields and 9E807, into the new row.
    ''' </summary>
    Private moDefaultValues As clRowData

    ''' <summary>Die Kampagnentabelle (9E).</summary>
    Private Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return xtbl.KP.Table
        End Get
    End Property

    Public Sub New(oDatablock As clDataBlock, oDefaultValues As clRowData)
        MyBase.New(oDatablock)
        moDefaultValues = oDefaultValues

        ' Dieser Aufruf ist erforderlich.

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
        PictureBox1.Image = IconStore.GetImage("campaign", 48, clIconStore.enIconState.NormalIcon)

    End Sub

    Public Function ShowInputBox() As DialogResult
        ' Every control is filled from the row returned by GetRow("9E", False) before the modal
        ' dialog opens.
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("9E", False))
        Return ShowDialogWithPos()
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Linking the search box to the grid lets the SelectionChanged handler know when focus is
        ' inside it.
        gridCampaigns.SearchTextBoxControl = ucGridSearchTextbox
        TranslateControl(Me)
        SetTitle(_T("neue Kampagne erstellen", Nothing))
        cboCampaignType.Items.AddRange(clCampaign.AvailableCampaignTypes.ToArray())
        ' With defaults present, neither copying nor downloading can be chosen.
        If Not moDefaultValues Is Nothing Then
            tcOptions.TabPages.Remove(tpCopy)
            tcOptions.TabPages.Remove(tpDownload)
        End If
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        ' The line sits at y = Height - 1, the last visible pixel row, giving Panel1 a one-pixel
        ' light gray bottom border.
        e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub

    Public Function AddCampaign() As clRowIdentifier
        ' The new ID is drawn before the branch, so every path, including both clone paths, saves
        ' under the same ID.
        Dim strID = Table.GetCounterValue(DataBlock)
        Dim oRow As New clRowData(New clRowIdentifier(strID, Table.DefaultOwner(), Table)) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        Try
            If tcOptions.SelectedTab Is tpNewCampaign Then
                ' DirectCast throws when no type is selected; UpdateOkEnabledState keeps OK
                ' disabled in that case while this tab is active.
                Dim oType = DirectCast(cboCampaignType.SelectedItem, clListboxEntry(Of clCampaign.enCampaignAction)).Value
                oRow.SetFieldData("9E807", oType, False)
                If Not moDefaultValues Is Nothing AndAlso Not moDefaultValues.Empty Then
                    For Each oFd In moDefaultValues.ToFieldDataArray()
                        ' Skipping 9E807 keeps the defaults from overriding the type just taken
                        ' from the combo box.
                        If Not oFd.Field.IsSpecialField AndAlso oFd.Field.FieldID <> "9E807" Then
                            oRow.SetFieldData(oFd)
                        End If
                    Next
                End If
                Select oType
                    Case clCampaign.enCampaignAction.enAddContractsToKiStAMQuery
                        ' Attribute quotes are written as &quot; and then replaced by Chr(34) to
                        ' avoid doubling quotes inside the VB literal.
                        oRow.SetFieldData("9E820", "<XML><default><default type=&quot;3&quot;>0</default></default><Table0><TableID type=&quot;8&quot;>20</TableID><Desc type=&quot;8&quot;>Vertragsdaten</Desc></Table0></XML>".Replace("&quot;", Chr(34)), False)
                    Case clCampaign.enCampaignAction.enPrintEventDocuments
                        oRow.SetFieldData("9E820", "<XML><default><default type=&quot;3&quot;>0</default></default><Table0><TableID type=&quot;8&quot;>C5</TableID><Desc type=&quot;8&quot;>Spooltabelle</Desc></Table0></XML>".Replace("&quot;", Chr(34)), False)
                        oRow.SetFieldData("9E803", clCampaign.enRecipientSource.SQL, False)
                        oRow.SetFieldData("9E805", "SELECT SP_ID,SP_Owner, Beschreibung_C5=SP_Message, ZusInfo_Empfaenger=AD_Suchname FROM Config_SP_Spool " & vbCrLf &
"LEFT JOIN Agentur_AD_Adressen ON AD_ID = SP_AddressID And AD_Owner = SP_Owner" & vbCrLf &
"WHERE SP_Providertyp='Printed' AND SP_Message='Printed To Drucker: Sammeln' AND SP_JobStatus = '101 collected'" & vbCrLf &
"ORDER BY SP_ID DESC", False)
                End Select
            ElseIf tcOptions.SelectedTab Is tpCopy Then
                ' The campaign picked in cboCampaigns is loaded under the default owner and cloned
                ' with the new ID; its status is set again so it is saved as a new row.
                oRow = DataBlock.QueryRow(New clRowIdentifier(cboCampaigns.SelectedKey, Table.DefaultOwner(), Table), False).CloneForAddNew(strID)
                oRow.Status = clRowData.enRowStatus.enPreparedForAdding
            ElseIf tcOptions.SelectedTab Is tpDownload Then
                ' With no grid row selected nothing is created, and Nothing is returned just as on
                ' an error.
                If gridCampaigns.SelectedRows.Count = 0 Then
                    Return Nothing
                Else
                    ' The Tag holds the clRowData that AddCampaignRow parsed from the zip.
                    oRow = CType(gridCampaigns.SelectedRow.Tag, clRowData).CloneForAddNew(strID)
                End If
            End If

            ' The typed name replaces any name supplied by the type defaults, the copy or the
            ' download.
            oRow.SetFieldData("9E800", txtName.Text, False)
            oRow.Save(DataBlock, Nothing, Nothing)
            ' After saving, the row is fetched again from DataBlock by its identifier, and that
            ' fetched row's identifier is returned.
            oRow = DataBlock.GetRow(oRow.Identifier, True, False)
            Return oRow.Identifier
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Relative path appended to the update server base address when the list is downloaded.
    ''' </summary>
    Private mstrBaseReportsURL As String = "t9e/index.zip"

    Private moDownloadedRow As clRowData = Nothing

    ''' <summary>
    ''' Parsed downloaded rows keyed by file name, including rows hidden from the grid.
    ''' </summary>
    Private moRowCache As New Dictionary(Of String, clRowData)
    Private Sub cmdDownloadList_Click(sender As Object, e As EventArgs) Handles cmdDownloadList.Click
        Try
            gridCampaigns.Rows.Clear()
            cmdDownloadList.Enabled = False
            ' The download is synchronous; the whole zip is held in memory and unpacked into a map
            ' from entry name to bytes.
            Dim ms As New MemoryStream(CreateWebClient().DownloadData("https://updates.vendor.example/update/" & mstrBaseReportsURL))
            Dim rdata = mdZipUnZip.GetZipContents(ms, Nothing)
            ' index.xml must be at the top level of the zip; otherwise the error lists the entry
            ' names that were found.
            If Not rdata.ContainsKey("index.xml") Then
                ShowError(CType(Nothing, clFormWrapper), _T("Die heruntergeladene Datei enthält keine index.xml auf oberster Ebene", Nothing), _TF("Inhalt{0}", String.Join(vbCrLf, rdata.Keys)), Nothing, Nothing)
                cmdDownloadList.Enabled = True
                Return
            End If
            Dim oDoc As New XmlDocument
            oDoc.Load(New MemoryStream(rdata.Item("index.xml")))
            ' Each campaign element's file attribute names another entry of the same zip; if that
            ' entry is absent, the lookup throws and the Catch below reports it.
            For Each oElement As XmlElement In oDoc.DocumentElement.ChildNodes
                If oElement.Name = "campaign" Then
                    AddCampaignRow(rdata(oElement.Attributes("file").Value), oElement.Attributes("file").Value)
                End If
            Next
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub AddCampaignRow(data As Byte(), strFile As String)
        ' The entry bytes are decoded as UTF-8 XML into a row of table 9E, and the row's owner is
        ' then set to the table's default owner.
        Dim oRow As New clRowData(DataBlock.TableMap("9E"))
        oRow.FromValidXML(Encoding.UTF8.GetString(data))
        oRow.Owner = Table.DefaultOwner()
        Dim oImage = IconStore.GetImageSmall("campaign")
        Dim strName = oRow.FieldData(DataBlock.FieldMap.Item("9E800"), Nothing).ValueStringNullable
        Dim strInfo = oRow.FieldData(DataBlock.FieldMap.Item("9E801"), Nothing).ValueStringNullable
        ' File names containing "|" are cached but not listed, so they cannot be picked on the
        ' download tab; "a|b.xml" stays out of the grid.
        If Not strFile.Contains("|") Then
            Dim oGridRow As New DataGridViewRow
            oGridRow.CreateCells(gridCampaigns, oImage, strName, strInfo, strFile)
            oGridRow.Tag = oRow
            gridCampaigns.Rows.Add(oGridRow)
        End If
        moRowCache.Add(strFile, oRow)
    End Sub

    ''' <summary>
    ''' Grid entry described by ColumnStyle attributes: a 20-wide icon column using the table icon,
    ''' and a searchable 250-wide Name column showing mstrCF_ID.
    ''' </summary>
    Public Class clDataGridCampaignListEntry
        <ColumnStyle("Icon", "", 20, "")>
        ReadOnly Property Icon As Image
            Get
                Return IconStore.GetImageSmall(Table.Icon)
            End Get
        End Property

        Friend mstrCF_ID As String

        <ColumnStyle("Name", "", 250, "")>
        <Searchable>
        ReadOnly Property CF_ID As String
            Get
                Return mstrCF_ID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Selects only 9E000 from rows whose 9E800 equals the name; the result is True when no such
    ''' row is found.
    ''' </summary>
    Private Function CheckUniqueName(strName As String) As Boolean
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
        oSQL.From.Table = DataBlock.TableMap("9E")
        oSQL.Fields.Add(DataBlock.FieldMap.Item("9E000"))
        oSQL.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("9E800"), strName))
        Dim oList = DataBlock.GetDataEngine().GetListNew(oSQL, -1, 0)
        Return oList.Rows.Count = 0
    End Function

    Private Sub txtName_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtName.ValidateControlData
        ' Surrounding whitespace is trimmed in place and the caret moved to the end, so " Promo "
        ' becomes "Promo" with the caret at 5.
        If MakeText(txtName.Text) <> MakeText(txtName.Text).Trim Then
            txtName.Text = MakeText(txtName.Text).Trim
            txtName.SelectionStart = txtName.Text.Length
        End If
        ' Empty and duplicate names both give enWarn; UpdateOkEnabledState blocks only on enError
        ' but also needs non-empty text, so an empty name disables OK while a duplicate one does
        ' not.
        If String.IsNullOrEmpty(txtName.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("Bitte Namen eingeben.", Nothing)
        Else
            If CheckUniqueName(txtName.Text) Then
                result.Result = clControlValidatorResult.enValidationResult.enOK
                result.Message = String.Empty
            Else
                result.Result = clControlValidatorResult.enValidationResult.enWarn
                result.Message = _T("Der Name wurde schon vergeben.", Nothing)
            End If
        End If
        ' Kept so UpdateOkEnabledState can reuse the last result when only the type selection
        ' changes.
        txtName_ValidateControlDataResult = result
        UpdateOkEnabledState()
    End Sub

    Private Sub UpdateOkEnabledState()
        ' On the copy tab with name "X" and no type selected, the last condition is True through
        ' the tab check, so OK is enabled.
        Me.cmdOK.Enabled = (Me.txtName_ValidateControlDataResult.Result <> clControlValidatorResult.enValidationResult.enError) AndAlso IsNotEmpty(txtName.Text) AndAlso (cboCampaignType.SelectedItem IsNot Nothing OrElse tcOptions.SelectedTab IsNot tpNewCampaign)
    End Sub

    Private txtName_ValidateControlDataResult As clControlValidatorResult

    Private Sub gridReports_CellContentClick(sender As Object, e As EventArgs) Handles gridCampaigns.SelectionChanged
        If gridCampaigns.SelectedRows.Count > 0 Then
            ' Cell 1 holds the campaign name, so picking a downloaded campaign proposes its name,
            ' and the Validate call below checks it for uniqueness.
            txtName.Text = MakeText(gridCampaigns.SelectedRows.Item(0).Cells(1).Value)
            Dim focused = Control.FromHandle(GetFocus())
            ' Focus moves to txtName only when it is not inside the search box, so typing a search
            ' term is not interrupted as the selection changes.
            If focused Is Nothing OrElse focused.Parent IsNot ucGridSearchTextbox Then
                txtName.Focus()
            End If
            txtName.Validate()
        End If
    End Sub

    ''' <summary>
    ''' Choosing a type can satisfy the last condition for enabling OK on the new-campaign tab.
    ''' </summary>
    Private Sub cboCampaignType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCampaignType.SelectedIndexChanged
        UpdateOkEnabledState()
    End Sub
End Class
