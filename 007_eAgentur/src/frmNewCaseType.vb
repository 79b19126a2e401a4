' Lets the user create a new case type, either as an empty row or by copying a template row from
' the defaults loaded for enOwnerVertrieb. ShowInputBox checks the starting name and fills the
' template grid before the modal dialog opens, and AddCaseType then builds or saves the row
' according to the selected tab. ValidateName runs before showing, on every text change and on
' grid clicks, and switches the OK button according to the "SPVG_" prefix, existing keys in table
' 7S and the counter key check.
Imports eAgentur.Mappingtable
Imports mimevel.controls
Imports mimevel.interfaces.dal
Public Class frmNewCaseType

    Private moDefaultRow As clRowData

    ''' <summary>
    ''' Bound to the grid in OnLoad and filled by LoadDefaults; each entry carries the template row
    ''' that AddCaseType saves under the typed name.
    ''' </summary>
    Private mColDefaultRows As New clBindingListView(Of clCaseTypeTemplate)

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Initialized = True
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Links the search box so it works on this grid.
        gridCaseTypes.SearchTextBoxControl = ucGridSearchTextbox

        gridCaseTypes.DataSource = mColDefaultRows
        mdLocalizer.TranslateControl(Me)

        PictureBoxTableImage.Image = IconStore.GetImage("kanban", 48, clIconStore.enIconState.NormalIcon)
        Me.Icon = IconStore.GetImageAsIcon("kanban", 48)
        SetTitle(_T("Neue Vorgangsart erstellen"))

    End Sub
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Dim oGraph = e.Graphics
        Dim oPen As New Pen(Color.LightGray)
        ' Draws a one-pixel light gray separator along the panel's last visible pixel row.
        oGraph.DrawLine(oPen, 0, Me.Panel1.Height - 1, Me.Panel1.Width, Me.Panel1.Height - 1)
    End Sub

    Public Function ShowInputBox() As DialogResult

        ' Runs before LoadDefaults, while the grid is still empty.
        ValidateName()
        LoadDefaults()
        Return Me.ShowDialogWithPos()

    End Function

    Public Function AddCaseType() As clRowIdentifier

        Try
            ' The selected tab decides the result; if neither tab is selected, Nothing is
            ' returned.
            If tcOptions.SelectedTab Is tpNewCase Then

                ' The typed name becomes the key, with the CY table's default owner.
                Dim oRI = New clRowIdentifier(txtName.Text, xtbl.CY.Table.DefaultOwner, xtbl.CY.Table)

                Dim oRow As New clRowData(oRI)

                oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                clDataEngine.AddNewData(DataBlock, oRow)

                Return oRow
            ElseIf tcOptions.SelectedTab Is tpDefaults Then
                If gridCaseTypes.Rows.Count > 0 Then
                    ' The template object itself gets the new key before it is saved, so the grid
                    ' entry now shows the typed name.
                    Dim oRow As clRowData = CType(gridCaseTypes.SelectedRow.DataBoundItem, clCaseTypeTemplate).TemplateRow
                    oRow.Key = txtName.Text
                    oRow.Save(DataBlock)
                    Return oRow
                Else
                    mdTools.ShowError(_T("Das anlegen der Vorgangsart hat nicht funktioniert."))
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            mdTools.ShowError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Although the name says LostFocus, this handles TextChanged, so validation runs on every
    ''' keystroke, and the suggestion written by FindName triggers it again.
    ''' </summary>
    Private Sub txtName_LostFocus(sender As Object, e As EventArgs) Handles txtName.TextChanged

        ValidateName()
    End Sub

    Private Sub ValidateName()
        ' An empty name is replaced by a default, so later checks always get text.
        If String.IsNullOrEmpty(txtName.Text) Then txtName.Text = "NeueVorgangsart"

        ' The prefix is refused only on the empty-type tab; template copies may keep it.
        If txtName.Text.StartsWith("SPVG_") AndAlso tcOptions.SelectedTab Is tpNewCase Then

            txtName.BackColor = Color.DarkOrange
            cmdOK.Enabled = False
        Else
            txtName.BackColor = SystemColors.Window
            cmdOK.Enabled = True
            ' On the empty-type tab a taken name is replaced, for example "Test" becomes "Test 01"
            ' if that is free. On the template tab OK is disabled instead.
            If CheckUniqueID(txtName.Text) = False Then
                ' Name ist schon vorhanden, vorschlagen
                If tcOptions.SelectedTab Is tpNewCase Then
                    txtName.Text = FindName(txtName.Text)
                Else
                    txtName.BackColor = Color.DarkOrange
                    cmdOK.Enabled = False
                End If
            End If
        End If
        ' Checked last, so it can disable OK even after the branch above enabled it.
        If clCounter.ValidateKey(txtName.Text, "7S") = False Then
            txtName.BackColor = Color.DarkOrange
            cmdOK.Enabled = False
        End If

    End Sub
    Private Function CheckUniqueID(strID As String) As Boolean
        Dim oDb As New clSQLQueryNew(enSqlFlags.None)
        oDb.From.Table = DataBlock.TableMap.Item("7S")
        oDb.Fields.Add(DataBlock.FieldMap.Item("7S000"))
        ' Selects rows of 7S whose key field 7S000 equals the given text.
        oDb.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("7S000"), strID))

        Dim oListRead = DataBlock.GetDataEngine.GetListNew(oDb, -1, 0)
        ' Any returned row means the key is already taken.
        If oListRead.Rows.Count Then

            Return False
        Else

            Return True
        End If
    End Function
    Private Function FindName(strName As String) As String

        ' Tries suffixes 01 to 99 in order and returns the first free one, or Nothing if all are
        ' taken.
        For i As Integer = 1 To 99
            Dim newName As String = strName + " " + i.ToString("00")
            If CheckUniqueID(newName) Then Return newName
        Next

        Return Nothing
    End Function


    Private Sub LoadDefaults()

        'Hole Defaults

        Dim colDefaults As clBindingListView(Of clDefaultEntries.clDefaultElement) = clDefaultEntries.LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb)
        For Each oCollection As clDefaultEntries.clDefaultElement In colDefaults
            ' Only rows of the group with exactly this description become templates, each given
            ' the CY default owner.
            If oCollection.Description = "Vorgangsbearbeitung (Spezialvorgänge)" Then
                For Each oRow As clRowData In oCollection.Rows
                    oRow.Owner = xtbl.CY.Table.DefaultOwner
                    AddCaseTypeRow(oRow)
                Next
            End If
        Next
        gridCaseTypes.AutoFitColumns()
    End Sub

    Private Sub AddCaseTypeRow(oRow As clRowData)
        Dim oImage As Image = Nothing


        oImage = IconStore.GetImageSmall("kanban")

        ' The grid shows the key from 7S000 and the name from 7S800.
        Dim strKey As String = oRow.FieldData(DataBlock.FieldMap.Item("7S000")).ValueStringNullable
        Dim strName = oRow.FieldData(DataBlock.FieldMap.Item("7S800")).ValueStringNullable

        mColDefaultRows.Add(New clCaseTypeTemplate(oImage, strKey, strName, oRow))

    End Sub

    Private Sub gridCaseTypes_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridCaseTypes.CellClick
        ' Skips header clicks, where RowIndex is -1.
        If e.RowIndex >= 0 AndAlso e.RowIndex < gridCaseTypes.Rows.Count Then

            txtName.Text = DirectCast(gridCaseTypes.SelectedRow.DataBoundItem, clCaseTypeTemplate).TemplateRow.Key
            ValidateName()
        End If
    End Sub

    ''' <summary>
    ''' One grid row. The ColumnStyle attributes set the column titles and widths, and NoColumn
    ''' keeps the template row out of the grid.
    ''' </summary>
    Public Class clCaseTypeTemplate

        Friend Sub New(oIcon As Image, strKey As String, strName As String, oTemplateRow As clRowData)
            Me.Icon = oIcon
            Me.Key = strKey
            Me.Name = strName
            Me.TemplateRow = oTemplateRow
        End Sub

        <ColumnStyle("", "", 30, "", Frozen:=True)>
        Property Icon As Image

        <ColumnStyle("Beschreibung", "", 150)>
        Property Key As String


        <ColumnStyle("Name", "", 250, "", Frozen:=True)>
        Property Name As String

        <NoColumn>
        Property TemplateRow As clRowData

    End Class

End Class
