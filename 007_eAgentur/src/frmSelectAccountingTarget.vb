''' <summary>
''' Lets the user book either to the accounting mandator passed in or to a target picked in a filter
''' tree. The constructor builds the tree's table levels from the mandator's table ID and the fund
''' owners, and it sets the label on the mandator option. It preselects a target when the given
''' identifier belongs to table 20, 80 or 6W. The main form's selected item is stored so the
''' current-item button can jump to it. That button stays enabled only when the item's owner is
''' among the fund owners.
''' </summary>
Public Class frmSelectAccountingTarget

    Private moMainItem As clRowIdentifier

    ''' <summary>
    ''' Translates the controls and sets the translated title after the base class has loaded.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        TranslateControl(Me)
        SetTitle(_T("Auswahl Buchhaltungsziel", Nothing))

    End Sub
    Public Sub New(oDataBlock As clDataBlock, oID As clRowIdentifier, oIDAccountingMandator As clRowIdentifier, lstFonds As List(Of clFonds))
        MyBase.New(oDataBlock, False)

        moMainItem = frmMain.GetInstance().DataExplorer.ActiveTab.SelectedItem

        InitializeComponent()
        Initialized = True

        moMainItem = GetRunningMainForm().DataExplorer.ActiveTab.SelectedItem

        ' Takes one owner per fund in list order, keeping duplicates; for owners A and B the
        ' static filters below become "80999,A,B" and "20999,A,B".
        Dim aFondsLegalOwner As String() = lstFonds.ConvertAll(Of String)(Function(f) f.Owner).ToArray
        Dim tabLevels As New List(Of ucDataExplorer.TabLevel)
        Dim tabLevel80 As New ucDataExplorer.TabLevel With {
            .Table = "80",
            .Fields = {"80000", "80999", "80930"},
            .StaticFilter = "80999," & String.Join(",", aFondsLegalOwner)
        }
        Dim tabLevel20 As New ucDataExplorer.TabLevel With {
            .Table = "20",
            .Fields = {"20000", "20021"},
            .StaticFilter = "20999," & String.Join(",", aFondsLegalOwner)
        }
        Dim tabLevelBankAccounts As New ucDataExplorer.TabLevel With {
            .Table = "B0",
            .Fields = {"B0890", "B0833", "B0809", "B0810", "B0000"},
            .StaticFilter = "B06B0,empty"
        }
        Dim tabLevel10 As New ucDataExplorer.TabLevel With {
            .Table = "10",
            .Fields = {"10000", "10930"}
        }
        Dim tabLevel50 As New ucDataExplorer.TabLevel With {
            .Table = "50",
            .Fields = {"50000", "50890"}
        }

        ' This counts list entries, not distinct owners, so two funds of one owner also take this
        ' branch, and the label uses the first fund's Gesellschaft.
        If aFondsLegalOwner.Length > 1 Then
            radioAccountingMandator.Text = _TF("Buchung für Fonds von Gesellschaft {0}", lstFonds(0).Gesellschaft)
            tabLevels.Add(tabLevel80)
            tabLevels.Add(tabLevel20)
        ElseIf oIDAccountingMandator.TableID = "21" Then
            radioAccountingMandator.Text = _TF("Buchung für Fonds {0}", lstFonds(0).ProductNameLong)
            ' For a 6W identifier, the 80 and 20 levels get the owner list as an extra join
            ' condition and an appended "?...,null" filter clause. The bank-account and 10 levels
            ' are placed ahead of them.
            If Not oID Is Nothing AndAlso oID.TableID = "6W" Then
                tabLevels.Add(tabLevelBankAccounts)
                tabLevels.Add(tabLevel10)
                tabLevel80.AdditionalJoinCondition = "80999," & String.Join(",", aFondsLegalOwner)
                tabLevel80.StaticFilter &= "?80999,null"
                tabLevels.Add(tabLevel80)
                tabLevel20.AdditionalJoinCondition = "20999," & String.Join(",", aFondsLegalOwner)
                tabLevel20.StaticFilter &= "?20999,null"
                tabLevels.Add(tabLevel20)
            Else
                tabLevels.Add(tabLevel80)
                tabLevels.Add(tabLevel20)
            End If
        ElseIf oIDAccountingMandator.TableID = "2A" Then
            radioAccountingMandator.Text = _TF("Buchung für Gesellschaft {0}", oIDAccountingMandator.Key)
            tabLevels.Add(tabLevelBankAccounts)
            tabLevels.Add(tabLevel10)
        ElseIf oIDAccountingMandator.TableID = "23" Then
            radioAccountingMandator.Text = _TF("Buchung für Firma {0}", oIDAccountingMandator.Key)
            tabLevels.Add(tabLevelBankAccounts)
            tabLevels.Add(tabLevel50)
        Else
            ' Any other mandator table adds no levels, so the tree is initialised with an empty
            ' array.
            radioAccountingMandator.Text = _TF("Buchung für Buchhaltungsziel {0}", oIDAccountingMandator.Key)
        End If

        ' The levels are fixed here, before the preselection below looks for an item in the tree.
        filterTreeTarget.InitTree(tabLevels.ToArray, Nothing, Nothing, True)

        ' The owner must exactly equal one fund owner's string; otherwise, or with no selected
        ' item, the button is disabled and gets no tooltip.
        If Not moMainItem Is Nothing AndAlso Array.FindIndex(aFondsLegalOwner, Function(s) s = moMainItem.Owner) >= 0 Then
            ToolTip.SetToolTip(cmdSetCurrent, DataBlock.GetRecordCaption(moMainItem))
        Else
            cmdSetCurrent.Enabled = False
        End If
        If oID.TableID.IsAnyOf("20", "80", "6W") Then
            If oID.TableID = "6W" Then
                ' A 6W identifier is not selected directly but is mapped to its accounting
                ' target's TargetIdentifier, with the third flag off, unlike tables 20 and 80.
                filterTreeTarget.SelectItem(New clAccountingTarget(DataBlock, oID).TargetIdentifier, True, False, False)
            Else
                filterTreeTarget.SelectItem(oID, True, True, False)
            End If
            radioAccountingTarget.Checked = True
        Else
            radioAccountingMandator.Checked = True
        End If

    End Sub

    Private Sub cmdSetCurrent_Click(sender As Object, e As EventArgs) Handles cmdSetCurrent.Click
        radioAccountingTarget.Checked = True
        ' Checks the target option, then selects the stored main item in the tree.
        filterTreeTarget.SelectItem(moMainItem, True, True, False)
    End Sub

    Private Sub filtertreeContract_ItemSelected(Sender As ucFilterTree, e As clRowIdentifier, bFinalUpdate As Boolean) Handles filterTreeTarget.ItemSelected
        ' Whenever the tree reports a selection, the target option becomes the chosen one,
        ' whatever bFinalUpdate holds.
        radioAccountingTarget.Checked = True
    End Sub
End Class
