' A modal dialog for creating a tariff row under a chosen product, sharing the DataBlock handed to
' the constructor. ShowInputBox fills the controls from that block, preselects the product from
' the PR row's owner when one exists, and shows the form. While the user types, the key validator
' checks format, product selection and uniqueness, and enables OK only if nothing failed.
' AddNewProductTariff repeats the product and uniqueness checks, saves a row carrying the entered
' name, and returns its identifier, or Nothing on any failure.
Imports System.Windows.Forms

Public Class frmNewProductTariff
    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        Icon = IconStore.GetImageAsIcon(xtbl.TF.Table.Icon, 32)
        PictureBoxTableImage.Image = IconStore.GetImage("tarif", 48, clIconStore.enIconState.NormalIcon)
        TranslateControl(Me)
        SetTitle(_T("", Nothing))
    End Sub

    Public Function ShowInputBox() As DialogResult
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, Nothing)
        ' Without a PR row in the block, the product selection stays as FillControls left it.
        If DataBlock.Rows.ContainsKey(xtbl.PR.Table) Then
            sbProduct.SelectedKey = DataBlock.Rows(xtbl.PR.Table).Owner

        End If
        Return ShowDialogWithPos(CType(Nothing, Form))
    End Function

    Public Function AddNewProductTariff(parent As Form) As clRowIdentifier
        ' These checks run again here because the validator only gates the OK button; Nothing
        ' tells the caller no row was created.
        If IsEmpty(sbProduct.SelectedKey) Then
            ShowError(_T("", Nothing))
            Return Nothing
        End If
        Dim newKey = txtKey.Text
        If Not CheckUniqueName(newKey, sbProduct.SelectedKey) Then
            ShowError(_TF("Das Kürzel {0} ist schon vergeben.", newKey))
            Return Nothing
        End If
        Dim rowData As New clRowData(New clRowIdentifier(newKey, sbProduct.SelectedKey, "29"))
        rowData.Status = clRowData.enRowStatus.enPreparedForAdding

        Try
            rowData.SetFieldData("29800", txtName.Text, False)
            rowData.Save(DataBlock, Nothing, Nothing)
            Return rowData.Identifier
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

    Private Function CheckUniqueName(strKey As String, strOwner As String) As Boolean
        Dim engine = DataBlock.GetDataEngine()
        ' The identifier pairs the key with the owner under the TF table, so the check covers that
        ' combination.
        Dim id As New clRowIdentifier(strKey, strOwner, xtbl.TF.Table)

        Return engine.CheckUniqueID(id)
    End Function

    Private Sub txtKey_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtKey.ValidateControlData
        ' An empty key only warns, yet OK still stays disabled through the non-empty test at the
        ' end.
        If (String.IsNullOrEmpty(txtKey.Text)) Then
            result.Result = clControlValidatorResult.enValidationResult.enWarn
            result.Message = _T("", Nothing)
        Else
            If Not clCounter.ValidateKey(txtKey.Text, "02") Then
                result.Result = clControlValidatorResult.enValidationResult.enError
                result.Message = _T("", Nothing)

                result.Result = clControlValidatorResult.enValidationResult.enError
            ElseIf IsEmpty(sbProduct.SelectedKey) Then
                result.Result = clControlValidatorResult.enValidationResult.enError
                result.Message = _T("", Nothing)

            ElseIf Not CheckUniqueName(txtKey.Text, sbProduct.SelectedKey) Then
                result.Result = clControlValidatorResult.enValidationResult.enError
                result.Message = _T("", Nothing)
            Else
                result.Result = clControlValidatorResult.enValidationResult.enOK
                result.Message = String.Empty
            End If
        End If
        ' For example, an empty key gives enWarn, not enError, but IsNotEmpty is false, so OK is
        ' disabled.
        cmdOK.Enabled = result.Result <> clControlValidatorResult.enValidationResult.enError AndAlso IsNotEmpty(txtKey.Text)

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Close()
    End Sub

End Class
