' Runs the application's main window. At construction it checks the frontend version, handles the
' after-update switch, starts a status-message timer and creates the reminder list. The framework
' then calls InitToolbar and LoadDataExplorer. InitToolbar builds the toolbars from the
' "RibbonBar" configuration, merged node by node with the "Config_Zusatzfunktionen" add-on
' configuration, and then locks or hides actions by setting, license and right. LoadDataExplorer
' loads the main explorer layout, starts the remoting server and reselects the most recent record
' that still exists. Remote commands arrive through Remoting_DoCommand and are mostly marshalled
' onto the UI thread. Under Option Compare Text, plain = comparisons of strings in this file
' ignore case, but String.Equals calls still compare exactly.
Option Compare Text
Imports System.ComponentModel
Partial Public Class frmMain
    Implements IMainForm

#Region "Deklarationen"
    Private mbIsInit As Boolean
    ''' <summary>
    ''' Holds a script error line number together with mstrTmpScriptError; ResetScriptError clears
    ''' both at once.
    ''' </summary>
    Private mnTmpScriptErrorLine As Integer
    Private mstrTmpScriptError As String
    ''' <summary>
    ''' Hidden host window that GetTextControl creates on first use to parent the cached text
    ''' control.
    ''' </summary>
    Private oTextcontrolHostingForm As ucWinWord.TextControlHostForm
    ''' <summary>
    ''' The DataBlock constructor replaces this instance with a timer registered in components, so
    ''' that the timer is disposed with the form.
    ''' </summary>
    Private MessageTimer As New Timer
    ''' <summary>
    ''' Status messages collected by ShowMessage, capped at 500 entries with the oldest dropped
    ''' first; access is guarded by SyncLock in ShowMessage, and the list is also the data source of
    ''' the message window.
    ''' </summary>
    Private MessageList As New List(Of String)
    ''' <summary>
    ''' Set by ShowMessage and cleared by MessageTimer_Tick, so the status panel is rewritten only
    ''' when a new message has arrived since the last tick.
    ''' </summary>
    Private MessageArrived As Boolean
#End Region


    ''' <summary>
    ''' Creates one ucToolStrip per "ribbonbar" element of the merged toolbar configuration and
    ''' stacks the strips vertically in oPanel. Layout is suspended for the whole build, and the
    ''' Finally block resumes it even when an error occurs.
    ''' </summary>
    Private Sub LoadActions(ByVal oPanel As ToolStripPanel)
        Try
            SuspendLayout()
            oPanel.SuspendLayout()

            ' An empty wrapper root lets the merge treat each top-level bar as a child element,
            ' matched by its name attribute.
            Dim oMainNode = <xml></xml>
            oMainNode.Add(Configuration.GetConfig("RibbonBar"))

            ' The add-on configuration must be merged before the loop so that inserted, changed or
            ' removed bars are already reflected when the strips are built.
            MergeXmlRecursive(oMainNode, "Config_Zusatzfunktionen")

            ' Running top edge for the next strip; for example, a first strip 25 pixels high at
            ' y=0 sets ypos to 25 for the second strip.
            Dim ypos = 0
            For Each oNode As XNode In oMainNode.Nodes
                Dim node = TryCast(oNode, XElement)
                ' Comments and text nodes in the configuration are skipped.
                If node Is Nothing Then Continue For

                Try
                    Dim oToolStrip = New ucToolStrip
                    With oToolStrip
                        .Location = New Point(0, ypos)
                        ' A missing name, text or group attribute throws here; the inner Catch
                        ' traces it and skips only this bar.
                        .Name = node.Attribute("name").Value
                        .Text = _T(.Name, node.Attribute("text").Value)
                        .Tag = node.Attribute("group").Value
                        ' Visibility is restored from the per-bar setting keyed by the strip name
                        ' and defaults to visible; LayoutToolbars writes the same key.
                        .Visible = GetSetting(.Name, True)

                        ' Only elements named ribbonbar (in any case) become strips; other
                        ' elements leave the loop before being parented, so ypos does not advance
                        ' for them.
                        If String.Equals(node.Name.ToString.ToLower, "ribbonbar") Then
                            CreateBar(node, oToolStrip, Nothing, "")
                        Else
                            Continue For
                        End If

                        ' The strip is parented only after CreateBar has filled it, so ypos is
                        ' read from its final height.
                        .Parent = oPanel

                        ypos = .Bottom
                    End With
                Catch e As Exception
                    Trace("Bar can not be created")
                End Try
            Next
            ' Menu actions are wired only after every strip exists, and the dropdown and layout
            ' steps then work on the complete set of strips.
            WireMenuActions()
            InitWvDropdownButton(oPanel)

            LayoutToolbars(oPanel, True)
        Catch e As Exception
            ' Any failure outside a single bar triggers an assertion in debug builds and is then
            ' shown to the user.
            Debug.Assert(False, e.ToString)
            MsgBox(e.ToString)
        Finally
            oPanel.ResumeLayout()
            ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Loads the named form configuration from the DataBlock and merges its child elements into
    ''' oMainNode.
    ''' </summary>
    Private Sub MergeXmlRecursive(oMainNode As XElement, strName As String)
        Dim oMergedNode As XElement
        Dim oFormConfig = New clFormConfig(DataBlock, strName)
        If oFormConfig IsNot Nothing Then
            oMergedNode = oFormConfig.All
            MergeXmlRecursive(oMainNode, oMergedNode, strName)
        End If
    End Sub

    Private Sub MergeXmlRecursive(oMainNode As XElement, oMergedNode As XElement, strName As String)
        If oMergedNode Is Nothing Then Return

        ' ToArray takes a snapshot because the merge detaches inserted nodes from the source tree,
        ' which would break a live enumeration.
        MergeXmlChildNodesRecursive(oMainNode, oMergedNode.Elements.ToArray(), strName)

    End Sub

    ''' <summary>
    ''' Merges each source element into the target parent's children, matching by the name
    ''' attribute. An element with no match is inserted, and only when it has a type attribute. A
    ''' match with mode remove or delete is deleted from the target. Any other match takes over the
    ''' source attributes and is merged recursively. For example, a source bar named "tbRibbon"
    ''' holding a new button with type and after="y" updates tbRibbon's attributes, then inserts the
    ''' button next to its child named y.
    ''' </summary>
    Private Sub MergeXmlChildNodesRecursive(oTargetParentNode As XElement, oMergedNodes As IEnumerable(Of XElement), strName As String)
        ' Snapshot again, because inserted nodes are removed from oMergedNodes' parent during the
        ' loop.
        For Each oMergedNode As XElement In oMergedNodes.ToArray()

            'v 1 supports both inserting and modifying nodes

            'Take care to exclude version information (xmlns="versioncontrol:{version}")
            If oMergedNode.Name = "version" Then Continue For

            ' Elements without a name attribute cannot be matched against the target, so they are
            ' ignored.
            Dim strMergedName As String = oMergedNode.Attribute("name")?.Value
            If IsEmpty(strMergedName) Then Continue For

            'Look if target parent node already contains a node with the same name
            Dim oExistingNode As XElement = (From x In oTargetParentNode.Elements Where String.Equals(x.Attribute("name")?.Value, strMergedName) Select x).FirstOrDefault
            If oExistingNode Is Nothing Then
                'Insert new node in v 1

                If IsEmpty(oMergedNode.Attribute("type")?.Value) Then
                    TraceWarn($"MergeXmlChildNodesRecursive: Error merging {strName} Node {strMergedName} has no 'type' attribute and node does not yet exist in target xml => skipping")
                    Continue For
                End If

                'Pos of new node in target parent

                Dim strAfterName As String = oMergedNode.Attribute("after")?.Value

                Dim oInsertAfterNode As XElement = Nothing

                ' The merged node is placed directly before the target child whose name equals the
                ' after attribute, via AddBeforeSelf.
                If IsNotEmpty(strAfterName) Then
                    'insert at specified pos
                    oInsertAfterNode = (From x In oTargetParentNode.Elements Where String.Equals(x.Attribute("name").Value, strAfterName) Select x).FirstOrDefault
                    ' If the anchor is not found, only a warning is traced and the node is
                    ' appended at the end of the parent.
                    If oInsertAfterNode Is Nothing Then
                        TraceWarn($"Menu MergeXmlChildNodes: did not find node specified in 'after' attribute with name {strAfterName}")
                    End If
                End If

                'Recursive elements inside a inserted node might also contain 'name'-attribute that references actions => obsolete
                'so we just create the action for the subnode and replace the corresponding 'name'-attribute
                'issue dynamic action must be created bottom-up
                AutoCreateDynamicActionsRecursive(oMergedNode)

                If oInsertAfterNode IsNot Nothing Then
                    ' Detaching from the source tree first makes the node move rather than sit in
                    ' two parents.
                    oMergedNode.Remove()
                    oInsertAfterNode.AddBeforeSelf(oMergedNode)
                Else
                    oMergedNode.Remove()
                    oTargetParentNode.Add(oMergedNode)
                End If

                Continue For

            End If

            'Remove Node?
            If oMergedNode.Attribute("mode")?.Value?.IsAnyOf("remove", "delete") Then
                oExistingNode.Remove()
                Continue For
            End If

            'Modify existing node
            CopyAttributes(oMergedNode, oExistingNode)

            ' Recurses one level down with the existing node as the new parent, so nested buttons
            ' follow the same insert, remove or modify rules.
            MergeXmlChildNodesRecursive(oExistingNode, oMergedNode.Elements, strName)
        Next

    End Sub

    ''' <summary>
    ''' Recurses into children before handling the node itself, so actions are created bottom-up and
    ''' every child's name is already rewritten before its parent is processed.
    ''' </summary>
    Private Sub AutoCreateDynamicActionsRecursive(oNode As XElement)
        For Each oSubNode As XElement In oNode.Nodes.OfType(Of XElement)()
            AutoCreateDynamicActionsRecursive(oSubNode)
        Next

        Dim strName = oNode.Attribute("name")?.Value
        Dim strScript = oNode.Attribute("script")?.Value
        Dim strForm = oNode.Attribute("form")?.Value

        ' Without an explicit form, a name with one of the two prefixes yields the form name by
        ' dropping its first three characters; for example, "mnuZusatzfunktion_Abc" gives
        ' "Zusatzfunktion_Abc".
        If IsEmpty(strForm) AndAlso strName.StartsWithAnyOf("mnuZusatzfunktion_", "ribZusatzfunktion_") Then
            strForm = strName.Substring(3)
        End If

        ' Only nodes that resolve to a form or a script get an action; all other nodes keep their
        ' name unchanged.
        If IsNotEmpty(strForm) OrElse IsNotEmpty(strScript) Then
            Dim oDef = New ucDataExplorer.MenuDefinition With {.Form = strForm, .Script = strScript,
                                                               .Modal = MakeBool(oNode.Attribute("modal")?.Value), .Module = oNode.Attribute("module")?.Value,
                                                               .Tooltip = oNode.Attribute("tooltip")?.Value}

            Dim oAction = CreateDynamicMenuAction(oDef)

            ' The name attribute is replaced by the generated action's key, so the toolbar later
            ' binds this element to the dynamic action.
            oNode.SetAttributeValue("name", oAction.Key)
        End If
    End Sub

    ''' <summary>
    ''' SetAttributeValue adds missing attributes and overwrites existing ones; attributes present
    ''' only on the target are kept.
    ''' </summary>
    Private Sub CopyAttributes(oSource As XElement, oTarget As XElement)
        For Each oAttr As XAttribute In oSource.Attributes
            If oAttr.Name = "name" OrElse oAttr.Name = "type" Then
                Continue For
            End If

            oTarget.SetAttributeValue(oAttr.Name, oAttr.Value)
        Next
    End Sub

    ''' <summary>
    ''' Forces the tbRibbon strip to be visible and placed at left 3, then gives the panel the
    ''' window background color.
    ''' </summary>
    Private Sub LayoutToolbars(oPanel As ToolStripPanel, bSwitchToModern As Boolean)
        Dim configureVisible =
            Sub(oCtrl As Control, bVisible As Boolean)
                ' The setting is written only when the visibility actually changes; it is the same
                ' key that LoadActions reads through GetSetting.
                If oCtrl IsNot Nothing AndAlso oCtrl.Visible <> bVisible Then
                    oCtrl.Visible = bVisible
                    SetSetting(oCtrl.Name, bVisible)
                End If
            End Sub

        Dim configureLeft =
            Sub(oCtrl As Windows.Forms.Control, nLeft As Integer)
                If oCtrl IsNot Nothing AndAlso oCtrl.Left <> nLeft Then
                    oCtrl.Left = nLeft
                End If
            End Sub

        ' Controls("tbRibbon") yields Nothing when no strip has that name, which is why both
        ' helpers check for Nothing.
        configureVisible(oPanel.Controls("tbRibbon"), True)
        configureLeft(oPanel.Controls("tbRibbon"), 3)
        oPanel.BackColor = System.Drawing.SystemColors.Window
    End Sub

    Sub mnuExtrasWiedervorlageSteuerung(sender As Object)
        ' The form gets its own new data block, named after this caller.
        Dim form = New frmWiedervorlageSteuerung(DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuExtrasWiedervorlageSteuerung"), Nothing, Nothing)
        form.ShowWithPos()
    End Sub

    Sub mnuA2AWithContext(sender As Object)
        Try
            ' Passes the selected explorer item together with a caller name derived from its table
            ' ID; any failure, including having no selection, is shown through ShowError.
            GetA2AInstance.OpenWithContext(DataExplorer.ActiveTab.SelectedItem, clA2AWrapper.TableIdToCallerName(DataExplorer.ActiveTab.SelectedItem.TableID))

        Catch ex As Exception
            ShowError(ex)

        End Try

    End Sub

    Sub mnuA2AWithoutContext(sender As Object)
        Try
            GetA2AInstance.OpenWithoutContext()


        Catch ex As Exception
            ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Builds a context menu of administrative actions and pops it up at the center of the primary
    ''' screen.
    ''' </summary>
    Private Sub mnuDisplayCustomizeContextMenu(sender As Object)
        Dim oContextMenuStrip As New ContextMenuStrip
        Dim addAction As Action(Of String, String) =
            Sub(actionName As String, text As String)
                Dim oItem As New ToolStripMenuItem(text)
                ' The action is looked up by name when the item is clicked, not when the menu is
                ' built.
                AddHandler oItem.Click, Sub() Actions(actionName).InvokeAction(Me)
                oContextMenuStrip.Items.Add(oItem)
            End Sub

        addAction("mnuIOSynchronisieren", "S&ynchronisieren")
        addAction("mnuExtrasSettings", "Ein&stellungen")
        addAction("mnuExtrasCustomizeProcess", "&Prozesse")
        addAction("mnuExtrasCustomizeUsers", "Ben&utzer und Rechte")
        addAction("mnuExtrasCustomizeBatchjobs", "&Batchjobs")
        addAction("mnuExtrasCustomizeFormDesigner", "&Oberflächen")
        addAction("mnuExtrasCustomizeLookupLists", "&Nachschlagslisten")
        addAction("mnuReportEdit", "Be&richte")
        addAction("mnuReportAddressTemplate", "&Adressmuster")
        addAction("mnuExtrasBackup", "&Datenbank Backup")


        ' The working area excludes the taskbar; for example, an area of 1920x1040 at the origin
        ' puts the menu at screen point (960,520).
        Dim bounds As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Show expects coordinates relative to the control, so the screen center is converted with
        ' PointToClient first.
        oContextMenuStrip.Show(frmMain.GetInstance, PointToClient(New Point(bounds.Left + (bounds.Width \ 2), bounds.Top + (bounds.Height \ 2))))

    End Sub

    Sub mnuPrintHistory(sender As Object)
        Try
            frmFramePrintHistory.GetInstance(DataBlock).ShowDialog()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#Region "Infrastruktur"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        MyBase.Initialized = True

    End Sub

    Public Shared Shadows Function GetInstance() As frmMain
        ' Returns the instance that is already running and creates nothing.
        Return mdForm.GetRunningSingletonFormInstance(GetType(frmMain))
    End Function

    ''' <summary>
    ''' CALL ONCE FROM Main
    ''' </summary>
    ''' <returns></returns>
    Public Shared Shadows Function GetInstance(DataBlock As clDataBlock) As frmMain
        ' Creates the singleton and passes DataBlock as its only constructor argument.
        Return mdForm.GetSingletonFormInstance(GetType(frmMain), New Object() {DataBlock}, False)
    End Function

    ''' <summary>
    ''' Registers a component so that it is disposed together with the form
    ''' </summary>
    ''' <param name="oComponent">Typically a WiedervorlageComtrol for which you want to handle the popup window by the form</param>
    Friend Sub RegisterComponent(oComponent As IComponent)
        components.Add(oComponent)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' Registers the form as a message filter for the application's message loop, which
        ' requires the form to implement IMessageFilter.
        Application.AddMessageFilter(Me)

        ' Broadcasts that the main form has loaded, so that event subscribers can hook into it.
        DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enMainFormLoaded, Me)

    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Public Overrides Function ShowDialogWithPos(Optional ByVal parent As Form = Nothing) As System.Windows.Forms.DialogResult
        ' Runs the application message loop on this form; the call returns only after the form
        ' closes, and the method then raises OnClosed, disposes the form and returns OK regardless
        ' of how the form closed.
        mbSavePos = True
        OwnerForm = parent
        Application.Run(Me)
        OnClosed(EventArgs.Empty)
        Me.Dispose()
        Return DialogResult.OK
    End Function

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' A missing DataExplorer gives Nothing, which If treats as False; closing the reminder
        ' page fails softly, so the form still closes.
        If DataExplorer?.DockingFormVisible Then
            Try
                ToggleReminderPage(False)
            Catch ex As Exception
                LogException($"{NameOf(frmMain)}.{NameOf(OnClosed)} {NameOf(ToggleReminderPage)}", ex)
            End Try
        End If
        MyBase.OnClosed(e)

    End Sub
