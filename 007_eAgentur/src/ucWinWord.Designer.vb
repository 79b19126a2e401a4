Partial Class ucWinWord
    Inherits ucManagedControl

    Private WithEvents mnuView_Zoom_100 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuView_Zoom_150 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuView_Zoom_200 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuView_Zoom_300 As eAgentur.clToolStripMenuItemWithVisibilityAwareness

    Private WithEvents mnuInsert As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuInsert_File As eAgentur.clToolStripMenuItemWithVisibilityAwareness

    Private WithEvents menuItem3 As ToolStripSeparator
    Private WithEvents mnuInsert_Image As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuInsert_TextFrame As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents menuItem11 As ToolStripSeparator
    Private WithEvents mnuInsert_Hyperlink As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuInsert_Target As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents menuItem17 As ToolStripSeparator

    Private WithEvents mnuFormat As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Character As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Paragraph As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Tabs As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_Attributes As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_IncreaseLevel As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_DecreaseLevel As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_ArabicNumbers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_CapitalLetters As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_Letters As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_RomanNumbers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_SmallRomanNumbers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_Bullets As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Styles As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Image As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_TextFrame As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_TextFrameMarkerLines As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents menuItem20 As ToolStripSeparator
    Private WithEvents mnuFormat_TextColor As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_TextbackgroundColor As eAgentur.clToolStripMenuItemWithVisibilityAwareness

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.toolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.menuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.toolStrip1 = New eAgentur.ucToolStrip()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.buttonBar1 = New TXTextControl.ButtonBar()
        Me.rulerBar1 = New TXTextControl.RulerBar()
        Me.rulerBar2 = New TXTextControl.RulerBar()
        Me.statusBar1 = New TXTextControl.StatusBar()
        Me.textControl = New eAgentur.ucTXTextControl()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.toolBarUpdateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenu_TextFrames = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ContextMenu_Images = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ContextMenu_Text = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.fieldContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuFile = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuInsert = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuSpellCheck = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFile_New = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFile_Open = New clToolStripMenuItemWithVisibilityAwareness()
        Me.toolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFile_SaveAs = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFile_Export = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFile_PageSetup = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFile_PrintPreview = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFile_Print = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_Undo = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_Redo = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit_Cut = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_Copy = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_Paste = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit_Delete = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_SelectAll = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem13 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit_Find = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_Replace = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem16 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit_Hyperlink = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuEdit_Target = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit_FieldProperties = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Toolbar = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_ButtonBar = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_StatusBar = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_HorizontalRuler = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_VerticalRuler = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem8 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_Normal = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_PageLayout = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem12 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_HeadersAndFooters = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem19 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuView_Zoom = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_25 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_50 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_75 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_100 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_150 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_200 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuView_Zoom_300 = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuInsert_File = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuInsert_Image = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuInsert_TextFrame = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuInsert_Hyperlink = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuInsert_Target = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem17 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuInsert_Field = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuInsert_Section = New clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem28 = New System.Windows.Forms.ToolStripSeparator()
        Me.SeitennummerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SeitenzahlToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BarcodeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFormat_Character = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_Paragraph = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_Tabs = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_Styles = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem21 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFormat_Image = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_TextFrame = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_TextFrameMarkerLines = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem20 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFormat_TextColor = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_TextbackgroundColor = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_DocumentBackgroundColor = New clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem24 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFormat_HeadersAndFooters = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_Columns = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_DocumentTargetMarkers = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.SilbentrennungAktiviertToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFormat_BulletsAndNumbering_Attributes = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_IncreaseLevel = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_DecreaseLevel = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_ArabicNumbers = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_CapitalLetters = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_Letters = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_RomanNumbers = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_SmallRomanNumbers = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuFormat_BulletsAndNumbering_Bullets = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Insert = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Delete = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Split = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Select = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_GridLines = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Properties = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Insert_Table = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Insert_ColumnToTheLeft = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Insert_ColumnToTheRight = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Insert_RowAbove = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Insert_RowBelow = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Delete_Table = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Delete_Column = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Delete_Rows = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Split_Above = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Split_Below = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Select_Table = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Select_Row = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuTable_Select_Cell = New clToolStripMenuItemWithVisibilityAwareness()
        Me.mnuSpellCheckCheckSpelling = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpellCheck_Language = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpellCheck_Options = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsbtnFileNew = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnFileOpen = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbtnPrint = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnPrintPreview = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbtnEditCut = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnEditCopy = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnEditPaste = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnEditClear = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbtnEditUndo = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnEditRedo = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnEditFind = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbtnSwitchHeaderFooter = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnGoToDefaultHeader = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnNavigateFirstPageHeader = New System.Windows.Forms.ToolStripButton()
        Me.tsbtnRemoveHeaderFoooter = New System.Windows.Forms.ToolStripButton()
        Me.btnShowAllFields = New System.Windows.Forms.ToolStripButton()
        Me.ContextMenu_TextFrames_Cut = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_TextFrames_Copy = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_TextFrames_Paste = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_TextFrames_FormatTextFrame = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Images_Cut = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Images_Copy = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Images_Paste = New clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ContextMenu_Images_FormatImage = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_Cut = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_Copy = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_Paste = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_Character = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_Paragraph = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_BulletsAndNumbering = New clToolStripMenuItemWithVisibilityAwareness()
        Me.menuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ContextMenu_Text_InsertTable = New clToolStripMenuItemWithVisibilityAwareness()
        Me.ContextMenu_Text_TableProperties = New clToolStripMenuItemWithVisibilityAwareness()
        Me.cmdRemoveField = New eAgentur.clToolStripMenuItemWithVisibilityAwareness()
        Me.toolStripContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'menuStrip1
        '
        Me.menuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuInsert, Me.mnuFormat, Me.mnuTable, Me.mnuSpellCheck})
        Me.menuStrip1.Name = "menuStrip1"
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "&Datei"
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Text = "&Bearbeiten"
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Text = "&Ansicht"
        Me.mnuInsert.Name = "mnuInsert"
        Me.mnuInsert.Text = "&Einfügen"
        Me.mnuFormat.Name = "mnuFormat"
        Me.mnuFormat.Text = "F&ormat"
        Me.mnuTable.Name = "mnuTable"
        Me.mnuTable.Text = "&Tabelle"
        Me.mnuSpellCheck.Name = "mnuSpellCheck"
        Me.mnuSpellCheck.Text = "&Rechtschreibung"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile_New, Me.mnuFile_Open, Me.toolStripMenuItem1, Me.mnuFile_SaveAs, Me.mnuFile_Export, Me.menuItem6, Me.mnuFile_PageSetup, Me.mnuFile_PrintPreview, Me.mnuFile_Print})
        Me.mnuFile.Text = "&Datei"
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile_New.Name = "mnuFile_New"
        Me.mnuFile_New.Text = "&Neu"
        Me.mnuFile_Open.Name = "mnuFile_Open"
        Me.mnuFile_Open.Text = "Ö&ffnen..."
        Me.toolStripMenuItem1.Name = "toolStripMenuItem1"
        Me.mnuFile_SaveAs.Name = "mnuFile_SaveAs"
        Me.mnuFile_SaveAs.Text = "Speichern &unter..."
        Me.mnuFile_Export.Name = "mnuFile_Export"
        Me.mnuFile_Export.Text = "&Exportieren..."
        Me.menuItem6.Name = "menuItem6"
        Me.mnuFile_PageSetup.Name = "mnuFile_PageSetup"
        Me.mnuFile_PageSetup.Text = "Seite &einrichten..."
        Me.mnuFile_PrintPreview.Name = "mnuFile_PrintPreview"
        Me.mnuFile_PrintPreview.Text = "Seiten&ansicht"
        Me.mnuFile_Print.Name = "mnuFile_Print"
        Me.mnuFile_Print.Text = "&Drucken..."
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEdit_Undo, Me.mnuEdit_Redo, Me.menuItem4, Me.mnuEdit_Cut, Me.mnuEdit_Copy, Me.mnuEdit_Paste, Me.menuItem9, Me.mnuEdit_Delete, Me.mnuEdit_SelectAll, Me.menuItem13, Me.mnuEdit_Find, Me.mnuEdit_Replace, Me.menuItem16, Me.mnuEdit_Hyperlink, Me.mnuEdit_Target, Me.menuItem10, Me.mnuEdit_FieldProperties})
        Me.mnuEdit.Text = "&Bearbeiten"
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit_Undo.Name = "mnuEdit_Undo"
        Me.mnuEdit_Undo.Text = "&Rückgängig"
        Me.mnuEdit_Redo.Name = "mnuEdit_Redo"
        Me.mnuEdit_Redo.Text = "&Wiederholen"
        Me.menuItem4.Name = "menuItem4"
        Me.mnuEdit_Cut.Name = "mnuEdit_Cut"
        Me.mnuEdit_Cut.Text = "&Ausschneiden"
        Me.mnuEdit_Copy.Name = "mnuEdit_Copy"
        Me.mnuEdit_Copy.Text = "&Kopieren"
        Me.mnuEdit_Paste.Name = "mnuEdit_Paste"
        Me.mnuEdit_Paste.Text = "&Einfügen"
        Me.menuItem9.Name = "menuItem9"
        Me.mnuEdit_Delete.Name = "mnuEdit_Delete"
        Me.mnuEdit_Delete.Text = "&Löschen"
        Me.mnuEdit_SelectAll.Name = "mnuEdit_SelectAll"
        Me.mnuEdit_SelectAll.Text = "Alles &markieren"
        Me.menuItem13.Name = "menuItem13"
        Me.mnuEdit_Find.Name = "mnuEdit_Find"
        Me.mnuEdit_Find.Text = "&Suchen..."
        Me.mnuEdit_Replace.Name = "mnuEdit_Replace"
        Me.mnuEdit_Replace.Text = "&Ersetzen..."
        Me.menuItem16.Name = "menuItem16"
        Me.mnuEdit_Hyperlink.Name = "mnuEdit_Hyperlink"
        Me.mnuEdit_Hyperlink.Text = "&Hyperlink..."
        Me.mnuEdit_Target.Name = "mnuEdit_Target"
        Me.mnuEdit_Target.Text = "&Textmarke..."
        Me.menuItem10.Name = "menuItem10"
        Me.mnuEdit_FieldProperties.Name = "mnuEdit_FieldProperties"
        Me.mnuEdit_FieldProperties.Text = "&Feldeigenschaften..."
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Toolbar, Me.mnuView_ButtonBar, Me.mnuView_StatusBar, Me.mnuView_HorizontalRuler, Me.mnuView_VerticalRuler, Me.menuItem8, Me.mnuView_Normal, Me.mnuView_PageLayout, Me.menuItem12, Me.mnuView_HeadersAndFooters, Me.menuItem19, Me.mnuView_Zoom})
        Me.mnuView.Text = "&Ansicht"
        Me.mnuView.Name = "mnuView"
        Me.mnuView_Toolbar.Name = "mnuView_Toolbar"
        Me.mnuView_Toolbar.Text = "&Symbolleiste"
        Me.mnuView_ButtonBar.Name = "mnuView_ButtonBar"
        Me.mnuView_ButtonBar.Text = "&Formatleiste"
        Me.mnuView_StatusBar.Name = "mnuView_StatusBar"
        Me.mnuView_StatusBar.Text = "S&tatusleiste"
        Me.mnuView_HorizontalRuler.Name = "mnuView_HorizontalRuler"
        Me.mnuView_HorizontalRuler.Text = "&Horizontales Lineal"
        Me.mnuView_VerticalRuler.Name = "mnuView_VerticalRuler"
        Me.mnuView_VerticalRuler.Text = "&Vertikales Lineal"
        Me.menuItem8.Name = "menuItem8"
        Me.mnuView_Normal.Name = "mnuView_Normal"
        Me.mnuView_Normal.Text = "&Normal"
        Me.mnuView_PageLayout.Name = "mnuView_PageLayout"
        Me.mnuView_PageLayout.Text = "Seiten&layout"
        Me.menuItem12.Name = "menuItem12"
        Me.mnuView_HeadersAndFooters.Name = "mnuView_HeadersAndFooters"
        Me.mnuView_HeadersAndFooters.Text = "&Kopf- und Fußzeilen"
        Me.menuItem19.Name = "menuItem19"
        Me.mnuView_Zoom.Name = "mnuView_Zoom"
        Me.mnuView_Zoom.Text = "&Zoom"
        '
        'mnuView_Zoom
        '
        Me.mnuView_Zoom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuView_Zoom_25, Me.mnuView_Zoom_50, Me.mnuView_Zoom_75, Me.mnuView_Zoom_100, Me.mnuView_Zoom_150, Me.mnuView_Zoom_200, Me.mnuView_Zoom_300})
        Me.mnuView_Zoom.Text = "&Zoom"
        Me.mnuView_Zoom.Name = "mnuView_Zoom"
        Me.mnuView_Zoom_25.Name = "mnuView_Zoom_25"
        Me.mnuView_Zoom_25.Text = "25 %"
        Me.mnuView_Zoom_50.Name = "mnuView_Zoom_50"
        Me.mnuView_Zoom_50.Text = "50 %"
        Me.mnuView_Zoom_75.Name = "mnuView_Zoom_75"
        Me.mnuView_Zoom_75.Text = "75 %"
        Me.mnuView_Zoom_100.Name = "mnuView_Zoom_100"
        Me.mnuView_Zoom_100.Text = "100 %"
        Me.mnuView_Zoom_150.Name = "mnuView_Zoom_150"
        Me.mnuView_Zoom_150.Text = "150 %"
        Me.mnuView_Zoom_200.Name = "mnuView_Zoom_200"
        Me.mnuView_Zoom_200.Text = "200 %"
        Me.mnuView_Zoom_300.Name = "mnuView_Zoom_300"
        Me.mnuView_Zoom_300.Text = "300 %"
        '
        'mnuInsert
        '
        Me.mnuInsert.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuInsert_File, Me.menuItem3, Me.mnuInsert_Image, Me.mnuInsert_TextFrame, Me.menuItem11, Me.mnuInsert_Hyperlink, Me.mnuInsert_Target, Me.menuItem17, Me.mnuInsert_Field, Me.mnuInsert_Section, Me.menuItem28, Me.SeitennummerToolStripMenuItem, Me.SeitenzahlToolStripMenuItem, Me.BarcodeToolStripMenuItem})
        Me.mnuInsert.Text = "&Einfügen"
        Me.mnuInsert.Name = "mnuInsert"
        Me.mnuInsert_File.Name = "mnuInsert_File"
        Me.mnuInsert_File.Text = "&Datei..."
        Me.menuItem3.Name = "menuItem3"
        Me.mnuInsert_Image.Name = "mnuInsert_Image"
        Me.mnuInsert_Image.Text = "&Bild..."
        Me.mnuInsert_TextFrame.Name = "mnuInsert_TextFrame"
        Me.mnuInsert_TextFrame.Text = "&Textrahmen"
        Me.menuItem11.Name = "menuItem11"
        Me.mnuInsert_Hyperlink.Name = "mnuInsert_Hyperlink"
        Me.mnuInsert_Hyperlink.Text = "&Hyperlink..."
        Me.mnuInsert_Target.Name = "mnuInsert_Target"
        Me.mnuInsert_Target.Text = "Text&marke..."
        Me.menuItem17.Name = "menuItem17"
        Me.mnuInsert_Field.Name = "mnuInsert_Field"
        Me.mnuInsert_Field.Text = "&Feld"
        Me.mnuInsert_Section.Name = "mnuInsert_Section"
        Me.mnuInsert_Section.Text = "&Umbruch..."
        Me.menuItem28.Name = "menuItem28"
        Me.SeitennummerToolStripMenuItem.Name = "SeitennummerToolStripMenuItem"
        Me.SeitennummerToolStripMenuItem.Text = "Seiten&nummer"
        Me.SeitenzahlToolStripMenuItem.Name = "SeitenzahlToolStripMenuItem"
        Me.SeitenzahlToolStripMenuItem.Text = "Seiten&zahl"
        Me.BarcodeToolStripMenuItem.Name = "BarcodeToolStripMenuItem"
        Me.BarcodeToolStripMenuItem.Text = "Bar&code"
        '
        'mnuFormat
        '
        Me.mnuFormat.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFormat_Character, Me.mnuFormat_Paragraph, Me.mnuFormat_Tabs, Me.mnuFormat_BulletsAndNumbering, Me.mnuFormat_Styles, Me.menuItem21, Me.mnuFormat_Image, Me.mnuFormat_TextFrame, Me.mnuFormat_TextFrameMarkerLines, Me.menuItem20, Me.mnuFormat_TextColor, Me.mnuFormat_TextbackgroundColor, Me.mnuFormat_DocumentBackgroundColor, Me.menuItem24, Me.mnuFormat_HeadersAndFooters, Me.mnuFormat_Columns, Me.mnuFormat_DocumentTargetMarkers, Me.ToolStripSeparator5, Me.SilbentrennungAktiviertToolStripMenuItem})
        Me.mnuFormat.Text = "F&ormat"
        Me.mnuFormat.Name = "mnuFormat"
        Me.mnuFormat_Character.Name = "mnuFormat_Character"
        Me.mnuFormat_Character.Text = "&Zeichen..."
        Me.mnuFormat_Paragraph.Name = "mnuFormat_Paragraph"
        Me.mnuFormat_Paragraph.Text = "&Absatz..."
        Me.mnuFormat_Tabs.Name = "mnuFormat_Tabs"
        Me.mnuFormat_Tabs.Text = "&Tabulatoren..."
        Me.mnuFormat_BulletsAndNumbering.Name = "mnuFormat_BulletsAndNumbering"
        Me.mnuFormat_BulletsAndNumbering.Text = "Aufzählung und &Nummerierung"
        Me.mnuFormat_Styles.Name = "mnuFormat_Styles"
        Me.mnuFormat_Styles.Text = "&Formatvorlagen..."
        Me.menuItem21.Name = "menuItem21"
        Me.mnuFormat_Image.Name = "mnuFormat_Image"
        Me.mnuFormat_Image.Text = "&Bild..."
        Me.mnuFormat_TextFrame.Name = "mnuFormat_TextFrame"
        Me.mnuFormat_TextFrame.Text = "Text&rahmen..."
        Me.mnuFormat_TextFrameMarkerLines.Name = "mnuFormat_TextFrameMarkerLines"
        Me.mnuFormat_TextFrameMarkerLines.Text = "Textrahmen-&Markierungslinien"
        Me.menuItem20.Name = "menuItem20"
        Me.mnuFormat_TextColor.Name = "mnuFormat_TextColor"
        Me.mnuFormat_TextColor.Text = "Text&farbe..."
        Me.mnuFormat_TextbackgroundColor.Name = "mnuFormat_TextbackgroundColor"
        Me.mnuFormat_TextbackgroundColor.Text = "Text&hintergrundfarbe..."
        Me.mnuFormat_DocumentBackgroundColor.Name = "mnuFormat_DocumentBackgroundColor"
        Me.mnuFormat_DocumentBackgroundColor.Text = "&Dokumenthintergrundfarbe..."
        Me.menuItem24.Name = "menuItem24"
        Me.mnuFormat_HeadersAndFooters.Name = "mnuFormat_HeadersAndFooters"
        Me.mnuFormat_HeadersAndFooters.Text = "&Kopf- und Fußzeilen..."
        Me.mnuFormat_Columns.Name = "mnuFormat_Columns"
        Me.mnuFormat_Columns.Text = "&Spalten..."
        Me.mnuFormat_DocumentTargetMarkers.Name = "mnuFormat_DocumentTargetMarkers"
        Me.mnuFormat_DocumentTargetMarkers.Text = "Textmarken &anzeigen"
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.SilbentrennungAktiviertToolStripMenuItem.Name = "SilbentrennungAktiviertToolStripMenuItem"
        Me.SilbentrennungAktiviertToolStripMenuItem.Text = "Silbentrennung aktiviert"
        '
        'mnuFormat_BulletsAndNumbering
        '
        Me.mnuFormat_BulletsAndNumbering.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFormat_BulletsAndNumbering_Attributes, Me.mnuFormat_BulletsAndNumbering_IncreaseLevel, Me.mnuFormat_BulletsAndNumbering_DecreaseLevel, Me.mnuFormat_BulletsAndNumbering_ArabicNumbers, Me.mnuFormat_BulletsAndNumbering_CapitalLetters, Me.mnuFormat_BulletsAndNumbering_Letters, Me.mnuFormat_BulletsAndNumbering_RomanNumbers, Me.mnuFormat_BulletsAndNumbering_SmallRomanNumbers, Me.mnuFormat_BulletsAndNumbering_Bullets})
        Me.mnuFormat_BulletsAndNumbering.Text = "Aufzählung und &Nummerierung"
        Me.mnuFormat_BulletsAndNumbering.Name = "mnuFormat_BulletsAndNumbering"
        Me.mnuFormat_BulletsAndNumbering_Attributes.Name = "mnuFormat_BulletsAndNumbering_Attributes"
        Me.mnuFormat_BulletsAndNumbering_Attributes.Text = "&Eigenschaften..."
        Me.mnuFormat_BulletsAndNumbering_IncreaseLevel.Name = "mnuFormat_BulletsAndNumbering_IncreaseLevel"
        Me.mnuFormat_BulletsAndNumbering_IncreaseLevel.Text = "Ebene &erhöhen"
        Me.mnuFormat_BulletsAndNumbering_DecreaseLevel.Name = "mnuFormat_BulletsAndNumbering_DecreaseLevel"
        Me.mnuFormat_BulletsAndNumbering_DecreaseLevel.Text = "Ebene &verringern"
        Me.mnuFormat_BulletsAndNumbering_ArabicNumbers.Name = "mnuFormat_BulletsAndNumbering_ArabicNumbers"
        Me.mnuFormat_BulletsAndNumbering_ArabicNumbers.Text = "1, 2, 3"
        Me.mnuFormat_BulletsAndNumbering_CapitalLetters.Name = "mnuFormat_BulletsAndNumbering_CapitalLetters"
        Me.mnuFormat_BulletsAndNumbering_CapitalLetters.Text = "A, B, C"
        Me.mnuFormat_BulletsAndNumbering_Letters.Name = "mnuFormat_BulletsAndNumbering_Letters"
        Me.mnuFormat_BulletsAndNumbering_Letters.Text = "a, b, c"
        Me.mnuFormat_BulletsAndNumbering_RomanNumbers.Name = "mnuFormat_BulletsAndNumbering_RomanNumbers"
        Me.mnuFormat_BulletsAndNumbering_RomanNumbers.Text = "I, II, III"
        Me.mnuFormat_BulletsAndNumbering_SmallRomanNumbers.Name = "mnuFormat_BulletsAndNumbering_SmallRomanNumbers"
        Me.mnuFormat_BulletsAndNumbering_SmallRomanNumbers.Text = "i, ii, iii"
        Me.mnuFormat_BulletsAndNumbering_Bullets.Name = "mnuFormat_BulletsAndNumbering_Bullets"
        Me.mnuFormat_BulletsAndNumbering_Bullets.Text = "&Aufzählungszeichen"
        '
        'mnuTable
        '
        Me.mnuTable.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTable_Insert, Me.mnuTable_Delete, Me.mnuTable_Split, Me.mnuTable_Select, Me.mnuTable_GridLines, Me.mnuTable_Properties})
        Me.mnuTable.Text = "&Tabelle"
        Me.mnuTable.Name = "mnuTable"
        Me.mnuTable_Insert.Name = "mnuTable_Insert"
        Me.mnuTable_Insert.Text = "&Einfügen"
        Me.mnuTable_Delete.Name = "mnuTable_Delete"
        Me.mnuTable_Delete.Text = "&Löschen"
        Me.mnuTable_Split.Name = "mnuTable_Split"
        Me.mnuTable_Split.Text = "T&eilen"
        Me.mnuTable_Select.Name = "mnuTable_Select"
        Me.mnuTable_Select.Text = "&Markieren"
        Me.mnuTable_GridLines.Name = "mnuTable_GridLines"
        Me.mnuTable_GridLines.Text = "&Gitternetzlinien"
        Me.mnuTable_Properties.Name = "mnuTable_Properties"
        Me.mnuTable_Properties.Text = "&Eigenschaften..."
        '
        'mnuTable_Insert
        '
        Me.mnuTable_Insert.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTable_Insert_Table, Me.mnuTable_Insert_ColumnToTheLeft, Me.mnuTable_Insert_ColumnToTheRight, Me.mnuTable_Insert_RowAbove, Me.mnuTable_Insert_RowBelow})
        Me.mnuTable_Insert.Text = "&Einfügen"
        Me.mnuTable_Insert.Name = "mnuTable_Insert"
        Me.mnuTable_Insert_Table.Name = "mnuTable_Insert_Table"
        Me.mnuTable_Insert_Table.Text = "&Tabelle..."
        Me.mnuTable_Insert_ColumnToTheLeft.Name = "mnuTable_Insert_ColumnToTheLeft"
        Me.mnuTable_Insert_ColumnToTheLeft.Text = "Spalte &links"
        Me.mnuTable_Insert_ColumnToTheRight.Name = "mnuTable_Insert_ColumnToTheRight"
        Me.mnuTable_Insert_ColumnToTheRight.Text = "Spalte &rechts"
        Me.mnuTable_Insert_RowAbove.Name = "mnuTable_Insert_RowAbove"
        Me.mnuTable_Insert_RowAbove.Text = "Zeile &oberhalb"
        Me.mnuTable_Insert_RowBelow.Name = "mnuTable_Insert_RowBelow"
        Me.mnuTable_Insert_RowBelow.Text = "Zeile &unterhalb"
        '
        'mnuTable_Delete
        '
        Me.mnuTable_Delete.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTable_Delete_Table, Me.mnuTable_Delete_Column, Me.mnuTable_Delete_Rows})
        Me.mnuTable_Delete.Text = "&Löschen"
        Me.mnuTable_Delete.Name = "mnuTable_Delete"
        Me.mnuTable_Delete_Table.Name = "mnuTable_Delete_Table"
        Me.mnuTable_Delete_Table.Text = "&Tabelle"
        Me.mnuTable_Delete_Column.Name = "mnuTable_Delete_Column"
        Me.mnuTable_Delete_Column.Text = "&Spalten"
        Me.mnuTable_Delete_Rows.Name = "mnuTable_Delete_Rows"
        Me.mnuTable_Delete_Rows.Text = "&Zeilen"
        '
        'mnuTable_Split
        '
        Me.mnuTable_Split.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTable_Split_Above, Me.mnuTable_Split_Below})
        Me.mnuTable_Split.Text = "T&eilen"
        Me.mnuTable_Split.Name = "mnuTable_Split"
        Me.mnuTable_Split_Above.Name = "mnuTable_Split_Above"
        Me.mnuTable_Split_Above.Text = "&Oberhalb"
        Me.mnuTable_Split_Below.Name = "mnuTable_Split_Below"
        Me.mnuTable_Split_Below.Text = "&Unterhalb"
        '
        'mnuTable_Select
        '
        Me.mnuTable_Select.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTable_Select_Table, Me.mnuTable_Select_Row, Me.mnuTable_Select_Cell})
        Me.mnuTable_Select.Text = "&Markieren"
        Me.mnuTable_Select.Name = "mnuTable_Select"
        Me.mnuTable_Select_Table.Name = "mnuTable_Select_Table"
        Me.mnuTable_Select_Table.Text = "&Tabelle"
        Me.mnuTable_Select_Row.Name = "mnuTable_Select_Row"
        Me.mnuTable_Select_Row.Text = "&Zeile"
        Me.mnuTable_Select_Cell.Name = "mnuTable_Select_Cell"
        Me.mnuTable_Select_Cell.Text = "Ze&lle"
        '
        'mnuSpellCheck
        '
        Me.mnuSpellCheck.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSpellCheckCheckSpelling, Me.mnuSpellCheck_Language, Me.mnuSpellCheck_Options})
        Me.mnuSpellCheck.Text = "&Rechtschreibung"
        Me.mnuSpellCheck.Name = "mnuSpellCheck"
        Me.mnuSpellCheckCheckSpelling.Name = "mnuSpellCheckCheckSpelling"
        Me.mnuSpellCheckCheckSpelling.Text = "Rechtschreibung &prüfen"
        Me.mnuSpellCheck_Language.Name = "mnuSpellCheck_Language"
        Me.mnuSpellCheck_Language.Text = "&Sprache"
        Me.mnuSpellCheck_Options.Name = "mnuSpellCheck_Options"
        Me.mnuSpellCheck_Options.Text = "&Optionen..."
        '
        'toolStrip1
        '
        Me.toolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbtnFileNew, Me.tsbtnFileOpen, Me.toolStripSeparator1, Me.tsbtnPrint, Me.tsbtnPrintPreview, Me.toolStripSeparator2, Me.tsbtnEditCut, Me.tsbtnEditCopy, Me.tsbtnEditPaste, Me.tsbtnEditClear, Me.toolStripSeparator3, Me.tsbtnEditUndo, Me.tsbtnEditRedo, Me.tsbtnEditFind, Me.toolStripSeparator4, Me.tsbtnSwitchHeaderFooter, Me.tsbtnGoToDefaultHeader, Me.tsbtnNavigateFirstPageHeader, Me.tsbtnRemoveHeaderFoooter})
        Me.toolStrip1.Name = "toolStrip1"
        Me.tsbtnFileNew.Name = "tsbtnFileNew"
        Me.tsbtnFileNew.Text = "Neu"
        Me.tsbtnFileNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnFileOpen.Name = "tsbtnFileOpen"
        Me.tsbtnFileOpen.Text = "Öffnen"
        Me.tsbtnFileOpen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolStripSeparator1.Name = "toolStripSeparator1"
        Me.tsbtnPrint.Name = "tsbtnPrint"
        Me.tsbtnPrint.Text = "Drucken"
        Me.tsbtnPrint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnPrintPreview.Name = "tsbtnPrintPreview"
        Me.tsbtnPrintPreview.Text = "Seitenansicht"
        Me.tsbtnPrintPreview.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolStripSeparator2.Name = "toolStripSeparator2"
        Me.tsbtnEditCut.Name = "tsbtnEditCut"
        Me.tsbtnEditCut.Text = "Ausschneiden"
        Me.tsbtnEditCut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnEditCopy.Name = "tsbtnEditCopy"
        Me.tsbtnEditCopy.Text = "Kopieren"
        Me.tsbtnEditCopy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnEditPaste.Name = "tsbtnEditPaste"
        Me.tsbtnEditPaste.Text = "Einfügen"
        Me.tsbtnEditPaste.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnEditClear.Name = "tsbtnEditClear"
        Me.tsbtnEditClear.Text = "Löschen"
        Me.tsbtnEditClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolStripSeparator3.Name = "toolStripSeparator3"
        Me.tsbtnEditUndo.Name = "tsbtnEditUndo"
        Me.tsbtnEditUndo.Text = "Rückgängig"
        Me.tsbtnEditUndo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnEditRedo.Name = "tsbtnEditRedo"
        Me.tsbtnEditRedo.Text = "Wiederholen"
        Me.tsbtnEditRedo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnEditFind.Name = "tsbtnEditFind"
        Me.tsbtnEditFind.Text = "Suchen"
        Me.tsbtnEditFind.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolStripSeparator4.Name = "toolStripSeparator4"
        Me.tsbtnSwitchHeaderFooter.Name = "tsbtnSwitchHeaderFooter"
        Me.tsbtnSwitchHeaderFooter.Text = "Kopf-/Fußzeile wechseln"
        Me.tsbtnSwitchHeaderFooter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnGoToDefaultHeader.Name = "tsbtnGoToDefaultHeader"
        Me.tsbtnGoToDefaultHeader.Text = "Standard-Kopfzeile"
        Me.tsbtnGoToDefaultHeader.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnNavigateFirstPageHeader.Name = "tsbtnNavigateFirstPageHeader"
        Me.tsbtnNavigateFirstPageHeader.Text = "Kopfzeile der ersten Seite"
        Me.tsbtnNavigateFirstPageHeader.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbtnRemoveHeaderFoooter.Name = "tsbtnRemoveHeaderFoooter"
        Me.tsbtnRemoveHeaderFoooter.Text = "Kopf-/Fußzeile entfernen"
        Me.tsbtnRemoveHeaderFoooter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnShowAllFields})
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.btnShowAllFields.Name = "btnShowAllFields"
        Me.btnShowAllFields.Text = "Alle Felder anzeigen"
        Me.btnShowAllFields.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        '
        'ContextMenu_TextFrames
        '
        Me.ContextMenu_TextFrames.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMenu_TextFrames_Cut, Me.ContextMenu_TextFrames_Copy, Me.ContextMenu_TextFrames_Paste, Me.ContextMenu_TextFrames_FormatTextFrame})
        Me.ContextMenu_TextFrames.Name = "ContextMenu_TextFrames"
        Me.ContextMenu_TextFrames_Cut.Name = "ContextMenu_TextFrames_Cut"
        Me.ContextMenu_TextFrames_Cut.Text = "&Ausschneiden"
        Me.ContextMenu_TextFrames_Copy.Name = "ContextMenu_TextFrames_Copy"
        Me.ContextMenu_TextFrames_Copy.Text = "&Kopieren"
        Me.ContextMenu_TextFrames_Paste.Name = "ContextMenu_TextFrames_Paste"
        Me.ContextMenu_TextFrames_Paste.Text = "&Einfügen"
        Me.ContextMenu_TextFrames_FormatTextFrame.Name = "ContextMenu_TextFrames_FormatTextFrame"
        Me.ContextMenu_TextFrames_FormatTextFrame.Text = "Textrahmen &formatieren..."
        '
        'ContextMenu_Images
        '
        Me.ContextMenu_Images.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMenu_Images_Cut, Me.ContextMenu_Images_Copy, Me.ContextMenu_Images_Paste, Me.menuItem2, Me.ContextMenu_Images_FormatImage})
        Me.ContextMenu_Images.Name = "ContextMenu_Images"
        Me.ContextMenu_Images_Cut.Name = "ContextMenu_Images_Cut"
        Me.ContextMenu_Images_Cut.Text = "&Ausschneiden"
        Me.ContextMenu_Images_Copy.Name = "ContextMenu_Images_Copy"
        Me.ContextMenu_Images_Copy.Text = "&Kopieren"
        Me.ContextMenu_Images_Paste.Name = "ContextMenu_Images_Paste"
        Me.ContextMenu_Images_Paste.Text = "&Einfügen"
        Me.menuItem2.Name = "menuItem2"
        Me.ContextMenu_Images_FormatImage.Name = "ContextMenu_Images_FormatImage"
        Me.ContextMenu_Images_FormatImage.Text = "Bild &formatieren..."
        '
        'ContextMenu_Text
        '
        Me.ContextMenu_Text.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMenu_Text_Cut, Me.ContextMenu_Text_Copy, Me.ContextMenu_Text_Paste, Me.ContextMenu_Text_Character, Me.ContextMenu_Text_Paragraph, Me.ContextMenu_Text_BulletsAndNumbering, Me.menuItem1, Me.ContextMenu_Text_InsertTable, Me.ContextMenu_Text_TableProperties})
        Me.ContextMenu_Text.Name = "ContextMenu_Text"
        Me.ContextMenu_Text_Cut.Name = "ContextMenu_Text_Cut"
        Me.ContextMenu_Text_Cut.Text = "&Ausschneiden"
        Me.ContextMenu_Text_Copy.Name = "ContextMenu_Text_Copy"
        Me.ContextMenu_Text_Copy.Text = "&Kopieren"
        Me.ContextMenu_Text_Paste.Name = "ContextMenu_Text_Paste"
        Me.ContextMenu_Text_Paste.Text = "&Einfügen"
        Me.ContextMenu_Text_Character.Name = "ContextMenu_Text_Character"
        Me.ContextMenu_Text_Character.Text = "&Zeichen..."
        Me.ContextMenu_Text_Paragraph.Name = "ContextMenu_Text_Paragraph"
        Me.ContextMenu_Text_Paragraph.Text = "&Absatz..."
        Me.ContextMenu_Text_BulletsAndNumbering.Name = "ContextMenu_Text_BulletsAndNumbering"
        Me.ContextMenu_Text_BulletsAndNumbering.Text = "Aufzählung und &Nummerierung..."
        Me.menuItem1.Name = "menuItem1"
        Me.ContextMenu_Text_InsertTable.Name = "ContextMenu_Text_InsertTable"
        Me.ContextMenu_Text_InsertTable.Text = "&Tabelle einfügen..."
        Me.ContextMenu_Text_TableProperties.Name = "ContextMenu_Text_TableProperties"
        Me.ContextMenu_Text_TableProperties.Text = "Tabellen&eigenschaften..."
        '
        'fieldContextMenuStrip
        '
        Me.fieldContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmdRemoveField})
        Me.fieldContextMenuStrip.Name = "fieldContextMenuStrip"
        Me.cmdRemoveField.Name = "cmdRemoveField"
        Me.cmdRemoveField.Text = "Feld &entfernen"
        Me.mnuView_Toolbar.CheckOnClick = False
        Me.btnShowAllFields.CheckOnClick = True
        Me.SilbentrennungAktiviertToolStripMenuItem.CheckOnClick = True
        Me.mnuSpellCheckCheckSpelling.CheckOnClick = True
        '
        'toolStripContainer1
        '
        Me.toolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.toolStripContainer1.Name = "toolStripContainer1"
        Me.toolStripContainer1.TopToolStripPanel.Controls.Add(Me.buttonBar1)
        Me.toolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip2)
        Me.toolStripContainer1.TopToolStripPanel.Controls.Add(Me.toolStrip1)
        Me.toolStripContainer1.TopToolStripPanel.Controls.Add(Me.menuStrip1)
        Me.toolStripContainer1.BottomToolStripPanel.Controls.Add(Me.statusBar1)
        Me.toolStripContainer1.ContentPanel.Controls.Add(Me.textControl)
        Me.toolStripContainer1.ContentPanel.Controls.Add(Me.rulerBar2)
        Me.toolStripContainer1.ContentPanel.Controls.Add(Me.rulerBar1)
        '
        'menuStrip1
        '
        Me.menuStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.buttonBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.buttonBar1.Name = "buttonBar1"
        '
        'rulerBar1, rulerBar2, statusBar1
        '
        Me.rulerBar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.rulerBar1.Height = 25
        Me.rulerBar1.Name = "rulerBar1"
        Me.rulerBar2.Dock = System.Windows.Forms.DockStyle.Left
        Me.rulerBar2.Width = 25
        Me.rulerBar2.Name = "rulerBar2"
        Me.statusBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.statusBar1.Name = "statusBar1"
        '
        'textControl
        '
        Me.textControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.textControl.Name = "textControl"
        '
        'toolBarUpdateTimer
        '
        Me.toolBarUpdateTimer.Interval = 250
        '
        'ucWinWord
        '
        Me.Controls.Add(Me.toolStripContainer1)
        Me.Name = "ucWinWord"
        Me.Size = New System.Drawing.Size(800, 600)
        AddHandler Me.mnuFile_SaveAs.Click, AddressOf Me.mnuFile_SaveAs_Click
        AddHandler Me.mnuFile_Export.Click, AddressOf Me.mnuFile_Export_Click
        AddHandler Me.mnuFile_PageSetup.Click, AddressOf Me.mnuFile_PageSetup_Click
        AddHandler Me.mnuFile_PrintPreview.Click, AddressOf Me.mnuFile_PrintPreview_Click
        AddHandler Me.mnuFile_Print.Click, AddressOf Me.mnuFile_Print_Click
        AddHandler Me.mnuView.DropDownOpening, AddressOf Me.mnuView_Popup
        AddHandler Me.mnuView_Normal.Click, AddressOf Me.mnuView_Normal_Click
        AddHandler Me.mnuView_PageLayout.Click, AddressOf Me.mnuView_PageLayout_Click
        AddHandler Me.mnuView_HeadersAndFooters.Click, AddressOf Me.mnuView_HeadersAndFooters_Click
        AddHandler Me.mnuView_ButtonBar.Click, AddressOf Me.mnuView_ButtonBar_Click
        AddHandler Me.mnuView_StatusBar.Click, AddressOf Me.mnuView_StatusBar_Click
        AddHandler Me.mnuView_HorizontalRuler.Click, AddressOf Me.mnuView_HorizontalRuler_Click
        AddHandler Me.mnuView_VerticalRuler.Click, AddressOf Me.mnuView_VerticalRuler_Click
        AddHandler Me.mnuView_Zoom.Click, AddressOf Me.mnuView_Zoom_Click
        AddHandler Me.mnuView_Zoom_25.Click, AddressOf Me.mnuView_Zoom_25_Click
        AddHandler Me.mnuView_Zoom_50.Click, AddressOf Me.mnuView_Zoom_50_Click
        AddHandler Me.mnuView_Zoom_75.Click, AddressOf Me.mnuView_Zoom_75_Click
        AddHandler Me.mnuEdit.DropDownOpening, AddressOf Me.mnuEdit_Popup
        AddHandler Me.mnuEdit_Undo.Click, AddressOf Me.mnuEdit_Undo_Click
        AddHandler Me.mnuEdit_Redo.Click, AddressOf Me.mnuEdit_Redo_Click
        AddHandler Me.mnuEdit_Cut.Click, AddressOf Me.mnuEdit_Cut_Click
        AddHandler Me.mnuEdit_Copy.Click, AddressOf Me.mnuEdit_Copy_Click
        AddHandler Me.mnuEdit_Paste.Click, AddressOf Me.mnuEdit_Paste_Click
        AddHandler Me.mnuEdit_Delete.Click, AddressOf Me.mnuEdit_Delete_Click
        AddHandler Me.mnuEdit_SelectAll.Click, AddressOf Me.mnuEdit_SelectAll_Click
        AddHandler Me.mnuEdit_Find.Click, AddressOf Me.mnuEdit_Find_Click
        AddHandler Me.mnuEdit_Replace.Click, AddressOf Me.mnuEdit_Replace_Click
        AddHandler Me.mnuEdit_Hyperlink.Click, AddressOf Me.mnuEdit_Hyperlink_Click
        AddHandler Me.mnuEdit_Target.Click, AddressOf Me.mnuEdit_Target_Click
        Me.toolStripContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
