''' <summary>
''' Dialog that collects a name, type and address type for a new mandator and then creates the
''' records. A caller opens it with ShowInputBox and, once it closes, calls AddMandator, which reads
''' the owner text box and both combo boxes. While the form loads, the type list is filled from LL
''' rows filtered by which main form is running. The owner name is checked by a validator that also
''' decides whether OK is enabled. AddMandator first creates an address row and stores its key on
''' the new mandator row, then saves both.
''' </summary>
Public Class frmNewMandator
    Inherits frmManagedForm

    Public Sub New(ByVal oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        PictureBox1.Image = IconStore.GetImage("mandator", 48, clIconStore.enIconState.NormalIcon)

        TranslateControl(Me)
        FillMandatorTypes()

        ' Runs after FillMandatorTypes so that the current 73801 value can match an entry already
        ' in the list.
        cboType.SelectedKey = DataBlock("73801").ValueString
        SetTitle(_T("Neuen Mandanten hinzufügen", Nothing))
    End Sub

    Public Sub FillMandatorTypes()
        Dim oQry = New clSQLQueryNew(xtbl.LL.Table, enSqlFlags.None)
        oQry.Fields.Add("73801")

        oQry.Where.AddSimplePart("73679", "MandatorTypes")

        ' Under the third-party frame, types tagged "thirdparty" or "any" are listed. Otherwise
        ' the list holds types tagged "any" or with an empty or null tag.
        If TypeOf mdForm.GetRunningMainForm() Is frmFrameThirdParties Then
            Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
            oFilter.AddSimplePart("73806", "thirdparty", mdPublicEnums.enClause_Operator.Clause_Equals)
            oFilter.AddSimplePart("73806", "any", mdPublicEnums.enClause_Operator.Clause_Equals)
            oQry.Where.Parts.Add(oFilter)
        Else
            Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
            oFilter.AddSimplePart("73806", "any", mdPublicEnums.enClause_Operator.Clause_Equals)
            oFilter.AddSimplePart("73806", "", mdPublicEnums.enClause_Operator.Clause_EqualOrNull)
            oQry.Where.Parts.Add(oFilter)
        End If

        Dim dtTbl = DataBlock.GetDataEngine().GetDataTableFromQuery(oQry.GetSQL, True, Nothing, -1)

        Dim lstTypes = New List(Of String)

        For Each oDR As DataRow In dtTbl.Rows
            ' The column is looked up by the real field name from FieldMap, because the DataTable
            ' uses database column names.
            lstTypes.Add(mdTypes.MakeText(oDR(DataBlock.FieldMap.Item("73801").RealFieldName)))
        Next

        cboType.LoadWithArray(lstTypes.ToArray, False, Nothing)
    End Sub
    Public Function ShowInputBox() As DialogResult
        ' Controls are filled from the current H0 row, and the address type is then forced to the
        ' company entry of the TA table.
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, DataBlock.GetRow("H0", False))
        cboAddressType.SelectedId = New clRowIdentifier(MakeText(MakeInt(clAddress.enAddressType.enCompany)), xtbl.TA.Table)
        Return ShowDialogWithPos(CType(Nothing, Form))
    End Function

    Public Function AddMandator(ByVal parent As System.Windows.Forms.Form) As clRowIdentifier
        ' The owner text itself becomes the mandator key, which is why the validator checks it for
        ' uniqueness and allowed characters.
        Dim oRow As New clRowData(New clRowIdentifier(txtOwner.Text, xtbl.MO.Table))
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding

        Try
            oRow.SetFieldData("H0817", cboType.SelectedKey, False)
            oRow.SetFieldData("H0724", Settings.UID, False)

            Dim oAddress = clRowData.GetRowForAddNew(DataBlock, xtbl.AD.Table, Nothing)
            oAddress.SetFieldData("B0891", cboAddressType.SelectedKey, False)
            ' The new address's key is stored in H06B0, so the address row must exist before the
            ' mandator refers to it.
            oRow.SetFieldData("H06B0", oAddress.Key, False)

            If Software = enSoftware.enDalmeRia Then
                oRow.SetFieldData("H0825", True, False)
            End If

            ' The address is saved before the mandator row that points to it.
            oAddress.Save(DataBlock, Nothing, Nothing)
            oRow.Save(DataBlock, Nothing, Nothing)

            DataBlock.SetUniqueID(oAddress.Identifier)

            Return oRow.Identifier
        Catch ex As Exception
            ' Any failure shows the error and returns Nothing, so callers must check for Nothing.
            ShowError(ex, Nothing, True)
            Return Nothing
        End Try
    End Function

    Private Function CheckUniqueName(ByVal strName As String) As Boolean
        Dim oQry As New clSQLQueryNew(enSqlFlags.None)
        oQry.From.Table = DataBlock.TableMap("H0")
        oQry.Fields.Add(DataBlock.FieldMap.Item("H0000"))
        oQry.Where.AddSimplePart(New clRowData.clFieldData("H0000", strName))

        ' Returns True only when no H0 row has H0000 equal to the given name.
        Return DataBlock.GetDataEngine().GetListNew(oQry, -1, 0).Rows.Count = 0
    End Function
    ''' <summary>
    ''' The checks run in order and the first match wins. A unique, valid 30-character name only
    ''' gets a warning and OK stays enabled. A 51-character name is an error and disables OK. An
    ''' empty name is just a warning, but the IsNotEmpty check still disables OK.
    ''' </summary>
    Private Sub txtOwner_ValidateControlData(ByVal sender As Object, ByRef result As clControlValidatorResult) Handles txtOwner.ValidateControlData
        If IsEmpty(txtOwner.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("Bitte geben Sie einen Mandantennamen an", Nothing)
        ElseIf Not CheckUniqueName(txtOwner.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Der Mandant ist bereits vorhanden", Nothing)
        ElseIf Not clCounter.ValidateKey(txtOwner.Text, "H0") Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Verwenden Sie im Mandantennamen weder Punkt, Sonderzeichen noch Zahlen am Anfang", Nothing)
        ElseIf txtOwner.Text.Length > 50 Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _TF("Bitte verwenden Sie eine kürzere Bezeichnung. Die Maximallänge von {0} Zeichen wurde überschritten", 50)
        ElseIf txtOwner.Text.Length > 25 Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("Die Länge hat 25 Zeichen überschritten. Geben Sie bei Bedarf ein Kürzel an", Nothing)
        Else
            result.Result = clControlValidatorResult.enValidationResult.enInfo
            result.Message = _T("noch freie Zeichen", Nothing)
        End If
        cmdOK.Enabled = result.Result <> clControlValidatorResult.enValidationResult.enError AndAlso IsNotEmpty(txtOwner.Text)
    End Sub


    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' Closing the form is all this handler does; the records are created afterwards by the
        ' caller through AddMandator.
        Close()
    End Sub

    Private Sub frmNewMandator_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' With a non-system theme, the header panel is given the window background colour.
        If Not clTheme.IsSystemTheme Then Panel1.BackColor = SystemColors.Window
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        With e.Graphics
            Dim p = New Pen(Color.LightGray)
            ' Draws a one-pixel light grey line along the bottom edge of the panel.
            .DrawLine(p, 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
        End With
    End Sub
End Class
