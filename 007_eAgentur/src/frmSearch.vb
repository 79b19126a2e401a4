''' <summary>
''' Search window: one tab with a search dialog (ucSearchDialog) for each table to search. Opened
''' from the main window (mnuSearch) it stays open and selects each clicked record in the
''' explorer (ItemClicked); opened through SearchItem it returns the double-clicked record.
''' </summary>
Public Class frmSearch

    ''' <summary>
    ''' Raised for every single click in any tab, and also for a double click when the window is not
    ''' modal.
    ''' </summary>
    Public Event ItemClicked(ByVal oRI As clRowIdentifier)

    ''' <summary>
    ''' Passed to ShowFields of each search dialog in BuildTabs.
    ''' </summary>
    Private ReadOnly mbShowFields As Boolean
    Private marrTables As String()
    ''' <summary>
    ''' marrWhere and marrTexts are matched to marrTables by index; when either is Nothing or
    ''' shorter, the later tabs get no extra filter or keep their default caption.
    ''' </summary>
    Private marrWhere As String()
    Private marrTexts As String()
    Private mbAllowAddNew As Boolean
    Private mbFillAddNewForm As Boolean
    ''' <summary>
    ''' BuildTabs ANDs this with the dialog's own default, so it can only hide the column, never
    ''' show it where the dialog would not.
    ''' </summary>
    Private mbShowAddressUsedByColumn As Boolean = True
    ''' <summary>
    ''' Set only by a double click, so it stays Nothing when the window is closed without one.
    ''' </summary>
    Private moResult As clRowIdentifier

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal bShowFields As Boolean)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        mbShowFields = bShowFields
        Initialized = True
    End Sub

    ''' <summary>The table IDs searched, one tab each.</summary>
    Public Property SearchTables As String()
        Get
            Return marrTables
        End Get
        Set(value As String())
            marrTables = value
        End Set
    End Property

    Public ReadOnly Property Result As clRowIdentifier
        Get
            Return moResult
        End Get
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The tabs are built here and not in the constructor because the Shared factories set
        ' marrTables and the other fields in an object initializer, which runs after the
        ' constructor.
        BuildTabs()
        TranslateControl(Me)
    End Sub

    Private Sub BuildTabs()
        tabTables.TabPages.Clear()
        ' Without tables the window opens with no tabs.
        If marrTables Is Nothing Then Exit Sub
        For i As Integer = 0 To marrTables.Length - 1
            Dim oTable As TableMap.Entry = Nothing
            ' An ID missing from TableMap gets no tab, but i still counts it, so marrWhere(i) and
            ' marrTexts(i) stay with marrTables(i); e.g. for {"X", "AD"} with X unknown, AD gets
            ' marrWhere(1).
            If Not mdGlobals.TableMap.TryGetValue(marrTables(i), oTable) Then Continue For
            Dim oDialog As New ucSearchDialog(DataBlock, oTable, Nothing, mbAllowAddNew) With {
                .Dock = DockStyle.Fill,
                .FillAddNewForm = mbFillAddNewForm,
                .ShowAddressUsedByColumn = .ShowAddressUsedByColumn AndAlso mbShowAddressUsedByColumn}
            ' The filter goes only to the tab at the same index; a Nothing entry or a shorter
            ' array leaves that dialog's AdditionalFilter unset.
            If marrWhere IsNot Nothing AndAlso i < marrWhere.Length Then oDialog.AdditionalFilter = marrWhere(i)
            oDialog.ShowFields(mbShowFields)
            ' Single clicks are passed on unchanged, so a modeless window can select each one in
            ' the explorer.
            AddHandler oDialog.ItemClicked, Sub(oRI As clRowIdentifier) RaiseEvent ItemClicked(oRI)
            AddHandler oDialog.ItemDoubleClicked, AddressOf Dialog_ItemDoubleClicked
            ' The caller's text is used when it is present and not empty; otherwise the tab shows
            ' the table's translated FriendlyName.
            Dim strText As String = If(marrTexts IsNot Nothing AndAlso i < marrTexts.Length AndAlso mdTools.IsNotEmpty(marrTexts(i)), marrTexts(i), _T(oTable.FriendlyName))
            Dim oPage As New TabPage(strText)
            oPage.Controls.Add(oDialog)
            tabTables.TabPages.Add(oPage)
        Next
    End Sub

    ''' <summary>
    ''' A double click takes the record: a dialog returns it, the window of the main window selects it.
    ''' </summary>
    Private Sub Dialog_ItemDoubleClicked(ByVal oRI As clRowIdentifier)
        ' A Nothing record is ignored, so an earlier result is neither overwritten nor taken.
        If oRI Is Nothing Then Exit Sub
        moResult = oRI
        ' In a modal window, OK and Close let Ask return moResult; in a modeless one the record is
        ' passed on as ItemClicked and the window stays open.
        If Modal Then
            DialogResult = DialogResult.OK
            Close()
        Else
            RaiseEvent ItemClicked(oRI)
        End If
    End Sub

    Private Function Ask(ByVal oParent As Form, ByVal strTitle As String) As clRowIdentifier
        ' An empty title keeps the window's own caption.
        If mdTools.IsNotEmpty(strTitle) Then Text = strTitle
        ' Any outcome other than OK, such as closing the window, returns Nothing.
        If ShowDialogWithPos(oParent) <> DialogResult.OK Then Return Nothing
        Return moResult
    End Function

    Public Shared Function SearchItem(ByVal oDataBlock As clDataBlock, ByVal arrTables As String(), ByVal strTitle As String,
                                      Optional ByVal bShowFields As Boolean = False, Optional ByVal arrWhere As String() = Nothing) As clRowIdentifier
        ' A Nothing parent is passed on to ShowDialogWithPos.
        Return SearchItem(Nothing, oDataBlock, arrTables, strTitle, bShowFields, arrWhere)
    End Function

    Public Shared Function SearchItem(ByVal oParent As Form, ByVal oDataBlock As clDataBlock, ByVal arrTables As String(), ByVal strTitle As String,
                                      Optional ByVal bShowFields As Boolean = False, Optional ByVal arrWhere As String() = Nothing) As clRowIdentifier
        ' Ask runs before the Using block disposes the form, so the result is read while the form
        ' still exists.
        Using frm As New frmSearch(oDataBlock, bShowFields) With {.marrTables = arrTables, .marrWhere = arrWhere}
            Return frm.Ask(oParent, strTitle)
        End Using
    End Function

    ''' <summary>
    ''' As SearchItem, with a button for a new record in each tab; arrTexts names the tabs.
    ''' </summary>
    Public Shared Function SearchItemWithAddNew(ByVal oParent As Form, ByVal oDataBlock As clDataBlock, ByVal arrTables As String(), ByVal strTitle As String,
                                                ByVal bShowFields As Boolean, ByVal arrWhere As String(), ByVal arrTexts As String(),
                                                Optional ByVal bFillAddNewForm As Boolean = False, Optional ByVal bShowAddressUsedByColumn As Boolean = True) As clRowIdentifier
        ' Unlike SearchItem, this sets mbAllowAddNew, so every tab's dialog is created with a
        ' button for a new record.
        Using frm As New frmSearch(oDataBlock, bShowFields) With {.marrTables = arrTables, .marrWhere = arrWhere, .marrTexts = arrTexts,
                                                                  .mbAllowAddNew = True, .mbFillAddNewForm = bFillAddNewForm, .mbShowAddressUsedByColumn = bShowAddressUsedByColumn}
            Return frm.Ask(oParent, strTitle)
        End Using
    End Function

    ''' <summary>
    ''' Searches the addresses, with a button for a new address. The filter conditions (SQL) must
    ''' all hold.
    ''' </summary>
    Public Shared Function SearchAddressWithAddNew(ByVal oParent As Form, ByVal oDataBlock As clDataBlock, ByVal strTitle As String,
                                                   Optional ByVal arrFilter As String() = Nothing, Optional ByVal bFillAddNewForm As Boolean = False,
                                                   Optional ByVal bShowAddressUsedByColumn As Boolean = True) As clRowIdentifier
        ' Each non-empty condition is put in parentheses and the parts are joined with AND, e.g.
        ' {"A=1", "", "B=2 OR C=3"} gives "(A=1) AND (B=2 OR C=3)"; a Nothing array gives no
        ' filter.
        Dim strWhere As String = If(arrFilter Is Nothing, Nothing, String.Join(" AND ", arrFilter.Where(Function(s) mdTools.IsNotEmpty(s)).Select(Function(s) "(" & s & ")")))
        ' One tab for the address table with fields shown; strWhere is at index 0, so it filters
        ' that tab.
        Return SearchItemWithAddNew(oParent, oDataBlock, {xtbl.AD.TableID}, strTitle, True, {strWhere}, Nothing, bFillAddNewForm, bShowAddressUsedByColumn)
    End Function
End Class
