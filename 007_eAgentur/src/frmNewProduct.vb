' Dialog that collects the settings for creating a product and hands them to the product creation
' service. ShowInputBox is the entry point: it fills the controls from the DataBlock, loads
' templates and default elements, and checks whether products can be created at all before it
' shows the form. While the form is open, the owner validation controls whether OK is enabled, and
' the product selector keeps the issuer in sync. After the dialog closes, GetParameters turns the
' selected tab and the field values into a parameter object, so it must be called after
' ShowInputBox.
Imports System.ComponentModel

Public Class frmNewProduct

    ''' <summary>
    ''' Filled by ShowInputBox and bound as the grid's data source, so the same list object is later
    ''' handed out by GetParameters in copy and new modes.
    ''' </summary>
    Private moDefaultElements As clBindingListView(Of clDefaultEntries.clDefaultElement)

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        Me.Label7.Text = _T( _
            "Es wird ein neues Produkt ohne jegliche Einstellungen und Parameter angelegt.", _
            "Es wird ein neues Produkt ohne jegliche Einstellungen und Parameter angelegt." & vbCrLf & vbCrLf & _
            "Diese Option ist sinnvoll, wenn das Produkt bereits an einem anderen Standort angelegt" & vbCrLf & _
            "und eingerichtet wurde, und die Produkteinstellungen über die Synchronisations-" & vbCrLf & _
            "Schnittstelle an diese Datenbank übertragen werden")

        Me.Icon = IconStore.GetImageAsIcon(xtbl.PR.Table.Icon, 32)
        Me.PictureBox1.Image = IconStore.GetImage(xtbl.PR.Table.Icon, 32, clIconStore.enIconState.NormalIcon)

        TranslateControl(Me)
        SetTitle(_T("", Nothing))
    End Sub

    Private Sub frmNewProduct_LoadCompleted(sender As Object, e As EventArgs) Handles Me.LoadCompleted
        ' Narrows the product selector when it would reach past the copy tab's right edge. For
        ' example, with X = 100, width 400 and a tab width of 450, the sum of 500 exceeds 450, so
        ' the selector takes the template combo's width.
        If sbProducts.Width + sbProducts.Location.X > Me.tpCopy.Width() Then
            sbProducts.Width() = Me.cboTemplates.Width
        End If
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        If Not clTheme.IsSystemTheme Then
            ' Draws a one-pixel light gray separator along the panel's bottom edge, but only under
            ' a non-system theme.
            e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
        End If
    End Sub

    ''' <summary>
    ''' Returns Cancel without showing the form when the count query below yields zero.
    ''' </summary>
    Public Function ShowInputBox() As DialogResult
        '21. Produkte
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("21", False))
        Me.sbProducts.SelectedKey = DataBlock.GetUniqueID("21")

        '2A Gesellschaft(en)
        Me.sbIssuer.SelectedKey = DataBlock.GetUniqueID("2A")

        '21:Templates
        Me.cboTemplates.LoadWithArray(clProductCreateService.GetTemplates().ToArray(), False, Nothing)

        Me.txtOwner.Text = Settings.DBProps.ProductNamePrefix.Value
        Me.moDefaultElements = clProductCreateService.GetDefaults()

        Me.gridDefaults.DataSource = Me.moDefaultElements

        'GS
        Dim oCheckSQL As New clSQLQueryNew(xtbl.GS.Table, enSqlFlags.None)
        ' A single group-count field makes the query return one integer.
        oCheckSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("2A000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))

        Dim nCount As Integer = DataBlock.GetDataEngine().GetIntFromQuery(oCheckSQL, True, Nothing)

        If nCount = 0 Then
            ShowHint(New clFormWrapper.clWinformsParentForm(Me), _T("Es können keine Produkte angelegt werden.", Nothing))
            Return DialogResult.Cancel
        Else
            ' Otherwise the caller gets the form's own dialog result.
            Return Me.ShowDialogWithPos()
        End If

    End Function

    ''' <summary>
    ''' Despite its name, this handles txtOwner. OK stays enabled only if the owner text is
    ''' non-empty, the owner validation is not an error, and the current issuer also validates
    ''' without error.
    ''' </summary>
    Private Sub txtName_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtOwner.ValidateControlData
        result = clProductCreateService.ValidateOwner(DataBlock, Me.txtOwner.Text)
        Me.cmdOK.Enabled = (result.Result <> clControlValidatorResult.enValidationResult.enError) AndAlso
            IsNotEmpty(Me.txtOwner.Text)

        Me.cmdOK.Enabled = Me.cmdOK.Enabled AndAlso
            clProductCreateService.ValidateIssuer(DataBlock, Me.sbIssuer.SelectedKey).Result <> clControlValidatorResult.enValidationResult.enError

    End Sub


    Private Sub tcOptions_SelectedTabIndexChanged(sender As Object, e As EventArgs) Handles tcOptions.SelectedIndexChanged
        ' On the copy tab the issuer cannot be chosen freely; it is locked and looked up from the
        ' selected product.
        If tcOptions.SelectedTab Is tpCopy Then
            sbIssuer.Enabled = False
            sbIssuer.SelectedKey = MakeText(DataBlock.GetDomFirst("2162A", New String()() {New String() {"21999", sbProducts.SelectedKey}}))
        Else
            sbIssuer.Enabled = True
        End If
    End Sub

    Private Sub sbProducts_SelectedKeyChanged(sender As Object, e As EventArgs) Handles sbProducts.Change
        ' Re-derives the issuer from the newly selected product on every change, whichever tab is
        ' active.
        sbIssuer.SelectedKey = MakeText(DataBlock.GetDomFirst("2162A", New String()() {New String() {"21999", sbProducts.SelectedKey}}))
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The selected tab decides the mode. Only copy sets CopyElement, copy and new pass the default
    ''' elements, and template passes the template key. Owner, name and issuer are set in every
    ''' case.
    ''' </summary>
    Friend Function GetParameters() As clProductCreateService.clProductCreateParameters
        Dim oRes As New clProductCreateService.clProductCreateParameters

        If tcOptions.SelectedTab Is tpCopy Then
            oRes.Mode = clProductCreateService.enProductCreateMode.enCopy
            oRes.CopyElement = sbProducts.SelectedKey
            oRes.DefaultElements = moDefaultElements
        ElseIf tcOptions.SelectedTab Is tpNew Then
            oRes.Mode = clProductCreateService.enProductCreateMode.enNewFromPredefined
            oRes.DefaultElements = moDefaultElements
        ElseIf tcOptions.SelectedTab Is tbEmpty Then
            oRes.Mode = clProductCreateService.enProductCreateMode.enBlank
        ElseIf tcOptions.SelectedTab Is tbTemplate Then
            oRes.Mode = clProductCreateService.enProductCreateMode.enTemplate
            oRes.Template = Me.cboTemplates.SelectedKey
        End If

        oRes.AccountingOwner = Me.txtOwner.Text
        oRes.Name = Me.txtName.Text
        oRes.Issuer = Me.sbIssuer.SelectedKey

        Return oRes
    End Function

End Class