#End Region


#Region "Init Form"


    ''' <summary>
    ''' Re-exposes the base DataBlock so that it can implement IMainForm.DataBlock.
    ''' </summary>
    Public Shadows ReadOnly Property DataBlock As clDataBlock Implements IMainForm.DataBlock
        Get
            Return MyBase.DataBlock
        End Get
    End Property
    ''' <summary>
    ''' Runs the startup sequence in order: init the content panel, status bar and title, check the
    ''' frontend version, handle the after-update tasks, start the message timer and create the
    ''' reminder list.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "", True, False)
        InitializeComponent()
        Icon = mimevel.res.Icon("eAgentur")


        MyBase.Initialized = True

        Init(tsContainer.ContentPanel)

        Dim col = New Collection

        SetStatusInformation()
        SetFrmMainText()

        Select Case CheckFrontendVersion()
            Case enAutoUpdateCheckFrontendVersionResult.BackendNewerThanFrontend
#If Not DebugX Then
                ' This branch takes no action in any build.
                If Not DebugMode() Then
                End If
#End If
            Case enAutoUpdateCheckFrontendVersionResult.FrontendNewerThanBackend
#If Not DebugX Then
                ' The splash is hidden and the form made visible so that the version message is
                ' not covered by the splash.
                frmSplash.HideSplash()
                If Not DebugMode() Then
                    Visible = True
                    ' Keeps the part before the first hyphen; for example, "5.2.1 - build" becomes
                    ' "5.2.1".
                    Dim VersionShort = Settings.DBProps.FrontEndVersionNET.Value.Split("-"c)(0).Trim
                    MessageBox.Show(Nothing,
                                    _TF("Das lokal installierte {0} entspricht nicht mehr dem Stand der zentralen Datenbank!" & vbNewLine &
                                       "Bitte installieren Sie die Version {1} von {0}.",
                                       SoftwareName, VersionShort),
                                    _T("Neue Programm-Version"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Only administrators are offered the update dialog; other users just see the
                    ' message.
                    If RightsManager.IsAdmin Then
                        Dim updateForm = New frmExeUpdate
                        updateForm.ShowDialogSuggestingUpdateToVersion(VersionShort)
                        updateForm.ShowDialog(Me)
                    End If

                End If
#End If
        End Select

        If CommandLine.SwitchUsed("afterupdatecomplete") Then
            ' The switch is removed once it is handled, so these after-update steps run only once
            ' per use of the switch.
            CommandLine.RemoveSwitch("afterupdatecomplete")
            ' Admins are told when custom forms rest on older standard forms, and then the
            ' affected list is shown.
            If RightsManager.CheckRight("RightAdmin", "") AndAlso
               HasRenewedCustomForms(DataBlock) Then
                ShowInfo(_T("Aktuellere Standardoberflächen"),
                         _T("In der neuen Version sind aktuellere Standardoberflächen vorhanden, als diejenigen, die als Basis von angepassten Oberflächen dienen." & vbNewLine &
                         "Damit Neuerungen nachgezogen werden können, sollte der ixbeRen Support die Oberflächen durchgehen und diese Funktionen nachziehen."),
                         _T("Diese Liste kann auch im Oberflächendesigner abgerufen werden."),
                         Nothing)
                ShowRenewedModifiedCustomForms(DataBlock)
            End If

            Try
                ' The schema update is offered only when a patch is available. A failing patch and
                ' a failing availability check are each shown to the user without stopping
                ' startup.
                If MwIxbeRenPatchAvailable() Then
                    Dim res = ShowInfo(_T("Web-Datenbankschema aktualisieren?"),
                             _T("Soll nun das Web-Datenbankschema aktualisiert werden?"),
                             Nothing, Nothing,
                             New String() {_Option("Ja. Aktualisierungen durchführen", enDialogResult.Yes),
                                           _Option("Überspringen", enDialogResult.Cancel)})
                    If res = enDialogResult.Yes Then
                        Try
                            ApplyMwPatches()
                        Catch ex As Exception
                            ShowError(ex)
                        End Try
                    End If
                End If
            Catch ex As Exception
                ShowError(ex)
            End Try
        End If

        ' Owned by components so that it is disposed with the form; it checks for new messages
        ' every 2000 ms, so the status panel changes at most every two seconds and shows only the
        ' newest message.
        MessageTimer = New System.Windows.Forms.Timer(components)
        AddHandler MessageTimer.Tick, AddressOf MessageTimer_Tick
        MessageTimer.Interval = 2000
        MessageTimer.Start()

        ' Created last; WiedervorlageRequery checks this field for Nothing in case it is called
        ' before this point.
        moWiedervorlageList = New clWiedervorlageList(DataBlock)

    End Sub

    Public Overrides Sub SetStatusInformation() Implements IMainForm.SetStatusInformation
        MyBase.SetStatusInformation()
        sbStatusbar.Visible = True
        sbStatusbar.SizingGrip = True
        sbStatusbar.BackColor = PrimaryColor.GetColorScheme
        sbStatusbar.ForeColor = PrimaryColor.GetPrimaryTextColor

        ' Panel 0 shows user and database information and is sized to its text width, keeping its
        ' height.
        sbStatusbar.Items(0).Text = mdToolsPrivate.GetUserDatabaseInformationForStatusbar(DataBlock)
        sbStatusbar.Items(0).Size = New Size(TextRenderer.MeasureText(sbStatusbar.Items(0).Text, sbStatusbar.Items(0).Font).Width, sbStatusbar.Items(0).Size.Height)
    End Sub

    Protected Overloads Overrides Sub LoadDataExplorer(ctrDataExplorer As ucDataExplorer)
        Try
            StartupProgress.Increment(10, _T("Lade Hauptmasken"))

            ' The main layout is chosen by the new-address setting and deserialized from the
            ' stored custom form of that name.
            Dim strConfigName = If(Settings.DBProps.UseNewAddresses.Value, "Main_Start", "KundeVertragMitarbeiter_Main")
            Dim oConfig = ucDataExplorer.Configuration.Deserialize(mdCustomForm.GetCustomForm(DataBlock, strConfigName).XML)

            ' In MLM mode the pages of the second tab's first level replace those of the first
            ' tab, and the second tab is removed. For example, with tabs A, B and C, and B holding
            ' pages b1 and b2, the result is A holding b1 and b2, followed by C.
            If Settings.DBProps.MLMModus.Value Then
                oConfig.Tabs.First.RealLevels(0).First.Pages.Clear()
                oConfig.Tabs.First.RealLevels(0).First.Pages.AddRange(oConfig.Tabs(1).RealLevels(0).First.Pages)
                oConfig.Tabs(1).RealLevels(0).First.Pages.Clear()
                oConfig.Tabs.RemoveAt(1)
            End If

            ' The tree must be initialized before the MRU selection below can select anything.
            ctrDataExplorer.InitTree(oConfig, StartupProgress)

            ShowToolbar = False

            ' The remoting server starts here, once the explorer tree exists for SelectRecord
            ' commands.
            InitRemoting()

            'Show most recently used data set
            Dim oMRUList = MRUList.GetList(DataBlock)
            If oMRUList.Count > 0 Then
                Dim Found As Boolean = False
                Dim FoundRID As clRowIdentifier = Nothing
                Dim i As Integer = 0
                While Not Found AndAlso i < oMRUList.Count
                    Dim RowData = oMRUList(i)
                    Dim RID = RowData.Identifier
                    Found = DataBlock.GetDataEngine.CheckIDExists(RID)
                    If Found Then FoundRID = RID
                    i += 1
                End While
                If FoundRID IsNot Nothing Then
                    Try
                        ' If the record cannot be selected, the explorer is requeried instead;
                        ' errors are only logged, so startup continues.
                        If DataExplorer.SelectItemNoThrow(FoundRID) Then
                            DataExplorer.ShowTab(FoundRID.TableID, DataExplorer.tabList.SelectedIndex)
                            DataExplorer.SwitchTab(FoundRID.TableID)
                        Else
                            DataExplorer.Requery()
                        End If
                    Catch ex As Exception
                        LogException("frmMain.New", "Fehler beim wiederherstellen des letzten aktiven Datensatzes beim Start", ex)
                    End Try
                    ' Leaves early because selecting or requerying has already filled the
                    ' explorer; the final Requery is only for the case where no MRU record was
                    ' found.
                    Exit Sub
                End If
            End If
            DataExplorer.Requery()


        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Protected Overrides Sub InitToolbar()
        StartupProgress.Increment(10, _T("Lade Funktionsleisten"))

        'Deklarationen Toolbarbuttons 
        LoadActions(tsContainer.TopToolStripPanel)
        ' Built-in default actions are set up after the configured toolbars have been loaded.
        InitToolbarDefaultActions()

        If Actions.ContainsKey("mnuA2AWithContext") Then
            ' A2A actions show when the debug flags contain "A2A" or the A2A setting is on; the
            ' check on one key covers both keys.
            Actions("mnuA2AWithContext").Visible = Settings.DBProps.DebugFlags.StringValue.Contains("A2A") OrElse Settings.DBProps.A2A.Value
            Actions("mnuA2AWithoutContext").Visible = Settings.DBProps.DebugFlags.StringValue.Contains("A2A") OrElse Settings.DBProps.A2A.Value
        End If

        If Actions.ContainsKey("mnuProvBooking") Then
            Actions("mnuProvBooking").Visible = Settings.DBProps.UseNewProvBookingSystem.Value
        End If

        Dim objectAction As clAction = Nothing
        ' If the action is missing, TryGetValue leaves objectAction as Nothing, and that value is
        ' passed on.
        Actions.TryGetValue("mnuCalcTerm", objectAction)
        SetCurrentDate(Now.Date, objectAction)

        ' E-letter status is available only with a provider account and a live instance, and not
        ' when the provider only exports PDFs to a folder.
        Dim bHasEBriefSync = IsNotEmpty(Settings.DBProps.EBriefProviderAccount) AndAlso clEBriefBase.Instance IsNot Nothing

        ' Unlike the guarded entries, these actions are looked up directly, so they must exist in
        ' the loaded configuration.
        Actions("mnuEBriefStatus").Locked = Not bHasEBriefSync OrElse Settings.DBProps.EBriefProvider = "Export PDFs to Folder"

        Actions("mnuKirchensteuermerkmale").Locked = Not clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(Nothing).IsValid

        If Actions.ContainsKey("mnuTabMainBestellungen") Then
            If LicenseCheckPositive(enLicenseTask.StartIxbeRenMaterialManagement) Then
                Actions("mnuTabMainBestellungen").Locked = False
            Else
                Actions("mnuTabMainBestellungen").Locked = True
            End If
        End If
        If Actions.ContainsKey("mnuExtrasOpenData") Then
            If clSettings.clWebSettings.GetWebSettingsOfCategory("OpenData").Count > 0 Then
                Actions("mnuExtrasOpenData").Locked = False
            Else
                Actions("mnuExtrasOpenData").Locked = True
            End If

        End If
        'Secured Actions:
        For Each strActionName In {"mnuExtrasCases", "mnuExtrasCaseTypes", "mnuTransferCases"}
            If Actions.ContainsKey(strActionName) Then
                If LicenseCheckPositive(enLicenseTask.StartIxbeRenCaseManagement) Then
                    Actions(strActionName).Locked = False
                Else
                    Actions(strActionName).Locked = True
                End If
            End If
        Next
        Actions("mnuExtrasBackup").Locked = Not RightsManager.CheckRight("fnBackup", "")

        Actions("mnuEditTransferContract").Locked = Not Settings.DBProps.UseNewAddresses.Value

        If Settings.DBProps.MLMModus.Value Then
            Actions("mnuFileNewMitarbeiter").Enabled = False
        End If
        ' Synchronization stays unlocked when at least one of the two sync stacks is valid.
        Actions("mnuIOSynchronisieren").Locked = Not clSyncSystem.HasValidJavaStack() AndAlso Not clSyncSystem.HasValidMimevelLiveSync()

        ' Registers the customize context menu as an action bound to Ctrl+F12.
        Actions.Add("mnuDisplayCustomizeContextMenu", New clAction("mnuDisplayCustomizeContextMenu", "Customize Context Menü ", True))
        Actions("mnuDisplayCustomizeContextMenu").Intent = AddressOf mnuDisplayCustomizeContextMenu
        Shortcuts(Keys.Control Or Keys.F12) = "mnuDisplayCustomizeContextMenu"

        StartupProgress.SetProgress(100, _T("Fertig."))
    End Sub

    Private Sub ResetScriptError()
        ' Clears both script error temporaries together.
        mstrTmpScriptError = ""
        mnTmpScriptErrorLine = 0
    End Sub

    ''' <summary>
    ''' Returns True when adding a record of strTableID must be blocked, after any message has been
    ''' shown; returns False when nothing is selected. The extra checks apply only when adding a
    ''' table "20" record under a B0, 10, 20 or 80 selection. First the selected record's own
    ''' no-new-contract tag is checked, then the tag of the country key from its routing address.
    ''' </summary>
    Public Overrides Function CheckTagActionAddNew(strTableID As String, rd As clRowData) As Boolean

        'Take care custom classses could overwrite CheckTagActionAddNew
        'so custom classes must not always call
        If DataExplorer.SelectedItem Is Nothing Then Return False

        If MyBase.CheckTagActionAddNew(strTableID, rd) Then Return True

        Select Case DataExplorer.SelectedItem.TableID
            Case "B0", "10", "20", "80"

                Select Case strTableID
                    Case "20"
                        'Handle special check for Vorvertrag => additional check for warranty
                        Dim oCheckAccessResult = DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataNoNewContract)
                        If oCheckAccessResult.CheckFailed Then
                            oCheckAccessResult.ShowCheckFailedMessage(Me)
                            Return True
                        End If

                        'Addendum for Warranty check:
                        Dim strTagIdOfRoutingAddress As String = ""
                        Try
                            ' Each parent type reaches the address country differently, directly
                            ' or through its customer.
                            Select Case DataExplorer.SelectedItem.TableID
                                Case "B0"
                                    strTagIdOfRoutingAddress = New clAddress(DataBlock, DataBlock.QueryRow(DataExplorer.SelectedItem, False)).Land

                                Case "10"
                                    strTagIdOfRoutingAddress = New clCustomer(DataBlock, DataBlock.QueryRow(DataExplorer.SelectedItem, False)).Address.Land

                                Case "20"
                                    strTagIdOfRoutingAddress = New clContract(DataBlock, DataBlock.QueryRow(DataExplorer.SelectedItem, False)).GetCustomer.Address.Land

                                Case "80"
                                    strTagIdOfRoutingAddress = New clHolding(DataBlock, DataBlock.QueryRow(DataExplorer.SelectedItem, False)).GetCustomer.Address.Land

                            End Select

                        Catch ex As Exception
                            ' If the address cannot be resolved, the key stays empty and the
                            ' second check is skipped.
                            SilentlyIgnoreException(ex)
                        End Try

                        If IsNotEmpty(strTagIdOfRoutingAddress) Then
                            ' The country value is used as the key of a row in the LD table with
                            ' its default owner, and that row's tags are checked.
                            oCheckAccessResult = (New clRowIdentifier(strTagIdOfRoutingAddress,
                                                                      xtbl.LD.Table.DefaultOwner(),
                                                                      xtbl.LD.Table)).CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataNoNewContract)

                            If oCheckAccessResult.CheckFailed Then
                                oCheckAccessResult.ShowCheckFailedMessage(Me)
                                Return True
                            End If
                        End If

                End Select

        End Select

        Return False

    End Function

    ''' <summary>
    ''' Returns True to block deletion. Customer (10), agent (50) and person (B0) records are
    ''' checked against their read-only tag, and deletion is blocked only when the check fails and
    ''' InteractiveCheckFailed(Me) also returns True.
    ''' </summary>
    Public Overrides Function CheckTagActionDelete() As Boolean
        If MyBase.CheckTagActionDelete() Then Return True

        Select Case DataExplorer.SelectedItem.TableID
            Case "10"
                Dim oCheckAccessResult As clTagAction.clTagActionCheckAccessResult =
                      DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROCustomer)
                If oCheckAccessResult.CheckFailed AndAlso
                   oCheckAccessResult.InteractiveCheckFailed(Me) Then Return True

            Case "50"
                Dim oCheckAccessResult As clTagAction.clTagActionCheckAccessResult =
                      DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROAgent)
                If oCheckAccessResult.CheckFailed AndAlso
                   oCheckAccessResult.InteractiveCheckFailed(Me) Then Return True

            Case "B0"
                Dim oCheckAccessResult As clTagAction.clTagActionCheckAccessResult =
                      DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROPerson)
                If oCheckAccessResult.CheckFailed AndAlso
                   oCheckAccessResult.InteractiveCheckFailed(Me) Then Return True

        End Select

        Return False

    End Function

    ''' <summary>
    ''' Same table-to-tag mapping and blocking rule as CheckTagActionDelete, applied to saving.
    ''' </summary>
    Public Overrides Function CheckTagActionSave() As Boolean
        If MyBase.CheckTagActionSave() Then Return True

        Select Case DataExplorer.SelectedItem.TableID
            Case "10"
                Dim oCheckAccessResult As clTagAction.clTagActionCheckAccessResult =
                      DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROCustomer)
                If oCheckAccessResult.CheckFailed AndAlso
                   oCheckAccessResult.InteractiveCheckFailed(Me) Then Return True

            Case "50"
                Dim oCheckAccessResult As clTagAction.clTagActionCheckAccessResult =
                      DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROAgent)
                If oCheckAccessResult.CheckFailed AndAlso
                   oCheckAccessResult.InteractiveCheckFailed(Me) Then Return True

            Case "B0"
                Dim oCheckAccessResult As clTagAction.clTagActionCheckAccessResult =
                      DataExplorer.SelectedItem.CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROPerson)
                If oCheckAccessResult.CheckFailed AndAlso
                   oCheckAccessResult.InteractiveCheckFailed(Me) Then Return True
        End Select

        Return False

    End Function

#End Region
#Region "Form Events"

    Private Sub frmMain_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If eventArgs.Cancel Then
            Exit Sub
        End If

    End Sub

    Private Sub sbStatusbar_DoubleClick(sender As Object, e As System.EventArgs) Handles sbStatusbar.DoubleClick
        ' Double-clicking the status bar opens the tracer query analyzer.
        frmTracerQueryAnalyzer.ShowNewTracerQueryAnalyzer(DataBlock)
    End Sub


#End Region

#Region "Adressverwaltung"

    Public Overrides Function GetRecipientForArchive() As clRowIdentifier
        Return MyBase.GetRecipientForArchive()
    End Function

    ''' <summary>
    ''' Passes the base implementation through so that it can implement the IMainForm member.
    ''' </summary>
    Public Overrides Function GetPossibleRecipientsForArchive() As List(Of clRowIdentifier) Implements IMainForm.GetPossibleRecipientsForArchive
        Return MyBase.GetPossibleRecipientsForArchive()
    End Function

    Public Overrides Function GetSelectedRIDs() As List(Of clRowIdentifier) Implements IMainForm.GetSelectedRIDs
        Return MyBase.GetSelectedRIDs()
    End Function

    ''' <summary>The record selected in the explorer.</summary>
    Public Function GetCurrentRecord() As clRowIdentifier Implements IMainForm.GetCurrentRecord
        Return DataExplorer.SelectedItem
    End Function

#End Region

    Public Sub InitMimevelSupportUserChooser() Implements IMainForm.InitMimevelSupportUserChooser
        mdToolsPrivate.InitMimevelSupportUserChooser(Me)
    End Sub

    ''' <summary>
    ''' Returns one cached text control, created on first call and placed in a hidden host form.
    ''' </summary>
    Public Function GetTextControl() As ucWinWord
        Static oTextcontrol As ucWinWord = Nothing
        If oTextcontrol IsNot Nothing Then Return oTextcontrol

        oTextcontrol = New ucWinWord With {.Dock = DockStyle.Fill, .Visible = True}
        oTextcontrol.CreateControl()

        oTextcontrolHostingForm = New ucWinWord.TextControlHostForm
        With oTextcontrolHostingForm
            .Controls.Add(oTextcontrol)
            ' Showing and then hiding the host creates its window handle while leaving the form
            ' invisible.
            .Visible = True
            .Visible = False
        End With

        Return oTextcontrol
    End Function
    ''' <summary>
    ''' Starts an asynchronous requery of the running main form's reminder list. It does nothing in
    ''' console-only mode or before the list exists, and any error, such as having no running main
    ''' form, is ignored.
    ''' </summary>
    Public Shared Sub WiedervorlageRequery()
        Try
            If Not ConsoleOnly Then
                If GetRunningMainForm.moWiedervorlageList IsNot Nothing Then
                    GetRunningMainForm.moWiedervorlageList.BeginAsynchronousRequery()
                End If
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Thread-safe queueing of a status message; Nothing is rejected with False. When a 501st entry
    ''' is added, the oldest is removed, so the list stays at 500.
    ''' </summary>
    Public Overloads Function ShowMessage(strMessage As String) As Boolean
        If strMessage Is Nothing Then Return False

        SyncLock MessageList
            MessageArrived = True
            MessageList.Add(strMessage)
            If MessageList.Count > 500 Then
                MessageList.RemoveAt(0)
            End If
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Runs on the UI thread and shows only the first line of the newest message; for example,
    ''' "Saved" followed by a line break and details displays "Saved".
    ''' </summary>
    Private Sub MessageTimer_Tick(sender As Object, e As EventArgs)
        If Not MessageArrived Then Exit Sub
        MessageArrived = False
        sbStatusBar_Panel4.Text = MessageList(MessageList.Count - 1).Split(vbNewLine)(0)
        sbStatusBar_Panel4.Invalidate()
    End Sub

    Private Sub sbStatusBar_Panel4_MouseDown(sender As Object, e As MouseEventArgs) Handles sbStatusBar_Panel4.MouseDown
        ' A right click opens a window that lists all collected messages.
        If e.Button <> MouseButtons.Right Then Exit Sub
        Dim oForm = New frmManagedForm(DataBlock, True) With {.Initialized = True, .Text = SoftwareName & " Meldungsausgabe", .Icon = mimevel.res.Icon("eAgentur")}
        Dim oListbox As New ListBox With {.DataSource = MessageList, .Dock = DockStyle.Fill}
        oForm.Controls.Add(oListbox)
        oForm.ShowWithPos()
    End Sub
    ''' <summary>
    ''' Shared across instances and recreated whenever it is missing or its server check fails.
    ''' </summary>
    Shared gmA2AInstance As clA2AWrapper = Nothing
    Friend ReadOnly Property GetA2AInstance As clA2AWrapper
        Get
            If gmA2AInstance Is Nothing OrElse Not gmA2AInstance.CheckServer Then
                gmA2AInstance = clA2AWrapper.CreateInstance(DataBlock, Me)
            End If

            Return gmA2AInstance
        End Get
    End Property
