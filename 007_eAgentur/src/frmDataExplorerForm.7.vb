' Builds a data-explorer window around a ucDataExplorer. The constructor loads the stored
' configuration into the explorer and sets up the status bar, the follow-up list and the timers.
' Init must run afterwards: it embeds the explorer, builds the toolbar and refreshes the state
' that depends on the selected record. Toolbar actions live in Actions, keyed by action name.
' Shortcuts maps key combinations to those names, and ProcessCmdKey resolves keystrokes through
' both. Per-category action lists let one handler serve several buttons and let a whole group be
' enabled together, for example the save buttons on Clean and EA_Changed.
Imports System.ComponentModel
Imports eAgentur.Fields
Imports mdControls
Imports mdApplication
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports Veldevik.Syntax.Lexers
Imports mdExceptions
Imports System.Windows.Forms.LinkLabel
Imports Veldevik.Syntax

Partial Public Class frmDataExplorerForm
	Inherits frmManagedForm
	Implements IMessageFilter

	''' <summary>
	''' Raised from mctrDataExplorer_ItemSelected only after the form has updated its own
	''' record-dependent state, so subscribers see the refreshed rights and menus.
	''' </summary>
	Public Shadows Event ItemSelected As ItemSelectedEventHandler
	''' <summary>
	''' Read only in Init, so it must be set before Init is called. When False, no default toolbar
	''' is created, and InitToolbar does nothing unless mctrToolbar was assigned some other way.
	''' </summary>
	Public ShowToolbar As Boolean = True

	''' <summary>
	''' InitToolbarDefaultActions relies on the enumeration order of Keys to find the entry that
	''' follows a given key.
	''' </summary>
	Public Actions As Dictionary(Of String, clAction) = New Dictionary(Of String, clAction)
	''' <summary>
	''' Maps a key combination to an action name, not to the action itself. The name is resolved
	''' through Actions at key time, so a name with no matching action lets the key fall through to
	''' the base handling.
	''' </summary>
	Public Shortcuts As Dictionary(Of Keys, String) = New Dictionary(Of Keys, String)

	''' <summary>
	''' Each list groups actions that share one click handler. The Add*Button methods append to the
	''' list and set the Intent, and ItemsEnable switches a whole list at once.
	''' </summary>
	Private moSaveButtons As New List(Of clAction)
	Private moExitButtons As New List(Of clAction)
	Friend moNewButtons As New List(Of clAction)
	Private moRefreshButtons As New List(Of clAction)
	Private moChangeIDButtons As New List(Of clAction)
	Private moAddToCampaignButton As New List(Of clAction)
	Private moDeleteButtons As New List(Of clAction)
	Private moAnonymiseButtons As New List(Of clAction)
	Private moCopyButtons As New List(Of clAction)


#Region "Wiedervorlage-Seitenleiste"

#Disable Warning BC42105 ' Funktionsergebnis ist nicht für alle Codepfade angegeben
#Disable Warning BC42105 ' Funktionsergebnis ist nicht für alle Codepfade angegeben

	''' <summary>
	''' Set from the constructor argument before anything else. While False, moWiedervorlageList and
	''' its timer are never created, which is why Init checks the flag before registering filters.
	''' </summary>
	Protected mbWiedervorlageEnabled As Boolean = False

#End Region


#Region "Demo-Timer"

#End Region


#Region "Wiedervorlage-Button DropdownMenu"
	Private mbPopUpActivated As Boolean = False
#End Region

	Private mdtLastTimeItemSelected As Date = Date.Now

	''' <summary>
	''' Only disables resize redraw. It creates neither the components nor the explorer, so
	''' DataExplorer stays Nothing and DataBlock returns Nothing.
	''' </summary>
	Protected Sub New()
		ResizeRedraw = False
	End Sub

	''' <summary>
	''' The order matters here. The components must exist before sbStatusbar is touched, and the
	''' explorer must exist before SetStatusInformation and LoadDataExplorer, because both read
	''' DataBlock through mctrDataExplorer and would otherwise get Nothing.
	''' </summary>
	Protected Sub New(DataBlock As clDataBlock, Optional strConfigurationName As String = "", Optional bWithWiedervorlage As Boolean = False, Optional bInitialFill As Boolean = True)
		MyBase.New(DataBlock, True)

		InitializeComponent()

		mbWiedervorlageEnabled = bWithWiedervorlage

		Try
			' ResumeLayout sits in Finally, so layout and the cursor are restored even after an
			' error. Errors are shown but not rethrown, so the constructor can finish with a
			' partly initialised form.
			SuspendLayout()

			sbStatusbar.SizingGrip = False
			SizeGripStyle = SizeGripStyle.Show
			KeyPreview = True

			Cursor = Cursors.WaitCursor
			Icon = mimevel.res.Instances.Icon("eAgentur")
			MinimumSize = New Size(600, 350)
			Size = New Size(1024, 700)

			Me.ConfigurationName = strConfigurationName
			DataBlock.SetUniqueID(New clRowIdentifier(Settings.DBProps.UID.Value, xtbl.MN.Table))

			mctrDataExplorer = New ucDataExplorer(DataBlock, Me)

			SetStatusInformation()
			If mbWiedervorlageEnabled Then
				moWiedervorlageList = New clWiedervorlageList(DataBlock)
			End If
			LoadDataExplorer(mctrDataExplorer)

			' Runs only when the license check reports an expired license. A dialog result of 2000
			' starts a 120000 ms (two-minute) timer handled by DemoTimerElapsed; any other result
			' closes the form.
			If mdLicense.LicenseCheck(GetLicenseKey(), False) = mdLicense.enLicense.enLicExpired Then
				Dim intResult As Integer = ShowInfo(_T("Lizenz nicht gültig", Nothing), _T("Sie besitzen keine gültige Lizenz für dieses Modul.", Nothing) & $" ({CInt(GetLicenseKey())})", Nothing, Nothing, {_T("Modul sofort beenden", Nothing), _T("Modul für zwei Minuten testen", Nothing)})
				If intResult = 2000 Then
					moTimer = New Timer
					moTimer.Interval = 120000
					moTimer.Enabled = True
					AddHandler moTimer.Tick, AddressOf DemoTimerElapsed
				Else
					Close()
				End If
			End If

			' The follow-up timer fires every 20000 ms, that is every 20 seconds.
			If mbWiedervorlageEnabled Then
				moWVTimer = New Timer
				moWVTimer.Interval = 20000
				moWVTimer.Enabled = True
				AddHandler moWVTimer.Tick, AddressOf WiedervorlageTimerElapsed
			End If

		Catch ex As Exception
			ShowError(ex, Nothing, True)
		Finally
			Cursor = Cursors.Default
			ResumeLayout()
		End Try
	End Sub

	''' <summary>
	''' Disposes every child control, removes the singleton registration stored under this runtime
	''' type, clears the explorer reference and then calls the base Dispose.
	''' </summary>
	Protected Overrides Sub Dispose(Disposing As Boolean)

		For Each ctr As Control In Controls
			ctr.Dispose()
		Next
		RemoveSingletonFormInstance(Me.GetType)
		mctrDataExplorer = Nothing
		MyBase.Dispose(Disposing)
	End Sub

	''' <summary>
	''' The first status item's width is measured with TextRenderer from its current text and font,
	''' so the item is exactly as wide as the database text; its height is kept.
	''' </summary>
	Public Overridable Sub SetStatusInformation()
		sbStatusbar.Visible = False
		sbStatusbar.BackColor = PrimaryColor.GetColorScheme
		sbStatusbar.ForeColor = SystemColors.Window
		sbStatusbar.Items(0).Text = GetUserDatabaseInformationForStatusbar(DataBlock)
		sbStatusbar.Items.Item(0).Size = New Size(TextRenderer.MeasureText(sbStatusbar.Items.Item(0).Text, sbStatusbar.Items.Item(0).Font).Width, sbStatusbar.Items.Item(0).Size.Height)
	End Sub

	''' <summary>
	''' Returns StartAlways by default. Subclasses override it to name their own license task, which
	''' the constructor then checks for expiry.
	''' </summary>
	Public Overridable Function GetLicenseKey() As mdLicense.enLicenseTask
		Return mdLicense.enLicenseTask.StartAlways
	End Function

	''' <summary>
	''' When no container is passed, a ToolStripContainer is created to fill the form and its
	''' ContentPanel is used. Follow-up filters are registered only on this path. After embedding,
	''' the save buttons are disabled and the reports, favorite, watcher and notification state are
	''' refreshed for moSelectedRecord.
	''' </summary>
	Public Sub Init(Optional oContainer As Control = Nothing)
		Try
			SuspendLayout()
			Cursor = Cursors.WaitCursor

			If oContainer Is Nothing Then
				mctrMainContainer = New ToolStripContainer
				mctrMainContainer.Dock = DockStyle.Fill
				Controls.Add(mctrMainContainer)
				oContainer = mctrMainContainer.ContentPanel

				' Config is Nothing when LoadDataExplorer failed. Each tab's RealLevels is walked
				' level by level, skipping empty slots, and each level is registered with the
				' follow-up list.
				If mctrDataExplorer.Config IsNot Nothing AndAlso mbWiedervorlageEnabled Then
					For Each tab As ucDataExplorer.TabDefinition In mctrDataExplorer.Config.Tabs
						For Each oLevels In tab.RealLevels
							For Each oTabLevel In oLevels
								If oTabLevel IsNot Nothing Then
									moWiedervorlageList.AddFilterAndTable(oTabLevel)
								End If
							Next
						Next
					Next
				End If
			End If

			mctrDataExplorer.Embed(oContainer)

			' Falls back to the runtime type name so that a form without a designer name still has
			' one.
			If String.IsNullOrEmpty(Name) Then Name = Me.GetType.Name

			RegisterEvents(mctrDataExplorer)

			' InitDefaultToolbar must come first, because InitToolbar only acts on an existing
			' mctrToolbar.
			If ShowToolbar Then InitDefaultToolbar()
			InitToolbar()

			If ToolBar IsNot Nothing Then
				' Applies the user's rights to the toolbar items, using the "Menu/" prefix for the
				' lookup.
				RightsManager.SetRight(ToolBar.Items, "Menu/")
			End If

			' Runs after the toolbar is built, so the save action lists are already filled when
			' they are disabled.
			mctrDataExplorer_Clean()
			ShowSaveDeleteRight()
			FillReportsList(moSelectedRecord, False)
			UpdateFavorite(moSelectedRecord)
			UpdateWatcher(moSelectedRecord)
			UpdateNotifications()

		Catch ex As Exception
			ShowError(ex, Nothing, True)
		Finally
			Cursor = Cursors.Default
			ResumeLayout()
		End Try
	End Sub

	Public ReadOnly Property ToolBar As ucToolbar
		Get
			Return mctrToolbar
		End Get
	End Property

	Public ReadOnly Property DataExplorer() As ucDataExplorer
		Get
			Return mctrDataExplorer
		End Get
	End Property

	Public ReadOnly Property DataBlock() As clDataBlock
		Get
			' The null-conditional access lets this property be read before the explorer exists;
			' it then returns Nothing.
			Return mctrDataExplorer?.DataBlock
		End Get
	End Property

	''' <summary>
	''' Shows the form through the base positioning logic first, then switches the explorer to the
	''' requested table tab. The defaults -1 and Nothing are passed through unchanged.
	''' </summary>
	Public Overloads Sub ShowWithPos(strTableID As String, Optional nIndex As Integer = -1, Optional strTabName As String = Nothing)

		MyBase.ShowWithPos()
		DataExplorer.ShowTab(strTableID, nIndex, strTabName)
	End Sub

	Private Sub frmDataExplorerForm_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
		' The explorer can be Nothing here, either after the parameterless constructor or once
		' Dispose has cleared it.
		If mctrDataExplorer IsNot Nothing Then
			mctrDataExplorer.UnloadDataPanes()
		End If
	End Sub

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		' Translation runs after the base load handling, so it covers every control present at
		' that moment.
		TranslateControl(Me)
	End Sub

	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)

	End Sub

	Friend Shared ReadOnly Property SynchronizationContext() As Threading.SynchronizationContext
		Get
			Return gmSynchronizationContext
		End Get
	End Property

	Protected Overridable Sub LoadDataExplorer(ctrDataExplorer As ucDataExplorer)
		Try
			' Deserialises the XML of the custom form named ConfigurationName. Any failure is
			' shown and swallowed, which leaves the explorer without a Config; later code checks
			' for that.
			Dim conf = ucDataExplorer.Configuration.Deserialize(GetCustomForm(DataBlock, ConfigurationName).XML)

			ctrDataExplorer.InitTree(conf, Nothing, True)
			If conf.Config IsNot Nothing Then
				SetConfiguration(conf.Config)
			End If
		Catch ex As Exception
			ShowError(ex, Nothing, True)
		End Try
	End Sub

	''' <summary>
	''' With a configuration, the toolbar is built from the "RibbonBar" element, and nothing is
	''' built if that element is missing. Without one, default buttons are added and Ctrl+S is bound
	''' to mnuFileSave.
	''' </summary>
	Protected Overridable Sub InitToolbar()
		If mctrToolbar IsNot Nothing Then
			If ConfigurationAvailable Then
				Dim xe = Configuration.GetConfig("RibbonBar")
				If xe IsNot Nothing Then
					CreateBar(xe, mctrToolbar, Nothing, "")
					WireMenuActions()
					InitToolbarDefaultActions()
					InitWvDropdownButton(GetMainContainer.TopToolStripPanel)
				End If
			Else
				mctrToolbar.AddDefaultButtons(Me)
				Shortcuts(Keys.S Or Keys.Control) = "mnuFileSave"
			End If
		End If
	End Sub

	Protected Sub InitWvDropdownButton(oPanel As ToolStripPanel)
		' Hidden at first and anchored top-right, so the button stays 40 pixels from the right
		' edge of the panel's parent as the form resizes.
		Dim oBtn As New ucWiedervorlageSeitenleisteDropdownlist With {
			.Name = "WiedervorlageDropdownButton",
			.Location = New Point(oPanel.Parent.Width - 40, 144),
			.Anchor = AnchorStyles.Top Or AnchorStyles.Right,
			.Visible = False
		}
		' Added to the form rather than to the panel, and brought to the front so that it draws
		' over the toolbar.
		oPanel.ParentForm.Controls.Add(oBtn)
		oBtn.BringToFront()

		moWiedervorlageDropdownButton = oBtn

		AddHandler oBtn.DroppedDownChanged, AddressOf moWiedervorlageDropdownButton_DroppedDownChanged

		' Only the first ToolStripContainer on the form gets the resize handler; if there is none,
		' no handler is attached.
		Dim oToolBarContainer As ToolStripContainer = Controls.OfType(Of ToolStripContainer)().FirstOrDefault()
		If oToolBarContainer IsNot Nothing Then
			AddHandler oToolBarContainer.Resize, AddressOf tsContainer_Resize
		End If

	End Sub

	Public Sub InitToolbarDefaultActions()

		'#################################################################################
		' Connect the toolbars button for "Neu" depending on the active tab to the menu items.

		'#################################################################################
		For Each sbtn As String In {"mnuNewQuickRecord", "mnuFileNewData"}
			' For both quick-new keys, when the key exists and the Software setting matches, the
			' action is hidden together with the entry directly after it in key order, provided
			' that entry is a separator. For example, with keys ..., "mnuFileNewData", "sep", ...,
			' both are hidden. The count check stops the lookup past the last key.
			If Actions.ContainsKey(sbtn) AndAlso Software = enSoftware.enDalmeRia Then
				Dim index As Integer = Actions.Keys.ToList.IndexOf(sbtn) + 1
				If Actions.Keys.Count > index Then
					Dim oNextAction As clAction = Actions(Actions.Keys.ElementAt(index))
					If oNextAction IsNot Nothing Then
						If oNextAction.RibbonElement.Type = "Separator" Then
							oNextAction.Visible = False
						End If
					End If
				End If
				Actions(sbtn).Visible = False
			End If
		Next

		' Gives each table only one new-record action. If table "20" appears on tabs 0 and 3, the
		' one action mnuFileNewContract ends up with Indexes {0, 3}; the second visit finds it in
		' Actions because it was stored on the first.
		Dim lstTables As New List(Of String)
		For Each od In DataExplorer.Config.Tabs
			For Each oLevels In od.RealLevels
				For Each oTabLevel In oLevels
					Dim eti As clAction
					If oTabLevel Is Nothing Then Continue For

					Dim strTableID As String = oTabLevel.Table
					If Not oTabLevel.SuppressAddNew AndAlso
					   Not String.IsNullOrEmpty(strTableID) Then

						Dim strMenuDesc As String = If(
							IsNotEmpty(oTabLevel.AddNewDesc),
							oTabLevel.AddNewDesc,
							_T(TableMap(strTableID).FriendlyName, Nothing)
							)
						' Spaces and hyphens in the friendly name become underscores, so a
						' friendly name "Tax-Return Item" yields "mnuFileNewTax_Return_Item". The
						' four table IDs in the Select get fixed keys and groups instead.
						Dim strAction As String = $"mnuFileNew{TableMap(strTableID).FriendlyName.Replace(" ", "_").Replace("-", "_")}"
						Dim strGroup As String = _TF("Neu/{0}", TableMap(strTableID).FriendlyName)
						Dim strIcon As String = If(IsNotEmpty(oTabLevel.Icon), oTabLevel.Icon, TableMap(strTableID).Icon)
						Select Case strTableID
							Case "10"
								strAction = "mnuFileNewCustomer"
								strGroup = _T("Neu/Kunde", Nothing)
							Case "20"
								strAction = "mnuFileNewContract"
								strGroup = _T("Neu/Vertrag", Nothing)
							Case "50"
								strAction = "mnuFileNewMitarbeiter"
								strGroup = _T("Neu/Vertriebspartner", Nothing)
							Case "7C"
								strAction = "mnuFileNewEvent"
								strGroup = _T("Neu/Veranstaltung", Nothing)
						End Select

						If lstTables.Contains(strTableID) Then
							Actions(strAction).Indexes.Add(od.Index)
						Else
							lstTables.Add(strTableID)
							' Reuses an action already in Actions under that key, for example one
							' built from the ribbon configuration; otherwise a new action is
							' created.
							eti = If(Actions.ContainsKey(strAction),
								Actions(strAction),
								New clAction(strAction, strGroup, True)
								)
							Actions(strAction) = eti
							' Menu and ribbon entries are attached under mnuFileNew, and the
							' toolbar entry under the save button's toolbar element. Each is
							' attached only if its parent action exists.
							If Actions.ContainsKey("mnuFileNew") Then
								eti.AddElement(clAction.enElementType.enMenuElement, strMenuDesc, "MenuItem", strAction, Nothing, Nothing, Nothing, Actions("mnuFileNew").MenuElement, Nothing)
								eti.AddElement(clAction.enElementType.enRibbonElement, strMenuDesc, "MenuItem", strAction, strIcon, Nothing, Nothing, Actions("mnuFileNew").RibbonElement, Nothing)
							End If
							If Actions.ContainsKey("mnuFileSave") Then
								eti.AddElement(clAction.enElementType.enToolbarElement, strMenuDesc, "AddNew", strAction, Nothing, Nothing, Nothing, Actions("mnuFileSave").ToolbarElement, Nothing)
							End If
							eti.Table = strTableID
							eti.Indexes.Add(od.Index)
							If eti IsNot Nothing Then
								'MDEBUG-182
								If IsNotEmpty(oTabLevel.NewRecordToolTip) Then
									eti.ToolTipText = _T(oTabLevel.NewRecordToolTip, Nothing)
								End If
								' Searches the public methods of the runtime type for one named
								' after the action plus "_Click". Array.Find takes the first match
								' and invokes it with the sender and Nothing. Without such a
								' method, the generic NewButton_Click path is used through
								' AddNewButton.
								Dim oIntent As Reflection.MethodInfo = Array.Find(Of Reflection.MethodInfo)(Me.GetType.GetMethods, Function(p) p.Name = $"{strAction}_Click")
								If oIntent IsNot Nothing Then
									eti.Intent = Sub(sender As clAction)
													 oIntent.Invoke(Me, {sender, Nothing})
												 End Sub
								Else
									AddNewButton(eti)
								End If

								eti.Visible = True
							End If
						End If

					End If

				Next
			Next
		Next

		Dim moNewRecordButton As clAction = Nothing
		' When configured menus exist, a "Funktionen" group is added under mnuZusatzfunktionen,
		' holding one action per menu. The parent action is visible only if at least one menu was
		' added.
		If Actions.TryGetValue("mnuZusatzfunktionen", moNewRecordButton) Then
			Dim blSeparatorVisible As Boolean = False
			If DataExplorer.Config.Menus.Count > 0 Then
				Dim ele = New clAction("mnuZusatzfunktionenTab", "Tab/Zusatzfunktionen", True).AddElement(clAction.enElementType.enRibbonElement, _T("Funktionen", Nothing), "Group", "mnuZusatzfunktionenTab", Nothing, "large", Nothing, moNewRecordButton.RibbonElement, Nothing)
				blSeparatorVisible = True
				For Each Menu As ucDataExplorer.MenuDefinition In DataExplorer.Config.Menus
					Dim electr = CreateDynamicMenuAction(Menu)
					electr.AddElement(clAction.enElementType.enMenuElement, _T(Coalesce(Menu.Name, Menu.Text), Nothing), "MenuItem", electr.Key, Nothing, Nothing, Nothing, moNewRecordButton.MenuElement, Nothing)
					electr.AddElement(clAction.enElementType.enRibbonElement, _T(Coalesce(Menu.Name, Menu.Text), Nothing), Menu.Type, electr.Key, Menu.Icon, Menu.Size, Nothing, ele, Nothing)
				Next
			End If

			moNewRecordButton.Visible = blSeparatorVisible

		End If

		'#################################################################################
		' Connect the toolbar button for save to the save operation
		If Actions.ContainsKey("mnuFileSave") Then
			' Puts each fixed action into its category list; keys missing from Actions are skipped
			' silently.
			AddSaveButton(Actions.Item("mnuFileSave"))
		End If

		If Actions.ContainsKey("mnuEditRefresh") Then
			AddRefreshButton(Actions.Item("mnuEditRefresh"))
		End If

		If Actions.ContainsKey("mnuEditChangeID") Then
			AddChangeIDButton(Actions.Item("mnuEditChangeID"))
		End If

		If Actions.ContainsKey("mnuEditAddToCampaign") Then
			AddAddToCampaignButton(Actions.Item("mnuEditAddToCampaign"))
		End If

		If Actions.ContainsKey("mnuEditDelete") Then
			AddDeleteButton(Actions.Item("mnuEditDelete"))
		End If

		If Actions.ContainsKey("mnuEditAnonymise") Then
			AddAnonymiseButton(Actions.Item("mnuEditAnonymise"))
		End If

		If Actions.ContainsKey("mnuEditCopy") Then
			AddCopyButton(Actions.Item("mnuEditCopy"))
		End If

		Dim moReportsButton As clAction = Nothing
		If Actions.TryGetValue("mnuPrinters", moReportsButton) Then
			' The available reports are loaded on a separate thread, so toolbar setup does not
			' wait for them.
			Dim othr As New Threading.Thread(AddressOf InitAvailableReports)
			othr.Start()
		End If

		'Archive 
		Dim moReportsArchiveButton As clAction = Nothing
		If Actions.TryGetValue("mnuArchiveReport", moReportsArchiveButton) Then
			' Archiving is on when the database forces it or the user setting "frmMain_archive" is
			' true (default "0"). When forced, the button is disabled so it cannot be unchecked.
			' Without an archive button, archiving is always on.
			CurrentArchiveReport = Settings.DBProps.ForceArchiveReports.Value OrElse MakeBool(GetSetting("frmMain_archive", "0", ""))
			moReportsArchiveButton.Checked = CurrentArchiveReport
			moReportsArchiveButton.Enabled = Not Settings.DBProps.ForceArchiveReports.Value
			moReportsArchiveButton.Intent = AddressOf ArchiveReport
		Else
			CurrentArchiveReport = True
		End If

		Dim mnuReports As clAction = Nothing
		If Actions.TryGetValue("mnuReports", mnuReports) Then
			AddHandler mnuReports.SelectionChanged, AddressOf mnuReports_SelectionChanged
		End If

		Dim moRecentObjectsButton As clAction = Nothing
		If Actions.TryGetValue("mnuFileRecentObjects", moRecentObjectsButton) Then
			AddHandler moRecentObjectsButton.DropDownOpening, AddressOf mnuFileRecentObjects_DropDownOpening
			AddHandler moRecentObjectsButton.SelectionChanged, AddressOf mnuFileRecentObjects_SelectionChanged
		End If

		Dim moFavoritesButton As clAction = Nothing
		If Actions.TryGetValue("mnuFileFavorites", moFavoritesButton) Then
			AddHandler moFavoritesButton.DropDownOpening, AddressOf mnuFileFavorites_DropDownOpening
			AddHandler moFavoritesButton.SelectionChanged, AddressOf mnuFileFavorites_SelectionChanged
		End If

		Dim moNotificationsButton As clAction = Nothing
		If Actions.TryGetValue("mnuNotifications", moNotificationsButton) Then
			AddHandler moNotificationsButton.DropDownOpening, AddressOf mnuNotifications_DropDownOpening
			AddHandler moNotificationsButton.SelectionChanged, AddressOf mnuNotifications_SelectionChanged
			AddHandler moNotificationsButton.DropDownCheckBoxRightClick, AddressOf mnuNotifications_DropDownCheckBoxRightClick

			' Notifications refresh every 60000 ms (one minute), but only when the notifications
			' action exists.
			moNFTimer = New Timer
			moNFTimer.Interval = 60000
			moNFTimer.Enabled = True
			AddHandler moNFTimer.Tick,
				Sub(sender As Object, e As EventArgs)
					UpdateNotifications()
				End Sub

		End If

		Dim moObserverButton As clAction = Nothing
		If Actions.TryGetValue("mnuObserver", moObserverButton) Then
			AddHandler moObserverButton.DropDownOpening, AddressOf mnuObserver_DropDownOpening
			AddHandler moObserverButton.SelectionChanged, AddressOf mnuObserver_SelectionChanged
		End If

		Dim moLiveSearchButton As clAction = Nothing
		If Actions.TryGetValue("mnuLiveSearch", moLiveSearchButton) Then
			' The live search button is hidden when no live client exists; otherwise its text
			' changes are handled.
			If MimevelLiveClient Is Nothing Then
				moLiveSearchButton.Visible = False
			Else
				AddHandler moLiveSearchButton.TextChanged, AddressOf mnuLiveSearch_TextChanged
			End If
		End If

	End Sub

	Friend Function CreateDynamicMenuAction(oMenu As ucDataExplorer.MenuDefinition) As clAction
		' Builds the action key from Form, or from Module_Script when Form is empty, removes
		' "62/", and appends "_Modal" for modal forms. Form "62/Report" with Modal True gives
		' "mnuReport_Modal".
		Dim key As String = "mnu" & Coalesce(oMenu.Form, oMenu.Module & "_" & oMenu.Script).Replace("62/", "") & If(IsNotEmpty(oMenu.Form) AndAlso oMenu.Modal, "_Modal", "")
		Dim eti As clAction = Nothing
		If Not Actions.TryGetValue(key, eti) Then
			eti = New clAction(key, "Zusatzfunktionen/" & Coalesce(oMenu.Form, oMenu.Script), True)
			Actions.Item(key) = eti
		End If
		' An existing action is reused, but its tooltip and Intent are overwritten on every call,
		' so the last menu with that key decides what the action does.
		eti.ToolTipText = _T(oMenu.Tooltip, Nothing)
		eti.Intent = Sub(sender As clAction)
						 DynamicMenuButton_Click(Me, oMenu)
					 End Sub

		Return eti
	End Function

	Public Sub InitDefaultToolbar()
		mctrToolbar = New ucToolbar
		' The new toolbar goes into the top panel of the container returned by GetMainContainer.
		GetMainContainer().TopToolStripPanel.Controls.Add(mctrToolbar)
	End Sub

	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
		' F5 is always consumed. The two analyzer shortcuts are consumed only when the analyzer
		' reports success. Ctrl+F and Escape run their action and still continue to the base
		' handling.
		Select Case keyData
			Case Keys.F5 'Refresh
				Me.RefreshButton_Click(Me, Nothing)
				Return True
			Case Keys.Alt Or Keys.F11
				If frmTracerQueryAnalyzer.ShowNewTracerQueryAnalyzer(DataBlock) Then
					Return True
				End If
			Case Keys.Shift Or Keys.Alt Or Keys.F11
				If frmTracerQueryAnalyzer.ShowNewTracerQueryAnalyzer(DataBlock) Then
					Return True
				End If
			Case Keys.F Or Keys.Control 'Suchen
				' Focusing the filter is queued through Invoke, so it runs after the current key
				' message has been processed.
				MyBase.Invoke(Sub()
								  SetFocusToFilter()
							  End Sub)
			Case Keys.Escape
				If Me.Controls.ContainsKey("MimevelLiveSearchTextbox") Then
					Me.Controls.Item("MimevelLiveSearchTextbox").SendToBack()
				End If

			Case Else
				'alle aufs Formular registrieren und auf Aktion prüfen
				If Shortcuts.ContainsKey(keyData) Then
					'gibt es ein aktives Element, die die Tastenkombination wahrnimmt
					Dim strAction As String = Shortcuts.Item(keyData)
					Dim act As clAction = Nothing
					If Actions.TryGetValue(strAction, act) AndAlso act.Enabled Then
						act.InvokeAction(Me)
						Return True
					ElseIf act IsNot Nothing Then
						If DebugMode(True) AndAlso ContainsCI(User.UserID, "devuser") Then
							' Aktionen auch ausführen falls disabled, damit man sieht, ob eine Tastenkombination zugewiesen wurde.
							' Voraussetzung: Debugmodus
							act.InvokeAction(Me)
							Return True
						End If
					End If
				End If
		End Select

		Return MyBase.ProcessCmdKey(msg, keyData)

	End Function

	Private Sub mctrDataExplorer_Clean() Handles mctrDataExplorer.Clean
		' Runs when the explorer reports that no unsaved changes remain, so every save button is
		' disabled.
		ItemsEnable(moSaveButtons, False)
	End Sub

	Private Sub mctrDataExplorer_EA_Changed(Sender As Object, e As clRowData.clFieldData) Handles mctrDataExplorer.EA_Changed
		' Ignores changes without a field and changes to tables the user may not save; only then
		' are the save buttons enabled.
		If e.Field Is Nothing Then Exit Sub
		If Not RightsManager.CheckRightSaveAllow(e.Field.Table.TableID) Then Exit Sub

		ItemsEnable(moSaveButtons, True)
	End Sub

	Private Sub mctrDataExplorer_ItemSelected(Sender As ucDataExplorer, e As clRowIdentifier) Handles mctrDataExplorer.ItemSelected
		' Stores the record before refreshing rights and menus, because those methods work on the
		' selected record.
		moSelectedRecord = e
		ShowSaveDeleteRight()
		' create a new records menu for the selected record
		FillReportsList(e, False)
		'MDEBUG 552
		UpdateFavorite(e)
		UpdateWatcher(e)

		RaiseEvent ItemSelected(Sender, e)

		' The record is added to the recent-objects list, named by software name plus type name,
		' only when the explorer sits on the running main form.
		If Sender.ParentForm Is GetRunningMainForm() Then
			MRUList(SoftwareName & Me.GetType.Name).AddItem(DataBlock, e)
		End If

	End Sub

	Public Sub AddSaveButton(oItem As clAction)
		' Each Add*Button call replaces the item's Intent. Ctrl+S is bound only when the item was
		' not already in Actions, which also makes a repeated call leave both dictionaries
		' unchanged.
		moSaveButtons.Add(oItem)
		oItem.Intent = Sub(sender As clAction)
						   SaveButton_Click(sender, Nothing)
					   End Sub
		If Not Actions.ContainsKey(oItem.Key) Then
			Actions.Add(oItem.Key, oItem)
			Shortcuts(Keys.S Or Keys.Control) = "mnuFileSave"
		End If
	End Sub

	Public Sub AddExitButton(oItem As clAction)
		' Unlike AddSaveButton, this and the other Add*Button methods below do not add the item to
		' Actions or bind any shortcut.
		moExitButtons.Add(oItem)
		oItem.Intent = Sub(sender As clAction)
						   ExitButton_Click(sender, Nothing)
					   End Sub
	End Sub

	Public Sub AddNewButton(oItem As clAction)
		moNewButtons.Add(oItem)
		oItem.Intent = Sub(sender As clAction)
						   NewButton_Click(sender, Nothing)
					   End Sub
	End Sub

	Public Sub AddRefreshButton(oItem As clAction)
		moRefreshButtons.Add(oItem)
		oItem.Intent = Sub(sender As clAction)
						   RefreshButton_Click(sender, Nothing)
					   End Sub
	End Sub

	Public Sub AddChangeIDButton(oItem As clAction)
		moChangeIDButtons.Add(oItem)
		oItem.Intent = Sub(sender As clAction)
						   ChangeIDButton_Click(sender, Nothing)
					   End Sub
	End Sub

End Class
