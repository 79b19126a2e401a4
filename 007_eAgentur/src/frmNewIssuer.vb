''' <summary>
''' A modal dialog that gathers the settings for creating an issuer, either by copying an existing
''' entry or from predefined defaults. ShowInputBox must run first: it fills the controls from
''' DataBlock row "2A", preselects that row's unique ID as the copy source, loads the default
''' elements into the grid and shows the dialog. Validating the key decides whether OK can be
''' pressed. Once the dialog closes, the caller reads the chosen settings through GetParameters.
''' </summary>
Public Class frmNewIssuer
    Inherits frmManagedForm

    ''' <summary>
    ''' Loaded in ShowInputBox and passed on by GetParameters in both modes, so it is still Nothing
    ''' if GetParameters runs before ShowInputBox.
    ''' </summary>
    Private moDefaultElements As clBindingListView(Of clDefaultEntries.clDefaultElement)

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)
        InitializeComponent()

        Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.Icon = IconStore.GetImageAsIcon(xtbl.GS.Table.Icon, 32)

        PictureBox1.Image = IconStore.GetImage(xtbl.GS.Table.Icon, 32, clIconStore.enIconState.NormalIcon)

        mdLocalizer.TranslateControl(Me)

        SetTitle(_T("", Nothing))
    End Sub

    Private Sub Panel1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
        ' The separator line is drawn only for custom themes, not for the system theme.
        If clTheme.IsSystemTheme = False Then
            ' Draw a line at the bottom
            e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
        End If
    End Sub

    Public Function ShowInputBox() As Windows.Forms.DialogResult
        DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("2A", False))
        Me.sbDistributors.SelectedKey = DataBlock.GetUniqueID("2A")

        moDefaultElements = clIssuerCreateService.GetDefaults()
        gridDefaults.DataSource = moDefaultElements

        Return Me.ShowDialogWithPos(CType(Nothing, Form))
    End Function

    Private Sub txtName_ValidateControlData(ByVal sender As Object, ByRef result As clControlValidatorResult) _
        Handles txtKey.ValidateControlData
        result = clIssuerCreateService.ValidateKey(DataBlock, txtKey.Text)
        ' Warnings still allow OK, but an error result or an empty key disables it.
        cmdOK.Enabled = (result.Result <> clControlValidatorResult.enValidationResult.enError AndAlso mdTools.IsNotEmpty(txtKey.Text))
    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Friend Function GetParameters() As clIssuerCreateService.clIssuerCreateParameters
        Dim oResult As New clIssuerCreateService.clIssuerCreateParameters

        ' If neither tab is selected, Mode keeps its default value and no copy source or defaults
        ' are set, but the owner and firm are still filled in.
        If Me.tcOptions.SelectedTab Is tpCopy Then
            oResult.Mode = clIssuerCreateService.enIssuerCreateMode.enCopy
            oResult.CopyElement = sbDistributors.SelectedKey
            oResult.DefaultElements = moDefaultElements
        ElseIf Me.tcOptions.SelectedTab Is tpNew Then
            oResult.Mode = clIssuerCreateService.enIssuerCreateMode.enNewFromPredefined
            oResult.DefaultElements = moDefaultElements
        End If

        oResult.AccountingOwner = Me.txtKey.Text
        oResult.Firm = Me.txtFirm.Text

        Return oResult
    End Function

End Class
