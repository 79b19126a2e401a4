' Creates a new custom form record in one of three ways, chosen by the selected tab: an empty form
' of a chosen type, a copy of an existing form, or a default template picked from a grid.
' ShowInputBox fills the type combo, the copy source and the template grid, then shows the dialog.
' AddForm reads the same controls to build, save and reload the new row. Validation of txtName
' gates the OK button, and both picking a grid entry and changing the type can prefill the name.
' moOriginalTexts keeps each relabelled control's first text, so every type change rewrites labels
' from that text.
Imports System.Drawing
Imports System.Windows.Forms
Imports eAgentur.xtbl

Public Class frmNewCustomForm
    Inherits eAgentur.frmManagedForm

    ''' <summary>
    ''' Passes the data block to the base form, marks the form initialized after designer setup, and
    ''' loads a 48-pixel header icon.
    ''' </summary>
    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Initialized = True

        PictureBox1.Image = IconStore.GetImage("ui", 48, clIconStore.enIconState.NormalIcon)

    End Sub
    ''' <summary>
    ''' Row type for the template grid: every entry shows the same small table icon, and CF_ID shows
    ''' the template name, which the grid search can match.
    ''' </summary>
    Public Class clDataGridReportListEntry
        ''' <summary>
        ''' Filled directly by LoadDefaults, so the name can be set from inside the form while the
        ''' grid sees only a read-only property.
        ''' </summary>
        Friend mstrCF_ID As String

        <ColumnStyle("Icon", "", 20, "")>
        Public ReadOnly Property Icon() As Image
            Get
                Return IconStore.GetImageSmall(xtbl.CF.Table.Icon)
            End Get
        End Property


        <ColumnStyle("Name", "", 250, "")>
        <Searchable>
        Public ReadOnly Property CF_ID() As String
            Get
                Return mstrCF_ID
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Adds the five types and preselects eCFType, fills controls from the current row of table
    ''' "91" and preselects that row as the copy source, loads the templates, and shows the dialog.
    ''' </summary>
    Public Function ShowInputBox(eCFType As clCustomForm.enCFType) As DialogResult

        cbCustomFormType.Items.Add(clCustomForm.enCFType.Form, _T("Oberfläche", Nothing))
        cbCustomFormType.Items.Add(clCustomForm.enCFType.Config, _T("Konfiguration", Nothing))
        cbCustomFormType.Items.Add(clCustomForm.enCFType.Main, _T("Main", Nothing))
        cbCustomFormType.Items.Add(clCustomForm.enCFType.Web, _T("Web", Nothing))
        cbCustomFormType.Items.Add(clCustomForm.enCFType.XForms, _T("XForm", Nothing))
        cbCustomFormType.SelectedItemByValue(eCFType)

        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("91", False))

        cboForms.SelectedKey = DataBlock.GetUniqueID("91")


        LoadDefaults()


        Return Me.ShowDialogWithPos()
    End Function
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        gridReports.SearchTextBoxControl = ucGridSearchTextbox

        TranslateControl(Me)


        SetTitle(_T("neue Oberfläche erstellen", Nothing))


    End Sub

    ''' <summary>
    ''' Draws a light gray bottom border; y is Height - 1 because that is the last visible pixel
    ''' row, e.g. 40 for a 41-pixel panel.
    ''' </summary>
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Dim g As Graphics = e.Graphics
        Dim p As New Pen(Color.LightGray)
        g.DrawLine(p, 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub


    ''' <summary>
    ''' Keys the row by the trimmed name under the table's default owner. Returns Nothing when the
    ''' template tab has no selection, or after ShowError reports any exception.
    ''' </summary>
    Public Function AddForm() As clRowIdentifier
        Dim oRow As clRowData = New clRowData(New clRowIdentifier(MakeText(txtName.Text).Trim, xtbl.CF.Table.DefaultOwner(), xtbl.CF.Table))
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding


        Try
            Dim strCode As String

            ' Only a Form with script, a Web form or an XForm gets template code in 91001; any
            ' other empty type is saved without code.
            If tcOptions.SelectedTab Is tpEmptyReport Then
                Dim eCFType As clCustomForm.enCFType = cbCustomFormType.SelectedItemValue(Of clCustomForm.enCFType)(Nothing)

                oRow.SetFieldData("91802", eCFType, False)

                If eCFType = clCustomForm.enCFType.Form AndAlso chkWithScript.Checked Then
                    strCode = mdCustomForm.GetDefaultForm("DefaultWithCode")
                    oRow.SetFieldData("91001", strCode, False)

                ElseIf eCFType = clCustomForm.enCFType.Web Then
                    strCode = mdCustomForm.GetDefaultForm("Web_Default")
                    oRow.SetFieldData("91001", strCode, False)

                ElseIf eCFType = clCustomForm.enCFType.XForms Then
                    strCode = mdCustomForm.GetDefaultForm("XForm_Default")
                    oRow.SetFieldData("91001", strCode, False)

                End If

            ElseIf tcOptions.SelectedTab Is tpCopy Then
                Dim sourceRow As clRowData
                sourceRow = DataBlock.QueryRow(New clRowIdentifier(cboForms.SelectedKey, xtbl.CF.Table.DefaultOwner(), xtbl.CF.Table), False)


                ' Copy and template paths pass the code through EncodeEx before storing it; the
                ' empty-form path stores template code as is.
                strCode = mdDeEncode.EncodeEx(sourceRow.FieldData("91001", Nothing).ValueString, False)
                oRow.SetFieldData("91001", strCode, False)

                oRow.SetFieldData("91802", sourceRow.FieldData("91802", Nothing), False)


            ElseIf tcOptions.SelectedTab Is tpDownload Then
                If gridReports.SelectedRows.Count = 0 Then Return Nothing

                ' The name is read from the second cell of the first selected row.
                Dim sID As String = MakeText(gridReports.SelectedRows(0).Cells(1).Value)

                strCode = mdDeEncode.EncodeEx(mdCustomForm.GetDefaultForm(sID), False)
                oRow.SetFieldData("91001", strCode, False)
            End If

            ' The template path never sets 91802, so the type is filled in here when the field is
            ' still null.
            FixCustomFormType(oRow)

            oRow.Save(DataBlock, Nothing, Nothing)

            ' Runs after Save so the stored row's code gets the default class name; the row is
            ' then reread so the returned identifier reflects the saved data.
            Dim oCode As New clCodeItems.clCode("91001", oRow.Key, Nothing, Nothing, oRow)
            oCode.ChangeClassNameToDefault(DataBlock)

            oRow = DataBlock.GetRow(oRow.Identifier, True, False)

            Return oRow.Identifier

        Catch ex As Exception
            ShowError(ex, Nothing, True)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Leaves any existing type untouched; only a null value is replaced by the type that
    ''' CustomFormTypeFromName derives from the row key.
    ''' </summary>
    Public Shared Sub FixCustomFormType(oRow As clRowData)
        ' Fix the Form Type if not set
        Dim l As Integer? = oRow.FieldData("91802", Nothing).ValueIntegerNullable
        If l Is Nothing Then
            l = clCustomForm.CustomFormTypeFromName(oRow.Key)
            oRow.SetFieldData("91802", l, False)
        End If
    End Sub
    Private Sub LoadDefaults()
        ' Builds a fresh list on each call and replaces the grid's data source with it.
        Dim oList As New clBindingListView(Of clDataGridReportListEntry)


        For Each strReport In mdCustomForm.GetDefaultForms()

            Dim oEntry As New clDataGridReportListEntry
            oEntry.mstrCF_ID = strReport
            oList.Add(oEntry)
        Next

        gridReports.DataSource = oList
    End Sub

    ''' <summary>
    ''' Selects field 91000 from table "91" where it equals the name; the name counts as unique only
    ''' when no row comes back.
    ''' </summary>
    Private Function CheckUniqueName(strName As String) As Boolean
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)

        oSQL.From.Table = DataBlock.TableMap.Item("91")
        oSQL.Fields.Add(DataBlock.FieldMap("91000"))

        oSQL.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap("91000"), strName))

        Return DataBlock.GetDataEngine.GetListNew(oSQL, -1, 0).Rows.Count = 0

    End Function
    ''' <summary>
    ''' Trims the name and moves the caret to the end. Checks run in order and only the first
    ''' failure is reported: empty name warns, then a first character outside A–Z, a taken name, or
    ''' characters rejected by ValidateKey each give an error.
    ''' </summary>
    Private Sub txtName_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtName.ValidateControlData

        If MakeText(txtName.Text) <> MakeText(txtName.Text).Trim Then
            txtName.Text = MakeText(txtName.Text).Trim

            txtName.SelectionStart = txtName.Text.Length
        End If

        If String.IsNullOrEmpty(txtName.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("Bitte Namen eingeben.", Nothing)
        ElseIf Not Between(txtName.Text(0), "A"c, "Z"c) Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Der Name muss mit einem Großbuchstaben beginnen.", Nothing)
        ElseIf Not CheckUniqueName(txtName.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Der Name wurde schon vergeben.", Nothing)

        ElseIf Not clCounter.ValidateKey(txtName.Text, "91") Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Bitte verwenden Sie nur folgende Zeichen: Buchstaben (ohne Umlaute), Zahlen und ""_"" oder ""-""", Nothing)
        Else
            result.Result = clControlValidatorResult.enValidationResult.enOK
            result.Message = String.Empty
        End If

        ' A warning only comes from an empty name, which IsNotEmpty also rejects, so e.g. an empty
        ' name gives enWarn yet the button stays disabled.
        cmdOK.Enabled = result.Result <> clControlValidatorResult.enValidationResult.enError AndAlso IsNotEmpty(txtName.Text)


    End Sub

    ''' <summary>
    ''' Copies the chosen template name into txtName and validates it so the OK button reflects the
    ''' new name.
    ''' </summary>
    Private Sub gridReports_CellContentClick(sender As Object, e As EventArgs) Handles gridReports.SelectionChanged

        If gridReports.SelectedRows.Count > 0 Then
            txtName.Text = MakeText(gridReports.SelectedRows(0).Cells(1).Value)

            Dim focusedControl As Control = Control.FromHandle(GetFocus())

            ' Focus stays in the search box while the user types there; otherwise it moves to the
            ' name field.
            If focusedControl Is Nothing OrElse focusedControl.Parent IsNot ucGridSearchTextbox Then
                txtName.Focus()
            End If



            txtName.Validate()
        End If


    End Sub

    ''' <summary>
    ''' The script option applies only to the Form type and is cleared otherwise.
    ''' </summary>
    Private Sub cbCustomFormType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbCustomFormType.SelectedIndexChanged
        Dim n = cbCustomFormType.SelectedItemValue(Of clCustomForm.enCFType)(Nothing)

        chkWithScript.Enabled = n = clCustomForm.enCFType.Form
        If Not chkWithScript.Enabled Then chkWithScript.Checked = False

        Dim strFormTypName = _T("Oberfläche", Nothing)

        ' Only an empty name or a bare prefix is replaced, e.g. "Main_" becomes "Web_" on
        ' switching to Web, while "Main_Orders" is kept.
        If txtName.Text.IsAnyOf("", "Main_", "Config_", "Web_", "XForm_") Then
            Select Case n
                Case clCustomForm.enCFType.Form
                    txtName.Text = ""
                    strFormTypName = _T("Oberfläche", Nothing)
                Case clCustomForm.enCFType.Main
                    txtName.Text = "Main_"
                    strFormTypName = _T("Tab-Definition", Nothing)

                Case clCustomForm.enCFType.Config
                    txtName.Text = "Config_"
                    strFormTypName = _T("Datagrid-Spalten", Nothing)
                Case clCustomForm.enCFType.Web
                    txtName.Text = "Web_"
                    strFormTypName = _T("Web-Form", Nothing)
                Case clCustomForm.enCFType.XForms
                    txtName.Text = "XForm_"
                    strFormTypName = _T("XForm", Nothing)

            End Select
        End If


        RelaceOberflaecheControlText(lblHeader, strFormTypName)
        RelaceOberflaecheControlText(lblHeader, strFormTypName)
        RelaceOberflaecheControlText(lblName, strFormTypName)
        RelaceOberflaecheControlText(lblChoice, strFormTypName)
        RelaceOberflaecheControlText(groupQuery, strFormTypName)

        For Each tp As TabPage In tcOptions.TabPages
            RelaceOberflaecheControlText(tp, strFormTypName)
        Next

    End Sub

    ''' <summary>
    ''' Maps each relabelled control to its text before the first replacement. Rewriting from this
    ''' text lets repeated switches work: "Oberfläche" becomes "Web-Form" and later "XForm", though
    ''' after the first change the current text no longer contains "Oberfläche".
    ''' </summary>
    Dim moOriginalTexts As New Dictionary(Of Control, String)

    Private Sub RelaceOberflaecheControlText(oCtl As Control, strNew As String)
        ModifyControlText(oCtl, _T("Oberfläche", Nothing), strNew)
    End Sub
    ''' <summary>
    ''' The original text is stored only on first sight, so later calls always replace within that
    ''' first text.
    ''' </summary>
    Private Sub ModifyControlText(oCtl As Control, strOrig As String, strNew As String)
        If Not moOriginalTexts.ContainsKey(oCtl) Then moOriginalTexts.Add(oCtl, oCtl.Text)
        oCtl.Text = moOriginalTexts(oCtl).Replace(strOrig, strNew)
    End Sub

End Class
