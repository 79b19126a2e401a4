' Exercises the main window, the search window, the data explorer and the rights system against a
' test database. Shared helpers save rows and rights, build a fresh rights manager per user, and
' find nested controls depth first. AsAdministrator swaps the session's rights manager for one
' built from an administrator right and puts the previous one back afterwards, so tests that open
' forms or save rights see administrator rights only inside that block. Rights are always re-read
' through a new clRightsManagement, so each check reflects what was saved rather than an earlier
' lookup.
Imports System.Windows.Forms

''' <summary>
''' Main window, data explorer and rights: the search window finds a record, the explorer opens the
''' pages of a table's record, a right given and saved the way the rights list saves it takes effect.
''' </summary>
Public Class MainWindowAndRightsTests
    Private Const AdminUser As String = "rights_admin"
    Private Shared gbAdminSaved As Boolean
    Private ReadOnly moDB As clDataBlock = TestDatabase.Open()

    ''' <summary>
    ''' Builds a new row under the given key and owner and saves it. arrFields holds field/value
    ''' pairs read two at a time. An odd count ends at arrFields(i + 1) with an index out of range.
    ''' </summary>
    Private Shared Function SaveRow(ByVal oDB As clDataBlock, ByVal oTable As TableMap.Entry, ByVal strKey As String, ByVal strOwner As String,
                                    ParamArray arrFields As String()) As clRowIdentifier
        Dim ri As New clRowIdentifier(strKey, strOwner, oTable)
        Dim oRow As New clRowData(ri) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
        For i As Integer = 0 To arrFields.Length - 1 Step 2
            oRow.SetFieldData(arrFields(i), arrFields(i + 1))
        Next
        oRow.Save(oDB)
        Return ri
    End Function

    Private Shared Sub SaveRight(ByVal oDB As clDataBlock, ByVal strUser As String, ByVal strRight As String,
                                 ByVal nValue As clRightsManagement.enRightsState, Optional ByVal strElement As String = Nothing)
        ' Saved at user level, so the entry belongs to strUser alone. With strElement Nothing it
        ' applies to the right as a whole; otherwise it names the element the right covers, as the
        ' last test shows.
        Call New clRightElement With {.Name = strRight, .Username = strUser, .Level = clRightsManagement.Level_User,
                                      .Value = nValue, .Element = strElement}.Save(oDB)
    End Sub

    Private Shared Function RightsOf(ByVal oDB As clDataBlock, ByVal strUser As String) As clRightsManagement
        Return New clRightsManagement(oDB, New clUser(oDB, strUser, clUser.enUserType.enUser))
    End Function

    ''' <summary>Runs oAction in a session whose user holds the administrator right.</summary>
    Private Sub AsAdministrator(ByVal oAction As Action)
        ' gbAdminSaved is shared, so the administrator right is written once for the whole test
        ' class rather than once per test.
        If Not gbAdminSaved Then SaveRight(moDB, AdminUser, clRightsManagement.Right_Admin, clRightsManagement.enRightsState.enAllow)
        gbAdminSaved = True
        Dim oSession = mdGlobals.SessionInfo
        Dim oOld = oSession.RightsManager
        ' The swap happens on the shared session object, so everything called inside oAction
        ' checks rights against AdminUser.
        oSession.RightsManager = RightsOf(moDB, AdminUser)
        Try
            oAction()
        Finally
            ' Restored in Finally so a failing assertion inside oAction does not leave later tests
            ' running as administrator.
            oSession.RightsManager = oOld
        End Try
    End Sub

    ''' <summary>
    ''' Depth first: each child is tested and then searched before its next sibling. It returns the
    ''' first match in Controls order, or Nothing if none is found.
    ''' </summary>
    Private Shared Function FindControl(Of T As Control)(ByVal oParent As Control) As T
        For Each oChild As Control In oParent.Controls
            If TypeOf oChild Is T Then Return DirectCast(oChild, T)
            Dim oFound = FindControl(Of T)(oChild)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

    Private Shared Sub SearchFor(ByVal oDialog As ucSearchDialog, ByVal strText As String)
        ' The filter box is the tool strip item named "txtFilter" on the first ToolStrip found in
        ' the dialog. Its text must be set before Search reads it.
        FindControl(Of ToolStrip)(oDialog).Items("txtFilter").Text = strText
        oDialog.Search()
    End Sub

    ''' <summary>Gives a user a right through the rights list, as the rights page does, and saves it.</summary>
    Private Sub GiveRight(ByVal strUser As String, ByVal strRight As String)
        ' All three objects are disposed by Using, even if the toggle or save throws. The grid
        ' sits on a shown form before the list fills it, as on the rights page.
        Using oList As New clRightsList(New clUser(moDB, strUser, clUser.enUserType.enUser)), frm As New Form, oGrid As New ucDataGridView
            frm.Controls.Add(oGrid)
            frm.Show()
            oList.Update(moDB, oGrid, strUser)
            ' Set before GetRightsList is indexed by the right's name.
            oList.ShowAllRights = True
            oList.GetRightsList()(strRight).ToggleValue(strUser)
            ' Whether this save is stored depends on the rights manager in the session at the
            ' time; the refused-rights test calls this without AsAdministrator.
            oList.Save(moDB)
        End Using
    End Sub

    <Fact>
    Public Sub SearchWindowFindsTheRecordAndHandsItOn()
        SaveRow(moDB, xtbl.PR.Table, "SearchAlphaFund", "G1")
        SaveRow(moDB, xtbl.PR.Table, "SearchBetaFund", "G1")
        Dim oClicked As clRowIdentifier = Nothing
        ' As the main window's mnuSearch opens it: one tab per table, each click handed on.
        Using frm As New frmSearch(moDB, True) With {.SearchTables = {xtbl.PR.TableID}}
            AddHandler frm.ItemClicked, Sub(ri) oClicked = ri
            frm.Show()
            Dim oDialog = FindControl(Of ucSearchDialog)(frm)
            Assert.NotNull(oDialog)
            ' Of the two saved keys only SearchBetaFund contains "Beta". The test expects that
            ' single hit to be handed on through ItemClicked without a user click.
            SearchFor(oDialog, "Beta")
        End Using
        Assert.NotNull(oClicked)
        Assert.Equal("SearchBetaFund", oClicked.Key)
        Assert.Equal(xtbl.PR.TableID, oClicked.TableID)
    End Sub

    <Fact>
    Public Sub SearchKeepsToTheCallersCondition()
        SaveRow(moDB, xtbl.PR.Table, "FilterGammaFund", "G2")
        SaveRow(moDB, xtbl.PR.Table, "FilterGammaBond", "G3")
        Dim lstFound As New List(Of String)
        ' The caller's filter is added to the text search. Both rows match "FilterGamma", but only
        ' the G3 row passes the owner condition, so exactly one key is expected.
        Using frm As New Form, oDialog As New ucSearchDialog(moDB, xtbl.PR.Table, Nothing, False) With {.AdditionalFilter = "PR_Owner = 'G3'"}
            AddHandler oDialog.ItemClicked, Sub(ri) lstFound.Add(ri.Key)
            frm.Controls.Add(oDialog)
            frm.Show()
            SearchFor(oDialog, "FilterGamma")
        End Using
        Assert.Equal({"FilterGammaBond"}, lstFound)
    End Sub

    <Fact>
    Public Sub MainWindowGoesToATableAndShowsTheRecordsPages()
        ' A user row with one field/value pair, created before the explorer is asked to select it.
        SaveRow(moDB, xtbl.US.Table, "explorer_user", xtbl.US.Table.DefaultOwner, "98800", "user")
        AsAdministrator(
            Sub()
                Dim oMain = frmMain.GetInstance(moDB)
                Dim frm As frmDataExplorerForm = Nothing
                Try
                    ' The main window's users and rights entry goes to the frame form that holds the table.
                    oMain.Actions("mnuExtrasCustomizeUsers").InvokeAction(oMain)
                    ' InvokeAction is expected to have shown the frame form; GetInstance returns
                    ' that instance for the visibility check.
                    frm = frmFrameProzesse.GetInstance()
                    Assert.True(frm.Visible)
                    frm.DataExplorer.SelectItem(New clRowIdentifier("explorer_user", xtbl.US.Table.DefaultOwner, xtbl.US.Table))
                    ' Lets queued window messages run so the selected record's pages are built
                    ' before the active tab is read.
                    Application.DoEvents()
                    Dim oPane = frm.DataExplorer.ActiveTab.ActiveDataPane
                    Assert.Equal("explorer_user", frm.DataExplorer.SelectedItem.Key)
                    Assert.IsType(Of frmCustomForm)(oPane.ActiveTab.ChildForm)
                    Assert.Equal("TabBenutzerAllgemein", oPane.ActiveTab.ChildForm.Name)
                Finally
                    ' frm stays Nothing if InvokeAction throws, hence the null-conditional close;
                    ' the main window is closed either way.
                    frm?.Close()
                    oMain.Close()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub CampaignFrameOpensWithItsShippedTabs()
        AsAdministrator(
            Sub()
                Dim oMain = frmMain.GetInstance(moDB)
                Dim frm As frmDataExplorerForm = Nothing
                Try
                    ' The main window's campaign entry opens the frame with its default configuration.
                    oMain.Actions("mnuEditCampaign").InvokeAction(oMain)
                    frm = frmFrameCampaign.GetInstance()
                    Assert.True(frm.Visible)
                    Assert.NotNull(frm.DataExplorer.GetTab("9E"))
                    Assert.NotNull(frm.DataExplorer.GetTab("9G"))
                Finally
                    frm?.Close()
                    oMain.Close()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub ExplorerShowsNoTabWithoutItsRight()
        ' Runs with the session's current rights, outside AsAdministrator. Without the table's
        ' right no tab for it is created.
        Dim frm = frmDataExplorerForm.GetForm(moDB, xtbl.US.TableID)
        Try
            Assert.Null(frm.DataExplorer.GetTab(xtbl.US.TableID))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RightIsDeniedUntilItIsGivenAndSaved()
        Const strUser As String = "rights_user"
        ' Checked before anything is saved for this user, so the right starts out denied.
        Assert.False(RightsOf(moDB, strUser).CheckRight(clRightsManagement.Right_fnTestQuery))
        AsAdministrator(Sub() GiveRight(strUser, clRightsManagement.Right_fnTestQuery))
        ' A new rights manager is built after the save so the check reads the stored entry. The
        ' unrelated right must stay denied.
        Dim oRights = RightsOf(moDB, strUser)
        Assert.True(oRights.CheckRight(clRightsManagement.Right_fnTestQuery))
        Assert.False(oRights.CheckRight(clRightsManagement.Right_fnTracerButtonSql))
    End Sub

    <Fact>
    Public Sub RightsAreNotSavedByAUserWhoMayNotSaveThem()
        Const strUser As String = "rights_refused"
        ' Called outside AsAdministrator, so the save runs under the session's ordinary rights.
        ' The test expects nothing to be stored.
        GiveRight(strUser, clRightsManagement.Right_fnTestQuery)
        Assert.False(RightsOf(moDB, strUser).CheckRight(clRightsManagement.Right_fnTestQuery))
    End Sub

    <Fact>
    Public Sub UserEntriesOutrankTheDefaultsAndElementsLimitARight()
        ' The default group may start the program; a user's own deny outranks it.
        SaveRight(moDB, "rights_denied", clRightsManagement.Right_fnStartup, clRightsManagement.enRightsState.enDeny)
        ' rights_other has no entry of its own, so the default decides; rights_denied's own deny
        ' decides for that user.
        Assert.True(RightsOf(moDB, "rights_other").CheckRight(clRightsManagement.Right_fnStartup))
        Assert.False(RightsOf(moDB, "rights_denied").CheckRight(clRightsManagement.Right_fnStartup))

        ' An allowed right with elements allows those elements only.
        SaveRight(moDB, "rights_tables", clRightsManagement.Right_SaveData, clRightsManagement.enRightsState.enAllow, xtbl.PR.TableID)
        Dim oRights = RightsOf(moDB, "rights_tables")
        ' The allow names the PR table as its element, so saving is allowed there and still
        ' refused for the US table.
        Assert.True(oRights.CheckRightSaveAllow(xtbl.PR.TableID))
        Assert.False(oRights.CheckRightSaveAllow(xtbl.US.TableID))
    End Sub
End Class
