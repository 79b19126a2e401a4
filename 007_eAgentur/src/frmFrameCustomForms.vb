' Hosts the custom-form designer window: a singleton data-explorer form whose tabs, as
' LoadDataExplorer adds them, each list rows of table "91" under a static filter and show editor,
' preview and configuration pages for the selected row. LoadDataExplorer builds the tab
' definitions and appends each one both to the explorer configuration and to moTabs, so
' AddNewRecord can map a moTabs position to an explorer tab index. InitToolbar binds the toolbar
' actions by name, and selection and edit events then enable or disable them. The split action
' moves TabDefinition elements out of a main document into rows of their own. A save raises
' CustomFormSaved, and a saved non-web form makes closing the window announce and trigger an
' application restart.
Option Strict Off
Option Explicit On

Imports System.Data
Imports eAgentur.xtbl
Partial Public Class frmFrameCustomForms
    Inherits frmDataExplorerForm

    ''' <summary>
    ''' Each header/custom-form pair is passed together to clPageDescriptorCustomForm: the header is
    ''' the page caption and the second constant names the custom form shown on that page.
    ''' </summary>
    Const SYSTEM_CONFIG_TAB_HEADER As String = "Systemkonfiguration"
    Const SYSTEM_CONFIG_CUSTOM_FORM As String = "Form_Config"
    Const DEPENDENCIES_TAB_HEADER As String = "Verwendung"
    Const DEPENDENCIES_CUSTOM_FORM As String = "CustomForm_Dependencies"

    ''' <summary>
    ''' Bound in InitToolbar by matching the action key to the method name; it stays Nothing until
    ''' then, which is why UpdateToolbarEnabledStates checks it first.
    ''' </summary>
    Friend btnDefault As clAction

    ''' <summary>
    ''' Bound in InitToolbar and disabled there; only UpdateToolbarEnabledStates turns it on, for a
    ''' few specific main documents that are not yet split.
    ''' </summary>
    Friend btnSplitMainXml As clAction

    ''' <summary>
    ''' These two actions are only captured in InitToolbar; this class never changes their enabled
    ''' state.
    ''' </summary>
    Friend btnShowRenewedModifiedCustomForms As clAction
    Friend btnMergeChangedFormsWithDefaultForms As clAction

    ''' <summary>
    ''' Visible only when the debug flag ENABLE_TRANSLATE_CUSTOMFORMS is set; its caption, tooltip
    ''' and icon are toggled by mnuEnableTranslateCustomFormCode.
    ''' </summary>
    Friend btnEnableTranslateCustomFormCode As clAction

    ''' <summary>
    ''' Raised when a custom form was saved and DevQueries need to be updated.
    ''' </summary>
    ''' <remarks>
    ''' Do NOT use to register for modifications of custom forms. Big performance disadvantage!
    ''' </remarks>
    Public Event CustomFormSaved(ByVal strName As String)

    ''' <summary>
    ''' Contains all available TabPages from TabMainOberflaechen.
    ''' </summary>
    Private moAvailableTabs As List(Of TabPage) = New List(Of TabPage)

    ''' <summary>
    ''' Filled by AddTab in the same order as the explorer tabs, so a position in this list equals
    ''' the tab index that AddNewRecord passes to ShowTab.
    ''' </summary>
    Private moTabs As List(Of ucDataExplorer.TabDefinition)

    ''' <summary>
    ''' Set by the Saved handler for non-web forms and consumed once in FormClosed, which resets it
    ''' before deciding whether to restart the application.
    ''' </summary>
    Private mbChangedForm As Boolean = False

#Region "clXMLTabDef class"

    ''' <summary>
    ''' Provides a XmlEditor and a FullEditor.
    ''' </summary>
    Friend Class clXMLTabDef
        Inherits ucDataExplorer.TabDefinition
        ''' <summary>
        ''' Each tab definition owns its own editor instances; subclasses place them on pages, and
        ''' the toolbar code reaches them through CType(ActiveTab.TabDef, clXMLTabDef).
        ''' </summary>
        Friend FullEditor As frmCustomFormFullEditor

        Friend XmlEditor As frmCustomFormXmlEditor

        Friend CodeEditor As frmCustomFormBasicEditor

        ''' <summary>
        ''' Used only to build the new-record tooltip, e.g. "Web-Form" gives "Neue Web-Form
        ''' anlegen".
        ''' </summary>
        Friend Type As String

        ''' <summary>
        ''' Stored here and also applied to level 0 as StaticFilter, which limits the rows this tab
        ''' lists.
        ''' </summary>
        Friend Filter As String

        ''' <summary>
        ''' The custom-form types this tab lists; AddNewRecord looks up a new row's type here to
        ''' find the tab that should show it.
        ''' </summary>
        Friend CustomFormTypes As clCustomForm.enCFType()

        ''' <summary>
        ''' Creates three editors and sets up the single level (0)(0) on table "91" with fields,
        ''' icon, header and filter; subclasses call this first and then add their pages to that
        ''' same level.
        ''' </summary>
        Public Sub New(ByVal oDataExplorer As ucDataExplorer, ByVal strName As String, strCaption As String, strFilter As String, strType As String, ByVal eCustomFormTypes As clCustomForm.enCFType())
            Me.FullEditor = New frmCustomFormFullEditor(oDataExplorer)
            Me.XmlEditor = New frmCustomFormXmlEditor(oDataExplorer)
            Me.CodeEditor = New frmCustomFormBasicEditor(oDataExplorer)
            ' Lazy fill is switched off, so the list is filled when the tab is built rather than
            ' on first display.
            Me.EnableLazyFill = False
            Me.Text = strCaption
            Me.Name = strName
            Me.Type = strType
            Me.Filter = strFilter
            Me.CustomFormTypes = eCustomFormTypes

            Me.RealLevels(0)(0).Fields = {"91000", "91500", "91999"}
            Me.RealLevels(0)(0).Table = "91"
            Me.RealLevels(0)(0).Icon = CF.Table.Icon
            Me.RealLevels(0)(0).Header = "Formdesigner_Kopfzeile"
            Me.RealLevels(0)(0).NewRecordToolTip = "Neue " + strType + " anlegen"
            Me.RealLevels(0)(0).StaticFilter = strFilter
        End Sub
    End Class

#End Region

#Region "clCustomFormTabDef class"

    Private Class clCustomFormTabDef
        Inherits clXMLTabDef

        Public Sub New(ByVal oDataExplorer As ucDataExplorer)
            ' The listed custom-form type is Form; the Layout, Editor and Code pages reuse the
            ' editor instances created by the base constructor.
            MyBase.New(oDataExplorer, "TabMainOberflaechen", "Oberflächen", "91802,null?91802,2", "Oberfläche", {clCustomForm.enCFType.Form})

            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormPreview", "Vorschau", New frmCustomFormPreview(oDataExplorer)))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormDesigner", "Designer", New frmCustomFormDesigner(oDataExplorer)))
            ' Passing Me.XmlEditor rather than a new editor keeps this page and mnuSplitMainXml,
            ' which writes into XmlEditor, working on the same control.
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormXML", "Layout", Me.XmlEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormFullXML", "Editor", Me.FullEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormBasic", "Code", Me.CodeEditor))
            ' Both configuration pages carry fixed names that PreUpdateUI and SetTabVisibility
            ' never hide, so they stay visible whatever bHideEditors evaluates to.
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabCustomFormDetails", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabCustomFormDependencies", DEPENDENCIES_TAB_HEADER, DEPENDENCIES_CUSTOM_FORM, Nothing))
        End Sub
    End Class

#End Region

#Region "clMainTabsTabDef class"

    Private Class clMainTabsTabDef
        Inherits clXMLTabDef
        Public Sub New(ByVal oDataExplorer As ucDataExplorer)
            ' Lists only the Main type and offers just the Layout, Editor and system configuration
            ' pages, without preview, designer or code pages.
            MyBase.New(oDataExplorer, "TabMainTabs", "Tabs", "91802,1", "Tab-Definition", {clCustomForm.enCFType.Main})
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormXML", "Layout", Me.XmlEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormFullXML", "Editor", Me.FullEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabCustomFormDetails", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))
        End Sub
    End Class

#End Region

#Region "clDatagridConfigDef class"

    Private Class clDataGridViewConfigDefs
        Inherits clXMLTabDef

        Public Sub New(ByVal oDataExplorer As ucDataExplorer)
            ' Config-type rows get the same three pages as the main-tab definitions.
            MyBase.New(oDataExplorer, "TabDgvConfigs", "DataGrids", "91802,3", "Datagrid-Spalten", {clCustomForm.enCFType.Config})
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormXML", "Layout", Me.XmlEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormFullXML", "Editor", Me.FullEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabCustomFormDetails", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))
        End Sub
    End Class

#End Region

#Region "clWebFormTabDef class"

    Private Class clWebFormTabDef
        Inherits clXMLTabDef

        Public Sub New(ByVal oDataExplorer As ucDataExplorer)
            ' This tab covers two types, Web and XForms; AddNewRecord matches either one to this
            ' tab.
            MyBase.New(oDataExplorer, "TabMainWebForms", "Web-Portal", "91802,4,5", "Web-Form", {clCustomForm.enCFType.Web, clCustomForm.enCFType.XForms})
            ' The Layout page here uses a translation editor of its own instead of the inherited
            ' XmlEditor.
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormXML", "Layout", New frmCustomFormXmlTranslationEditor(oDataExplorer)))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormFullXML", "Editor", Me.FullEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormWebCode", "Code", New frmCustomFormWebFormCodeEditor(oDataExplorer)))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormWebHtml", "Html", New frmCustomFormWebFormHtmlEditor(oDataExplorer)))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormXFormPreview", "Vorschau", New frmCustomFormXFormPreview(oDataExplorer)))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabCustomFormDetails", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))
        End Sub
    End Class

#End Region

#Region "clLiveFormTabDef class"

    Private Class clLiveFormTabDef
        Inherits clXMLTabDef

        Public Sub New(ByVal oDataExplorer As ucDataExplorer)
            ' Six Live types share this tab; LoadDataExplorer adds it only when the license check
            ' passes.
            MyBase.New(oDataExplorer, "TabMainLiveForms", "Live", "91802,6,7,8,9,10,11", "Live-Form", {clCustomForm.enCFType.LiveForm, clCustomForm.enCFType.LiveApp, clCustomForm.enCFType.LiveComponent, clCustomForm.enCFType.LiveFunctionLibrary, clCustomForm.enCFType.LiveConfig, clCustomForm.enCFType.LiveWidget})
            ' The page named "Code" shows FullEditor; its page name TabCustomFormBasic matches the
            ' name PreUpdateUI toggles.
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabCustomFormBasic", "Code", Me.FullEditor))
            Me.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabCustomFormDetails", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))
        End Sub
    End Class

#End Region

#Region "clLookupListTabDef class"

    ''' <summary>
    ''' Derives directly from TabDefinition, not clXMLTabDef, so it has no editors and
    ''' AddNewRecord's type lookup skips it.
    ''' </summary>
    Private Class clLookupListTabDef
        Inherits ucDataExplorer.TabDefinition
        Public Sub New(ByVal oDataExplorer As ucDataExplorer)
            Me.Text = "Nachschlagslisten"
            Me.Name = "TabMainNachschlagslisten"
            Me.RealLevels(0)(0).Fields = {"79000", "79800"}
            Me.RealLevels(0)(0).Table = "79"
            Me.RealLevels(0)(0).Icon = LG.Table.Icon
            Me.RealLevels(0)(0).Header = "Nachschlagslisten_Kopfzeile"
            Me.RealLevels(0)(0).NewRecordToolTip = "Neue Nachschlagsliste anlegen"
            ' The page tree comes from the shared GetLLPane, so the same descriptor can be built
            ' without an instance of this form.
            Me.RealLevels(0)(0).Pages.Add(frmFrameCustomForms.GetLLPane())
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Turns on automatic querying for the data block before the explorer is set up; InitToolbar
    ''' has not necessarily bound the actions yet, so UpdateToolbarEnabledStates must tolerate
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock, "", False, True)
        DataBlock.AutoQueryData = True
        Me.SetTitle(_T("Custom Formen", Nothing))
        Me.Initialized = True
        Me.Init(Nothing)
        Me.UpdateToolbarEnabledStates()
        Me.Icon = mimevel.res.Instances.Icon("EditCustomForm")
        ' Escape is not allowed to close this window.
        Me.CloseOnEscape = False
    End Sub

    ''' <summary>
    ''' Returns the instance already running; StartDesign treats a Nothing result as "create a new
    ''' one".
    ''' </summary>
    Public Shared Function GetInstance() As frmFrameCustomForms
        Return mdForm.GetRunningSingletonFormInstance(GetType(frmFrameCustomForms))
    End Function

    ''' <summary>
    ''' Gets or creates the singleton, passing the data block as the constructor argument.
    ''' </summary>
    Public Shared Function GetInstance(ByVal DataBlock As clDataBlock) As frmFrameCustomForms
        Return mdForm.GetSingletonFormInstance(GetType(frmFrameCustomForms), New Object() {DataBlock}, False)
    End Function

    ''' <summary>
    ''' Any field change disables splitting; btnDefault follows whether the selected row belongs to
    ''' table "91".
    ''' </summary>
    Private Sub frmFrameCustomForms_EA_Changed(Sender As Object, e As clRowData.clFieldData) Handles Me.EA_Changed
        Me.btnDefault.Enabled = Me.DataExplorer.ActiveTab.SelectedItem.Table.TableID = "91"
        Me.btnSplitMainXml.Enabled = False
    End Sub

    ''' <summary>
    ''' Recomputes the toolbar states on each selection; the translate button is handled only when
    ''' the debug flag is on and is enabled only while the active explorer tab has TabIndex 0.
    ''' </summary>
    Private Sub frmFrameCustomForms_ItemSelected(ByVal Sender As ucDataExplorer, e As clRowIdentifier) Handles Me.ItemSelected
        Me.UpdateToolbarEnabledStates()

        If IsDebugFlagTrue("ENABLE_TRANSLATE_CUSTOMFORMS", False) Then
            If GetInstance.DataExplorer.ActiveTab IsNot Nothing Then
                If GetInstance.DataExplorer.ActiveTab.TabIndex = 0 Then
                    Me.btnEnableTranslateCustomFormCode.Enabled = True
                Else
                    Me.btnEnableTranslateCustomFormCode.Enabled = False
                End If
            Else
                Me.btnEnableTranslateCustomFormCode.Enabled = False
            End If
        End If
    End Sub

    ''' <param name="sender">Der ucDataExplorer, der das Event schickt</param>
    ''' <param name="ridIdentifier">Die aktuelle angezeigte RowIdentifikation des Tabs im ucDataExplorer</param>
    ''' <param name="bNew">True, wenn es sich um einen neuen Datensatz handelt</param>
    Protected Sub PreUpdateUI(ByVal sender As Object, ByVal ridIdentifier As clRowIdentifier, bNew As Boolean)
        ' Runs only for the Oberflächen tab; it reads the stored XML text and the type value in
        ' field 91802 of the row about to be shown.
        If Me.DataExplorer?.ActiveTab.TabDef.Name = "TabMainOberflaechen" Then
            Dim clKey As String = MakeText(ridIdentifier.Key)
            Dim strXML As String = DataBlock.QueryRow(ridIdentifier, False).FieldData("91001", Nothing).ValueString
            Dim eCFT As Integer = DataBlock.QueryRow(ridIdentifier, False).FieldData("91802", Nothing).ValueInteger

            ' Both calls use the same key test, so at most one of the Html page and the XForm
            ' preview page is shown. For names not among the cached pages, SetTabVisibility
            ' returns without a change.
            SetTabVisibility("TabCustomFormWebHtml", Not frmFrameCustomForms.IsXForm(clKey))
            SetTabVisibility("TabCustomFormXFormPreview", frmFrameCustomForms.IsXForm(clKey))

            ' Editors are hidden when the key starts with "live_" in any case, when the type value
            ' is 6, 7 or 8, or when an existing row has both a key and XML and the XML starts with
            ' neither "<?xml" nor "<xml". For example, a saved row whose XML begins with "Sub"
            ' hides them, while a new row never hits the XML test.
            Dim bHideEditors As Boolean = (clKey.StartsWithCI("live_")) OrElse (Not bNew AndAlso Not strXML.StartsWith("<?xml") AndAlso Not strXML.StartsWith("<xml") AndAlso (IsNotEmpty(clKey) AndAlso IsNotEmpty(strXML))) OrElse eCFT.IsAnyOf({6, 7, 8})

            ' These four pages toggle together; the configuration and dependency pages are left
            ' alone.
            SetTabVisibility("TabCustomFormPreview", Not bHideEditors)
            SetTabVisibility("TabCustomFormDesigner", Not bHideEditors)
            SetTabVisibility("TabCustomFormXML", Not bHideEditors)
            SetTabVisibility("TabCustomFormBasic", Not bHideEditors)
        End If
    End Sub

    ''' <summary>
    ''' Runs safely before InitToolbar because of the Nothing check. Splitting is offered only for
    ''' the keys main_start and kundevertragmitarbeiter_main, in any case.
    ''' </summary>
    Private Sub UpdateToolbarEnabledStates()
        If Not Me.btnDefault Is Nothing Then
            Me.btnDefault.Enabled = Not DataExplorer.ActiveTab.SelectedItem Is Nothing AndAlso DataExplorer.ActiveTab.SelectedItem.Table.TableID = "91" 'TableID of 'Command'
            If Not Me.DataExplorer.ActiveTab.SelectedItem Is Nothing AndAlso MakeText(Me.DataExplorer.ActiveTab.SelectedItem.Key).ToLower.IsAnyOf({"main_start", "kundevertragmitarbeiter_main"}) Then
                ' The text test looks for the Include attribute that ParseAndSplitMainXml writes
                ' onto the emptied TabDefinition elements, so after a split the button is
                ' disabled.
                Me.btnSplitMainXml.Enabled = Not Me.DataBlock.GetRow(Me.DataExplorer.ActiveTab.SelectedItem, False, False).FieldData("91001", Nothing).ValueString.Contains("TabDefinition Include=")
            Else
                Me.btnSplitMainXml.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches the prefixes "Webform_" and "XForm_" using a case-insensitive current-culture
    ''' comparison, e.g. "xform_Antrag" is true and "Web_Antrag" is false.
    ''' </summary>
    Private Shared Function IsXForm(strID As String) As Boolean
        Return MakeText(strID).StartsWith("Webform_", StringComparison.CurrentCultureIgnoreCase) OrElse MakeText(strID).StartsWith("XForm_", StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Hides or shows a page of table "91"'s active data pane while keeping the original page
    ''' order. Every page seen at least once is cached in moAvailableTabs in first-seen order, so a
    ''' removed page can later be found and put back.
    ''' </summary>
    Private Sub SetTabVisibility(strTabPageName As String, bVisible As Boolean)
        Dim tabdata As ucStylableTabControl = Me.DataExplorer.GetTab("91", -1, Nothing)?.ActiveDataPane?.tabData
        If tabdata Is Nothing Then Exit Sub
        ' Only pages still present are added to the cache here. The first call must come while all
        ' pages exist, or the cached order will differ from the designed order.
        For Each oTabPage As TabPage In tabdata.TabPages.Cast(Of TabPage)
            If Not moAvailableTabs.Contains(oTabPage) Then
                moAvailableTabs.Add(oTabPage)
            End If
        Next

        If tabdata Is Nothing Then Exit Sub
        ' A name not in the cache makes the method return without doing anything.
        Dim objTab As TabPage = moAvailableTabs.Where(Function(x) x.Name = strTabPageName).Select(Function(x) x).FirstOrDefault()

        If objTab Is Nothing Then Exit Sub
        If bVisible Then
            If Not tabdata.TabPages.Contains(objTab) Then
                Dim iAvailableIndex As Integer = moAvailableTabs.IndexOf(objTab)
                Dim iInsertPosIndex As Integer = -1
                ' Walks backwards through the cached predecessors until one is found that is still
                ' shown, then inserts after it. For a cache of Preview, Designer, Layout with
                ' Designer and Layout hidden, showing Layout skips Designer (index -1), finds
                ' Preview at 0 and inserts at 1.
                While iAvailableIndex > 0
                    iInsertPosIndex = tabdata.TabPages.IndexOf(moAvailableTabs(iAvailableIndex - 1))
                    If iInsertPosIndex >= 0 Then
                        tabdata.TabPages.Insert(iInsertPosIndex + 1, objTab)
                        Return
                    End If
                    iAvailableIndex -= 1
                End While
                ' No earlier cached page is present, so the page goes first.
                tabdata.TabPages.Insert(0, objTab)
            End If
        Else
            If tabdata.TabPages.Contains(objTab) Then
                tabdata.TabPages.Remove(objTab)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the explorer layout from the custom form "Main_CustomFormDesigner", then builds the
    ''' tab list. Any error is reported through ShowError and the method returns without rethrowing.
    ''' </summary>
    Protected Overrides Sub LoadDataExplorer(ctrDataExplorer As ucDataExplorer)
        Try
            Dim oConfiguration As ucDataExplorer.Configuration = ucDataExplorer.Configuration.Deserialize(mdCustomForm.GetCustomForm(DataBlock, "Main_CustomFormDesigner").XML)

            If oConfiguration.Config IsNot Nothing Then
                Me.SetConfiguration(oConfiguration.Config)
            End If

            Dim oTabs As ucDataExplorer.Configuration = New ucDataExplorer.Configuration
            Me.moTabs = New List(Of ucDataExplorer.TabDefinition)

            ' Each tab goes to the configuration and to moTabs in this order: Oberflächen 0, Tabs
            ' 1, DataGrids 2, Web-Portal 3, Live 4. AddNewRecord depends on this order.
            Me.AddTab(oTabs, New clCustomFormTabDef(ctrDataExplorer))
            Me.AddTab(oTabs, New clMainTabsTabDef(ctrDataExplorer))
            Me.AddTab(oTabs, New clDataGridViewConfigDefs(ctrDataExplorer))
            Me.AddTab(oTabs, New clWebFormTabDef(ctrDataExplorer))

            If mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartMimevelLive) Then
                Me.AddTab(oTabs, New clLiveFormTabDef(ctrDataExplorer))
            End If

            ctrDataExplorer.InitTree(oTabs, Nothing, True) '1. verbirgt tree-Ansicht, 2. stellt Configuration zusammen
            ' The handler is attached after InitTree, so PreUpdateUI is only called for rows shown
            ' after the tree was built.
            AddHandler ctrDataExplorer.PreUpdateUI, AddressOf PreUpdateUI
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the explorer configuration and moTabs in lockstep; adding a tab any other way would
    ''' shift the indices AddNewRecord uses.
    ''' </summary>
    Private Sub AddTab(oTabs As ucDataExplorer.Configuration, oTab As ucDataExplorer.TabDefinition)
        oTabs.Tabs.Add(oTab)
        Me.moTabs.Add(oTab)
    End Sub

    ''' <summary>
    ''' Builds a stacked page: a custom-form page "Allgemein" and a master-detail page "Texte" over
    ''' table "73", with the field lists passed as comma-separated strings.
    ''' </summary>
    Public Shared Function GetLLPane() As ucDataExplorer.clPageList.clPageDescriptor
        Return New ucDataExplorer.clPageList.clPageDescriptorStack("TabNachschlagslistenConfig", "Konfiguration", New ucDataExplorer.clPageList.clPageDescriptor() {New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabNachschlagslistenAllgemein", "Allgemein", "Nachschlagslisten_Allgemein", Nothing), New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabNachschlagslistenTexte", "Texte", "Nachschlagslisten_Texte", "73", "73801,73802,73805,73803,73804", "73803,73801", "", "", False, "", Nothing, -1)})
    End Function

    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()

        ' Matches action keys against method names via NameOf, so renaming one of the mnu methods
        ' changes which action gets bound.
        For Each kvp As KeyValuePair(Of String, clAction) In Me.Actions
            Select Case kvp.Key
                Case NameOf(mnuRestoreDefaultForm)
                    btnDefault = kvp.Value
                Case NameOf(mnuSplitMainXml)
                    btnSplitMainXml = kvp.Value
                    Me.btnSplitMainXml.Enabled = False
                Case NameOf(mnuShowRenewedModifiedCustomForms)
                    btnShowRenewedModifiedCustomForms = kvp.Value
                Case NameOf(mnuMergeChangedFormsWithDefaultForms)
                    btnMergeChangedFormsWithDefaultForms = kvp.Value
                Case NameOf(mnuEnableTranslateCustomFormCode)
                    btnEnableTranslateCustomFormCode = kvp.Value
                    ' The translate action is visible only under the ENABLE_TRANSLATE_CUSTOMFORMS
                    ' debug flag and stays hidden otherwise.
                    Me.btnEnableTranslateCustomFormCode.Visible = IsDebugFlagTrue("ENABLE_TRANSLATE_CUSTOMFORMS", False)
            End Select
        Next
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The title is set again after the controls are translated, in the same way the
        ' constructor sets it.
        TranslateControl(Me)
        Me.SetTitle(_T("Custom Formen", Nothing))
    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        ' The base save runs first; the event is raised afterwards and only when the selected row
        ' is in table "91", passing its key.
        MyBase.Save(oSaveSession)
        If Not DataExplorer.ActiveTab.SelectedItem Is Nothing AndAlso DataExplorer.ActiveTab.SelectedItem.TableID = "91" Then
            RaiseEvent CustomFormSaved(DataExplorer.ActiveTab.SelectedItem.Key)
        End If
    End Sub

    ''' <summary>
    ''' Repairs umlauts that were stored as UTF-8 bytes but read as Windows-1252 text. It returns
    ''' True if anything was replaced and returns at once when the text declares utf-8 encoding.
    ''' </summary>
    Private Function FixUmlaute(ByRef strXML As String) As Boolean

        If strXML.Contains("encoding=""utf-8""") Then
            Return False
        Else
            Dim bModified As Boolean = False
            Dim umlaute = {"Ü"c, "ü"c, "Ö"c, "ö"c, "Ä"c, "ä"c, "ß"c}

            For Each umlaut As Char In umlaute
                ' Builds the garbled form of each character: "ü" encodes to the UTF-8 bytes C3 BC,
                ' which read as Windows-1252 give "Ã¼", and that pair is then replaced by "ü".
                Dim umlautUtf8Win As String = System.Text.Encoding.GetEncoding("Windows-1252").GetString(System.Text.Encoding.UTF8.GetBytes(CStr(umlaut)))
                If strXML.Contains(umlautUtf8Win) Then
                    strXML = strXML.Replace(umlautUtf8Win, CStr(umlaut))
                    bModified = True
                End If
            Next

            Return bModified
        End If
    End Function

    ''' <summary>
    ''' Holt/setzt die ID der im Hauptbereich ausgewählten Custom Form ('Command' bzw. 'CF')
    ''' </summary>
    ''' <value>ID der CF</value>
    ''' <returns>ID der CF</returns>
    Public Property SelectedCustomForm As String
        Get
            ' The getter returns Nothing when nothing is selected, otherwise the key of the
            ' selected item, whatever the table.
            If Me.DataExplorer.ActiveTab.SelectedItem Is Nothing Then
                Return Nothing
            Else
                Return Me.DataExplorer.ActiveTab.SelectedItem.Key
            End If
        End Get
        Set(ByVal strName As String)
            ' The setter reads the row only to get its type from field 91802, then shows the
            ' matching tab of table "91", disposes the row and selects the item.
            Dim ridCustomForm As clRowIdentifier = New clRowIdentifier(strName, CF.Table)
            Dim rowCustomForm As clRowData = DataBlock.QueryRow(ridCustomForm, False)

            Me.DataExplorer.ShowTab("91", clCustomForm.TabIndexForCustomFormType(rowCustomForm.FieldData("91802", Nothing).ValueInteger), Nothing)

            rowCustomForm.Dispose()
            Me.DataExplorer.SelectItem(ridCustomForm, False)
        End Set
    End Property

#Region "MenuItems"

    ''' <summary>
    ''' Decides whether a saved row should trigger the restart prompt when the window closes. Only
    ''' rows of table "91" are considered.
    ''' </summary>
    Private Sub frmFrameCustomForms_Saved(sender As ucDataExplorer, oItem As clRowIdentifier) Handles MyBase.Saved
        If oItem.Table.TableID = "91" Then
            Dim intCFT As Integer? = Nothing

            ' The type is read from the cached row when it is the same item and holds field 91802;
            ' a cached null becomes -1 there. Otherwise a one-field query fetches it.
            If DataBlock.Rows.ContainsKey(CF.Table) AndAlso DataBlock.Rows(CF.Table).Identifier = oItem AndAlso DataBlock.Rows(CF.Table).ContainsField("91802") Then
                intCFT = DataBlock.GetRow(CF.Table, False).FieldData("91802", Nothing).ValueIntegerNullable.GetValueOrDefault(-1)
            Else 'Go with an extra DB-Call
                Dim qCFT = New clSQLQueryNew(CF.Table, enSqlFlags.None)
                qCFT.Fields.Add("91802")
                qCFT.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oItem))
                intCFT = DataBlock.GetDataEngine.GetIntFromQuery(qCFT, False, Nothing)
            End If

            ' Types 4 and 5, the same values as the Web-Portal tab filter, are skipped. Keys
            ' starting with a web, page or navigation prefix are skipped even when the type is
            ' something else. Any other save sets the flag.
            If Not intCFT.HasValue OrElse Not intCFT.Value.IsAnyOf({4, 5}) Then
                If IsEmpty(oItem.Key) OrElse Not oItem.Key.StartsWithAnyOf({"Web_", "Webform_", "XForm_", "Page_", "Navigation_"}) Then mbChangedForm = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once per flagged close: it clears the flag, shows the notice, and then does nothing
    ''' more while Shift is held.
    ''' </summary>
    Private Sub frmFrameCustomForms_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If mbChangedForm Then
            mbChangedForm = False

            ShowInfo(_T("Die Kundenindividuellen Masken gelten für das nächste neugestartete Programm.", Nothing), _T("", Nothing), Nothing, Nothing, Nothing)

            If Not KeyIsDown(Keys.ShiftKey) Then

                ' Modifikatortaste gedrückt, so kommt ein harter Exit
                If KeyIsDown(Keys.ControlKey) Then
                    ExitApplication()
                Else
                    ' The window is hidden before the restart is requested.
                    Me.Hide()
                    RestartApp()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the designer and selects the named form in the default owner of the table. The static
    ''' lock makes sure that concurrent callers get or create the singleton and show it one at a
    ''' time.
    ''' </summary>
    Public Shared Function StartDesign(ByVal CustomFormName As String) As frmFrameCustomForms

        Dim ridCustomForm As clRowIdentifier = New clRowIdentifier(CustomFormName, CF.Table.DefaultOwner, CF.Table)
        Static oLock As Object = New Object()
        Dim frmInstance As frmFrameCustomForms = Nothing
        SyncLock oLock
            frmInstance = frmFrameCustomForms.GetInstance()
            If frmInstance Is Nothing Then frmInstance = frmFrameCustomForms.GetInstance(clDataEngine.GetNewDataBlock("frmMain:mnuCustomizeFormDesigner_Click"))

            frmInstance.ShowWithPos(CType(Nothing, Form))
        End SyncLock

        ' Puh, Init dauert ein bisschen bei mir. Also, gleich die Row selektieren.
        ' Das hier ist dann im Grunde etwas Glückssache. Am Besten aber, man ruft den Designer erst nach anzeigen der Startmaske auf.
        If frmInstance.DataExplorer.ActiveTab.SelectedItem Is Nothing OrElse (frmInstance.DataExplorer.ActiveTab.SelectedItem <> ridCustomForm) Then
            frmInstance.DataExplorer.SelectItemNoThrow(ridCustomForm, False)
        End If

        Return frmInstance
    End Function

    ''' <summary>
    ''' Shows an info message when mdCustomForm.ShowRenewedModifiedCustomForms reports False.
    ''' </summary>
    Public Shared Sub ShowRenewedModifiedCustomForm(ByVal oDataBlock As clDataBlock)
        If Not mdCustomForm.ShowRenewedModifiedCustomForms(oDataBlock) Then mdTools.ShowInfo(_T("Ihre Oberfläche weicht nicht vom Standard ab.", Nothing), Nothing)
    End Sub

    ''' <summary>
    ''' Moves each TabDefinition element of a main document into a new row of its own, replaces the
    ''' element with an empty one carrying an Include attribute, and saves the rewritten main
    ''' document. The new XML is returned, and name clashes are reported together at the end.
    ''' </summary>
    Private Function ParseAndSplitMainXml(strMainXmlName As String, strXML As String) As String
        Try
            Dim strError As String = ""
            Dim mainXml As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(strXML, System.Xml.Linq.LoadOptions.PreserveWhitespace Or System.Xml.Linq.LoadOptions.SetLineInfo)
            Dim elTabDefs = mainXml.Descendants(System.Xml.Linq.XName.Get("TabDefinition", ""))
            For Each td In elTabDefs.ToArray 'If you don't put (enumerated) .ToArray all further elements will be lost as mainXml will be modified (technical reasons!)
                ' Uses the value of the first Name element inside the definition and strips a
                ' leading "Tab". For example, main "Main_Start" with Name "TabKunden" gives
                ' "Main_Start_Kunden".
                Dim tdName = td.Descendants(System.Xml.Linq.XName.Get("Name", "")).FirstOrDefault.Value
                If tdName.StartsWith("Tab") Then
                    tdName = tdName.Substring(3)
                End If
                Dim strSplitTabName As String = strMainXmlName & "_" & tdName
                Dim ricSplitTab As New clRowIdentifier(strSplitTabName, CF.Table.DefaultOwner, CF.Table)
                Dim cnt = 0
                Dim strErrorTmp As String = ""
                ' Each clash retries with a numbered suffix built from the base name:
                ' "Main_Start_Kunden" taken leads to "Main_Start_Kunden_bak_0", then "_bak_1",
                ' until a free ID is found, and the last message is kept.
                Do While DataBlock.GetDataEngine.CheckIDExists(ricSplitTab)
                    Dim strNewTabName = strMainXmlName & "_" & tdName & "_bak_" & cnt.ToString
                    strErrorTmp = "Die auszulagernde TabDefinition " & strMainXmlName & "_" & tdName & " existiert bereits. Die neue wird daher als " & strNewTabName & " exportiert"
                    strSplitTabName = strNewTabName
                    ricSplitTab.Key = strNewTabName
                    cnt += 1
                Loop
                If IsNotEmpty(strErrorTmp) Then
                    strError &= strErrorTmp & vbCrLf
                End If

                ' The element becomes the root of its own document. Version elements are removed,
                ' the main document's declaration is copied, and xsi and xsd namespace
                ' declarations are added to the root.
                Dim newTabDef As System.Xml.Linq.XDocument = New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration("1.0", "Windows-1252", "no"), td)
                newTabDef.Descendants(System.Xml.Linq.XName.Get("Version", "")).Remove()
                newTabDef.Declaration = New System.Xml.Linq.XDeclaration(mainXml.Declaration)
                newTabDef.Root.Add(New System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"))
                newTabDef.Root.Add(New System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xmlns + "xsd", "http://www.w3.org/2001/XMLSchema"))

                Dim rowTab As clRowData = New clRowData(ricSplitTab)
                rowTab.Key = strSplitTabName
                rowTab.SetFieldData("91001", GetFormattedXmlWithWindowsEncoding(newTabDef), False)
                rowTab.Status = clRowData.enRowStatus.enPreparedForAdding
                ' The new row is marked as prepared for adding, so saving it creates the record.
                rowTab.Save(DataBlock, Nothing, Nothing)

                ' Clears the original element's content but keeps the element in place, so the
                ' main document keeps its order and only points to the new row.
                td.DescendantNodes().Remove()
                td.Add(New System.Xml.Linq.XAttribute("Include", strSplitTabName))
            Next

            Dim memoryStream As New IO.MemoryStream()
            mainXml.Save(memoryStream, System.Xml.Linq.SaveOptions.OmitDuplicateNamespaces)
            ' The main document is serialized without duplicate namespace declarations and decoded
            ' with Encoding.Default before it is stored.
            Dim strNewXML As String = System.Text.Encoding.Default.GetString(memoryStream.ToArray)
            Dim rowMainXml As clRowData = DataBlock.GetRow(New clRowIdentifier(strMainXmlName, CF.Table.DefaultOwner, CF.Table), False, False).Clone
            Dim ridBackup As New clRowIdentifier(strMainXmlName & "_Backup", CF.Table.DefaultOwner, CF.Table)
            ' A one-time backup named "<main>_Backup" is written only when the row is in the ready
            ' state and no backup exists yet, so later splits never overwrite the first backup.
            If rowMainXml.Status = clRowData.enRowStatus.enReady AndAlso Not DataBlock.GetDataEngine.CheckIDExists(ridBackup) Then
                rowMainXml.CloneForAddNew(ridBackup.Key).Save(DataBlock, Nothing, Nothing)
            End If
            rowMainXml.SetFieldData("91001", strNewXML, False)
            rowMainXml.Save(DataBlock, Nothing, Nothing)
            strXML = strNewXML

            If Not String.IsNullOrEmpty(strError) Then
                mdTools.ShowError(strError)
            End If
        Catch ex As Exception
            ' Failures are only logged, not shown, and the method returns strXML.
            mdLogger.LogException(NameOf(ParseAndSplitMainXml), ex)
            Return strXML
        End Try

        Return strXML
    End Function

    ''' <summary>
    ''' Serializes the document with indentation and an XML declaration through a Windows-1252
    ''' StreamWriter, then decodes the bytes back with Encoding.Default.
    ''' </summary>
    Private Shared Function GetFormattedXmlWithWindowsEncoding(oXml As System.Xml.Linq.XDocument)
        Using memoryStream As New IO.MemoryStream
            Using writer As IO.TextWriter = New IO.StreamWriter(memoryStream, System.Text.Encoding.GetEncoding("windows-1252"))
                Dim ptrWriterSettings As New Xml.XmlWriterSettings() With {
                    .OmitXmlDeclaration = False,
                    .Indent = True
                }
                Using xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(writer, ptrWriterSettings)
                    oXml.WriteTo(xmlWriter)
                End Using
            End Using

            Return System.Text.Encoding.Default.GetString(memoryStream.ToArray)
        End Using
    End Function

#Region "Toolbar clicks"

    ''' <summary>
    ''' After the helper creates the row, every tab whose CustomFormTypes contains the new row's
    ''' type is shown. If several match, the last one wins. For example, an XForms row shows index
    ''' 3, the Web-Portal tab.
    ''' </summary>
    Public Overrides Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)
        Dim rid As clRowIdentifier = clAddNewHelper.AddNewRecord(Me, strTableID, oDefaultValues)?.Clone
        If Not rid Is Nothing Then
            Dim row As clRowData = DataBlock.GetRow(rid, False, False)

            Dim intIndex As Integer = 0
            For Each tabdef In moTabs
                If TypeOf tabdef Is clXMLTabDef AndAlso DirectCast(tabdef, clXMLTabDef).CustomFormTypes.Contains(CType(row.FieldData("91802", Nothing).ValueInteger, clCustomForm.enCFType)) Then
                    DataExplorer.ShowTab("91", intIndex, Nothing)
                End If
                intIndex += 1
            Next

            ' The new row is selected, and the second argument is True only while the row is still
            ' prepared for adding.
            DataExplorer.SelectItem(rid, row.Status = clRowData.enRowStatus.enPreparedForAdding)
        End If
    End Sub

    ''' <summary>
    ''' Restores the selected form through the active tab's FullEditor. The active page is left
    ''' before the restore and entered again afterwards, and btnDefault is disabled until the next
    ''' selection or edit re-enables it.
    ''' </summary>
    Sub mnuRestoreDefaultForm(ByVal sender As Object)
        Try
            If Me.DataExplorer.ActiveTab.SelectedItem Is Nothing Then
                ShowInfo(_T("Es wurde keine Custom-Form zum wiederherstellen ausgewählt", Nothing), _T("", Nothing), Nothing, Nothing, Nothing)
            Else
                Me.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.LeavePane()

                CType(Me.DataExplorer.ActiveTab.TabDef, clXMLTabDef).FullEditor.RestoreDefault(Me.DataExplorer.ActiveTab.SelectedItem.Key)

                Me.btnDefault.Enabled = False

                Me.DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.EnterPane()
            End If
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the selected main document and writes the result into both XML editors of the active
    ''' tab definition. The toolbar is refreshed afterwards, which disables splitting once the
    ''' Include marker is present.
    ''' </summary>
    Sub mnuSplitMainXml(ByVal sender As Object)
        Try
            Dim strMainXmlName As String = MakeText(Me.DataExplorer.ActiveTab.SelectedItem.Key)
            Dim strMainXmlXml As String = Me.DataBlock.GetRow(Me.DataExplorer.ActiveTab.SelectedItem, False, False).FieldData("91001", Nothing).ValueString

            strMainXmlXml = ParseAndSplitMainXml(strMainXmlName, strMainXmlXml)

            CType(Me.DataExplorer.ActiveTab.TabDef, clXMLTabDef).XmlEditor.ctrCodeMax.Text = strMainXmlXml
            CType(Me.DataExplorer.ActiveTab.TabDef, clXMLTabDef).FullEditor.ctrCodeMax.Text = strMainXmlXml

            Me.UpdateToolbarEnabledStates()
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Errors from the comparison are shown instead of being thrown to the menu.
    ''' </summary>
    Sub mnuShowRenewedModifiedCustomForms(ByVal sender As Object)
        Try
            ShowRenewedModifiedCustomForm(Me.DataBlock)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the merge dialog based on the custom form "Form_MergeCustomizedFormsWithDefault" with
    ''' the designer icon.
    ''' </summary>
    Sub mnuMergeChangedFormsWithDefaultForms(ByVal sender As Object)
        Try
            Dim oDialog As frmCustomFormDialog = New frmCustomFormDialog(DataBlock, "Form_MergeCustomizedFormsWithDefault", _T("Mergen mit Standardmasken", Nothing), "", False, False, Nothing, False, False)
            oDialog.Icon = mimevel.res.Instances.Icon("EditCustomForm")
            oDialog.ShowAndFill(Nothing, False, Nothing, Nothing)

        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Flips the shared translation flag of frmCustomFormBasicEditor, which affects every basic
    ''' editor. The caption swaps its suffix: a caption ending " aktivieren" ends " deaktivieren"
    ''' once enabled, and back again on the next click.
    ''' </summary>
    Sub mnuEnableTranslateCustomFormCode(ByVal sender As Object)
        frmCustomFormBasicEditor.mbTranslatingEnabled = Not frmCustomFormBasicEditor.mbTranslatingEnabled
        Dim strActivate As String = " aktivieren"
        Dim strDeactivate As String = " deaktivieren"
        If frmCustomFormBasicEditor.mbTranslatingEnabled Then
            ' Removing " aktivieren" leaves " deaktivieren" untouched because that word has no
            ' space before "aktivieren", so each toggle swaps exactly one suffix.
            Me.btnEnableTranslateCustomFormCode.Text = Me.btnEnableTranslateCustomFormCode.Text.Replace(strActivate, "") & strDeactivate
            Me.btnEnableTranslateCustomFormCode.ToolTipText = _T("Im automatisierten Übersetzungsmodus wird zunächst ausschließlich der Basic Code abgeglichen", Nothing)
            Me.btnEnableTranslateCustomFormCode.Icon = "translate_code_disabling"
        Else
            Me.btnEnableTranslateCustomFormCode.Text = Me.btnEnableTranslateCustomFormCode.Text.Replace(strDeactivate, "") & strActivate
            Me.btnEnableTranslateCustomFormCode.ToolTipText = _T("Beim Start der Basic Code Automatisierung wird zwecks Transfers passender Code-Parts in der zu übersetzenden FUNCS-Form bei Bedarf eine aktuelle Master-FUNCS-Form angefordert", Nothing)
            Me.btnEnableTranslateCustomFormCode.Icon = "translate_code_enabling"
        End If

    End Sub

#End Region

#End Region

End Class
