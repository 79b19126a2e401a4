''' <summary>
''' Lets the user pick a product or tariff from a two-level filter tree and enter a contract number,
''' then hands both back to the caller. ShowInputBox fills the tree through InitFilterTree and
''' pre-fills the number from GetDefaultKey_T20 or field "10000". It then shows the form and, on OK,
''' sets Tarif and RowIdentifier. While the form is open, every text change re-runs ValidateNumber,
''' and toggling the old-products box rebuilds the tree. Selecting a product that still has tariffs
''' disables OK and shows a hint, so the OK button's state is shared by ValidateNumber and the
''' selection handler.
''' </summary>
Public Class frmNewContract
    Inherits frmManagedForm

    ''' <summary>
    ''' Set only when the form closes with OK on a row from table "29"; otherwise stays Nothing.
    ''' </summary>
    Public Tarif As String = Nothing
    ''' <summary>
    ''' Built on OK from the entered number and the selected row's Owner; read by the caller after
    ''' ShowInputBox returns.
    ''' </summary>
    Public RowIdentifier As clRowIdentifier = Nothing
    Private mstrDefaultKey As String

#Region "Windows Form-Designer-Code"

    Public Sub New(ByVal oDatablock As clDataBlock)

        ' Dieser Aufruf ist für den Designer erforderlich.
        MyBase.New(oDatablock, False)
        InitializeComponent()

        ' Fügen Sie alle Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyBase.Initialized = True


    End Sub