#Region "Remoting"

    ''' <summary>
    ''' Starts the protocol server for this database UID unless another application instance with
    ''' that UID is already running; if that check throws, startup still tries to start the server.
    ''' </summary>
    Private Sub InitRemoting()
        Dim strUID As String = Settings.DBProps.UID.Value
        Try
            If mimevel.IxbeRenProtocol.Tools.IsApplicationRunning(strUID, False) Then Exit Sub
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        Try
            mimevel.IxbeRenProtocol.IxbeRenProtocolService.InitServer(strUID, New mimevel.IxbeRenProtocol.IxbeRenProtocolService.DoCommandHandler(AddressOf Remoting_DoCommand))
        Catch ex As Exception
            LogException("InitRemoting", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches commands from the remoting server. Command names are compared with =, so they
    ''' match in any case. Most work is posted to the UI thread and the call returns at once.
    ''' </summary>
    Function Remoting_DoCommand(cmd As String, args As Object()) As Object
        Try
            If cmd = "ShowMessageBox" Then
                ' Shows the box synchronously on the calling thread and returns the DialogResult.
                Return MessageBox.Show(CStr(args(0)), CStr(args(1)))
            End If
            If cmd = "SelectRecord" Then
                If args.Length < 3 Then
                    Return "Usage: /SelectRecord/table/key/owner"
                End If
                ' The arguments are table, key and owner; for example, /SelectRecord/10/123/ABC
                ' builds the identifier with key "123", owner "ABC" and the table mapped from
                ' "10".
                Dim RID = New clRowIdentifier(MakeText(args(1)), MakeText(args(2)), TableMap(MakeText(args(0))))
                frmMain.GetInstance.BeginInvoke(Sub()
                                                    Try
                                                        frmMain.GetInstance.DataExplorer.SelectItem(RID)
                                                    Catch ex As Exception
                                                        Me.BeginInvoke(Sub()
                                                                          ShowError(ex)
                                                                      End Sub)
                                                    End Try
                                                End Sub)
                ' Returns True as soon as the selection is queued, before it has happened.
                Return True
            End If

            If cmd = "ArchiveOutlookEMail" Then
                If args.Length < 2 Then
                    Return "Usage: /ArchiveOutlookEMail/{id}/(inbox|sent)"
                End If
                MainThreadSyncContext.BeginInvokeIfRequired(Sub()
                                                                Try
                                                                    Dim id As String = CStr(args(0))
                                                                    ' The flag is True only when the second argument
                                                                    ' equals "sent", ignoring case.
                                                                    Dim incoming = CStr(args(1)) = "sent"
                                                                    Dim frm = New frmFrameOutlookSearchAndAssignEMail(id, incoming)
                                                                    frm.Show()
                                                                Catch ex As Exception
                                                                    ShowError(ex)
                                                                End Try
                                                            End Sub)
                Return True

            End If

            If cmd = "EvaluateScript" Then
                ' The first argument names the script command and the rest become Args; the event
                ' is raised synchronously so that a handler can fill Result before it is returned.
                Dim oArgs As New clRemoteCommandInvokedEventArgs With {.Args = args.Skip(1).ToArray()}
                ' Result is a out parameter, so we must return the object itself 
                ' (Mainly for: mimevel Smart Add-In)
                DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enProcessRemoteInvokedCommand, args(0), oArgs)
                Return oArgs.Result
            End If

            'Request a generelized method which handles this event
            BeginInvoke(Sub()
                            Try
                                Dim oArgs As New clRemoteCommandInvokedEventArgs With {.Args = args}
                                DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enProcessRemoteInvokedCommand, cmd, oArgs)
                            Catch ex As Exception
                                Me.BeginInvokeIfRequired(Sub()
                                                             ShowError(ex)
                                                         End Sub)
                            End Try
                        End Sub)

            Return Nothing
        Catch ex As Exception
            ' Exceptions are returned as the result object instead of being thrown to the remote
            ' caller.
            Return ex
        End Try
    End Function


#End Region

End Class
