' Builds the form's menus, toolbars and ribbons from XML descriptions, registering each entry as a
' keyed action in the form's Actions dictionary and then binding those actions to handlers; it
' also drives the reminder list with its docked page, pop-up and toolbar. CreateBar walks an
' element's children recursively. It hands "ribbon" entries to CreateRibbon and imported custom
' forms to AddTabs or AddXElement, and it splices a per-user menu from the user's preference row
' in at a stored tab position through AddUserMenu. WireMenuActions only sees keys already in
' Actions, so it must run after the bars are built. The reminder handlers return early when
' mbWiedervorlageEnabled is false, and LoadCompleted restores the saved page and pop-up state
' before starting a requery.
Imports eAgentur
Imports xpExtender
Imports xpExtender.Data.Extensions

Namespace Global.eAgentur
Partial Public Class frmDataExplorerForm
  Inherits frmManagedForm
  Implements IMessageFilter




#Region "Form load and menu setup"

  ''' <summary>
  ''' Places the WPF ribbon of a "ribbon" entry in the tool strip and fills it. Kept apart from
  ''' CreateBar so that Mono never compiles a method that uses the WPF type.
  ''' </summary>
  Private Sub CreateRibbon(xeEntry As XElement, oBase As Object)
    ' The "stretch" attribute decides whether the ribbon fills the strip; a missing attribute is
    ' coalesced to "" and gives a non-stretched ribbon.
    Dim oRibbon As ucRibbon = CType(oBase, ucToolStrip).AddRibbon((Coalesce(AttrVal(xeEntry, "stretch"), "") = "fill"))
    ' An unnamed ribbon falls back to the name "ribbon".
    oRibbon.ribbon.Name = Coalesce(AttrVal(xeEntry, "name"), "ribbon")
    ' The ribbon's name is passed on as strRibbonName so that the user's menu preference for this
    ' particular ribbon can be matched inside CreateBar.
    CreateBar(xeEntry, oRibbon, Nothing, AttrVal(xeEntry, "name"))
    ' Runs only after all children are built, so the selection can skip tabs that were created
    ' disabled.
    oRibbon.SelectFirstEnabledTab()
  End Sub

  ''' <summary>
  ''' Adds every element child of MenuEntries to oBase and recurses into each created element, so
  ''' nested entries become its children. oParent is the element the items hang under (Nothing at
  ''' top level), and strRibbonName selects which entry of the user's menu preferences applies.
  ''' </summary>
  Public Sub CreateBar(MenuEntries As XElement,
                       oBase As Object,
                       oParent As clAction.clElement,
                       Optional strRibbonName As String = "")

    ' Counts tabs placed so far (tab-typed ribbon entries and imports), so the user menu can be
    ' inserted when this count reaches the stored position.
    Dim nRibbonPos As Integer = 0

    ' Reads the logged-on user's row from table "98"; its field "98812" holds an XML list of
    ' per-ribbon user menus.
    Dim xUserPreferences As clRowData = DataBlock.GetRow(User.LogonUserID, xtbl.US.Table.DefaultOwner, "98", False, False)
    Dim strMyMenu As String = ""
    Dim iUserMenuPosition As Integer = 0

    Dim xUserPreferencesXML As XElement = Nothing
    Dim field As clRowData.clFieldData
    field = xUserPreferences.FieldData("98812")
    ' An empty field skips parsing; any parse or read error is swallowed and leaves strMyMenu
    ' empty, so no user menu is inserted.
    If Not String.IsNullOrEmpty(field.ValueString) Then
      Try
        field = xUserPreferences.FieldData("98812")
        xUserPreferencesXML = XElement.Parse(field.ValueString)

        For Each xUserPreferencesEntry As XNode In xUserPreferencesXML.Nodes
          If TypeOf xUserPreferencesEntry Is XElement Then

            Dim xUserPreferencesEntryElement As XElement = CType(xUserPreferencesEntry, XElement)

            ' Only an entry whose name equals strRibbonName is taken; if several match, the last
            ' one's position and content win because each match overwrites the previous one.
            If AttrVal(xUserPreferencesEntryElement, "name").Equals(strRibbonName) Then
              iUserMenuPosition = MakeInt(AttrVal(xUserPreferencesEntryElement, "position"))

              ' The inner XML, meaning the child markup without the wrapping element, becomes the
              ' user's menu content.
              Dim reader As Xml.XmlReader = xUserPreferencesEntryElement.CreateReader()
              reader.MoveToContent()

              strMyMenu = reader.ReadInnerXml()
            End If
          End If
        Next

      Catch ex As Exception
        SilentlyIgnoreException(ex)
      End Try
    End If

    ' Only element nodes are processed; text and comment nodes are skipped.
    For Each xEntry As XNode In MenuEntries.Nodes
      If TypeOf xEntry Is XElement Then

        Dim xeEntry As XElement = CType(xEntry, XElement)

        ' blnAutoReset is fixed before any placeholder key is assigned, so only entries with a
        ' real name auto-reset.
        Dim strName As String = Coalesce(AttrVal(xeEntry, "name"))
        Dim strKey As String = strName
        Dim blnAutoReset As Boolean = IsNotEmpty(strKey)
        ' Unnamed entries get a placeholder key numbered by the current action count, e.g.
        ' "element12" when 12 actions exist.
        If String.IsNullOrEmpty(strKey) Then
          ' a3937 'Kein Programmcode' sollte die Dummy-Logik nicht stören
          strKey = "element" & Actions.Count.ToString ' Dummykeys, falls der Menutext in die Menübeschreibung abgewandert ist
        End If
        ' "btn" and "rib" prefixes are rewritten to "mnu", so "btnFileSave" and "ribFileSave"
        ' share the action "mnuFileSave", and WireMenuActions, which only binds "mnu" keys,
        ' reaches them.
        If strKey.StartsWith("btn") Then
          strKey = "mnu" & strKey.Substring(3)
        End If
        If strKey.StartsWith("rib") Then
          strKey = "mnu" & strKey.Substring(3)
        End If
        ' Every entry named "x" gets its own "dummy" key from the action count instead of
        ' colliding on one key.
        If strKey.Equals("x") Then
          ' a3937 'Kein Programmcode' sollte die Dummy-Logik nicht stören
          strKey = "dummy" & Actions.Count.ToString ' Dummykeys, falls der Menutext in die Menübeschreibung abgewandert ist
        End If

        Dim oAction As clAction = Nothing
        ' An existing action is reused, so a menu item and a toolbar button with the same key
        ' share one action and its state; only the first occurrence sets its description and
        ' initial enabled state.
        If Not Actions.TryGetValue(strKey, oAction) Then

          Dim strText As String = AttrVal(xeEntry, "text")
          strText = _T(strName, strText)
          ' ++ a3957
          If oParent IsNot Nothing Then
            ' The description gets the parent's description as a path prefix, e.g. "File" and
            ' "Save" give "File/Save".
            strText = oParent.Action.Description & "/" & strText
          End If
          ' -- a3957

          oAction = New clAction(strKey, strText, blnAutoReset)
          ' Actions first created under a disabled parent start disabled.
          If oParent IsNot Nothing AndAlso Not oParent.Enabled Then
            oAction.Enabled = False
          End If
          Actions.Item(strKey) = oAction

        End If

        ' The save action is exempted from being disabled automatically when clicked.
        If strKey = "mnuFileSave" Then
          oAction.AutoDisableOnClick = False
        End If

        Dim eType As clAction.enElementType
        Select Case xeEntry.Name
          Case "toolitem" : eType = clAction.enElementType.enToolbarElement
          Case "menuitem" : eType = clAction.enElementType.enMenuElement
          ' Ribbon items put into a tool strip (under Mono) become its tool-strip items.
          Case "ribbonitem" : eType = If(TypeOf oBase Is ToolStrip, clAction.enElementType.enToolbarElement, clAction.enElementType.enRibbonElement)
          ' A ribbon entry builds its own container and is not itself added as an element, hence
          ' the Continue For after it.
          Case "ribbon"
            ' Mono has no WPF: there the ribbon's items go into the tool strip itself.
            If Type.GetType("Mono.Runtime") Is Nothing Then CreateRibbon(xeEntry, oBase) Else CreateBar(xeEntry, oBase, Nothing, AttrVal(xeEntry, "name"))
            Continue For
        End Select

        ' The import attribute is accepted in either casing.
        Dim strImport As String = MakeText(Coalesce(AttrVal(xeEntry, "import"), AttrVal(xeEntry, "Import")))

        ' When a user menu exists, each tab-typed ribbon entry or import is a possible insertion
        ' point: if the count so far equals the stored position the user menu goes here and the
        ' count advances by its tab count, otherwise the count advances by one. Example: position
        ' 2 inserts the menu at the third such entry.
        If eType = clAction.enElementType.enRibbonElement AndAlso (EqualsCI(AttrVal(xeEntry, "type"), "Tab") OrElse IsNotEmpty(strImport)) Then
          If Not String.IsNullOrEmpty(strMyMenu) Then
            If iUserMenuPosition = nRibbonPos Then
              nRibbonPos += AddUserMenu(oBase, oParent, strMyMenu)
            Else
              nRibbonPos += 1
            End If
          End If
        End If

        If IsNotEmpty(strImport) Then

          ' An import names a stored custom form whose XML holds ribbon items.
          Dim xCusForm As XElement = XElement.Parse(GetCustomForm(DataBlock, strImport).XML)
          Dim strCusType As String = String.Empty

          ' The type of the first "ribbonitem" child decides how the whole imported form is added.
          For Each xUserPreferencesEntry As XElement In xCusForm.Nodes
            If xUserPreferencesEntry.Name.LocalName.Equals("ribbonitem") Then
              strCusType = AttrVal(xUserPreferencesEntry, "type")
              Exit For
            End If

          Next

          ' A "Group" form adds its elements directly under the current parent with no element of
          ' its own; any other form is treated as a set of tabs, and those tabs count toward
          ' nRibbonPos.
          If IsNotEmpty(strCusType) AndAlso strCusType.Equals("Group") Then
            For Each xEntry2 As XNode In xCusForm.Nodes
              If TypeOf xEntry2 Is XElement Then

                AddXElement(CType(xEntry2, XElement), oBase, oParent)
              End If
            Next
            Continue For
          Else
            nRibbonPos += AddTabs(oBase, oParent, xCusForm)
          End If

        Else

          ' Creates the visual element for the action in oBase under oParent; the element's text
          ' is translated from name and text again, without the parent path prefix used for the
          ' description.
          Dim Me1 As clAction.clElement = oAction.AddElement(eType,
                                                        _T(strName, AttrVal(xeEntry, "text")),
                                                        AttrVal(xeEntry, "type"),
                                                        strKey,
                                                        AttrVal(xeEntry, "icon"),
                                                        AttrVal(xeEntry, "size"),
                                                        oBase,
                                                        oParent,
                                                        AttrVal(xeEntry, "shortcut")
                                                        )
          If oParent IsNot Nothing AndAlso Not oParent.Enabled Then
            Me1.Enabled = False
          End If

          If Me1 IsNot Nothing Then
            ' Recursing with the new element as parent nests this entry's children under it, and
            ' the ribbon name is passed down unchanged.
            CreateBar(xeEntry, oBase, Me1, strRibbonName)
            ' Table and targetTab are what Navigator later uses to pick the form and tab.
            oAction.Table = AttrVal(xeEntry, "table")
            oAction.TargetTab = AttrVal(xeEntry, "targetTab")
            If IsNotEmpty(AttrVal(xeEntry, "tooltip")) Then
              oAction.ToolTipText = _T(AttrVal(xeEntry, "tooltip"))
            End If

            If IsNotEmpty(AttrVal(xeEntry, "shortcut")) Then
              ' Shortcuts maps the parsed key combination to the action key; a later entry with
              ' the same shortcut replaces an earlier one.
              Me.Shortcuts(clAction.ParseShortcutKeys(AttrVal(xeEntry, "shortcut"))) = oAction.Key
            End If
            If IsNotEmpty(AttrVal(xeEntry, "visible")) Then
              ' Visibility is only changed when the attribute is present.
              Me1.Visible = MakeBool(AttrVal(xeEntry, "visible"))
            End If
          End If
        End If

      End If
    Next

  End Sub

  ''' <summary>
  ''' Wraps the user's menu markup in a single "Mein Menü" tab under an "xml" root and adds it
  ''' through AddTabs. It returns the number of tabs added, and returns 0 when the markup is empty
  ''' or unparsable, which leaves the caller's position count unchanged.
  ''' </summary>
  Public Function AddUserMenu(oBase As Object, oParent As clAction.clElement, strUserMenu As String) As Integer

    Dim xUserMenuTab As XElement

    If IsNotEmpty(strUserMenu) Then
      Try
        ' The fixed name "ribMeinMenü" becomes the key "mnuMeinMenü" through the prefix rewrite in
        ' AddXElement.
        xUserMenuTab = XElement.Parse($"<xml><ribbonitem name=""ribMeinMenü"" type=""Tab"" text=""Mein Menü"" icon="""" table="""">{strUserMenu}</ribbonitem></xml>")
      Catch ex As Exception
        ' A parse failure is logged together with the user ID rather than ignored, and no tab is
        ' added.
        LogException($"Mein Menü Konfiguration beim Benutzer {User.LogonUserID} konnte nicht geparst werden.", ex)
        Return 0
      End Try
    Else
      Return 0
    End If

    Return AddTabs(oBase, oParent, xUserMenuTab)

  End Function

  ''' <summary>
  ''' Adds each element child of oTabElement through AddXElement and returns how many of them have
  ''' type "Tab", compared case-insensitively. Nothing is added unless some child has a child that
  ''' itself has elements, i.e. three levels deep. Example: a Tab holding only an empty Group
  ''' returns 0 and adds nothing.
  ''' </summary>
  Private Function AddTabs(oBase As Object, oParent As clAction.clElement, oTabElement As XElement) As Integer

    Dim iTabs As Integer = 0

    Dim bHasTabs As Boolean = False

    For Each xEntry2 As XNode In oTabElement.Nodes

      If TypeOf xEntry2 Is XElement Then
        Dim xeEntryTab As XElement = CType(xEntry2, XElement)
        If xeEntryTab.HasElements() Then
          For Each xEntry3 As XNode In xeEntryTab.Nodes
            If TypeOf xEntry3 Is XElement AndAlso CType(xEntry3, XElement).HasElements() Then
              bHasTabs = True
              Exit For
            End If
          Next
          If bHasTabs Then Exit For
        End If
      End If
    Next

    If Not bHasTabs Then
      Return iTabs
    Else
      For Each xEntry2 As XNode In oTabElement.Nodes

        If TypeOf xEntry2 Is XElement Then
          Dim xeEntryTab = CType(xEntry2, XElement)
          If EqualsCI(AttrVal(xeEntryTab, "type"), "Tab") Then
            iTabs += 1
          End If
          ' Every element child is added, including ones that are not tabs, but only Tab-typed
          ' ones are counted.
          AddXElement(xeEntryTab, oBase, oParent)
        End If
      Next
      Return iTabs
    End If
  End Function

  ''' <summary>
  ''' Repeats CreateBar's key derivation and action registration for a single element. Only
  ''' "ribbonitem" elements get a visual element; other names just register the action. The
  ''' element's children are built by CreateBar with the new element as parent.
  ''' </summary>
  Public Sub AddXElement(xEntry As XElement, oBase As Object, oParent As clAction.clElement)
    Dim strName As String = Coalesce(AttrVal(xEntry, "name"))
    Dim strKey As String = strName
    Dim blnAutoReset As Boolean = IsNotEmpty(strKey)
    If String.IsNullOrEmpty(strKey) Then
      ' Placeholder keys come from the same action count as in CreateBar, so both share one
      ' numbering.
      strKey = "element" & Actions.Count.ToString ' Dummykeys, falls der Menutext in die Menübeschreibung abgewandert ist
    End If
    If strKey.StartsWith("btn") Then
      strKey = "mnu" & strKey.Substring(3)
    End If
    If strKey.StartsWith("rib") Then
      strKey = "mnu" & strKey.Substring(3)
    End If
    If strKey.Equals("x") Then
      strKey = "dummy" & Actions.Count.ToString ' Dummykeys, falls der Menutext in die Menübeschreibung abgewandert ist
    End If

    Dim oAction As clAction = Nothing
    If Not Actions.TryGetValue(strKey, oAction) Then
      Dim strText As String = AttrVal(xEntry, "text")
      strText = _T(strName, strText)
      If oParent IsNot Nothing Then
        strText = oParent.Action.Description & "/" & strText
      End If
      oAction = New clAction(strKey, strText, blnAutoReset)
      If oParent IsNot Nothing AndAlso Not oParent.Enabled Then
        oAction.Enabled = False
      End If
      Actions.Item(strKey) = oAction
    End If

    If strKey = "mnuFileSave" Then
      oAction.AutoDisableOnClick = False
    End If

    If xEntry.Name = "ribbonitem" Then
      Dim eType As clAction.enElementType
      ' In a tool strip the item becomes a toolbar element, and in a ribbon a ribbon element.
      eType = If(TypeOf oBase Is ToolStrip, clAction.enElementType.enToolbarElement, clAction.enElementType.enRibbonElement)

      Dim bChecked As Boolean = False

      ' For toggle buttons the checked state is captured before the element and its children are
      ' built and written back afterwards, so the action keeps its prior state whatever creation
      ' does to Checked.
      If AttrVal(xEntry, "type") = "ToggleButton" Then
        bChecked = Actions(strKey).Checked
      End If

      Dim Me1 As clAction.clElement = oAction.AddElement(eType,
                                                        _T(strName, AttrVal(xEntry, "text")),
                                                        AttrVal(xEntry, "type"),
                                                        strKey,
                                                        AttrVal(xEntry, "icon"),
                                                        AttrVal(xEntry, "size"),
                                                        oBase,
                                                        oParent,
                                                        AttrVal(xEntry, "shortcut")
                                                        )

      If Me1 IsNot Nothing Then
        ' The nested CreateBar gets the default empty ribbon name, so user menus are matched
        ' against that instead of a ribbon's name.
        CreateBar(xEntry, oBase, Me1)
        ' Unlike in CreateBar, targetTab and tooltip are not read for elements added here.
        oAction.Table = AttrVal(xEntry, "table")

        If IsNotEmpty(AttrVal(xEntry, "shortcut")) Then
          Me.Shortcuts(clAction.ParseShortcutKeys(AttrVal(xEntry, "shortcut"))) = oAction.Key
        End If
        If IsNotEmpty(AttrVal(xEntry, "visible")) Then
          Me1.Visible = MakeBool(AttrVal(xEntry, "visible"))
        End If
      End If

      If AttrVal(xEntry, "type") = "ToggleButton" Then
        Actions(strKey).Checked = bChecked
      End If
    End If

  End Sub

  ''' <summary>
  ''' For each action whose key starts with "mnu", sets Intent by the first rule that applies: a
  ''' public method named exactly like the key, invoked with the action as its argument; else
  ''' Navigator when a table is set; else the lookup dialog for the two lookup prefixes. Keys left
  ''' unbound are collected and traced.
  ''' </summary>
  Public Sub WireMenuActions()
    Dim strMenuActionsIgnored As String = ""

    Dim i As KeyValuePair(Of String, clAction)
    For Each i In Me.Actions
      Dim strKey As String = i.Key
      If strKey.StartsWith("mnu") Then
        ' GetMethods returns only public methods and the name match is case-sensitive, so a
        ' handler such as mnuNewProcess must be public with one parameter; with overloads, the
        ' first one found wins.
        Dim mi As Reflection.MethodInfo = Array.Find(Me.GetType.GetMethods(), Function(m) m.Name = strKey)
        If mi IsNot Nothing Then
          ' The lambda captures the mi declared inside this iteration, so each action invokes its
          ' own method.
          i.Value.Intent = Sub(A)
                             mi.Invoke(Me, {A})
                           End Sub
        ElseIf IsNotEmpty(i.Value.Table) Then
          i.Value.Intent = AddressOf Navigator
        ElseIf strKey.StartsWithAnyOfCI("mnuEditLookup",
                                        "mnuMandatorManagementConfigurationParameterEditLookup") Then

          ' strKey is declared inside the loop body, so each lambda opens the lookup for its own
          ' key.
          i.Value.Intent = Sub(A)
                             Me.OpenLookupDialog(strKey)
                           End Sub

        Else
          strMenuActionsIgnored &= strKey & vbNewLine

        End If
      End If
    Next
    ' The unbound keys are traced as one newline-separated list.
    mdTracer.Trace("Nicht gefundene Menuaktionen", strMenuActionsIgnored, "")
  End Sub

  ''' <summary>
  ''' Strips the menu prefix to get the lookup list name, e.g. "mnuEditLookupCountries" gives
  ''' "Countries", then shows its editor and reselects the current item when the dialog returns
  ''' True, so the display reflects the edits.
  ''' </summary>
  Public Sub OpenLookupDialog(strKey As String)

    Me.DataExplorer.NotifyBeforeSelChange()

    ' Both prefix checks are case-insensitive; the longer prefix does not start with the shorter
    ' one, so their order does not matter.
    If strKey.StartsWithCI("mnuEditLookup") Then
      strKey = strKey.Substring("mnuEditLookup".Length)
    ElseIf strKey.StartsWithCI("mnuMandatorManagementConfigurationParameterEditLookup") Then
      strKey = strKey.Substring("mnuMandatorManagementConfigurationParameterEditLookup".Length)
    End If

    If LookupList.ShowEditDialog(strKey, Me) Then
      Me.DataExplorer.ReselectItem(True)
    End If

  End Sub

