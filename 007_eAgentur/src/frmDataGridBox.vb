''' <summary>
''' Lets the user pick one row from the list that a tag defines, and returns it as a
''' clRowIdentifier. Ask builds the list query, makes sure it holds the table's key field ("000")
''' and its "999" field, and turns each field into a grid column. It then loads the rows and returns
''' a result: Nothing for no rows, the only row with no dialog shown, or the row chosen in the modal
''' dialog. Double-click, Enter and Escape set DialogResult, which closes the dialog and ends Ask's
''' wait.
''' </summary>
Public Class frmDataGridBox

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()
        Me.Initialized = True
        ' Fügen Sie Initialisierungen unterhalb des Aufrufs von InitializeComponent() hinzu.

    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
    End Sub

    Public Function Ask(strCaption As String, strListTag As String, ri As clRowIdentifier, oParent As Form) As clRowIdentifier


        SetTitle(strCaption)

        ' The form name gets the first six characters of a hash of the list tag, so the same tag
        ' always gives the same name.
        Me.Name = Me.Name & "_" & clCryptoAPI.CreateHash(strListTag).Left(6)

        Me.dgvList.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgvList.MultiSelect = False

        Me.dgvList.Focus()

        Dim oSQL As clSQLQueryNew = (New clDataListFactory(Me.DataBlock, New clTagHandler(strListTag), ri, "frmDataGridBox")).SQL
        Dim Dying As Boolean = False

        ' The key is needed at the end to build the result, so it is inserted at the front when
        ' the query lacks it.
        If Not oSQL.Fields.Contains(mdGlobals.FieldMap.Item(oSQL.From.Table.TableID & "000")) Then
            oSQL.Fields.Insert(0, mdGlobals.FieldMap.Item(oSQL.From.Table.TableID & "000"))
        End If

        ' Dying records that the "999" field was added only to build the result, so its column is
        ' hidden below.
        If Not oSQL.Fields.Contains(mdGlobals.FieldMap.Item(oSQL.From.Table.TableID & "999")) Then
            oSQL.Fields.Add(oSQL.From.Table.TableID & "999")
            Dying = True
        End If

        For Each iSql As mdFieldMap.FieldMap.Entry In oSQL.Fields
            Dim dgc As DataGridViewColumn = dgvList.AddColumn(iSql.FriendlyName, iSql.RealFieldName, iSql.DotNetType, iSql.FieldFormat)
            dgc.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            ' The key and "999" columns keep a fixed width, while the other columns size to their
            ' contents.
            If IsOneOf(iSql.FieldID, {oSQL.From.Table.TableID & "000", oSQL.From.Table.TableID & "999"}) Then
                dgc.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            End If

            If iSql.FieldID = oSQL.From.Table.TableID & "999" Then
                If Dying Then
                    dgc.Visible = False
                End If
            End If

            ' The first column is hidden, which is the key column whenever it was inserted above.
            If dgc.Index = 0 Then
                dgc.Visible = False
            End If
        Next

        dgvList.DataSource = CType(Me.DataBlock.DataEngine.GetDataTableFromQuery(oSQL.GetSQL, True), DataTable)

        ' OrElse skips the dialog when there is exactly one row, so that row is returned at once.
        ' With several rows, only OK goes on to build a result.
        If dgvList.Rows.Count = 0 Then
            Return Nothing
        ElseIf dgvList.Rows.Count = 1 OrElse Me.ShowDialogWithPos(oParent) = Windows.Forms.DialogResult.OK Then
            ' With no selection, for example in the one-row case, the first row is selected so its
            ' cells can be read.
            If dgvList.SelectedRow Is Nothing Then dgvList.SelectFirstRow()

            ' Cells are found by FriendlyName, the same value passed first to AddColumn.
            Dim strKey As String = dgvList.SelectedRow.Cells(mdGlobals.FieldMap.Item(oSQL.From.Table.TableID & "000").FriendlyName).Value.ToString
            Dim strRowIdentifier As String = dgvList.SelectedRow.Cells(mdGlobals.FieldMap.Item(oSQL.From.Table.TableID & "999").FriendlyName).Value.ToString

            Return New clRowIdentifier(strKey, strRowIdentifier, oSQL.From.Table)

        Else
            Return Nothing
        End If

    End Function


    Private Sub dgvList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvList.CellDoubleClick
        ' RowIndex -1 is the header row, so double-clicking a column header does not confirm.
        If e.RowIndex <> -1 Then Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub dgvList_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvList.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                Me.DialogResult = DialogResult.OK
            Case Keys.Escape
                Me.DialogResult = DialogResult.Cancel
        End Select
    End Sub


End Class