#End Region

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        SetTitle(_T("neuen Vertrag erstellen"))
        ' The hint is shown only by FilterTreeProduct_ItemSelected, when a product with tariffs is
        ' selected.
        lblTariffHint.Visible = False

    End Sub

    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint

        Dim g As Graphics = e.Graphics
        Dim Pen As Pen = New Pen(Color.LightGray)

        ' Draws a one-pixel separator on the bottom edge; Height - 1 is the last visible pixel
        ' row.
        g.DrawLine(Pen, 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)

    End Sub

    ''' <summary>
    ''' This method initializes our filter tree to allow selection of a tariff or product.
    ''' It will check if old products are permitted.
    ''' </summary>
    Private Function InitFilterTree() As Boolean

        Dim strT05Filter As String

        ' Definiere alle aktiven Tarife und Produkte
        strT05Filter = RightsManager.GetFilterCondition("21")
        Dim strT29Filter As String = ""

        ' Keine veralteten Produkte und Tarife erlaubt
        If checkOldProducts.Checked = False Then
            ' The "&" separator is added only when the rights filter is non-empty, so an empty
            ' rights filter yields just "21824,0".
            strT05Filter &= IIf(IsNotEmpty(strT05Filter), "&", Nothing) & "21824,0"
            ' Left empty when old products are allowed, so the tariff level is then unrestricted.
            strT29Filter = "29000,NULL|29805,0"
        End If

        FilterTreeProduct.InitialSearchCount = -1 ' max
        Dim tab05Level As New ucDataExplorer.TabLevel With {.Table = "21", .Fields = New String() {"21000", "21001"}, .StaticFilter = strT05Filter}
        Dim tab29Level As New ucDataExplorer.TabLevel With {.Table = "29", .Fields = New String() {"29000", "29800"}, .StaticFilter = strT29Filter}
        FilterTreeProduct.InitTree(New ucDataExplorer.TabLevel() {tab05Level, tab29Level}, Nothing, Nothing, True)
        ' A non-null SelectedItem after this call is taken to mean at least one row passed the
        ' filters.
        FilterTreeProduct.SelectItem(Nothing, True, True, False)

        ' Do we have any tariffs / products?
        Return FilterTreeProduct.SelectedItem IsNot Nothing

    End Function

    ''' <summary>
    ''' This method will create the input box. It will pre-define a default key.
    ''' </summary>
    Public Function ShowInputBox() As DialogResult

        Dim nUseDialog As DialogResult = Nothing
        ' If there are no suitable tariffs / products, there is no need to show this dialog
        If InitFilterTree() = False Then
            ' Counts table "21" rows without the active filters, to tell "all products filtered
            ' out" apart from "no products at all".
            If MakeInt(clDataEngine.GetDom(DataBlock, "21000", enDOMFunction.DOMCount, True, Nothing)) > 0 Then
                If ShowInfo(_T("Keine aktiven Produkte gefunden"),
                   _T("Achtung, alle Produkte sind gesperrt. Soll der Dialog mit aktivem Häckchen ""beendete Produkte"" angezeigt werden?"),
                   Nothing, Nothing,
                   New String() {_T("Ja"), _T("Nein")}) = 1000 Then
                    ' Setting the check box raises checkOldProducts_CheckedChanged, which rebuilds
                    ' the tree with old products included.
                    checkOldProducts.Checked = True
                Else
                    ' None tells the caller the form was never shown.
                    Return DialogResult.None
                End If
            Else
                ShowInfo(_T("Keine Produkte vorhanden"),
                        _T("Achtung, es wurden noch keine Produkte angelegt, deshalb kann auch noch kein Vertrag angelegt werden. Legen Sie zuerst ein Produkt an."),
                        Nothing, Nothing, Nothing)
                Return DialogResult.None
            End If
        End If

        mstrDefaultKey = GetDefaultKey_T20(FilterTreeProduct.SelectedItem.Owner)

        If String.IsNullOrEmpty(mstrDefaultKey) Then
            ' Unlike the fallback inside GetDefaultKey_T20, this one skips the uniqueness check;
            ' ValidateNumber flags an existing number once the text is set.
            mstrDefaultKey = MakeText(DataBlock.GetFieldData("10000"))
        End If

        If IsNotEmpty(mstrDefaultKey) Then
            ' Assigning Text raises TextChanged, so ValidateNumber runs before the form opens.
            txtNumber.Text = mstrDefaultKey
        End If

        nUseDialog = ShowDialogWithPos()

        If nUseDialog = Windows.Forms.DialogResult.OK Then
            Dim selectedRow = FilterTreeProduct.SelectedItem
            If selectedRow Is Nothing Then
                Return nUseDialog
            End If

            If selectedRow.Table.TableID = "29" Then
                ' For a product row Tarif stays Nothing; only tariff rows record their key.
                Tarif = selectedRow.Key
            End If

            RowIdentifier = New clRowIdentifier(txtNumber.Text, selectedRow.Owner, xtbl.VT.Table)
        End If

        Return nUseDialog

    End Function

    Private Sub txtNumber_TextChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumber.TextChanged
        ValidateNumber()
    End Sub

    Private Sub ValidateNumber()

        ' Leading or trailing spaces get yellow, apart from the orange used for empty, duplicate
        ' or invalid numbers; " A1" fails here, not at the duplicate check.
        If txtNumber.Text <> txtNumber.Text.Trim Then
            txtNumber.BackColor = Color.Yellow
            cmdOK.Enabled = False
        ElseIf String.IsNullOrEmpty(txtNumber.Text) OrElse clContractTools.CheckContractIDExists(DataBlock, txtNumber.Text) Then
            txtNumber.BackColor = Color.DarkOrange
            cmdOK.Enabled = False
        ElseIf Not clCounter.ValidateKey(txtNumber.Text, "20") Then
            txtNumber.BackColor = Color.DarkOrange
            cmdOK.Enabled = False
        Else
            txtNumber.BackColor = SystemColors.Window
            cmdOK.Enabled = True
        End If

    End Sub

    Private Sub checkOldProducts_CheckedChanged(sender As Object, e As EventArgs) Handles checkOldProducts.CheckedChanged

        If InitFilterTree() Then
            ' Unlike the selection handler, this assigns even an empty key, which clears the
            ' number box.
            txtNumber.Text = GetDefaultKey_T20(FilterTreeProduct.SelectedItem.Owner)
        End If

    End Sub

    Private Sub FilterTreeProduct_ItemSelected(Sender As ucFilterTree, e As clRowIdentifier, bFinalUpdate As Boolean) Handles FilterTreeProduct.ItemSelected

        lblTariffHint.Visible = False

        mstrDefaultKey = GetDefaultKey_T20(FilterTreeProduct.SelectedItem.Owner)
        If IsNotEmpty(mstrDefaultKey) Then
            txtNumber.Text = mstrDefaultKey
        End If
        cmdOK.Enabled = True

        ' If a product that has tariffs is selected, a tariff has to be chosen instead.
        If FilterTreeProduct.SelectedItem.TableID = "21" Then
            Dim loSQL = New clSQLQueryNew(xtbl.TF.Table, enSqlFlags.None)
            loSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("29000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            ' Counts table "29" rows whose field "29999" equals the selected product's Owner.
            loSQL.Where.AddSimplePart("29999", FilterTreeProduct.SelectedItem.Owner)
            ' Only count active tariffs
            If Not checkOldProducts.Checked Then
                loSQL.Where.AddSimplePart("29805", False)
            End If
            ' Any matching tariff blocks OK until a tariff row itself is selected.
            If DataBlock.GetDataEngine().GetIntFromQuery(loSQL, False, Nothing) > 0 Then
                cmdOK.Enabled = False
                lblTariffHint.Visible = True
            End If
        End If

    End Sub

    Private Function GetDefaultKey_T20(strCategory As String) As String

        Dim strDefaultKey As String

        strDefaultKey = DataBlock.GetDefaultKey("20", strCategory)
        If strDefaultKey = "" Then
            ' The field "10000" value is used only if CheckUniqueID accepts it for "20"; otherwise
            ' "" is returned, and callers guarded by IsNotEmpty keep the current text.
            strDefaultKey = MakeText(DataBlock.GetFieldData("10000"))
            If Not DataBlock.GetDataEngine().CheckUniqueID(strDefaultKey, "20") Then
                strDefaultKey = ""
            End If
        End If

        Return strDefaultKey

    End Function

End Class