#End Region

#Region "Navigation"

  ''' <summary>
  ''' Intent for actions that carry a table. The target form is chosen in order: this form if the
  ''' action has a target tab; else the form GetForm finds for the table; else this form if one of
  ''' its explorer tabs lists the table. If none is found, nothing happens.
  ''' </summary>
  Public Sub Navigator(sender As clAction)

    Dim form As frmDataExplorerForm
    form = Nothing

    If IsNotEmpty(sender.TargetTab) Then
      form = Me
    End If

    ' Look for mdi forms
    If form Is Nothing Then form = GetForm(Me.DataBlock, sender.Table)

    ' Look for external population forms
    If form Is Nothing Then
      Dim oItem = Me.DataExplorer.Config.Tabs.FirstOrDefault(Function(item)
                                                               Return item.Tables.Contains(sender.Table)
                                                             End Function)
      'Unser aktuelles Formular besitzt die PopulationsForm oder Tabellenaufruf => entsprechen Tab anzeigen -> data must be contained on the same form
      If oItem IsNot Nothing Then
        form = Me
      End If
    End If

    If form IsNot Nothing Then
      If form.Visible Then
        form.BringToFront()
        ' An empty target tab is passed as Nothing, so ShowTab and ShowWithPos receive no tab name
        ' rather than an empty string.
        form.DataExplorer.ShowTab(sender.Table, -1, If(IsEmpty(sender.TargetTab), Nothing, sender.TargetTab))
      Else
        form.ShowWithPos(sender.Table, -1, If(IsEmpty(sender.TargetTab), Nothing, sender.TargetTab))
      End If
      If form.DataExplorer.ActiveTab IsNot Nothing Then
        If form.DataExplorer.ActiveTab.ActiveDataPane IsNot Nothing Then
          ' The action key minus its three-letter prefix names a sub-tab of the active pane, e.g.
          ' "mnuAddresses" gives "Addresses"; if no such sub-tab exists, the first one is shown.
          If form.DataExplorer.ActiveTab.ActiveDataPane.TryShowTab(sender.Key.Substring(3)) = False Then
            form.DataExplorer.ActiveTab.ActiveDataPane.ShowTab(0)
          End If
        End If
      End If
    End If
  End Sub
#End Region

#Region "Für Wiedervorlage"

  ''' <summary>
  ''' Forwards a record change to the running main form's reminder list; it is skipped in console
  ''' mode, and any exception is swallowed so the caller is not interrupted.
  ''' </summary>
  Private Sub OnCurrentRecordChanged()
    If Not Me.mbWiedervorlageEnabled Then Return
    Try
      If Not ConsoleOnly Then
        GetRunningMainForm.moWiedervorlageList.OnCurrentRecordChanged(True)
      End If
    Catch e As Exception
      SilentlyIgnoreException(e)
    End Try
  End Sub

  ''' <summary>
  ''' Starts an asynchronous requery of the main form's reminder list, with the same enabled,
  ''' console and exception handling as OnCurrentRecordChanged.
  ''' </summary>
  Public Sub WiedervorlageRequery()
    If Not Me.mbWiedervorlageEnabled Then Return
    Try
      If Not ConsoleOnly Then
        GetRunningMainForm.moWiedervorlageList.BeginAsynchronousRequery()
      End If
    Catch e As Exception
      SilentlyIgnoreException(e)
    End Try
  End Sub

#Region "Wiedervorlagen Buttons"

  ''' <summary>
  ''' Dockbares Formular mit Wiedervorlagen anzeigen
  ''' </summary>
  ''' <param name="sender"></param>
  Public Sub mnuExtrasWiedervorlage(sender As Object)

    ' Reached through WireMenuActions because the method name matches the action key.
    If Not Me.mbWiedervorlageEnabled Then Return
    ToggleReminderPage()

  End Sub

  Public Sub mnuExtrasWiedervorlageToolbar(sender As Object)
    ' Reached through WireMenuActions by name; it only shows a hint.
    ShowHint(_T(""))
  End Sub

  Public Sub mnuNewProcess(sender As Object)
    ' Public so WireMenuActions binds it; the returned process is discarded here.
    Me.CreateNewProcess()
  End Sub

  ''' <summary>
  ''' Wiedervorlagen anzeigen als Popup (kommt unten rechts ins Bild wenn eine neue registrierten Wiedervorlage 
  ''' kommt oder auch wenn einmal vorhandene Wiedervorlagen durch Stellen/Neustart freigegebn werden)
  ''' </summary>
  ''' <param name="sender"></param>
  Public Sub mnuExtrasWiedervorlagePopUp(sender As Object)

    If Not Me.mbWiedervorlageEnabled Then Return
    ToggleReminderPopUp()

  End Sub

  ''' <summary>
  ''' Dialog zum Starten neuer Prozesse
  ''' </summary>
  ''' <returns></returns>
  Public Function CreateNewProcess() As clProcess
    ' Asks the user to pick a process definition for the selected record and starts it as a web
    ' process after confirmation or as a local process. It returns Nothing when there is no
    ' record, when the dialog is cancelled or yields an empty choice, when the confirmation is
    ' declined, or when the record's table is not among the targets.
    Dim strNewProcess As String = Nothing
    Dim dlFrmCombo As frmComboBoxBox = New frmComboBoxBox(Me.DataBlock)

    Dim xCurrent As clRowIdentifier = DataExplorer.ActiveTab.SelectedItem
    ' The reminder dropdown is opened before any checks, so it stays open even when the method
    ' returns early.
    WiedervorlageListDroppedDown = True

    If xCurrent Is Nothing OrElse IsEmpty(xCurrent.Key) Then
      ShowInfo(_T(""),
                   _T(""))
      Return Nothing

    End If

    'Filtern:8605 nach A0807 = empty aus A0807
    'Filtern:8605 nach A0805 = 0

    Dim strAllProcesses As String = "list,A0800,A0800"

    Dim liFilters As New List(Of String)
    ' With table ID "AD" the data source becomes
    ' "list,A0800,A0800|listfilter,(A0807,empty?A0807,~%AD%)+A0805,0".
    liFilters.Add($"(A0807,empty?A0807,~%{xCurrent.TableID}%)")
    liFilters.Add("A0805," & 0)

    ' The list always holds two filters at this point, so the filter part is always appended.
    If liFilters.Count > 0 Then strAllProcesses = strAllProcesses & "|listfilter," & String.Join("+", liFilters)

    ' The process chosen last time, stored under "NewProcessType", is preselected.
    If dlFrmCombo.Ask(_T(""),
                      "Mögliche Prozesse:", ' Message
                      strAllProcesses, ' Datenquelle 
                      GetSetting("NewProcessType", ""), ' Last value (unbedingt speichern, Benutzerfreundlichkeit!)
                      strNewProcess,
                      frmComboBoxBox.enComboBoxData.enIsTag,
                      Me,
                      frmComboBoxBox.enStyle.enCombo,
                      True,
                      "Beschreibung:",
                      Sub()
                      End Sub) Then
      If strNewProcess = "" Then
        Return Nothing
      End If

      ' Field A0808 of the chosen definition, read with the process table's default owner, selects
      ' the web-portal path when it equals 2.
      If MakeInt(Me.DataBlock.GetDomFirst("A0808", {New String() {"A0000", strNewProcess}, New String() {"A0999", xtbl.PZ.Table.DefaultOwner}})) = 2 Then

        ' Only a result of 1000 starts the web process; any other answer returns Nothing.
        If ShowInfo(_T(""),
                   _TF("Es wurde ein Prozess für das Web-Portal ausgewählt. Soll dieser wirklich für den ausgewählten Datensatz {0} gestartet werden ?", Me.DataBlock.GetRecordCaption(xCurrent)),
                   Nothing,
                   Nothing,
                   {_T(""), _T("")}) = 1000 Then
          Return clProcess.StartWebProcess(Me.DataBlock, strNewProcess, xCurrent)
        Else
          Return Nothing
        End If

      End If

      Dim oProcess As New clProcess(Me.DataBlock, strNewProcess, xCurrent)

      ' An empty TargetTables allows any table; otherwise the record's table must be listed.
      If IsNotEmpty(oProcess.TargetTables) AndAlso Not oProcess.TargetTables.Contains(xCurrent.TableID) Then
        ShowInfo(_T(""),
                 _T(""))

        Return Nothing
      End If

      oProcess.CheckAction()

      ' After the check, a hidden reminder page is opened, while a visible one is just refreshed
      ' for the current record.
      If Not Me.DataExplorer.DockingFormVisible Then
        ToggleReminderPage()
      Else
        OnCurrentRecordChanged()
      End If

      ' Web starts return earlier, so only local starts update the remembered choice.
      SetSetting("NewProcessType", strNewProcess)

      Return oProcess
    End If


    Return Nothing
  End Function

  ''' <summary>
  ''' Flips the docked reminder page: it either disposes the list control and hides the dock, or
  ''' creates a new list control bound to the shared moWiedervorlageList and docks it. Load and
  ''' close pass bSave False so restoring or closing does not overwrite the stored preference.
  ''' </summary>
  Public Sub ToggleReminderPage(Optional bSave As Boolean = True)

    If Not Me.mbWiedervorlageEnabled Then Return
    If Me.DataExplorer.DockingFormVisible Then
      CType(Me.DataExplorer.DockingControl, ucWiedervorlageList).DisposeControl()
      Me.DataExplorer.HideDockingForm()
      If bSave Then SetSetting("WiedervorlageVisible", False)
    Else
      Dim C As New ucWiedervorlageList(Me.DataBlock)
      C.List = Me.moWiedervorlageList
      Me.DataExplorer.ShowDockingForm(C)
      If bSave Then SetSetting("WiedervorlageVisible", True)
    End If

    ' The menu check mark mirrors the dock's actual visibility after the toggle.
    If Me.Actions.ContainsKey("mnuExtrasWiedervorlage") Then _
      Me.Actions("mnuExtrasWiedervorlage").Checked = Me.DataExplorer.DockingFormVisible

  End Sub

  ''' <summary>
  ''' Requires a control named "WiedervorlageDropdownButton" on the main container's parent form and
  ''' does nothing without it; the background and separator painting are set up even when reminders
  ''' are disabled, the toolbar only when they are enabled.
  ''' </summary>
  Public Sub InitReminderToolbar()

    Dim pnlListContainer As Panel = GetWiedervorlageListContainer()?.HostingPanel

    If pnlListContainer Is Nothing Then Exit Sub

    pnlListContainer.BackColor = SystemColors.Window
    AddHandler pnlListContainer.Paint, AddressOf WiedervorlageListContainer_Paint

    If Me.mbWiedervorlageEnabled Then
      Dim WiedervorlageToolBar = New ucWiedervorlageToolbarList(Me.DataBlock, Me.moWiedervorlageList) With {
          .Dock = DockStyle.Fill,
          .Location = GetAutoScaled(New Point(3, 3)),
          .Name = "tsProcess",
          .TabIndex = 300,
          .GripStyle = ToolStripGripStyle.Hidden
        }
      pnlListContainer.Controls.Add(WiedervorlageToolBar)
      pnlListContainer.Visible = True

      CType(Me.GetWiedervorlageListContainer(), ucWiedervorlageSeitenleisteDropdownlist).Visible = True

    End If
  End Sub

  ''' <summary>
  ''' Draws a one-pixel light gray line down the panel's left edge as a separator.
  ''' </summary>
  Private Sub WiedervorlageListContainer_Paint(sender As Object, e As PaintEventArgs)
    Dim oPanel As Panel = CType(sender, Panel)
    Using pen As New Pen(Color.LightGray, 1)
      e.Graphics.DrawLine(pen, 0, 0, 0, oPanel.Height)
    End Using
  End Sub

  ''' <summary>
  ''' Flips the pop-up flag and keeps the menu check and stored setting in step; the reminder is
  ''' shown only when the flag turns on.
  ''' </summary>
  Public Sub ToggleReminderPopUp(Optional bSave As Boolean = True)
    If Not Me.mbWiedervorlageEnabled Then Exit Sub
    mbPopUpActivated = Not mbPopUpActivated
    If Me.Actions.ContainsKey("mnuExtrasWiedervorlagePopUp") Then _
      Me.Actions("mnuExtrasWiedervorlagePopUp").Checked = mbPopUpActivated
    If bSave Then SetSetting("WiedervorlagePopUpEnabled", mbPopUpActivated)
    If mbPopUpActivated Then ShowReminder()
  End Sub

  ''' <summary>
  ''' On load: syncs the reminder list with the current selection, restores the docked page without
  ''' saving, builds the toolbar, restores the pop-up, then starts a requery and marks startup as
  ''' done.
  ''' </summary>
  Private Sub frmFrameDataExplorerForm_LoadCompleted(sender As Object, e As EventArgs) Handles Me.LoadCompleted
    If Not Me.mbWiedervorlageEnabled Then Return

    If Me.DataExplorer?.ActiveTab IsNot Nothing Then
      frmDataExplorerForm_ItemSelected(Me.DataExplorer,
                                       Me.DataExplorer.ActiveTab.SelectedItem)
    End If

    If GetSetting("WiedervorlageVisible", False) Then
      ToggleReminderPage(False)
    End If

    Me.InitReminderToolbar()

    ' a1663  Eine Requery anstossen, die Liste dann im Banner anzeigen
    If GetSetting("WiedervorlagePopUpEnabled", False) Then
      ToggleReminderPopUp(True)
    End If
    Me.moWiedervorlageList.BeginAsynchronousRequery(False)

    ' a1663  sollte auf der repobasis erfolgen
    StartupProgress.Done()
  End Sub

  ''' <summary>
  ''' Repeated selections are debounced: the same row again within 500 ms is ignored, e.g. selected
  ''' at 0 ms, ignored at 300 ms, forwarded at 600 ms; a different row is always forwarded.
  ''' </summary>
  Private Sub frmDataExplorerForm_ItemSelected(Sender As ucDataExplorer, e As clRowIdentifier) Handles Me.ItemSelected
    If Not Me.mbWiedervorlageEnabled Then Return
    If Me.mridLastTimeItemSelectedRowIdentifier Is Nothing OrElse Not (Me.mridLastTimeItemSelectedRowIdentifier = e) OrElse Now.Subtract(Me.mdtLastTimeItemSelected).TotalMilliseconds > 500 Then
      Me.moWiedervorlageList.OnCurrentRecordChanged(False, e)
      Me.mdtLastTimeItemSelected = Now
      Me.mridLastTimeItemSelectedRowIdentifier = e
    End If
  End Sub

  ''' <summary>
  ''' BeginInvoke posts the work to the UI thread, so the process runner starts after this event
  ''' handler returns; cancelling discards changes.
  ''' </summary>
  Private Sub moWiedervorlageList_ShowActionDialog(sender As Windows.Forms.Control, oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction) Handles moWiedervorlageList.ActionDialogNeeded
    If Not Me.mbWiedervorlageEnabled Then Return

    Me.BeginInvoke(Sub()
                     Dim oRunner As New clProcessRunner(Me.DataBlock, oProcess)
                     oRunner.CancelMode = clProcessRunner.enCancel.enCancelAndDontSave

                     Dim cApiProcess As clProcess = oRunner.oApiProcess.StartProcessNow()
                     oRunner.oApiProcess.Visible = True

                     ' sonst wird man danach durch die Prozesse gewischt
                     Me.moWiedervorlageList.BeginAsynchronousRequery(True)
                   End Sub)

  End Sub

  ''' <summary>
  ''' Passes the finished list to the dropdown container; the null-conditional call skips this when
  ''' the container is absent.
  ''' </summary>
  Public Sub moWiedervorlageList_RequeryFinished() Handles moWiedervorlageList.RequeryFinished
    GetWiedervorlageListContainer()?.WiedervorlageListRequeryFinished(Me.moWiedervorlageList)
  End Sub
