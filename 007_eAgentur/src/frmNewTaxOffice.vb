' A dialog for creating a new tax office record from a typed key and a chosen country.
' ShowInputBox fills the controls from the shared Datablock, preselects the default country and
' shows the dialog modally. The OK button only closes the dialog, so the caller then calls
' AddTaxOffice to save the row. Both the live key validator and AddTaxOffice build the stored key
' with GetKey and reject it if table 02 already holds that key.
Imports mimevel.einvoice

Public Class frmNewTaxOffice

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        PictureBox1.Image = IconStore.GetImage("taxoffice", 48, clIconStore.enIconState.NormalIcon)

        TranslateControl(Me)
        SetTitle(_T("Finanzämter forms"))
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        With e.Graphics
            ' Draws a one-pixel light gray separator along the panel's bottom edge; Height - 1 is
            ' the last visible row of pixels.
            .DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
        End With
    End Sub

    Public Function ShowInputBox() As DialogResult

        Datablock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, Nothing)

        ' Runs after FillControls, so the dialog always opens with the default country selected.
        sbCountry.SelectedKey = sbCountry.DefaultValue

        Return ShowDialogWithPos(CType(Nothing, Form))
    End Function

    ''' <summary>
    ''' Returns Nothing if no country is selected, the key already exists, or saving throws; each
    ''' case shows an error first.
    ''' </summary>
    Public Function AddTaxOffice(parent As Form) As clRowIdentifier

        If IsEmpty(sbCountry.SelectedKey) Then
            ShowError(_T("Bitte geben Sie ein Land ein"))
            Return Nothing
        End If
        Dim strName = GetKey()

        If Not CheckUniqueName(strName) Then
            ShowError(_TF("Die ID {0} ist schon vergeben.", strName))
            Return Nothing
        End If

        ' The status tells Save to insert a new row under the composed key.
        Dim rdNew As New clRowData(New clRowIdentifier(strName, xtbl.FA.Table))
        rdNew.Status = clRowData.enRowStatus.enPreparedForAdding
        Try
            rdNew.SetFieldData("02608", sbCountry.SelectedKey, False)
            rdNew.Save(Datablock, Nothing, Nothing)
            Return rdNew.Identifier
        Catch ex As Exception
            ShowError(ex, Nothing, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up field 02000 in table 02 for the given key and returns True only when no row
    ''' matches.
    ''' </summary>
    Private Function CheckUniqueName(strName As String) As Boolean
        Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
        oQuery.From.Table = Datablock.TableMap("02")
        oQuery.Fields.Add(Datablock.FieldMap("02000"))
        oQuery.Where.AddSimplePart(New clRowData.clFieldData("02000", strName))

        Dim lstData As clDataEngine.clGetListData = Datablock.GetDataEngine().GetListNew(oQuery)
        Return lstData.Rows.Count = 0
    End Function

    Private Function GetKey() As String
        ' The comparison ignores case. With DE and "1234" the key is "1234"; with AT it is
        ' "AT_1234".
        If sbCountry.SelectedKey.EqualsCI("DE") Then
            Return txtKey.Text
        Else
            Return sbCountry.SelectedKey & "_" & txtKey.Text
        End If
    End Function

    Private Sub txtKey_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtKey.ValidateControlData
        If String.IsNullOrEmpty(txtKey.Text) Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("Bitte geben Sie ein Finanzamt ein.")
        ElseIf Not clCounter.ValidateKey(txtKey.Text, "02") Then
            result.Result = clControlValidatorResult.enValidationResult.enError
            result.Message = _T("Die Eingabe ist kein gültiges Finanzamt")

            result.Result = clControlValidatorResult.enValidationResult.enError
        Else
            ' Uniqueness is checked on the composed key, so the same text under another country
            ' can pass.
            If Not CheckUniqueName(GetKey()) Then
                result.Result = clControlValidatorResult.enValidationResult.enError
                result.Message = _T("Das Finanzamt ist schon vergeben.")
            Else
                result.Result = clControlValidatorResult.enValidationResult.enOK
                result.Message = String.Empty
            End If
        End If

        ' An empty key only raises a warning, but the non-empty check still keeps OK disabled.
        cmdOK.Enabled = result.Result <> clControlValidatorResult.enValidationResult.enError AndAlso IsNotEmpty(txtKey.Text)
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub
End Class
