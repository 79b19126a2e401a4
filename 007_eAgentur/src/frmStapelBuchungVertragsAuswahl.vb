''' <summary>
''' Lets the user pick a row in a two-level filter tree over tables 80 and 20, each restricted by a
''' static filter to the Owner values of the funds it is given. The first constructor labels
''' radioProduct from the first fund and preselects oID when it is a row of table 20 or 80. It
''' enables cmdSetCurrent only when the main explorer's selected item belongs to one of those
''' owners. The second constructor restricts the tree to one fund and hides every control except the
''' tree. Selecting a tree item or pressing cmdSetCurrent checks radioContract.
''' </summary>
Public Class frmStapelBuchungVertragsAuswahl
    ''' <summary>
    ''' This initializer runs in both constructors right after MyBase.New, and the first constructor
    ''' reads the value again. cmdSetCurrent_Click selects this item.
    ''' </summary>
    Dim moMainItem As clRowIdentifier = frmMain.GetInstance().DataExplorer.ActiveTab.SelectedItem

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        SetTitle(_T("Auswahl Vertrag oder Fonds", Nothing))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier, colFonds As List(Of clFonds))
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Initialized = True
        Me.moMainItem = frmMain.GetInstance().DataExplorer.ActiveTab.SelectedItem

        ' This holds one owner per fund in list order, and they are joined after the field ID to
        ' form each StaticFilter, so owners A and B give "80999,A,B". colFonds must hold at least
        ' one fund because colFonds(0) is read below.
        Dim colOwners = colFonds.ConvertAll(Function(f As clFonds) f.Owner).ToArray
        Dim tlContract = New ucDataExplorer.TabLevel With {
            .Table = "80",
            .Fields = New String() {"80000", "80999", "80930"},
            .StaticFilter = "80999," + String.Join(",", colOwners)
            }
        Dim tlProduct = New ucDataExplorer.TabLevel With {
            .Table = "20",
            .Fields = New String() {"20000", "20021"},
            .StaticFilter = "20999," + String.Join(",", colOwners)
            }
        filtertreeContract.InitTree({tlContract, tlProduct}, Nothing, Nothing, True)
        ' With several owners the label shows the Gesellschaft of the first fund. With one owner
        ' it shows that fund's long product name.
        If colOwners.Length > 1 Then
            radioProduct.Text = _TF("Buchung für Fonds von Gesellschaft {0}", colFonds(0).Gesellschaft)
        Else
            radioProduct.Text = _TF("Buchung für Fonds {0}", colFonds(0).ProductNameLong)
        End If
        ' The button stays enabled only when an item is selected and its Owner is among the funds'
        ' owners, and its tooltip then shows that record's caption.
        If Not moMainItem Is Nothing AndAlso Array.FindIndex(colOwners, Function(s As String) s = moMainItem.Owner) >= 0 Then
            ToolTip.SetToolTip(cmdSetCurrent, DataBlock.GetRecordCaption(moMainItem))
        Else
            cmdSetCurrent.Enabled = False
        End If

        ' A row of table 20 or 80 is preselected in the tree and checks radioContract, while any
        ' other oID checks radioProduct.
        If oID.TableID.IsAnyOf("20", "80") Then
            filtertreeContract.SelectItem(oID, True, True, False)
            radioContract.Checked = True
        Else
            radioProduct.Checked = True
        End If
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oFonds As clFonds)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Initialized = True
        SetTitle(_T("Auswahl Vertrag", Nothing))

        Dim tlContract = New ucDataExplorer.TabLevel With {
            .Table = "80",
            .Fields = New String() {"80000", "80999", "80930"},
            .StaticFilter = "80999," + oFonds.Owner
            }
        Dim tlProduct = New ucDataExplorer.TabLevel With {
            .Table = "20",
            .Fields = New String() {"20000", "20021"},
            .StaticFilter = "20999," + oFonds.Owner
            }
        filtertreeContract.InitTree({tlContract, tlProduct}, Nothing, Nothing, True)
        ' In this mode the current-item shortcut and the product option are removed, and
        ' radioContract is checked before it is hidden.
        cmdSetCurrent.Enabled = False
        cmdSetCurrent.Visible = False
        radioProduct.Visible = False
        radioContract.Checked = True
        radioContract.Visible = False
    End Sub

    Private Sub cmdSetCurrent_Click(sender As Object, e As EventArgs) Handles cmdSetCurrent.Click
        radioContract.Checked = True
        ' moMainItem can be Nothing here only if the button were usable, but the first constructor
        ' disables the button in that case and the second constructor hides it.
        filtertreeContract.SelectItem(moMainItem, True, True, False)
    End Sub

    Private Sub filtertreeContract_ItemSelected(Sender As ucFilterTree, e As clRowIdentifier, bFinalUpdate As Boolean) Handles filtertreeContract.ItemSelected
        radioContract.Checked = True
    End Sub

End Class
