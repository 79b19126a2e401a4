' Builds and manages a WPF ribbon user control that is hosted inside a Windows Forms ToolStrip.
' AddElement creates tabs, groups, buttons and menu items on demand and wires their clicks to
' caller-supplied actions. AttachToToolbar wraps the control in an ElementHost and keeps the
' minimized state of every ribbon in the same strip in step. Button-like elements get a context
' menu entry that adds them to, or removes them from, a per-user "Mein Menü" group. That group is
' stored as XML in a user data field, which the click handler rewrites and saves.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media.Effects
Imports eAgentur.Net.Tools
Imports mimevel.interfaces

Public Class ucRibbon
    ''' <summary>
    ''' ToolStrip host that sizes its control to fill the width its owner strip has left over, so a
    ''' hosted ribbon stretches across the toolbar.
    ''' </summary>
    Public Class StretchingToolbarRibbonContainer
        Inherits System.Windows.Forms.ToolStripControlHost
        Public Sub New(oCtl As System.Windows.Forms.Control)
            MyBase.New(oCtl)
        End Sub

        ''' <summary>
        ''' Width is the owner's display width minus the overflow button, if visible, and every
        ''' other non-overflowed item with margins, floored at 300. For example, 1200 minus 22 for
        ''' the overflow button minus items of 104 and 54 gives 1020. Only the width is replaced;
        ''' the height comes from the base preferred size. Items on the overflow menu or in a
        ''' vertical strip get DefaultSize.
        ''' </summary>
        Public Overrides Function GetPreferredSize(ByVal constrainingSize As System.Drawing.Size) As System.Drawing.Size
            If Me.IsOnOverflow OrElse Me.Owner.Orientation = System.Windows.Forms.Orientation.Vertical Then
                Return Me.DefaultSize
            End If

            Dim i = Me.Owner.DisplayRectangle.Width
            If Me.Owner.OverflowButton.Visible Then
                i = i - Me.Owner.OverflowButton.Width - Me.Owner.OverflowButton.Margin.Horizontal
            End If
            For Each item As System.Windows.Forms.ToolStripItem In Me.Owner.Items
                If Not item.IsOnOverflow AndAlso item IsNot Me Then
                    i = i - item.Width - item.Margin.Horizontal
                End If
            Next
            If i < 300 Then i = 300
            Dim preferredSize = MyBase.GetPreferredSize(constrainingSize)
            preferredSize.Width = i
            Return preferredSize
        End Function
    End Class

    ''' <summary>
    ''' Plain ToolStrip host without the stretching width logic; AttachToToolbar uses this one.
    ''' </summary>
    Public Class ToolbarRibbonContainer
        Inherits System.Windows.Forms.ToolStripControlHost
        Public Sub New(oCtl As System.Windows.Forms.Control)
            MyBase.New(oCtl)
        End Sub
        Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
            MyBase.OnLayout(e)
        End Sub
    End Class

    Public Class MyRibbonButton
        Inherits RibbonButton

        ''' <summary>
        ''' CoerceValue re-runs the ContextMenu property's coercion so the button picks up its
        ''' ribbon context menu. The result is then read back as a RibbonContextMenu, and DirectCast
        ''' throws if it is another type.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            CoerceValue(FrameworkElement.ContextMenuProperty)
            Dim contextMenu1 = DirectCast(GetValue(FrameworkElement.ContextMenuProperty), RibbonContextMenu)
        End Sub

    End Class

    ''' <summary>
    ''' Creates one ribbon element by type name and returns it, or returns Nothing for an unknown
    ''' type. An empty strType means "Tab" when there is no parent and "Button" otherwise. Tab,
    ''' TabSearchBox, Group and MenuItem are finished and returned inside the Select. All other
    ''' types fall through to the shared block below, which sets icon, label and name and adds the
    ''' element to the parent.
    ''' </summary>
    Public Function AddElement(strType As String, oParent As Control, strKey As String, strText As String, strIcon As String, strSize As String, oClickAction As System.Action) As Control
        Dim oBtn As Control = Nothing
        If IsEmpty(strType) Then
            If oParent Is Nothing Then
                strType = "Tab"
            Else
                strType = "Button"
            End If
        End If
        Select Case strType
            ' Tabs and search boxes go straight into this control's own Items, the ribbon content,
            ' regardless of oParent.
            Case "Tab"
                Dim oTab As RibbonTab = New RibbonTab()
                oTab.Name = strKey
                oTab.Header = strText
                Items.Add(oTab)
                Return oTab
            Case "TabSearchBox"
                Dim oTab As RibbonTabSearchBox = New RibbonTabSearchBox()
                ' oBtn is still Nothing in this branch, so both search-box handlers receive
                ' Nothing.
                AddHandler oTab.GotFocus, Sub()
                                              OpenSearchbox(oBtn)
                                          End Sub
                AddHandler oTab.LostFocus, Sub()
                                               CloseSearchbox(oBtn)
                                           End Sub
                oTab.Name = strKey
                Items.Add(oTab)
                Return oTab

            Case "Group"
                Dim oGroup As RibbonGroup = New RibbonGroup()
                oGroup.Name = strKey
                oGroup.Header = strText
                ' Group requires oParent to be an ItemsControl; DirectCast throws otherwise.
                DirectCast(oParent, ItemsControl).Items.Add(oGroup)

                ' One definition with IsCollapsed False is added three times, so every size step
                ' the ribbon tries keeps the group expanded.
                Dim oDef = New RibbonGroupSizeDefinition
                With oDef
                    .IsCollapsed = False

                End With
                oGroup.GroupSizeDefinitions.Add(oDef)
                oGroup.GroupSizeDefinitions.Add(oDef)
                oGroup.GroupSizeDefinitions.Add(oDef)

                Return oGroup
            Case "ControlGroup"
                oBtn = New RibbonControlGroup()

            Case "MenuItem"
                Dim oItem As RibbonMenuItem
                Dim ctxmnu As Menu
                ' A menu item is created only when the parent is a Menu. For any other parent oBtn
                ' stays Nothing, so the function returns Nothing without adding anything.
                ctxmnu = TryCast(oParent, Menu)
                If Not ctxmnu Is Nothing Then
                    oItem = New RibbonMenuItem()
                    oItem.Name = strKey
                    oItem.Header = strText
                    oItem.ImageSource = mdGlobals.IconStore.GetBitmapSource(strIcon, 16, 0, 0)
                    AddHandler oItem.Click, Sub(sender, e)
                                                ' Marking the click handled stops it from bubbling
                                                ' to enclosing menu items before the caller's action
                                                ' runs.
                                                e.Handled = True
                                                oClickAction.Invoke()
                                            End Sub
                    ctxmnu.Items.Add(oItem)
                    Return oItem
                End If
            Case "MenuButton"
                ' Fixed 160 width keeps menu buttons uniform and left-aligned in their group.
                oBtn = New RibbonMenuButton()
                DirectCast(oBtn, RibbonMenuButton).HorizontalContentAlignment = HorizontalAlignment.Left
                oBtn.MinWidth = 160
                oBtn.MaxWidth = 160
                ' Menu, split, normal and toggle buttons share RibbonContextMenuOpening, which
                ' adds the "Mein Menü" entry. CheckBox, ComboBox, Separator, ControlGroup and
                ' Label get neither that handler nor a click handler.
                AddHandler DirectCast(oBtn, RibbonMenuButton).ContextMenuOpening, AddressOf RibbonContextMenuOpening
            Case "SplitButton"
                oBtn = New RibbonSplitButton()
                ' oClickAction is called on each click, so it must be non-Nothing for the
                ' clickable types.
                AddHandler DirectCast(oBtn, RibbonSplitButton).Click, Sub()
                                                                          oClickAction.Invoke()
                                                                      End Sub
                AddHandler DirectCast(oBtn, RibbonSplitButton).ContextMenuOpening, AddressOf RibbonContextMenuOpening
            Case "Button", "Navigator", "AddNew"
                oBtn = New RibbonButton()
                AddHandler DirectCast(oBtn, RibbonButton).Click, Sub()
                                                                     oClickAction.Invoke()
                                                                 End Sub
                AddHandler DirectCast(oBtn, RibbonButton).ContextMenuOpening, AddressOf RibbonContextMenuOpening
            Case "CheckBox"
                oBtn = New RibbonCheckBox()
            Case "ToggleButton"
                oBtn = New RibbonToggleButton()
                AddHandler DirectCast(oBtn, RibbonToggleButton).Click, Sub()
                                                                           oClickAction.Invoke()
                                                                       End Sub
                AddHandler DirectCast(oBtn, RibbonToggleButton).ContextMenuOpening, AddressOf RibbonContextMenuOpening

            Case "ComboBox"
                oBtn = New RibbonComboBox With {.BorderThickness = New Thickness(0)}
            Case "Separator"
                oBtn = New RibbonSeparator()
            Case "Label"
                oBtn = New RibbonButton
            Case Else

        End Select
        If Not oBtn Is Nothing Then
            If IsNotEmpty(strIcon) Then
                ' Size "large" selects a 32-pixel LargeImageSource; any other value selects a
                ' 16-pixel SmallImageSource. The properties are set by late binding through
                ' CallByName, so the created type must expose them. Callers should pass an icon or
                ' text only for types that have these properties.
                If MakeText(strSize) = "large" Then
                    CallByName(oBtn, "LargeImageSource", vbSet, IconStore.GetBitmapSource(strIcon, 32, 0, 0))
                Else
                    CallByName(oBtn, "SmallImageSource", vbSet, IconStore.GetBitmapSource(strIcon, 16, 0, 0))
                End If
            End If
            If IsNotEmpty(strText) Then
                CallByName(oBtn, "Label", vbLet, strText)
            End If
            oBtn.Name = strKey
            ' Non-ItemsControl parents are allowed; the element is then created and returned but
            ' not placed anywhere.
            If TypeOf oParent Is ItemsControl Then
                DirectCast(oParent, ItemsControl).Items.Add(oBtn)
            End If

        End If
        Return oBtn
    End Function

    ''' <summary>
    ''' Schliesst die Suchbox
    ''' </summary>
    Private Sub CloseSearchbox(oButton As Control)

    End Sub
    ''' <summary>
    ''' Öffnet die Suchbox
    ''' </summary>
    Private Sub OpenSearchbox(oButton As Control)

    End Sub


    ''' <summary>
    ''' Das Ribbon im Toolbar einbinden
    ''' </summary>
    Public Sub AttachToToolbar(ts As System.Windows.Forms.ToolStrip, bStretchToFill As Boolean)
        ' The ElementHost carries this WPF control. It is put inside a ToolbarRibbonContainer,
        ' which is added to the strip last.
        Dim esh = New System.Windows.Forms.Integration.ElementHost
        Dim sth As System.Windows.Forms.ToolStripControlHost = New ToolbarRibbonContainer(esh)

        ts.Stretch = True
        esh.AutoSize = True
        esh.Child = Me
        If bStretchToFill Then
            ' Stretching is done by forcing MinWidth to the full width of the screen that shows
            ' the strip.
            MinWidth = System.Windows.Forms.Screen.FromControl(ts).Bounds.Width
        End If
        ' A value-changed listener on Ribbon.IsMinimized propagates a minimize or restore to all
        ' ribbons hosted in the same strip.
        System.ComponentModel.DependencyPropertyDescriptor. _
            FromProperty(System.Windows.Controls.Ribbon.Ribbon.IsMinimizedProperty, GetType(System.Windows.Controls.Ribbon.Ribbon)). _
            AddValueChanged(ribbon, Sub(sender, args)
                                        ' Every ElementHost in the strip is assumed to hold a
                                        ' ucRibbon; DirectCast throws on any other child.
                                        For Each x As System.Windows.Forms.ToolStripControlHost In ts.Items.OfType(Of System.Windows.Forms.ToolStripControlHost)
                                            Dim bIsrib As Boolean = DirectCast(sender, System.Windows.Controls.Ribbon.Ribbon).IsMinimized

                                            If TypeOf x.Control Is System.Windows.Forms.Integration.ElementHost Then
                                                Dim oUC As ucRibbon = DirectCast(DirectCast(x.Control, System.Windows.Forms.Integration.ElementHost).Child, ucRibbon)
                                                ' MinWidth is raised to the current ActualWidth
                                                ' before toggling, so the hosted control does not
                                                ' shrink when its ribbon collapses.
                                                If oUC.MinWidth = 0 OrElse oUC.MinWidth < oUC.ActualWidth Then
                                                    oUC.MinWidth = oUC.ActualWidth
                                                End If
                                                oUC.ribbon.IsMinimized = bIsrib
                                            End If
                                        Next
                                    End Sub)

        ts.Items.Add(sth)
    End Sub

    ''' <summary>
    ''' Requires Content to be an ItemsControl, the ribbon; this is where AddElement places tabs.
    ''' </summary>
    Private ReadOnly Property Items As ItemCollection
        Get
            Return DirectCast(Content, ItemsControl).Items
        End Get
    End Property
    ''' <summary>
    ''' Selects the first enabled RibbonTab in order and stops there. Non-tab items are skipped, and
    ''' nothing changes if no tab is enabled.
    ''' </summary>
    Friend Sub SelectFirstEnabledTab()
        For Each control As Control In Items
            Dim tab = TryCast(control, RibbonTab)
            If tab IsNot Nothing AndAlso tab.IsEnabled Then
                tab.IsSelected = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the add/remove entry by its fixed name, so each context menu holds at most one.
    ''' </summary>
    Private Function GetRibbonContextMenuAddRemoveItem(oContextMenu As ContextMenu) As RibbonMenuItem
        Return oContextMenu.Items.OfType(Of RibbonMenuItem).Where(Function(x) x.Name = "AddRemoveMeinMenu").FirstOrDefault
    End Function

    ''' <summary>
    ''' Appends a separator and the add/remove entry once per context menu. It returns Nothing when
    ''' the menu is Nothing or already has the entry, so callers use its result only after
    ''' GetRibbonContextMenuAddRemoveItem found none.
    ''' </summary>
    Private Function AddRibbonContextMenuAddRemoveItem(oContextMenu As ContextMenu) As RibbonMenuItem
        If oContextMenu Is Nothing Then Return Nothing
        Dim oMenuItem As RibbonMenuItem = GetRibbonContextMenuAddRemoveItem(oContextMenu)
        If Not oMenuItem Is Nothing Then Return Nothing
        Dim oSeparator = New RibbonSeparator()
        oSeparator.Name = "AddRemoveMeinMenuSeperator"
        oContextMenu.Items.Add(oSeparator)

        oMenuItem = New RibbonMenuItem()

        ' ContextMenu is cleared so right-clicking the entry does not open a menu of its own.
        oMenuItem.ContextMenu = Nothing
        oMenuItem.Name = "AddRemoveMeinMenu"
        oContextMenu.Items.Add(oMenuItem)
        AddHandler oMenuItem.Click, AddressOf RibbonContextMenuClicked
        Return oMenuItem
    End Function

    ''' <summary>
    ''' Before a button's context menu opens, it ensures the add/remove entry exists and relabels
    ''' it. The button needs a ContextMenu for this to work.
    ''' </summary>
    Friend Sub RibbonContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        If TypeOf sender Is RibbonButton OrElse TypeOf sender Is RibbonToggleButton OrElse TypeOf sender Is RibbonSplitButton Then

            ' The sender's parent's parent is the tab or menu that holds its group. If that one is
            ' named "mnuMeinMenü", the button is already in the user's menu, so the entry offers
            ' removal.
            Dim strHeaderText As String = If(CType(CType(CType(sender, Control).Parent, Control).Parent, Control).Name = "mnuMeinMenü", "Von Mein Menü entfernen", "Zu Mein Menü hinzufügen")
            Dim oCtl = TryCast(sender, Control)
            Dim oConfigContextMenu As ContextMenu = oCtl.ContextMenu
            Dim oMenuItem = GetRibbonContextMenuAddRemoveItem(oConfigContextMenu)
            If oMenuItem Is Nothing Then oMenuItem = AddRibbonContextMenuAddRemoveItem(oCtl.ContextMenu)

            oMenuItem.Header = strHeaderText
            ' A disabled button gets a disabled entry, matching the hint shown in
            ' RibbonContextMenuClicked.
            oMenuItem.IsEnabled = oCtl.IsEnabled
        End If
    End Sub

    ''' <summary>
    ''' Adds the clicked button to the user's "Mein Menü" or removes it, depending on where the
    ''' button sits. It then writes the updated XML back to the user row and saves it. Any exception
    ''' is passed to SilentlyIgnoreException. The early returns exit before e.Handled is set.
    ''' </summary>
    Friend Sub RibbonContextMenuClicked(sender As Object, e As RoutedEventArgs)
        Try
            ' The clicked button is found by walking from the menu item to its ContextMenu, its
            ' Popup and the Popup's PlacementTarget.
            Dim oCtl = DirectCast(DirectCast(DirectCast(DirectCast(sender, RibbonMenuItem).Parent, ContextMenu).Parent, System.Windows.Controls.Primitives.Popup).PlacementTarget, Control)

            If oCtl Is Nothing Then Return
            If oCtl.IsEnabled = False Then
                ShowHint(_T("ribbon_configurator_not_available_info", Nothing))
                Return
            End If

            Dim oForm = GetRunningMainForm()
            Dim oAction = oForm.Actions.Item(oCtl.Name)

            ' Loads the current user's row. Field "98812" of that row holds the user ribbon XML.
            Dim oRowUser = oForm.DataExplorer.DataBlock.GetRow(User.UserID, xtbl.US.Table.DefaultOwner(), "98", True, False)
            Dim strTab As String = ribbon.Name
            Dim oUserRibbon As XElement = Nothing
            Dim oUserRibbonItem As XElement = Nothing
            Dim strParentMenuItem As String = ""
            Dim oParentMenuItemCtrl As Control = CType(CType(oCtl.Parent, Control).Parent, Control)
            Dim strParentMenuItem2 = oParentMenuItemCtrl.Name


            Dim oField As clRowData.clFieldData = oRowUser.FieldData("98812", Nothing)
            Dim strXMLContent As String

            If oField.ValueString <> "" Then
                oField = oRowUser.FieldData("98812", Nothing)
                strXMLContent = oField.ValueString
            Else
                ' With no stored XML, work starts from an empty root element.
                strXMLContent = "<?xml version=""1.0"" encoding=""Windows-1252""?><xml></xml>"
            End If
            oUserRibbon = XElement.Parse(strXMLContent)

            ' Same grandparent test as RibbonContextMenuOpening: inside "mnuMeinMenü" this click
            ' removes, anywhere else it adds.
            If strParentMenuItem2 = "mnuMeinMenü" Then

                ' Action keys starting with "mnu" map to ribbon names starting with "rib", for
                ' example "mnuFoo" becomes "ribFoo". Other keys stay as they are.
                Dim strRibName As String = If(oAction.Key.StartsWith("mnu"), "rib" & oAction.Key.Substring(3), oAction.Key)
                Dim bActionRemoved As Boolean = False

                ' The XML is searched as ribbon (matched by tab name), then group, then item. The
                ' first item whose name matches is removed.
                For Each xeRibbon In oUserRibbon.Nodes.OfType(Of XElement)
                    If AttrVal(xeRibbon, "name") = strTab Then
                        For Each xeRibbonItem In xeRibbon.Nodes.OfType(Of XElement)
                            For Each xeRibItem In xeRibbonItem.Nodes.OfType(Of XElement)
                                If AttrVal(xeRibItem, "name") = strRibName Then
                                    xeRibItem.Remove()

                                    Dim oGroup = CType(oCtl.Parent, RibbonGroup)
                                    oGroup.Items.Remove(oCtl)
                                    ' When the group holds no buttons after the removal, the
                                    ' actions for the parent menu are cleared and removed, and the
                                    ' tab control is taken out of the ribbon.
                                    If oGroup.Items.Count = 0 Then
                                        oForm.Actions(strParentMenuItem2).Elements.Clear()
                                        oForm.Actions.Remove(strParentMenuItem2)
                                        If xeRibbonItem.HasElements = False Then
                                            Dim strMenuItem = If(AttrVal(xeRibbonItem, "name").StartsWith("rib"), "mnu" & AttrVal(xeRibbonItem, "name").Substring(3), AttrVal(xeRibbonItem, "name"))
                                            Dim oRibbonItemAction = oForm.Actions(strMenuItem)
                                            oForm.Actions.Remove(strParentMenuItem2)

                                            oRibbonItemAction.Elements.Clear()
                                        End If
                                        Items.Remove(oParentMenuItemCtrl)
                                    End If
                                    bActionRemoved = True
                                    Exit For

                                End If
                            Next
                            ' bActionRemoved breaks out of all three loops after the first
                            ' removal.
                            If bActionRemoved = True Then Exit For
                        Next
                    End If
                    If bActionRemoved = True Then Exit For
                Next
            Else
                Dim oUserTabRibbon As XElement = Nothing
                ' The loop does not stop early, so if several ribbon elements share the tab name,
                ' the last one is used.
                For Each oTabRibbon As XElement In oUserRibbon.Nodes.OfType(Of XElement)
                    If AttrVal(oTabRibbon, "name") = strTab Then
                        oUserTabRibbon = oTabRibbon
                    End If
                Next

                ' First use for this tab: a ribbon element is created with an empty "ribMeinMenu"
                ' group to receive items.
                If oUserTabRibbon Is Nothing Then
                    oUserTabRibbon = New XElement("ribbon")
                    oUserTabRibbon.SetAttributeValue("name", strTab)
                    oUserRibbon.Add(oUserTabRibbon)

                    Dim oRibbonItem As XElement = New XElement("ribbonitem")
                    oRibbonItem.SetAttributeValue("name", "ribMeinMenu")
                    oRibbonItem.SetAttributeValue("type", "Group")
                    oRibbonItem.SetAttributeValue("text", "Mein Menü")
                    oRibbonItem.SetAttributeValue("icon", "")
                    oRibbonItem.SetAttributeValue("table", "")
                    oUserTabRibbon.Add(oRibbonItem)

                End If
                Dim oRibbonElement As clAction.clRibbonElement = Nothing
                ' For a RibbonButton, the element whose Text equals the button label is chosen;
                ' any other control takes the action's first ribbon element.
                For Each item In oAction.Elements.OfType(Of clAction.clRibbonElement)
                    If TypeOf oCtl Is RibbonButton Then
                        If DirectCast(oCtl, RibbonButton).Label = item.Text Then
                            oRibbonElement = item
                            Exit For
                        End If
                    Else
                        oRibbonElement = item
                        Exit For
                    End If
                Next

                If oRibbonElement Is Nothing Then
                    ShowError(_T("ribbon_configurator_not_possible_to_add_error", Nothing))
                    Return
                End If
                oUserRibbonItem = New XElement("ribbonitem")

                oUserRibbonItem.SetAttributeValue("name", If(oAction.Key.StartsWith("mnu"), "rib" & oAction.Key.Substring(3), oAction.Key))
                oUserRibbonItem.SetAttributeValue("type", oRibbonElement.Type)
                oUserRibbonItem.SetAttributeValue("text", oRibbonElement.Text)
                oUserRibbonItem.SetAttributeValue("tooltip", oRibbonElement.ToolTipText)
                oUserRibbonItem.SetAttributeValue("icon", oRibbonElement.Icon)
                oUserRibbonItem.SetAttributeValue("table", oAction.Table)

                ' A non-large icon is stored as "large" only when the dialog returns 1000.
                ' Otherwise the element's own size is kept.
                If oRibbonElement.IconSize <> "large" AndAlso ShowInfo(GetRunningMainForm(), _T("ribbon_configurator_add_icon_size_large_title", Nothing), _T("ribbon_configurator_add_icon_size_large_description", Nothing), Nothing, Nothing, {_T("yes", Nothing), _T("no", Nothing)}, TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
                    oUserRibbonItem.SetAttributeValue("size", "large")
                Else
                    oUserRibbonItem.SetAttributeValue("size", oRibbonElement.IconSize)
                End If

                'Prüfen, ob der Eintrag schon in Mein Menü ist
                Dim bGroupAdded As Boolean = False
                ' An item counts as a duplicate when any group in this tab already has an item
                ' with the same name and text. The user is told, and nothing is saved.
                For Each xeTableData In oUserTabRibbon.Nodes.OfType(Of XElement)
                    If xeTableData.HasElements Then
                        For Each xeTableDataItem In xeTableData.Nodes.OfType(Of XElement)
                            If AttrVal(oUserRibbonItem, "name") = AttrVal(xeTableDataItem, "name") AndAlso AttrVal(oUserRibbonItem, "text") = AttrVal(xeTableDataItem, "text") Then
                                ShowInfo(_T("ribbon_configurator_already_added_title", Nothing), Nothing)
                                Return
                            End If

                        Next
                    End If
                Next
                ' New items always go into the last child element of the tab. bGroupAdded is true
                ' only when that group was empty before.
                Dim oGroupElement As XElement = oUserTabRibbon.Nodes.OfType(Of XElement).Last
                If oGroupElement.HasElements Then
                    oGroupElement.Nodes.Last.AddAfterSelf(oUserRibbonItem)
                Else
                    bGroupAdded = Not oGroupElement.HasElements
                    oGroupElement.Add(oUserRibbonItem)
                End If
                Dim strGroupName = AttrVal(oGroupElement, "name")
                strGroupName = If(strGroupName.StartsWith("rib"), "mnu" & strGroupName.Substring(3), strGroupName)
                ' If the group already had items, the new item is added to the existing user menu
                ' through the action element whose ParentName is "mnuMeinMenü". Otherwise the
                ' whole user menu is built from the first group's XML.
                If bGroupAdded = False Then
                    If Not oUserRibbonItem Is Nothing AndAlso oForm.Actions.ContainsKey(strGroupName) Then
                        For Each el In oForm.Actions.Item(strGroupName).Elements.OfType(Of clAction.clRibbonElement)
                            If el.ParentName = "mnuMeinMenü" Then
                                oForm.AddXElement(oUserRibbonItem, Me, el)
                                Exit For
                            End If
                        Next
                    End If
                Else
                    Dim oGroupElem = oUserTabRibbon.Nodes.OfType(Of XElement).FirstOrDefault
                    If Not oGroupElem Is Nothing Then
                        oForm.AddUserMenu(Me, Nothing, oGroupElem.ToString)
                        ShowInfo(_T("ribbon_configurator_added_title", Nothing), Nothing)
                    End If
                End If
                ' The ampersand is escaped only after the menu has been built from the item, so
                ' only the saved XML carries "&amp;".
                oUserRibbonItem.SetAttributeValue("text", AttrVal(oUserRibbonItem, "text").Replace("&", "&amp;"))
            End If


            ' The saved XML replaces the field's contents, whichever branch ran.
            oRowUser.SetFieldData("98812", oUserRibbon.ToString, False)
            oRowUser.Save(GetRunningMainForm.DataExplorer.DataBlock, Nothing, Nothing)

        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Backing field for IsSystemTheme; the shown code only stores and returns it.
    ''' </summary>
    Private bisSystemTheme As Boolean = False
    Public Property IsSystemTheme As Boolean
        Get
            Return bisSystemTheme
        End Get
        Set(value As Boolean)
            bisSystemTheme = value
        End Set
    End Property


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AddHandler Loaded, AddressOf OnLoaded
        ' The current theme styles the ribbon when one is set. Otherwise the fixed
        ' clMimevel2023Theme styling is applied.
        If Not clTheme.Current Is Nothing Then
            clTheme.Current.StyleRibbon(Me)
        Else
            clMimevel2023Theme.StyleRibbon(Me)
        End If


    End Sub

    Sub OnLoaded()

    End Sub
End Class
