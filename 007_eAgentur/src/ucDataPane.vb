' Hosts one record's detail view inside the data explorer: a header form and a tab control whose
' pages each embed a child form built from the tab level's page descriptors. The usual call order
' is construction, then Init (run at once or deferred when lazy fill is enabled), then Fill with a
' row identifier, then Save. Fill decides which tabs are visible, sets read-only state and fills
' child forms, eagerly or only when their tab is shown. ShowTab is the single path for switching
' pages and filling them on demand. The header also shows a strip of small tag buttons, laid out
' right to left from the tag button by FillTag and AddTag.
Imports mimevel.common.csharp

Public Class ucDataPane
    ''' <summary>
    ''' Upper limit of tags fetched for the strip; AddTag wraps to a second row after half of this
    ''' many buttons.
    ''' </summary>
    Private MaxTags As Integer = 6
#Region "Members and Fields"
    Public DataExplorer As ucDataExplorer = Nothing
    ''' <summary>
    ''' Maps each created tab to its position among the pages that passed the rights check and
    ''' produced a form, so Fill can reinsert a hidden tab near its original place.
    ''' </summary>
    Public colTabs As Dictionary(Of ucDataPaneTab, Integer)
    Private Const cstrExpandTag As String = "full"
    ''' <summary>
    ''' Source of the page descriptors, header name and table id; every other member reads it, so it
    ''' must be set before Init runs.
    ''' </summary>
    Private moTabLevel As ucDataExplorer.TabLevel
    ''' <summary>
    ''' Identifier last passed to Fill; Save, FillTag and lazy tab filling all work against it.
    ''' </summary>
    Private moFillBase As clRowIdentifier
    Private mbNewRecord As Boolean
    Private mctrHeader As ucCustomForm
    Public ActiveTab As ucDataPaneTab
    ''' <summary>
    ''' Set by UnloadPages so tabData_Selecting ignores the selection events raised while the pages
    ''' are torn down.
    ''' </summary>
    Private mbShutingDown As Boolean = False


    Public Event Expand(ByVal bExpand As Boolean, ByVal oDataExplorer As ucDataExplorer)
    Public Event ShowForm(ByVal Sender As ucDataPane, ByVal frmNew As frmDataPaneForm)

    ''' <summary>
    ''' Tag strip buttons currently on the control, in the order they were added; the count drives
    ''' the row wrap in AddTag.
    ''' </summary>
    Private mColSingleTagButtons As New List(Of Button)
    ''' <summary>
    ''' Layout cursor for the next tag button; nX moves left by each button's width, nY steps down
    ''' once a row is full.
    ''' </summary>
    Private nX As Integer = 0
    Private nY As Integer = 2
#End Region

    Public Sub ucDataPane_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Scroll
    End Sub

    Public Sub Form_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

#Region "Constructor"

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyBase.Initialized = True


    End Sub

    ''' <summary>
    ''' With lazy fill enabled Init is skipped here; Fill calls it on first use because Initialized
    ''' is still False.
    ''' </summary>
    Public Sub New(ByVal oTabLevel As ucDataExplorer.TabLevel, ByVal DataBlock As clDataBlock, ByVal oDataExplorer As ucDataExplorer)
        MyBase.New(DataBlock)
        InitializeComponent()
        DataExplorer = oDataExplorer
        moTabLevel = oTabLevel
        If Not oTabLevel.EnableLazyFill Then
            Init()
        Else
            'Fill needs to be called separately
        End If
    End Sub

    ''' <summary>
    ''' Queues the script items of every page and the header, builds the tab list, then shows only
    ''' tabs whose ShowCondition currently holds.
    ''' </summary>
    Public Sub Init()
        Using mdTracer.TraceTimed("ucDataPane.Init", moTabLevel.Name)

            MyBase.Initialized = True
            For Each oScriptPage As ucDataExplorer.clPageList.clPageDescriptor In moTabLevel.Pages
                Dim oItems As clRowIdentifier() = oScriptPage.GetScriptItems
                For Each OrowIdentifier As clRowIdentifier In oItems
                    If OrowIdentifier.TableID.Equals("91") Then
                        mdCustomForm.GetCustomForm(Me.DataBlock, OrowIdentifier.Key)
                    End If
                Next
                ' Script items are queued for every page, including pages later rejected by
                ' settings or rights.
                ScriptManager.Queue(oScriptPage.GetScriptItems())
            Next

            ScriptManager.Queue(New clRowIdentifier() {New clRowIdentifier(moTabLevel.Header, eAgentur.xtbl.CF.Table)})

            If Me.ShowHeader Then Me.InitHeader()

            Me.tabData.Controls.Clear()
            colTabs = New Dictionary(Of ucDataPaneTab, Integer)

            Dim i As Integer
            Dim oPage As ucDataExplorer.clPageList.clPageDescriptor, oTab As ucDataPaneTab
            Dim oForm As frmDataPaneForm
            i = 0
            For Each oPage In Me.moTabLevel.Pages
                ' A required setting names a boolean property of Settings.DBProps read by
                ' reflection; a leading "!" inverts it. For "!Foo" with Foo true, ShowPage is
                ' False, True differs from False, and the page is skipped.
                If mdTools.IsNotEmpty(oPage.RequiredSetting) Then
                    Dim ShowPage As Boolean = True
                    Dim RequiredSetting As String = oPage.RequiredSetting
                    If RequiredSetting.StartsWith("!"c) Then
                        ShowPage = False
                        RequiredSetting = RequiredSetting.Substring(1)
                    End If
                    Try
                        If (CType(Settings.DBProps.GetType.GetProperty(RequiredSetting).GetValue(Settings.DBProps), clDBProperties.clDBPropertyBoolean).Value <> ShowPage) Then
                            Continue For
                        End If
                    Catch ex As Exception

                    End Try
                End If

                If RightsManager.CheckRight(oPage, Me.moTabLevel.Name) Then
                    ' The second argument is True for every page except the first in the list.
                    oForm = oPage.GetPage(Me.DataExplorer, oPage IsNot Me.moTabLevel.Pages(0))
                    If Not oForm Is Nothing Then

                        oTab = New ucDataPaneTab()
                        oTab.Name = oPage.Name
                        oTab.Text = _T(oPage.Caption)
                        oTab.ShowCondition = oPage.ShowCondition
                        oTab.ChildForm = oForm
                        oTab.ChildForm.InitializedReadOnly = Not RightsManager.CheckRight(oPage, Me.moTabLevel.Name, "edit")
                        AddHandler oForm.LocationChanged, AddressOf Me.Form_LocationChanged
                        ' DataPane must be set before the tab is used, because
                        ' ucDataPaneTab.Active reaches the explorer's data block through it.
                        oForm.DataPane = Me
                        Me.RegisterEvents(oForm)
                        ' The index counts only accepted pages, so it matches positions in tabData
                        ' when all tabs are visible.
                        Me.colTabs.Add(oTab, i)
                        i += 1
                    End If
                End If
            Next

            For Each kvp As KeyValuePair(Of ucDataPaneTab, Integer) In Me.colTabs
                If kvp.Key.Active Then
                    Me.tabData.Controls.Add(kvp.Key)
                End If
            Next
        End Using
    End Sub

    Private Sub InitHeader()
        mctrHeader = New ucCustomForm(Me.DataBlock, moTabLevel.Header)
        mctrHeader.LoadAsSubControl(pnlHeader, True)
        mctrHeader.LoadXML(Me.DataBlock, moTabLevel.Header, Nothing)
        If clTag.ValidTargetTable(Me.TableId) Then
            btnTag.Image = IconStore.GetImage("tag_grey", 48, clIconStore.enIconState.NormalIcon)
            btnTag.Visible = True
            btnTag.BringToFront()
        End If
    End Sub
#End Region

    Public Property ShowHeader As Boolean
        Get
            Return pnlHeader.Visible
        End Get
        Set(value As Boolean)
            ' Acts only when the request differs from the current layout, judged by whether
            ' tabData is offset from the top; the header strip is 50 pixels tall, so tabData moves
            ' and grows or shrinks by that amount.
            If (value <> (tabData.Top <> 0)) Then
                pnlHeader.Visible = value
                btnExpand.Visible = value
                If value = False Then
                    tabData.Location = New System.Drawing.Point(0, 0)
                    tabData.Size = New System.Drawing.Size(tabData.Width, tabData.Height + 50)
                Else
                    tabData.Location = New System.Drawing.Point(0, 50)
                    tabData.Size = New System.Drawing.Size(tabData.Width, tabData.Height - 50)
                End If
            End If
        End Set
    End Property

#Region "Public Interface"
    Public ReadOnly Property TabLevel() As ucDataExplorer.TabLevel
        Get
            Return moTabLevel
        End Get
    End Property

    Public ReadOnly Property TableId() As String
        Get
            Return moTabLevel.Table
        End Get
    End Property

    Public ReadOnly Property Identifier() As clRowIdentifier
        Get
            Return Me.moFillBase
        End Get
    End Property

    ''' <summary>
    ''' Reads the state from the button text being "&gt;"; the setter does not change that text, it
    ''' only raises Expand for the enclosing explorer and hides the button.
    ''' </summary>
    Public Property Expanded() As Boolean
        Get
            Return (btnExpand.Text = ">")
        End Get
        Set(ByVal bValue As Boolean)
            If bValue = Me.Expanded Then
                Exit Property
            End If
            ' Searches upward from btnExpand for a ucDataExplorer, passing 10 as the limit;
            ' without one no event is raised but the button is still hidden.
            Dim oDataExplorer As ucDataExplorer = TryCast(FindAncestor(btnExpand, GetType(ucDataExplorer), 10), ucDataExplorer)
            If oDataExplorer IsNot Nothing Then
                RaiseEvent Expand(bValue, oDataExplorer)
            End If
            btnExpand.Visible = False
        End Set
    End Property

    Public ReadOnly Property Pages() As Windows.Forms.TabControl.TabPageCollection
        Get
            Return tabData.TabPages
        End Get
    End Property
    ''' <summary>
    ''' Closes and detaches every child form before clearing the pages; mbShutingDown stays set
    ''' afterwards.
    ''' </summary>
    Public Sub UnloadPages()
        mbShutingDown = True
        For Each oTab As ucDataPaneTab In tabData.TabPages
            oTab.ChildForm.Close()
            oTab.ChildForm = Nothing
        Next
        tabData.TabPages.Clear()
    End Sub
    ''' <summary>
    ''' Loads a row into the pane: syncs visible tabs to their show conditions, resets fill flags,
    ''' fills the header, derives read-only state, refreshes tags, picks the active tab and fills
    ''' the pages that must be filled now.
    ''' </summary>
    Public Sub Fill(ByVal oIdentifier As clRowIdentifier, ByVal EnableLazyFill As Boolean, Optional ByVal bNew As Boolean = False)
        If Initialized = False Then
            Init()
        End If
        Using mdTracer.TraceTimed("ucDataPane.Fill", moTabLevel.Name)
            ' In MLM mode an identifier for table "10" is rebuilt with the same key and owner but
            ' table "50" from the data block's table map.
            If Settings.DBProps.MLMModus.Value AndAlso oIdentifier.Table.TableID = "10" Then
                oIdentifier = New clRowIdentifier(oIdentifier.Key, oIdentifier.Owner, Me.DataBlock.TableMap("50"))
            End If

            ' ShowCondition may now give a different answer for the new row, so tabs are removed
            ' or reinserted. A hidden tab with stored index 2 goes back to position 2 when at
            ' least two pages are present, otherwise it is appended.
            For Each oTab As KeyValuePair(Of ucDataPaneTab, Integer) In Me.colTabs
                If Me.tabData.Controls.Contains(oTab.Key) Then
                    If oTab.Key.Active = False Then
                        Me.tabData.Controls.Remove(oTab.Key)
                    End If
                Else
                    If oTab.Key.Active = True Then
                        If Me.tabData.TabPages.Count >= oTab.Value Then
                            Me.tabData.TabPages.Insert(oTab.Value, oTab.Key)
                        Else
                            Me.tabData.TabPages.Add(oTab.Key)
                        End If
                    End If
                End If
            Next
            moFillBase = oIdentifier
            mbNewRecord = bNew

            ' Clearing Filled makes every page load the new row, either below or later in ShowTab.
            For Each oTab As ucDataPaneTab In Me.tabData.TabPages
                oTab.ChildForm.Filled = False
                oTab.ReadOnly = Me.ReadOnly OrElse oTab.ChildForm.InitializedReadOnly
            Next

            ClearTags(False)
            If ShowHeader Then
                If mctrHeader Is Nothing Then
                    InitHeader()
                End If
                If mctrHeader IsNot Nothing Then
                    mctrHeader.Fill(clDataBlock.enFillMode.enFillAll, oIdentifier)
                End If
            End If

            Try
                ' Read-only when the loaded row is flagged read-only, or when configuration
                ' read-only applies to one of the production read-only tables; any error while
                ' checking also makes the pane read-only.
                Me.ReadOnly = MakeBool(Me.DataBlock.GetRow(oIdentifier, False, False)?.ReadOnly) OrElse (ConfigReadOnly AndAlso oIdentifier.TableID.IsAnyOf(mdConfigurationManagement.ProductionReadOnlyConfigTables))
            Catch ex As Exception
                Me.ReadOnly = True
            End Try

            ' The tab ReadOnly setter ORs in the form's own InitializedReadOnly, so a form without
            ' edit rights stays read-only.
            For Each Ttab As ucDataPaneTab In Me.tabData.TabPages
                Ttab.ReadOnly = Me.ReadOnly
            Next
            If btnTag.Visible Then
                FillTag()
            End If

            If Me.tabData.TabPages.Count = 0 Then
                Exit Sub
            End If

            ' Falls back to the first tab when none is active, the active one was just removed, or
            ' a new record is loaded; bFill is False because the loop below does the filling.
            If ActiveTab Is Nothing OrElse Not Me.tabData.TabPages.Contains(ActiveTab) OrElse mbNewRecord Then
                ShowTab(CType(Me.tabData.TabPages(0), ucDataPaneTab), False)
            End If

            ' Fills the active tab always, and every other unfilled tab unless both the pane call
            ' and the form allow lazy fill; lazily skipped tabs are filled by ShowTab when
            ' selected.
            For Each oTab As ucDataPaneTab In tabData.TabPages
                If Not oTab.ChildForm.Filled _
                  AndAlso (oTab Is ActiveTab OrElse Not EnableLazyFill OrElse Not oTab.ChildForm.EnableLazyFill) Then
                    Using mdTracer.TraceTimed("frmDataPaneForm.Fill", oTab.Name)
                        oTab.ReadOnly = Me.ReadOnly OrElse oTab.ChildForm.InitializedReadOnly
                        oTab.ChildForm.Fill(clDataBlock.enFillMode.enFillFieldsAndLists, oIdentifier)
                        oTab.ChildForm.Filled = True
                    End Using
                End If
            Next
            ActiveTab.ChildForm.EnterPane()
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the tag strip for the current row and updates the tag button icon, a badge with the
    ''' tag count when there are tags, grey otherwise.
    ''' </summary>
    Private Sub FillTag()
        If mbNewRecord Then
            btnTag.Image = IconStore.GetImage("tag_grey", 48, clIconStore.enIconState.NormalIcon)
            Exit Sub
        End If

        ' Keeps custom tags and drops only buttons that represent tags, so custom tags are
        ' re-added first and take the rightmost places.
        Me.ClearTags(True)


        Dim nTagCount As Integer
        Dim oTags As clTagResult
        Dim nStart As Integer

        nTagCount = moFillBase.TagCount(Me.DataBlock)


        If nTagCount > 0 Then
            btnTag.Image = IconStore.GetImageWithBadgeCount("tag", 32, 16, nTagCount)

            oTags = moFillBase.GetTagPrioTagResult(Me.DataBlock, MaxTags)

            If oTags.Tags.Count > 0 Then
                nStart = 0
                ' With more than three tags the first three are added in the order 2, 1, 0 to fill
                ' the first row, then the rest from the last down to index 3. For five tags the
                ' order is 2, 1, 0, 4, 3, so each row reads in ascending order from left to right.
                If oTags.Tags.Count > 3 Then
                    For nTag As Integer = 2 To nStart Step -1
                        Me.AddTag(oTags.Tags(nTag))
                    Next
                    nStart = 3
                End If
                For nTag As Integer = oTags.Tags.Count - 1 To nStart Step -1
                    Me.AddTag(oTags.Tags(nTag))
                Next
            End If
        Else
            btnTag.Image = IconStore.GetImage("tag_grey", 32, clIconStore.enIconState.NormalIcon)
        End If

        ' When the parent explorer form is in the tag action view, the explorer selects an
        ' identifier with an empty key for this table and the follow-up list is requeried.
        If mdTools.IsValidIdentifier(Me.moFillBase) Then
            Dim oForm = TryCast(Me.ParentForm, frmDataExplorerForm)
            If oForm IsNot Nothing AndAlso oForm.CheckTagActionView() Then
                Me.DataExplorer.SelectItem(New clRowIdentifier("", moFillBase.Owner, moFillBase.Table), True)
                oForm.moWiedervorlageList.Requery(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes tag buttons from the control and resets the layout cursor to just left of btnTag;
    ''' with bOnlyTagTags the remaining custom tags are rebuilt from their text and background
    ''' colour.
    ''' </summary>
    Private Sub ClearTags(bOnlyTagTags As Boolean)
        For Each oButton As Button In mColSingleTagButtons
            RemoveHandler oButton.Click, AddressOf Me.SingleTagButton_Click
            Me.Controls.Remove(oButton)
        Next

        nX = Me.btnTag.Location.X - 5
        nY = 2

        If bOnlyTagTags Then
            ' Buttons whose Tag is a clTag are dropped here; the rest are custom tags whose Tag
            ' holds the tag text.
            mColSingleTagButtons.RemoveAll(Function(oButton) oButton.Tag IsNot Nothing AndAlso TypeOf (oButton.Tag) Is clTag)
            Dim ColCustomTags As New List(Of Pair(Of String, String))
            For Each oButton As MimevelControlsButton In mColSingleTagButtons
                ColCustomTags.Add(New Pair(Of String, String)(MakeText(oButton.Tag), ColorTranslator.ToHtml(oButton.BackColor)))
            Next
            mColSingleTagButtons.Clear()
            For Each oCustomTag In ColCustomTags
                AddCustomTag(oCustomTag.Key, oCustomTag.Value)
            Next
        Else
            mColSingleTagButtons.Clear()
        End If

    End Sub

    ''' <summary>
    ''' The tag text doubles as the button Tag, which is how ClearTags later tells custom buttons
    ''' apart.
    ''' </summary>
    Public Sub AddCustomTag(strTagName As String, Optional strColorCode As String = Nothing)
        AddTag(strTagName, strTagName, strColorCode)
    End Sub

    Private Sub AddTag(oTag As clTag)
        AddTag(oTag.TypeName, oTag, oTag.ColorHexCode)
    End Sub
    ''' <summary>
    ''' Places one button to the left of the previous one at half the tag button's height less a
    ''' margin; its width is the measured text width plus 15, with a 5 pixel gap.
    ''' </summary>
    Private Sub AddTag(strTag As String, oButtonTag As Object, strColorCode As String)
        Dim nHeight As Integer
        Dim nTagWidth As Integer
        Dim oButton As MimevelControlsButton
        Dim nRowAt As Double

        nHeight = MakeInt((Me.btnTag.Height - 7) / 2)
        ' With MaxTags at 6 this is 3, so the fourth button starts a second row.
        nRowAt = RoundKfm(Me.MaxTags / 2, 0)

        oButton = New MimevelControlsButton
        oButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        nTagWidth = TextRenderer.MeasureText(strTag, oButton.Font).Width + 15
        oButton.Size = New Size(nTagWidth, nHeight)

        nX -= nTagWidth + 5

        oButton.Location = New Point(nX, nY)
        oButton.FlatStyle = FlatStyle.Flat
        oButton.Text = strTag
        ' An unparsable colour is logged and the button is still added with its default colours.
        Try
            oButton.BackColor = ColorTranslator.FromHtml(strColorCode)
            oButton.ForeColor = ForeColorForBackColor(oButton.BackColor)
        Catch ex As Exception
            LogException(NameOf(ucDataPane) & ":AddTag", ex)
        End Try

        oButton.Tag = oButtonTag
        Me.Controls.Add(oButton)

        Me.mColSingleTagButtons.Add(oButton)
        oButton.BringToFront()

        AddHandler oButton.Click, AddressOf SingleTagButton_Click
        ' Custom tags re-added by ClearTags count here too, so they share the first row with tag
        ' buttons.
        If Me.mColSingleTagButtons.Count = nRowAt Then
            nY += nHeight + 3   '//3 hiGap 
            nX = Me.btnTag.Location.X - 5
        End If
    End Sub
    ''' <summary>
    ''' Only buttons carrying a clTag react; they open the tag dialog on that tag's row and rebuild
    ''' the strip after a confirmed save.
    ''' </summary>
    Public Sub SingleTagButton_Click(ByVal oSender As Object, ByVal oEvent As EventArgs)
        Try
            Dim oButton As MimevelControlsButton
            oButton = DirectCast(oSender, MimevelControlsButton)
            If TypeOf oButton.Tag Is clTag Then
                Using oForm As New frmCustomFormDialog(Me.DataBlock, "Tag_Allgemein", _T("Neuen Hinweis erstellen"), , True)
                    ' The tag target's table id is written to field "2G803" of the data block
                    ' before the dialog is filled.
                    Me.DataBlock.SetFieldData("2G803", DirectCast(oButton.Tag, clTag).Target?.TableID)
                    If oForm.ShowAndFill(CType(oButton.Tag, clTag).Row, True, , Me.ParentForm) = DialogResult.OK Then
                        oForm.Save()
                        Me.FillTag()
                    End If
                End Using
            End If
        Catch ex As Exception
            ShowError(ex, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the active page first, saves only the forms that were filled, then lets the data
    ''' block save all pages against the current identifier.
    ''' </summary>
    Public Sub Save(Optional ByVal bIgnoreCurrentDataBlockData As Boolean = False, Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing)
        If Me.ActiveTab IsNot Nothing Then ActiveTab.ChildForm.LeavePane()
        For Each oTab As ucDataPaneTab In tabData.TabPages
            If oTab.ChildForm.Filled Then
                oTab.ChildForm.Save(oSaveSession)
            End If
        Next

        Dim oNewIdentifier As clRowIdentifier
        oNewIdentifier = Me.DataBlock.SaveForms(tabData.TabPages, moFillBase, , bIgnoreCurrentDataBlockData, oSaveSession)

        ' A different identifier after saving is selected in the explorer; Dirty is cleared during
        ' the selection and restored afterwards.
        If oNewIdentifier.Compare(moFillBase) = False Then
            Dim bDirty As Boolean = DataExplorer.Dirty
            DataExplorer.Dirty = False
            DataExplorer.SelectItem(oNewIdentifier, False)
            DataExplorer.Dirty = bDirty
        End If
    End Sub

    Public Sub ShowTab(ByVal nTab As Integer)
        ShowTab(CType(Me.tabData.TabPages(nTab), ucDataPaneTab), True)
    End Sub

    Public Function TryShowTab(ByVal strKey As String) As Boolean

        For Each oTab As ucDataPaneTab In tabData.TabPages
            If oTab.Name = strKey Then
                ShowTab(oTab, True)
                Return True
            End If
        Next
        Return False
    End Function

    Public Function TryShowTabWithTableId(ByVal strTableId As String) As Boolean

        For Each oTab As ucDataPaneTab In tabData.TabPages
            If oTab.GetMasterDetailForm(strTableId) IsNot Nothing Then
                ShowTab(oTab, True)
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub ShowTab(oFrm As frmDataPaneForm)
        ShowTab(oFrm.ParentTab, True)
    End Sub

    Private mbSelectingTab As Boolean = False

    ''' <summary>
    ''' Switches to a tab, embedding its child form on first use, and fills it if bFill is set and
    ''' it was not filled for the current row.
    ''' </summary>
    Public Sub ShowTab(ByVal oTab As ucDataPaneTab, ByVal bFill As Boolean)
        Try


            ' Setting SelectedIndex below raises tabData.Selecting, which calls back into this
            ' method; nested calls return here.
            If mbSelectingTab Then
                Exit Sub
            End If
            Me.Cursor = Cursors.WaitCursor
            If oTab Is ActiveTab Then
                Exit Sub
            End If
            mbSelectingTab = True

            If ActiveTab IsNot Nothing Then
                'Wenn ein tab gecancelt wurde, wird hier noch einmal LeavePane aufgerufen
                ActiveTab.ChildForm.LeavePane()
                ActiveTab.ChildForm.SendToBack()
            End If
            ' A tab without controls has not had its child form embedded yet.
            If oTab?.Controls?.Count = 0 Then
                InitChildForm(oTab)

            End If
            tabData.SelectedIndex = Me.Pages.IndexOf(oTab)

            ActiveTab = oTab

            ' A child form whose Tag contains "full", compared case-insensitively, expands the
            ' pane and marks btnExpand with "auto"; if the pane is already expanded with that
            ' mark, it collapses and the mark is cleared.
            If InStr(1, CStr(oTab.ChildForm.Tag), cstrExpandTag, CompareMethod.Text) > 0 Then
                If Me.Expanded = False Then
                    Me.Expanded = True
                    Me.btnExpand.Tag = "auto"
                Else
                    If CStr(Me.btnExpand.Tag) = "auto" Then
                        Me.Expanded = False
                        Me.btnExpand.Tag = ""
                    End If
                End If
            End If

            If bFill Then
                ActiveTab.ChildForm.EnterPane()

                Using frmIndeterminatedProgress.ShowProgress(ActiveTab)
                    If ActiveTab.ChildForm.Filled = False Then
                        Using mdTracer.TraceTimed("frmDataPaneForm.Fill", oTab.Name)
                            Using moSuppressChangedEvent.Lock
                                ActiveTab.ChildForm.ReadOnly = Me.ReadOnly OrElse ActiveTab.ChildForm.InitializedReadOnly
                                ActiveTab.ChildForm.Fill(clDataBlock.enFillMode.enFillFieldsAndLists, moFillBase)
                                ActiveTab.ChildForm.Filled = True
                            End Using
                        End Using
                    End If
                End Using
            End If
            RaiseEvent ShowForm(Me, oTab.ChildForm)
        Catch ex As OperationCanceledException
            tabData.SelectedTab = ActiveTab
        Catch ex As Exception
        Finally
            mbSelectingTab = False
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Embeds the child form as a plain control at the tab's top left; non-custom forms that are
    ''' not maximized are anchored on all sides to follow the tab's size, while maximized forms only
    ''' get the initial size and are resized in ucDataPaneTab.OnResize.
    ''' </summary>
    Private Sub InitChildForm(ByVal oTab As ucDataPaneTab)
        oTab.ChildForm.TopLevel = False
        oTab.ChildForm.Visible = True

        oTab.ChildForm.BringToFront()
        oTab.Controls.Add(oTab.ChildForm)  '//muss early bound sein, weil es sonst Probleme mit der LoadPaneForm gibt
        oTab.ChildForm.Location = New System.Drawing.Point(0, 0)
        If Not TypeOf oTab.ChildForm Is frmCustomForm AndAlso Not oTab.ChildForm.Maximize Then
            oTab.ChildForm.Anchor = AnchorStyles.Bottom Or AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            oTab.ChildForm.Size = oTab.ClientRectangle.Size
        Else
            If oTab.ChildForm.Maximize Then
                oTab.ChildForm.Size = oTab.ClientRectangle.Size
            End If
        End If

    End Sub
#End Region


    Public Sub tabData_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabData.SelectedIndexChanged
        Try
            Dim oTab = CType(Me.tabData.SelectedTab, ucDataPaneTab)
            If oTab IsNot Nothing AndAlso oTab.ChildForm IsNot Nothing Then
                oTab.ChildForm.SendToBack()
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    Private Sub btnExpand_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExpand.Click
        Me.Expanded = Not Me.Expanded
    End Sub

    ''' <summary>
    ''' Opens the tag manager for the current row when the user has the right, then rebuilds the
    ''' strip.
    ''' </summary>
    Private Sub btnTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTag.Click
        If Me.btnTag.Visible Then

            If RightsManager.CheckRight("mnuShowTagManager") Then
                Dim x As clRowIdentifier = Me.moFillBase
                Dim oDlg As New frmCustomFormDialog(Me.DataBlock, "Tag_Manager", _T("Hinweise und Sperren bearbeiten"), , , , "tag")
                oDlg.ShowAndFill(x, True, , Me.ParentForm)
                FillTag()
            Else
                ShowInfo(_T("Sie haben nicht ausreichende Berechtigungen für die Anzeige der Hinweise/Sperren."))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every user tab switch goes through ShowTab with filling enabled; DoEvents lets the page
    ''' paint before the handler returns.
    ''' </summary>
    Private Sub tabData_Selecting(sender As Object, e As TabControlCancelEventArgs) Handles tabData.Selecting
        If e.TabPage Is Nothing OrElse mbShutingDown OrElse Not Initialized Then
            Exit Sub
        End If

        Try
            Me.SuspendLayout()
            Me.ActiveControl = CType(e.TabPage, ucDataPaneTab)
            Me.ShowTab(CType(e.TabPage, ucDataPaneTab), True)
            System.Windows.Forms.Application.DoEvents()
        Finally
            Me.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Tab page that owns one child form and evaluates its own visibility and read-only state.
    ''' </summary>
    Public Class ucDataPaneTab
        Inherits Windows.Forms.TabPage

        Public WithEvents ChildForm As frmDataPaneForm
        Public ShowCondition As String
        Private mbReadOnly As Boolean = False

        Public Sub New()
            AutoScroll = True
            Padding = New Windows.Forms.Padding(0, 3, 0, 0)
        End Sub

        ''' <summary>
        ''' Returns the current scroll offset so focusing a control inside the page does not make it
        ''' scroll.
        ''' </summary>
        Protected Overrides Function ScrollToControl(activeControl As Control) As Point
            Return New Point(-Me.HorizontalScroll.Value, -Me.VerticalScroll.Value)
        End Function
        ''' <summary>
        ''' With a ShowCondition, the condition is evaluated against the explorer's data block, so
        ''' ChildForm and its DataPane must be set; without one the tab is always active.
        ''' </summary>
        Public ReadOnly Property Active As Boolean
            Get
                If Not IsEmpty(ShowCondition) Then
                    Return Me.ChildForm.DataPane.DataExplorer.DataBlock.ValidateCondition(ShowCondition)
                Else
                    Return True
                End If
            End Get
        End Property

        Public Shadows Property Enabled As Boolean
            Get
                Return MyBase.Enabled
            End Get
            Set(value As Boolean)
                MyBase.Enabled = value
            End Set
        End Property
        ''' <summary>
        ''' The child form is read-only when this flag or its InitializedReadOnly is set; ChildForm
        ''' must be assigned before this is set.
        ''' </summary>
        Public Property [ReadOnly] As Boolean
            Get
                Return mbReadOnly
            End Get
            Set(value As Boolean)
                mbReadOnly = value
                Me.ChildForm.ReadOnly = mbReadOnly OrElse Me.ChildForm.InitializedReadOnly
            End Set
        End Property

        ''' <summary>
        ''' Stretches a maximized child form to the client area, leaving room for a visible vertical
        ''' scroll bar and never going below its minimum size. For a client of 800x600 and a minimum
        ''' of 1000x400 the form becomes 1000x600 and AutoScroll is switched on because 1000 exceeds
        ''' 800.
        ''' </summary>
        Protected Overrides Sub OnResize(eventargs As EventArgs)
            Try
                Me.SuspendLayout()
                MyBase.OnResize(eventargs)
                If Me.ChildForm Is Nothing OrElse Not Me.ChildForm.Maximize OrElse Not Me.ChildForm.IsHandleCreated Then
                    Exit Sub
                End If
                Me.ChildForm.SetBounds(ChildForm.Left,
                                                    ChildForm.Top,
                                                    Max(ChildForm.MinimumSize.Width, ClientSize.Width - If(VerticalScroll.Visible, SystemInformation.VerticalScrollBarWidth, 0)),
                                                    Max(ChildForm.MinimumSize.Height, ClientSize.Height))

                Dim bAutoScroll As Boolean = (ChildForm.MinimumSize.Width > ClientSize.Width OrElse ChildForm.MinimumSize.Height > ClientSize.Height)
                If bAutoScroll <> AutoScroll Then
                    Me.AutoScroll = bAutoScroll
                End If
            Finally
                Me.ResumeLayout(True)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the child form only when it is a master-detail form for the given table id,
        ''' otherwise Nothing.
        ''' </summary>
        Public Function GetMasterDetailForm(ByVal strTableId As String) As frmMasterDetail
            Dim oResult As frmMasterDetail = Nothing
            If TypeOf Me.ChildForm Is frmMasterDetail Then
                Dim masterDetailForm = CType(Me.ChildForm, frmMasterDetail)
                If masterDetailForm.MasterDetail.TableID = strTableId Then
                    oResult = masterDetailForm
                End If
            End If
            Return oResult
        End Function

        ''' <summary>
        ''' Selects the row in the first master-detail control of the matching form; if the row is
        ''' missing, active-value filtering is turned off, then the rows are checked again and a
        ''' hint is shown when the row is still absent.
        ''' </summary>
        Public Sub SelectSubItem(ByVal oIdentifier As clRowIdentifier)
            Dim masterDetailForm = Me.GetMasterDetailForm(oIdentifier.TableID)
            If masterDetailForm Is Nothing Then
                Exit Sub
            End If
            For Each oControl In masterDetailForm.Controls
                If TypeOf oControl Is ucMasterDetail Then
                    Dim oMasterDetail As ucMasterDetail = CType(oControl, ucMasterDetail)
                    If Not oMasterDetail.Rows.ContainsKey(oIdentifier) Then
                        oMasterDetail.ShowActiveValues = False
                    End If
                    If oMasterDetail.Rows.ContainsKey(oIdentifier) Then
                        oMasterDetail.SelectRow(oIdentifier)
                    Else
                        ShowHint(_TF(
                            "Der Detaildatensatz {0} konnte im Masterdetail nicht selektiert werden. " &
                            "Die Filterbedingungen vom Masterdetail schließen diesen Datensatz aus.",
                            oIdentifier.WebFullID))
                    End If
                    Exit Sub
                End If
            Next

        End Sub
    End Class

End Class
