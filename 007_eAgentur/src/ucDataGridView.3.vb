' Builds the context menu on the grid's top-left header cell and turns the grid's rows into file
' exports or campaign entries. InitTopLeftContextMenu creates that menu and fills it through
' AddExport; InitColumnDesigner reads the same menu back from the cell, so it must run afterwards.
' CSV, XLSX and start-campaign exports all pass through GetDataTableFromGridViewRows, which copies
' the displayed cell values into a DataTable before ExportData writes or hands it on.
' AddSelectedRowsToCampaign instead builds row identifiers from the bound items, from
' "prefix.name" DataTable columns, or from key and owner field-map columns. Failures in the export
' path are caught and shown to the user.
Imports System.ComponentModel

Partial Public Class ucDataGridView
    Inherits DataGridView
    Implements ISupportInitialize

#Region "Filter"

    ''' <summary>
    ''' Assigns a new menu to the top-left cell, replacing any earlier one; the clear-filter item
    ''' comes first, so AddExport finds a non-empty menu and starts its block with a separator.
    ''' </summary>
    Private Sub InitTopLeftContextMenu()
        Dim oMenu = New ContextMenuStrip

        Me.TopLeftHeaderCell.ContextMenuStrip = oMenu

        Dim mnu = New ToolStripMenuItem(_T("Alle Filter entfernen"))
        AddHandler mnu.Click, AddressOf ClearAllFilters

        oMenu.Items.Add(mnu)
        AddExport(oMenu)
    End Sub

    ''' <summary>
    ''' Appends to the menu that InitTopLeftContextMenu put on the top-left cell instead of creating
    ''' one, so it depends on that call having run first.
    ''' </summary>
    Public Sub InitColumnDesigner()
        Dim oMenu = Me.TopLeftHeaderCell.ContextMenuStrip

        ' The separator is added only when items already exist, so the menu never starts with a
        ' separator.
        If oMenu.Items.Count > 0 Then
            oMenu.Items.Add(New ToolStripSeparator())
        End If

        Dim mnu = New ToolStripButton(_T("Spalte hinzufügen"))

        oMenu.Items.Add(mnu)
        AddHandler mnu.Click, Sub()
                                  ColumnDesigner()
                              End Sub
    End Sub

    ''' <summary>
    ''' Offers the hidden columns and the fields of the bound data that have no column yet at the
    ''' mouse; the chosen one is shown, or added as a text column.
    ''' </summary>
    Private Sub ColumnDesigner()
        Dim oMenu As New ContextMenuStrip
        For Each oCol As DataGridViewColumn In Me.Columns
            ' Copied to a local so that each menu item's handler captures its own column.
            Dim oHidden As DataGridViewColumn = oCol
            If Not oHidden.Visible Then oMenu.Items.Add(oHidden.HeaderText, Nothing, Sub() oHidden.Visible = True)
        Next
        If MyBase.DataSource IsNot Nothing Then
            For Each oProp As PropertyDescriptor In ListBindingHelper.GetListItemProperties(MyBase.DataSource)
                ' Kept in a local so that each item's lambda adds the column for its own property.
                Dim strName As String = oProp.Name
                ' Properties already bound by some column, compared through EqualsCI, are not
                ' offered again.
                If Me.Columns.Cast(Of DataGridViewColumn).Any(Function(c) c.DataPropertyName.EqualsCI(strName)) Then Continue For
                ' The menu shows DisplayName, but the new column takes the property Name as its
                ' name, binding and header text.
                oMenu.Items.Add(oProp.DisplayName, Nothing, Sub() Me.Columns.Add(New DataGridViewTextBoxColumn With {.Name = strName, .DataPropertyName = strName, .HeaderText = strName}))
            Next
        End If
        ' A disabled placeholder keeps the menu from appearing empty.
        If oMenu.Items.Count = 0 Then oMenu.Items.Add(_T("Keine weiteren Spalten")).Enabled = False
        ' Opens at the mouse's screen position, not at a grid cell.
        oMenu.Show(Cursor.Position)
    End Sub

    Private Sub AddExport(oMenu As ContextMenuStrip)
        Dim btnExportCSV As New ToolStripButton(_T("Export CSV"))
        Dim btnExportXLSX As New ToolStripButton(_T("Export XLSX"))
        Dim btnStartCampaign As New ToolStripButton(_T("Kampagne starten"))
        Dim btnAddToCampaign As New ToolStripButton(_T("Zu Kampagne hinzufügen"))

        ' Rights are checked only when a RightsManager exists; otherwise the buttons keep their
        ' default enabled state. Both exports share one right, and both campaign buttons share
        ' another.
        If RightsManager IsNot Nothing Then
            btnExportCSV.Enabled = RightsManager.CheckRight("DataExportGrid")
            btnExportXLSX.Enabled = RightsManager.CheckRight("DataExportGrid")
            btnStartCampaign.Enabled = RightsManager.CheckRight("mnuEditCampaign")
            btnAddToCampaign.Enabled = RightsManager.CheckRight("mnuEditCampaign")
        End If

        AddHandler btnExportCSV.Click, Sub() ExportData(enExportMode.csv)
        AddHandler btnExportXLSX.Click, Sub() ExportData(enExportMode.xlsx)
        ' Starting a campaign goes through the table export path, whereas adding to a campaign
        ' uses row identifiers.
        AddHandler btnStartCampaign.Click, Sub() ExportData(enExportMode.campaign)
        AddHandler btnAddToCampaign.Click, Sub() AddSelectedRowsToCampaign()

        If oMenu.Items.Count > 0 Then
            oMenu.Items.Add(New ToolStripSeparator())
        End If
        oMenu.Items.Add(btnExportCSV)
        oMenu.Items.Add(btnExportXLSX)
        oMenu.Items.Add(btnStartCampaign)
        oMenu.Items.Add(btnAddToCampaign)
    End Sub

    Private Sub AddSelectedRowsToCampaign()
        ' Returns with no message when there is no current row.
        If CurrentRow Is Nothing Then Return

        Dim aRowIdentifiers As New List(Of clRowIdentifier)

        'welche rows?
        Dim colRows As New List(Of DataGridViewRow)
        For Each oRow As DataGridViewRow In SelectedRows
            colRows.Add(oRow)
        Next
        ' SelectedRows holds only fully selected rows, so with a cell selection the current row is
        ' used alone.
        If colRows.Count = 0 Then colRows.Add(CurrentRow)

        For Each oRow As DataGridViewRow In colRows
            'Objektbasierte Rows
            If TypeOf oRow.DataBoundItem Is clRowIdentifier Then
                aRowIdentifiers.Add(DirectCast(oRow.DataBoundItem, clRowIdentifier))
                Continue For
            ElseIf TypeOf oRow.DataBoundItem Is clRowObjectsBase Then
                aRowIdentifiers.Add(DirectCast(oRow.DataBoundItem, clRowObjectsBase).Identifier)
                Continue For
            End If
            'andere baieren auf Datable, über table.columnName, z.B. clBripDatatable, clSecuentryDatatable...
            If TypeOf oRow.DataBoundItem Is DataRowView Then
                Try
                    Dim oDataRow As DataRow = DirectCast(oRow.DataBoundItem, DataRowView).Row
                    ' Only columns whose names contain a dot are used, sorted by name so each
                    ' group's column order is fixed; e.g. "A.x", "A.y" and "B.z" give group A with
                    ' [A.x, A.y] and group B with [B.z].
                    Dim objectColumns = From oColumns In oDataRow.Table.Columns.Cast(Of DataColumn)() Where oColumns.ColumnName.Contains(".") Order By oColumns.ColumnName
                    ' The group key is the text before the first dot; names that begin with a dot
                    ' give an empty key and are dropped.
                    Dim Keys = From oColumn In objectColumns Group oColumn.ColumnName By TableID = oColumn.ColumnName.Substring(0, oColumn.ColumnName.IndexOf(".")) Into ColumnNames = Group
                                Where TableID <> ""

                    For Each key In Keys
                        Dim oTableMap = TableMap(key.TableID)
                        ' The first two sorted columns of each group supply the identifier's first
                        ' two values, and the prefix is resolved through TableMap to the stored
                        ' table ID.
                        aRowIdentifiers.Add(New clRowIdentifier(MakeText(oDataRow(key.ColumnNames(0))), MakeText(oDataRow(key.ColumnNames(1))), oTableMap.TableID))
                    Next
                Catch ex As Exception
                    ' A failure is logged for this row only; identifiers already added stay, and
                    ' the loop goes on with the next row.
                    LogException("ucDataGridView.AddSelectedRowsToCampaign @oRow.DataBoundItem Is System.Data.DataRowView", ex)
                End Try
            End If
        Next

        ' Falls back to reading key columns only when no bound item yielded an identifier.
        If aRowIdentifiers.Count = 0 Then
            Dim aFieldEntry As New List(Of FieldMap.Entry)

            For Each oColumn As DataGridViewColumn In Me.Columns
                If TypeOf oColumn Is DataGridViewTextBoxColumn OrElse TypeOf oColumn Is DataGridViewLinkColumn Then
                    Dim strPropertyName As String = ""
                    If TypeOf oColumn Is DataGridViewTextBoxColumn Then
                        strPropertyName = DirectCast(oColumn, DataGridViewTextBoxColumn).DataPropertyName
                    Else
                        strPropertyName = DirectCast(oColumn, DataGridViewLinkColumn).DataPropertyName
                    End If
                    Dim oFieldEntry As FieldMap.Entry = Nothing
                    ' A "fid" prefix is stripped to get the field ID, e.g. "fid123" is looked up
                    ' as "123".
                    If strPropertyName.StartsWith("fid", StringComparison.CurrentCultureIgnoreCase) Then
                        oFieldEntry = FieldMap(strPropertyName.Substring(3))
                    ElseIf strPropertyName.Length > 4 AndAlso strPropertyName(2) = "_" Then
                        oFieldEntry = FieldMap.FieldbyRealName(strPropertyName)
                    ElseIf TypeOf oColumn.Tag Is mdColumnStyle.ColumnStyleAttribute AndAlso mdTools.IsNotEmpty(DirectCast(oColumn.Tag, mdColumnStyle.ColumnStyleAttribute).FieldID) Then
                        oFieldEntry = FieldMap(DirectCast(oColumn.Tag, mdColumnStyle.ColumnStyleAttribute).FieldID)
                    End If
                    ' Only fields whose IDs end in "000" or "999" are kept; below, the first fill
                    ' the identifier's Key and the second its Owner.
                    If oFieldEntry IsNot Nothing AndAlso (oFieldEntry.FieldID.EndsWith("999") OrElse oFieldEntry.FieldID.EndsWith("000")) Then
                        aFieldEntry.Add(oFieldEntry)
                    End If
                End If
            Next

            ' Groups the kept fields by table and keeps tables with more than one such column, so
            ' a table with only a key column is ignored.
            Dim GrouppedFieldEntries = From oFieldEntry As FieldMap.Entry In aFieldEntry Group By tbl = oFieldEntry.Table.TableID Into Group, ColCount = Count
                                        Where ColCount > 1

            If GrouppedFieldEntries.Any Then

                For Each oTableKey In GrouppedFieldEntries
                    For Each oRow As DataGridViewRow In colRows
                        ' One identifier per table per row, so two qualifying tables and three
                        ' rows give six identifiers.
                        Dim oRowIdentifier As New clRowIdentifier
                        oRowIdentifier.TableID = oTableKey.tbl
                        For Each oFieldEntry In oTableKey.Group
                            For Each oCell As DataGridViewCell In oRow.Cells
                                ' Cells are matched by the FieldID in the column's style tag, or
                                ' by the field's real name against the column name when no such
                                ' tag exists.
                                If TypeOf oCell.OwningColumn.Tag Is mdColumnStyle.ColumnStyleAttribute Then
                                    Dim strFieldID As String = DirectCast(oCell.OwningColumn.Tag, mdColumnStyle.ColumnStyleAttribute).FieldID
                                    If oFieldEntry.FieldID.Equals(strFieldID) AndAlso oFieldEntry.FieldID.EndsWith("000") Then
                                        oRowIdentifier.Key = MakeText(oCell.Value)
                                        ' The cell scan for a field ends once both Key and Owner
                                        ' are set; the identifier persists across the group's
                                        ' fields, so a value found earlier counts.
                                        If mdTools.IsNotEmpty(oRowIdentifier.Owner) Then
                                            Exit For
                                        End If
                                    End If
                                    If oFieldEntry.FieldID.Equals(strFieldID) AndAlso oFieldEntry.FieldID.EndsWith("999") Then
                                        oRowIdentifier.Owner = MakeText(oCell.Value)
                                        If mdTools.IsNotEmpty(oRowIdentifier.Key) Then
                                            Exit For
                                        End If
                                    End If
                                Else
                                    If oFieldEntry.RealFieldName.Equals(oCell.OwningColumn.Name) AndAlso oFieldEntry.FieldID.EndsWith("000") Then
                                        oRowIdentifier.Key = MakeText(oCell.Value)
                                        If mdTools.IsNotEmpty(oRowIdentifier.Owner) Then
                                            Exit For
                                        End If
                                    End If
                                    If oFieldEntry.RealFieldName.Equals(oCell.OwningColumn.Name) AndAlso oFieldEntry.FieldID.EndsWith("999") Then
                                        oRowIdentifier.Owner = MakeText(oCell.Value)
                                        If mdTools.IsNotEmpty(oRowIdentifier.Key) Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        ' The identifier is added even if Key or Owner stayed empty.
                        aRowIdentifiers.Add(oRowIdentifier)
                    Next

                Next
            End If
        End If

        If aRowIdentifiers.Count < 1 Then
            ShowInfo(FindForm(), _T("Zu Kampagne hinzufügen"), _T("Diese Tabelle kann nicht zu einer Kampagne hinzugefügt werden"), _T("Die Tabelle enthält keine Schlüsselspalten"))
            Return
        End If

        ' The data block lease is disposed when the Using block ends, after the campaign call
        ' returns.
        Using oDataBlockLease = clDataBlockPool.Acquire("ucDatagridView.AddSelectedRowstoCampaign")
            clCampaign.AddItemToStaticCampaign(FindAncestor(Of Form)(Me), oDataBlockLease.DataBlock, aRowIdentifiers)
        End Using
    End Sub

    ''' <summary>
    ''' The public overload always exports XLSX and returns the written path, or Nothing on failure.
    ''' </summary>
    Function ExportData(Optional strFileName As String = Nothing, Optional bUseRealFieldNames As Boolean = False, Optional Datablock As clDataBlock = Nothing, Optional colHeaders As List(Of String) = Nothing) As String
        Return ExportData(enExportMode.xlsx, strFileName, bUseRealFieldNames, Datablock, colHeaders)
    End Function

    Private Function ExportData(nMode As enExportMode, Optional strFileName As String = Nothing, Optional bUseRealFieldNames As Boolean = False, Optional Datablock As clDataBlock = Nothing, Optional colHeaders As List(Of String) = Nothing) As String
        Try
            ' A passed data block only changes column captions in the table; for campaigns it also
            ' replaces the session's default block.
            Dim oTable As DataTable = GetDataTableFromGridViewRows(Datablock)

            Dim oFn As New clFileName
            ' An existing file is reported and is not split into oFn; a missing directory resets
            ' oFn, and GetFileName settles the final name.
            If strFileName IsNot Nothing Then
                If FileExist(strFileName) Then
                    ShowInfo(_TF("Die angegebene Datei {0} existiert bereits. Es wird in das Tempverzeichnis exportiert.", strFileName))
                Else
                    oFn.SplitUp(strFileName)
                End If
                If Not (CheckPath(oFn.Path)) Then
                    ShowInfo(_TF("Der angegebene Pfad {0} existiert nicht. Es wird in das Tempverzeichnis exportiert.", oFn.Path))
                    oFn = New clFileName
                End If
            End If

            Select Case nMode
                Case enExportMode.csv
                    ' The sensitive-data prefix affects only temporary names, because GetFileName
                    ' uses it only when no file name was given.
                    oFn = GetFileName(strFileName, oFn, "csv", If(ContainsSensitiveData(oTable), BeautifyName(Settings.DBProps.SensitiveInformationMarker.Value, True), ""))
                    Dim oExport As New clCSVImport
                    oExport.Delimiter = Settings.DBProps.CSvOutputDelimiter.Value
                    oExport.DecimalPoint = Settings.DBProps.CSvOutputDecimalPoint.Value
                    oExport.Quote = Settings.DBProps.CSvOutputQuote.Value
                    ' Delimiter, decimal point and quote come from the database settings.
                    oExport.GetCsvFromRecordset(oTable, oFn.BuildUp())
                    ' Opens the written file through the shell.
                    ShellExecute("OPEN", oFn.BuildUp)
                    Return oFn.BuildUp
                Case enExportMode.xlsx
                    Dim bContainsSensitiveData As Boolean = ContainsSensitiveData(oTable)
                    oFn = GetFileName(strFileName, oFn, "xlsx", If(bContainsSensitiveData, BeautifyName(Settings.DBProps.SensitiveInformationMarker.Value, True), ""))
                    Dim oExport = New ExcelDataReader.XLSXWriter
                    ' colHeaders is optional; the null-conditional passes Nothing when it is
                    ' absent.
                    oExport.WriteXLSX(oFn.BuildUp, oTable, True, colHeaders?.ToArray, bUseRealFieldNames, bContainsSensitiveData)
                    ShellExecute("OPEN", oFn.BuildUp)
                    Return oFn.BuildUp
                Case enExportMode.campaign
                    ' Falls back to the session's default data block when none was passed.
                    Dim oPossibleList As clPossibleObjectsList = New clPossibleObjectsList(Coalesce(Datablock, DefaultSessionInfo.DataBlock), oTable)

                    If oPossibleList.Keys.Count > 0 Then
                        Dim oCampaign = New clCampaign(MainForm.DataBlock)

                        ' This in-memory CSV uses a fixed format rather than the export settings.
                        Dim oExport As New clCSVImport
                        oExport.Delimiter = ";"
                        oExport.DecimalPoint = ","
                        oExport.Quote = """"

                        oCampaign.RecipientSource = clCampaign.enRecipientSource.List
                        ' The CSV is produced as a string and stored on the campaign; no file is
                        ' written.
                        oCampaign.RecipientData = oExport.GetCsvFromRecordset(oTable)
                        oCampaign.Action = clCampaign.enCampaignAction.enPrintReport
                        ' The name joins the current time in general format and the user ID.
                        oCampaign.Name = "Kampagne " & Now.ToString("G") & " " & User.UserID
                        frmFrameCampaign.StartCampaign(oCampaign)
                    Else
                        ShowInfo(FindForm(), _T("Kampagne starten"), _T("Mit dieser Tabelle kann keine Kampagne gestartet werden."), _T("Die Tabelle enthält keine Schlüsselspalten"))
                    End If
            End Select
        Catch ex As Exception
            ShowError(ex)
        End Try
        ' Campaign mode and every caught failure return Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' With an explicit name, the extension is forced and an existing target falls back to an
    ''' unprefixed temporary file; without a name, a temporary file with the prefix is used.
    ''' </summary>
    Private Function GetFileName(strFileName As String, oFn As clFileName, strExtension As String, Optional strPrefix As String = "") As clFileName
        If strFileName IsNot Nothing Then
            oFn.Extension = strExtension
            If FileExist(oFn.BuildUp) Then
                ShowInfo(_TF("Die angegebene Datei {0} existiert bereits. Es wird in das Tempverzeichnis exportiert.", strFileName))
                oFn = GetTemporaryFileName(strExtension)
            End If
        Else
            oFn = GetTemporaryFileName(strExtension:=strExtension, strPrefix:=strPrefix)
        End If
        Return oFn
    End Function

    Function GetDataTableFromGridViewRows(Optional Datablock As clDataBlock = Nothing) As DataTable
        Dim oDt As New clExtendedDataTable
        Try
            ' Maps each grid column index to its table column index, or -1 when skipped; e.g. if
            ' column 1 of three has no ValueType the map is [0, -1, 1].
            Dim arrColumnMap(Columns.Count - 1) As Integer

            Dim intCurrentColumn As Integer = 0
            For i As Integer = 0 To Columns.Count - 1
                Dim oDgcolumn As DataGridViewColumn = Columns(i)
                Dim strColHeader As String = oDgcolumn.HeaderText
                Dim intCounter As Integer = 1
                Dim oType = oDgcolumn.ValueType

                If oType Is Nothing Then
                    arrColumnMap(i) = -1
                    Continue For
                End If

                'Rename duplicates
                While oDt.Columns.Contains(strColHeader)
                    strColHeader = oDgcolumn.HeaderText & " " & intCounter
                    intCounter += 1
                End While

                ' DataColumn cannot hold a Nullable type, so the inner type is used; plan cells
                ' become Decimal to match the Value taken from them below.
                If oType.Name = "Nullable`1" Then
                    oType = oType.GetGenericArguments(0)
                ElseIf oType Is GetType(clPlanCell) Then
                    oType = GetType(Decimal)
                End If

                Dim oCol As New DataColumn(strColHeader, If(oType, GetType(String)))

                If Datablock IsNot Nothing Then
                    ' With a data block, the column keeps its header as its name and gets the real
                    ' field name as caption, looked up by the grid column's Name.
                    Dim strRealFieldName As String = Datablock(oDgcolumn.Name).Field.RealFieldName
                    oCol.Caption = strRealFieldName
                Else

                    ' Without a data block, the column is renamed to the real field name when it
                    ' differs from the header and that name is still unused in the table.
                    If oDgcolumn.HeaderText <> oDgcolumn.DataPropertyName Then
                        Dim oFieldEntry As FieldMap.Entry = FieldMap.FieldLookup(oDgcolumn.DataPropertyName)
                        If oFieldEntry IsNot Nothing AndAlso Not oDt.Columns.Contains(oFieldEntry.RealFieldName) Then
                            oCol.ColumnName = oFieldEntry.RealFieldName
                        End If
                    End If

                End If
                oDt.Columns.Add(oCol)

                arrColumnMap(i) = intCurrentColumn
                intCurrentColumn += 1

            Next

            ' Loading mode suspends notifications and constraint checks while the rows are filled.
            oDt.BeginLoadData()

            For Each oDgRow As DataGridViewRow In Rows
                Dim oRow As DataRow

                ' Summary rows are created through the extended table so they stay marked as such.
                If IsSummaryRow(oDgRow) Then
                    oRow = oDt.NewSummaryRow
                Else
                    oRow = oDt.NewRow
                End If

                For i As Integer = 0 To oDgRow.Cells.Count - 1
                    If arrColumnMap(i) > -1 Then
                        Dim oData As Object = oDgRow.Cells(i).Value
                        ' Bitmap cells are skipped and keep the column's default value.
                        If TypeOf oData IsNot Bitmap Then
                            If TypeOf (oData) Is clPlanCell Then
                                oData = DirectCast(oData, clPlanCell).Value
                            End If

                            ' Nothing becomes DBNull, which a DataRow accepts for an empty value.
                            If oData Is Nothing Then oData = DBNull.Value
                            oRow(arrColumnMap(i)) = oData
                        End If
                    End If
                Next i
                oDt.Rows.Add(oRow)
            Next oDgRow
            oDt.EndLoadData()

            Return oDt
        Catch ex As Exception
            ShowError(ex, _T("Fehler in GetDataTableFromGridViewRows"))
            ' Callers get Nothing after the error has been shown.
            Return Nothing
        End Try
    End Function

#End Region

End Class
