''' <summary>
''' Shows a modal dialog for creating a distributor firm and collects the choices. ShowInputBox
''' fills the controls from row "23", selects that row's ID as the copy source, binds the default
''' elements to the grid and opens the dialog. The caller then reads GetParameters, which needs
''' ShowInputBox to have run first so the default elements are loaded.
''' </summary>
Class frmNewDistributor

    ''' <summary>
    ''' Set in ShowInputBox. It is passed on in both tab modes.
    ''' </summary>
    Private moDefaultElements As clBindingListView(Of clDefaultEntries.clDefaultElement)

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock)
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyClass.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        MyClass.Icon = IconStore.GetImageAsIcon(xtbl.AF.Table.Icon, 32)
        PictureBox1.Image = IconStore.GetImage(xtbl.AF.Table.Icon, 32, clIconStore.enIconState.NormalIcon)

        Call TranslateControl(Me)

        Call MyClass.SetTitle(_T("neue Vertriebsfirma anlegen"))
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        If Not clTheme.IsSystemTheme Then
            ' The line is drawn at Height - 1 so it stays inside the panel.
            e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
        End If
    End Sub

    Public Function ShowInputBox() As DialogResult

        Call DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("23", False))
        sbDistributors.SelectedKey = DataBlock.GetUniqueID("23")

        moDefaultElements = clDistributorCreateService.GetDefaults()
        Me.gridDefaults.DataSource = moDefaultElements


        Return ShowDialogWithPos()

    End Function

    Private Sub txtName_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtKey.ValidateControlData

        result = clDistributorCreateService.ValidateKey(Me.DataBlock, txtKey.Text)

        ' A key with only a warning still enables OK. An empty key disables OK even when
        ' validation reports no error.
        cmdOK.Enabled = result.Result <> clControlValidatorResult.enValidationResult.enError AndAlso IsNotEmpty(txtKey.Text)

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Friend Function GetParameters() As clDistributorCreateService.clDistributorCreateParameters

        Dim oPara As New clDistributorCreateService.clDistributorCreateParameters

        ' If neither tab is selected, Mode and DefaultElements keep their defaults, while the key
        ' and firm are still filled in.
        If tcOptions.SelectedTab Is tpCopy Then
            oPara.Mode = clDistributorCreateService.enDistributorCreateMode.enCopy
            oPara.CopyElement = sbDistributors.SelectedKey
            oPara.DefaultElements = moDefaultElements
        ElseIf tcOptions.SelectedTab Is tpNew Then
            oPara.Mode = clDistributorCreateService.enDistributorCreateMode.enNewFromPredefined
            oPara.DefaultElements = moDefaultElements
        End If

        oPara.AccountingOwner = txtKey.Text
        oPara.Firm = txtFirm.Text

        Return oPara

    End Function

End Class