#End Region

  ''' <summary>
  ''' Closing with the page docked hides it without saving, so the stored preference still reopens
  ''' it next time; errors are logged so the close continues.
  ''' </summary>
  Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
    If Me.DataExplorer?.DockingFormVisible AndAlso Me.mbWiedervorlageEnabled Then
      Try
        ToggleReminderPage(False)
      Catch ex As Exception
        LogException("frmMeldungen.OnClosed ToggleReminderPage", ex)
      End Try
    End If

    MyBase.OnClosed(e)
  End Sub

  ''' <summary>
  ''' TryCast yields Nothing when the named control is missing or of another type, and callers check
  ''' for that.
  ''' </summary>
  Private Function GetWiedervorlageListContainer() As ucWiedervorlageSeitenleisteDropdownlist
    If GetMainContainer()?.ParentForm Is Nothing Then Return Nothing
    Return TryCast(GetMainContainer().ParentForm.Controls.Item("WiedervorlageDropdownButton"), ucWiedervorlageSeitenleisteDropdownlist)
  End Function

  ''' <summary>
  ''' Nothing returned from a Boolean getter converts to False; the setter does nothing when the
  ''' container is absent.
  ''' </summary>
  Public Property WiedervorlageListDroppedDown As Boolean
    Get
      If GetWiedervorlageListContainer() Is Nothing Then Return Nothing
      Return GetWiedervorlageListContainer().Visible
    End Get
    Set(value As Boolean)
      If GetWiedervorlageListContainer() Is Nothing Then Exit Property
      GetWiedervorlageListContainer().Visible = value
    End Set
  End Property

#End Region

End Class
End Namespace
