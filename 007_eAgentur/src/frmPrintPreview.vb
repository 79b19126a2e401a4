' Provides the report preview window: the user picks a report, optionally narrows it by group and
' product, fills in one filter record per table the report filters on, runs it locally or through
' the web service, views the result in a viewer chosen by report type, and then prints or archives
' it. The usual path is Load filling the lists and filter panel, then btnRun_Click creating
' moCurrentJob, RunReport executing it, and SetReportResultToView handing the result to the viewer
' that InitMode placed in pnlViewer. btnPrintReport_Click prints that same job. State is shared
' through moCurrentJob, through the unique IDs that SetUniqueIDsFromReferenceDataBlock copies into
' DataBlock, and through filter panel controls found by base name plus row number.
' InitWithExistingDocument loads a saved letter in re-edit mode, where running is disabled and the
' form closes after printing.
Option Compare Text
Imports OutputPro.Core
Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports eAgentur.Net.Tools
Imports eAgentur.xtbl
Imports mimevel.common
Imports mimevel.common.Exceptions
Imports mimevel.einvoice
Imports System.Windows.Forms.VisualStyles
Imports System.ServiceModel
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

''' <summary>
''' The base constructor receives the form's own data block; in the shown code moReferenceDataBlock
''' is read and never written after construction.
''' </summary>
Public Class frmPrintPreview
    Inherits frmManagedForm


#Region "Members"

    ''' <summary>
    ''' Replaced by CreateJobForReport and ShowReport, which first dispose the previous job's
    ''' report; the form's Disposed handler disposes the last one.
    ''' </summary>
    Private moCurrentJob As clPrintJob  'Ist praktisch in Personalunion ReportData (was aufzurufen, Eingabewerte) und Ergebnis (per OutputPro.Core) von Paarung Bericht und Daten.
    ''' <summary>
    ''' Set by SetCase; when present, RunReport passes its Identifier to the job as RecipientSource.
    ''' </summary>
    Private moCase As clCase = Nothing

    'Reference datablock
    Private moReferenceDataBlock As clDataBlock = Nothing

    'Locks the handler of the archive report button, so the archive configuration will not be changed by programmatically setting the state property
    Private mbLockArchiveReportButtonHandler As Boolean = False

    'Locks the handler of the report favourite button, so the archive configuration will not be changed by programmatically setting the state property
    Private mbLockReportFavouriteButtonHandler As Boolean = False

    'reflects the current save state of the report
    Private mbIsReportFavourite As Boolean = False

    ''' <summary>
    ''' The control currently docked in pnlViewer, updated by every SetActiveViewerControl call; the
    ''' stationary toggle saves it so it can be restored.
    ''' </summary>
    Private moCurrentViewerCtl As Control = Nothing

    ''' <summary>
    ''' System menu command ID of the Close item; greying it with EnableMenuItem also greys the
    ''' caption's close button.
    ''' </summary>
    Private Const SC_CLOSE As Integer = &HF060
    ''' <summary>
    ''' wEnable flag that greys the menu item; the CloseButtonEnabled setter passes 0 instead to
    ''' enable it again.
    ''' </summary>
    Private Const MF_GRAYED As Integer = &H1

    ''' <summary>
    ''' With bRevert False the call returns the handle of the window's current system menu instead
    ''' of resetting it.
    ''' </summary>
    <Dllimport("user32", EntryPoint:="GetSystemMenu", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function GetSystemMenu(hwnd As IntPtr, bRevert As Boolean) As IntPtr
    End Function

    ''' <summary>
    ''' The return value (the item's previous state) is ignored by CloseButtonEnabled.
    ''' </summary>
    <Dllimport("user32", EntryPoint:="EnableMenuItem", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function EnableMenuItem(hMenu As IntPtr, wIDEnableItem As Integer, wEnable As Integer) As Integer
    End Function

    ''' <summary>
    ''' Backing value of CloseButtonEnabled; while False, OnFormClosing cancels every close except
    ''' one caused by Windows shutting down.
    ''' </summary>
    Private mbCloseButtonEnabled As Boolean = True

    'Last selected Record in Mainwindow which was active when the report was launched
    Private moMainWindowSelectedItemAtRunReport As clRowIdentifier = Nothing

    ''' <summary>
    ''' Compared with the selected report's filter parameter string in
    ''' UpdateFilterFieldIDSelectorPanel; the panel is rebuilt when the two differ, so a report with
    ''' an empty parameter string leaves the panel as it is.
    ''' </summary>
    Private lastFilterFieldIDList As String = ""
    ''' <summary>
    ''' Raised while TransferFilterFieldIDs writes search box keys, so
    ''' cbProdukt_SelectedIndexChanged ignores product changes during that load.
    ''' </summary>
    Private lockProduktSelectedIndexChanged As Boolean = False
    ''' <summary>
    ''' Last state passed to ShowNonMatchingSelectedRecordWarning; calling that method without an
    ''' argument re-applies this value.
    ''' </summary>
    Private mbShowNonMatchingSelectedRecordWarning As Boolean = False

#Region "Members zur automatischen FilterFieldID Eingabeelementerstellung"
    ''' <summary>
    ''' Row 1 of the filter panel comes from the designer with suffix "1"; CloneControl uses it as
    ''' the template and gives clones the suffixes 2 to 9.
    ''' </summary>
    Private Shared gmstrLblName As String = "lblFilterFieldId"
    ''' <summary>
    ''' RequerySearchBoxList rewrites the Tag of these search boxes, and handlers read the table ID
    ''' back from the tag's "list" entry.
    ''' </summary>
    Private Shared gmstrSearchboxName As String = "ucSearchBoxFilterFieldId"
    ''' <summary>
    ''' A checked box disables the search box of its row; an unchecked one lets the user pick the
    ''' filter record there.
    ''' </summary>
    Private Shared gmstrchkName As String = "chkFilterFieldId"
#End Region

#End Region

#Region "Properties"
    ''' <summary>
    ''' Viewer that was shown before switching to the stationary PDF view;
    ''' tbbShowWithStationary_CheckedChanged restores it when unchecked.
    ''' </summary>
    Private moNonStationaryViewerCtl As Control = Nothing
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Calls the base OnLoad first, then translates the control texts and assigns the toolbar icons
    ''' from the resource store.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        Me.btnReportShow.Image = mimevel.res.Instances.Image("btnReportShow_16")
        Me.btnShowWithStationary.Image = mimevel.res.Instances.Image("btnPrintDMSLabel_16")
        Me.btnPrintReport.Image = mimevel.res.Instances.Image("btnPrintReport_16")
        Me.btnArchiveReport.Image = mimevel.res.Instances.Image("archive_on_16")
        Me.btnReportFavourite.Image = mimevel.res.Instances.Image("favorites_32")
        Me.btnReportEdit.Image = mimevel.res.Instances.Image("btnReportEdit_16")
        Me.btnShowFilterFieldIDs.Image = mimevel.res.Instances.Image("btnShowFilterFieldIDs_16")
    End Sub

    ' Diese Startup Form muss Singleton sein, da sonst eine neue Instanz ggf. zerstört (also geschlossen) wird, wenn ein weiterer Bericht geöffnet wird.
    Public Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmPrintPreview
        ' Looks up a running singleton first and builds a new form only when none is registered,
        ' so repeated calls share one window.
        Dim fInstance As Form = GetRunningSingletonFormInstance(GetType(frmPrintPreview))
        If fInstance Is Nothing Then
            Try
                ' The new form works on a fresh block from DataBlock's data engine while the
                ' passed block becomes its reference; DataBlock must be supplied here, and any
                ' exception during creation is shown to the user.
                Dim myDataBlock = DataBlock.DataEngine.GetNewDataBlock("frmPrintPreview.GetInstance = MyDataBlock", False)
                fInstance = New frmPrintPreview(DataBlock, myDataBlock)
                AddSingletonFormInstance(GetType(frmPrintPreview), fInstance)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End If
        ' The result comes from the singleton registry, not from fInstance, so the caller gets
        ' whatever instance is registered, including Nothing if creation failed and none was
        ' registered.
        Return DirectCast(GetSingletonFormInstance(GetType(frmPrintPreview)), frmPrintPreview)
    End Function

    ''' <summary>
    ''' Constructor without data blocks; it leaves Initialized unset, so the filter checkbox and
    ''' search box handlers stay inactive.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' False enables the report button, the report search container and the filter toggle
        ' button.
        IsReEditDocumentMode = False
    End Sub

    ''' <summary>
    ''' oReferenceDataBlock supplies the caller's selected records; oMyDataBlock is the block the
    ''' form works on and may be the same object.
    ''' </summary>
    Public Sub New(oReferenceDataBlock As clDataBlock, ByVal oMyDataBlock As clDataBlock)
        MyBase.New(oMyDataBlock, False)
        moReferenceDataBlock = oReferenceDataBlock

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If oReferenceDataBlock IsNot oMyDataBlock Then components.Add(New clDisposableComponent(oMyDataBlock))

        ' Set after InitializeComponent so that events raised while the designer builds the
        ' controls do not reach handlers that test Initialized.
        IsReEditDocumentMode = False

        ' Handlers such as chkFilterFieldId_CheckedChanged and ucSearchBoxFilterFieldId_Change do
        ' nothing until this is True.
        Me.Initialized = True
        ' Copies the caller's selections into DataBlock right away, so filter search boxes and
        ' report lists see them during Load.
        SetUniqueIDsFromReferenceDataBlock()
    End Sub

    ''' <summary>
    ''' Must be called before RunReport for the case to become the job's recipient source.
    ''' </summary>
    Public Sub SetCase(oCase As clCase)
        Me.moCase = oCase
    End Sub

    ''' <summary>
    ''' Called from the constructor, from Load and at the start of every RunReport, so the reference
    ''' block's current selections are copied into DataBlock each time a report runs.
    ''' </summary>
    Private Sub SetUniqueIDsFromReferenceDataBlock()
        If mdGlobals.Settings.DBProps.PreventPrintPreviewReportRunWithoutMatchingSelectedRecord.Value Then
            For Each kv In moReferenceDataBlock.Rows
                If kv.Key IsNot RE.Table AndAlso Not Me.DataBlock.Rows.ContainsKey(kv.Key) Then
                    Me.DataBlock.Rows.Remove(kv.Key)
                End If
            Next
        End If

        ' Each reference row identifier except the one for RE.Table becomes DataBlock's unique ID
        ' for its table; GetUniqueID calls in TransferFilterFieldIDs and
        ' UpdateFilterFieldIDSelectorPanel read these values.
        For Each kv In moReferenceDataBlock.Rows
            If kv.Key IsNot RE.Table Then Me.DataBlock.SetUniqueID(CType(kv.Value, clRowIdentifier))
        Next
    End Sub

#Region "IsReEditDocumentMode property (einfacher für Umstellung)"

    ''' <summary>
    ''' Holds no field of its own: the mode is read back from btnReportShow.Enabled, so anything
    ''' that disables that button reads as re-edit mode.
    ''' </summary>
    Private Property IsReEditDocumentMode As Boolean
        Get
            Return Not Me.btnReportShow.Enabled
        End Get
        Set(value As Boolean)
            Me.btnReportShow.Enabled = Not value
            Me.SearchBoxContainer.Enabled = Not value
            Me.btnShowFilterFieldIDs.Enabled = Not value
        End Set
    End Property

#End Region

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Releases the report held by the last job when the form is disposed.
    ''' </summary>
    Private Sub frmPrintPreview_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If moCurrentJob IsNot Nothing Then
            moCurrentJob.DisposeReport()
        End If
    End Sub


    ''' <summary>
    ''' The order matters: unique IDs are copied before the filter defaults and lists are filled,
    ''' and the filter panel is collapsed before being rebuilt for the selected report.
    ''' </summary>
    Private Sub frmPrintPreview_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'Übernimm die ReferenceIDs
            SetUniqueIDsFromReferenceDataBlock()

            'Set FilterFieldIdSplitPosition to initial position.
            SetFilterFieldIdSplitPosition(0)


            'Display FilterFieldIDs
            UpdateDefaultFilterFieldIDs()

            'Report Selection List
            DataBlock.FillControlList(SearchBoxContainer.SearchBox, SearchBoxContainer.SearchBox.Extension.TagHandler, Nothing)

            'Produktauswahl
            DataBlock.FillControlList(cbProdukt, New clTagHandler(cbProdukt.Tag.ToString()), Nothing)

            ' Fills the report group combo before the filter panel is built for the currently
            ' selected report.
            FillGroupList()

            'Fülle die Liste der Eingabeelemente für FilterFieldIDs.
            UpdateFilterFieldIDSelectorPanel()

            'Printer and archiv 
            ucPrinterCombo.FillCombo(DataBlock, cboPrinters)
            ' Restores the printer stored under "MainDlgPrinter"; the combo's selected text is the
            ' default when nothing has been stored.
            If cboPrinters.Items.Count > 0 Then
                cboPrinters.SelectedItem = mdRegistry.GetSetting("MainDlgPrinter", cboPrinters.ComboBox.SelectedText, "")
            End If
            ' Sets the archive button from the database setting and the registry before ShowReport
            ' adopts a job.
            UpdateArchiveButton()

            ' Without a job this disposes any previous report and shows the form; nothing is run.
            ShowReport()

            ' Attached after the lists are filled, so selections made during Load do not trigger
            ' the favourite query; UpdateReportFavouriteButton is called explicitly on the next
            ' line.
            AddHandler Me.SearchBoxContainer.SearchBox.Change, AddressOf SearchBoxContainer_SearchBox_SelectionChanged
            UpdateReportFavouriteButton()

            'Initialisiert die in den Recht gesteten Menuitems
            mdGlobals.RightsManager.SetRight(tsMenu.Items, "Menu/")
        Catch ex As Exception
            ' Any error during loading is shown and the rest of the Load steps are skipped.
            ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Stores the user's archive choice as the default for later sessions; code that sets Checked
    ''' raises mbLockArchiveReportButtonHandler around the assignment when the choice must not be
    ''' saved.
    ''' </summary>
    Private Sub btnArchiveReport_CheckStateChanged(sender As Object, e As EventArgs) Handles btnArchiveReport.CheckStateChanged
        If Not mbLockArchiveReportButtonHandler Then
            mdRegistry.SetSetting("frmPrintPreview_archive", btnArchiveReport.Checked)
        End If
    End Sub


    ''' <summary>
    ''' When ForceArchiveReports is on, the button is checked and disabled; otherwise it is enabled
    ''' and checked from the registry value, which defaults to "0". Example: setting off and
    ''' registry "1" gives an enabled, checked button.
    ''' </summary>
    Private Sub UpdateArchiveButton()
        Me.btnArchiveReport.Enabled = Not mdGlobals.Settings.DBProps.ForceArchiveReports.Value
        Me.btnArchiveReport.Checked = mdGlobals.Settings.DBProps.ForceArchiveReports.Value OrElse mdTypes.MakeBool(mdRegistry.GetSetting("frmPrintPreview_archive", "0"))
        Me.btnArchiveReport.ToolTipText = _T("Dokumente archivieren ein/aus")
    End Sub

    ''' <summary>
    ''' Runs on a click: an existing favourite only gives a hint; otherwise a favourite is created
    ''' for the selected report and the current user.
    ''' </summary>
    Private Sub btnReportFavourite_CheckStateChanged(sender As Object, e As EventArgs) Handles btnReportFavourite.Click
        If Not mbLockReportFavouriteButtonHandler Then
            If mbIsReportFavourite Then
                ShowInfo(_T("Berichtsfavorit schon angelegt."), _T("Der Bericht ist schon als Berichtsfavorit hinterlegt. Der Favorit kann in den eigenen Benutzereinstellungen unter ""Profil"" gelöscht werden."))
                Exit Sub
            End If
            'Als Berichtsfavorit anlegen  
            Using oInt As New clCreateReportFavouriteInteraction(New clProgressCallback(0, Me), New clRowIdentifier(mdGlobals.User.UserID, US.Table))
                ' The report key comes from the search box; an empty selection is passed as it is.
                oInt.ReportID = SearchBoxContainer.SearchBox.SelectedKey
                oInt.Run()
                If oInt.Progress.Success Then
                    'Check if Case -> Then refresh the report list in the manager
                    If TypeOf mdForm.GetRunningMainForm Is frmDataExplorerForm Then
                        mdForm.GetRunningMainForm.FillReportsList(mdForm.GetRunningMainForm.DataExplorer.SelectedItem)
                    End If
                    ' Re-queries the favourite state so the button image changes to the set icon.
                    UpdateReportFavouriteButton()
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Counts the link rows between the selected report and the current user that carry the
    ''' favourite link type; any count above zero marks the report as a favourite and selects the
    ''' image.
    ''' </summary>
    Private Sub UpdateReportFavouriteButton()
        ' Raised during the update so image changes are not taken for user clicks by the favourite
        ' handler.
        mbLockReportFavouriteButtonHandler = True
        If mdTools.IsEmpty(SearchBoxContainer.SearchBox.SelectedKey) Then
            mbIsReportFavourite = False
        Else
            Dim oQuery As New clSQLQueryNew(LK.Table)
            oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("C4000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(SearchBoxContainer.SearchBox.SelectedKey, RE.Table), "C4805", "C4807", "C4806"))
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(mdGlobals.User.UserID, US.Table), "C4800", "C4802", "C4801"))
            oQuery.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enFavorite)
            ' The query returns a count, so duplicate favourite links still give True.
            mbIsReportFavourite = DataBlock.GetDataEngine.GetIntFromQuery(oQuery) > 0
        End If
        If mbIsReportFavourite Then
            btnReportFavourite.Image = mimevel.res.Instances.Image("favoritesset_32")
        Else
            btnReportFavourite.Image = mimevel.res.Instances.Image("favorites_32")
        End If
        mbLockReportFavouriteButtonHandler = False
    End Sub

    ''' <summary>
    ''' Keeps the favourite icon in step with the report chosen in the search box.
    ''' </summary>
    Private Sub SearchBoxContainer_SearchBox_SelectionChanged(sender As Object, e As EventArgs)
        UpdateReportFavouriteButton()
    End Sub

    ''' <summary>
    ''' Creates each viewer control on first use and reuses it afterwards, then docks the one
    ''' matching the report type in pnlViewer.
    ''' </summary>
    Public Sub InitMode(ByVal nType As mdReport.enReportType)
        Dim ctl As Control = Nothing
        'Input
        Select Case nType
            Case mdReport.enReportType.enRT_Word
                ' Word reports use the 2007 preview control when ucWinWord2007 reports it can be
                ' used, otherwise the older Word control.
                If ucWinWord2007.CanUseWW2007 Then
                    If ctlWinWord2007Preview Is Nothing Then
                        ctlWinWord2007Preview = New ucWinWord2007Preview()
                        ctlWinWord2007Preview.AllowDrop = True
                    End If
                    ctl = ctlWinWord2007Preview
                Else
                    If ctlWinWord Is Nothing Then
                        ctlWinWord = New ucWinWord()
                        ctlWinWord.AllowDrop = True
                        ' The file and print items of the Word control are hidden unless a
                        ' debugger is attached.
                        If Not Debugger.IsAttached Then ctlWinWord.ShowFileAndPrintItems = False
                    End If
                    ctl = ctlWinWord
                End If

            Case mdReport.enReportType.enRT_Query
                If ctlQuery Is Nothing Then
                    ctlQuery = New ucDataGridView()
                    ctlQuery.AllowDrop = True
                    ctlQuery.MultiSelect = True
                End If
                ctl = ctlQuery

            Case mdReport.enReportType.enRT_HTMLMerge
                If ctlMhtml Is Nothing Then
                    ctlMhtml = New ucMHTML()
                    ' Drag and drop is disabled for the MHTML viewer, unlike the other viewers.
                    ctlMhtml.AllowDrop = False
                End If
                ctl = ctlMhtml
            ' Four report types share one PDF viewer, which InitPdfViewerControl creates on first
            ' use.
            Case mdReport.enReportType.enRT_ActiveReports, mdReport.enReportType.enRT_PDFMerge, mdReport.enReportType.enRT_MetaReport, mdReport.enReportType.enRT_ActivePageReports
                If ctlPdfViewer Is Nothing Then
                    InitPdfViewerControl()
                End If
                ctl = ctlPdfViewer
            Case mdReport.enReportType.enRT_SimpleRtfOrDocx
                If ctlSimpleRtfOrDocDummyViewer Is Nothing Then
                    ctlSimpleRtfOrDocDummyViewer = New ucSimpeRtfOrDocXViewerDummyViewer()
                End If
                ctl = ctlSimpleRtfOrDocDummyViewer
            ' A2A results use their own instance of the dummy viewer class; SetReportResultToView
            ' switches to ctlPdfViewer when an A2A result is a PDF.
            Case mdReport.enReportType.enRT_A2A
                If ctlA2AViewer Is Nothing Then
                    ctlA2AViewer = New ucSimpeRtfOrDocXViewerDummyViewer()
                End If
                ctl = ctlA2AViewer
            Case mdReport.enReportType.enRT_SelectReport
                ' Variant reports get a new empty panel on every call instead of a reused viewer.
                ctl = New Panel
        End Select
        SetActiveViewerControl(ctl)
    End Sub

    ''' <summary>
    ''' Replaces pnlViewer's content when the panel is empty or shows a different control, so asking
    ''' again for the shown viewer keeps its state.
    ''' </summary>
    Private Sub SetActiveViewerControl(ctl As Control)
        If (pnlViewer.Controls.Count = 0) OrElse (ctl IsNot pnlViewer.Controls(0)) Then
            pnlViewer.Controls.Clear()
            ' The container's Enabled state is saved, forced True while the control is added, and
            ' restored afterwards, so a disabled toolbar during RunReport stays disabled.
            Dim bEnabled As Boolean = Me.ToolStripContainer.Enabled
            Me.ToolStripContainer.Enabled = True
            pnlViewer.Controls.Add(ctl)
            Me.ToolStripContainer.Enabled = bEnabled
            ctl.Dock = DockStyle.Fill
        End If
        ' Updated even when the control was already shown, so the stationary toggle always saves
        ' the current viewer.
        moCurrentViewerCtl = ctl
    End Sub

    ''' <summary>
    ''' Hides the form and signature field buttons and enables drag and drop on the new PDF viewer.
    ''' </summary>
    Private Sub InitPdfViewerControl()
        ctlPdfViewer = New ucPdfViewer()
        ctlPdfViewer.ShowDisplayFormularFieldsButton = False
        ctlPdfViewer.ShowDisplaySignatureFieldsButton = False
        ctlPdfViewer.AllowDrop = True
        ' A debug flag can set the antialiasing mode; a value that is not an integer makes
        ' Integer.Parse throw.
        Dim strAlias As String = mdTools.GetDebugFlag("MetareportPreviewAntialiasingMode")
        If Not String.IsNullOrEmpty(strAlias) Then
            ctlPdfViewer.AntialiasingMode = Integer.Parse(strAlias)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the previous report, shows the window if hidden, and, when a job is passed, adopts
    ''' it and runs it right away.
    ''' </summary>
    Public Sub ShowReport(Optional ByVal oPrintJob As clPrintJob = Nothing)
        Try

            If moCurrentJob IsNot Nothing Then
                moCurrentJob.DisposeReport()
            End If

            If Not Me.Visible Then
                ShowWithPos()
            End If

            If oPrintJob IsNot Nothing Then
                moCurrentJob = oPrintJob
                ' Setting Checked here is not locked, so btnArchiveReport_CheckStateChanged also
                ' stores the job's archive flag as the registry default.
                btnArchiveReport.Checked = oPrintJob.ArchiveReport
                SearchBoxContainer.SearchBox.SelectedKey = oPrintJob.ReportData.Key

                ' A job without ReportData or without a report key stays current but is not run.
                If moCurrentJob Is Nothing OrElse moCurrentJob.ReportData Is Nothing OrElse String.IsNullOrEmpty(moCurrentJob.ReportData.Key) Then
                    Exit Sub
                End If

                RunReport()
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows an already built report by exporting it to PDF in memory; ctlPdfViewer must already
    ''' exist, because this method does not create it.
    ''' </summary>
    Public Sub ShowActiveReport(ByVal oReport As clActiveReport)
        Try
            ShowWithPos()

            ' 512 * 1024 is only the initial buffer capacity of 524288 bytes; the stream grows for
            ' larger PDFs.
            Dim moResultStream As New IO.MemoryStream(512 * 1024)

            oReport.ExportToPdf(moResultStream)

            ctlPdfViewer.Data = moResultStream.ToArray()

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The string must equal one of the printer combo entries to become the selection.
    ''' </summary>
    Public Sub SetSelectedPrinter(strOutput As String)

        cboPrinters.SelectedItem = strOutput

    End Sub

    ''' <summary>
    ''' Opens or brings forward the report designer singleton on the same DataBlock and selects the
    ''' current report in its explorer.
    ''' </summary>
    Private Sub btnEdit_Click(eventSender As Object, eventArgs As EventArgs) Handles btnReportEdit.Click
        Try
            Dim frmBerichtsdesigner As frmFrameBerichtsdesigner = frmFrameBerichtsdesigner.GetInstance(DataBlock)
            If Not frmBerichtsdesigner.Visible Then
                frmBerichtsdesigner.ShowWithPos()
            Else
                frmBerichtsdesigner.BringToFront()
            End If
            If String.IsNullOrEmpty(SearchBoxContainer.SearchBox.SelectedKey) = False Then
                frmBerichtsdesigner.mctrDataExplorer.SelectItem(New clRowIdentifier(SearchBoxContainer.SearchBox.SelectedKey, RE.Table.DefaultOwner, RE.Table), False)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the archive state, builds a fresh job for the selected report with a recipient, and
    ''' runs it when the job has a report key.
    ''' </summary>
    Private Sub btnRun_Click(eventSender As Object, eventArgs As EventArgs) Handles btnReportShow.Click
        Try
            UpdateArchiveButton()
            CreateAndInitRecipientJob(SearchBoxContainer.SearchBox.SelectedKey)

            If moCurrentJob Is Nothing OrElse moCurrentJob.ReportData Is Nothing OrElse String.IsNullOrEmpty(moCurrentJob.ReportData.Key) Then
                Exit Sub
            End If

            RunReport()

        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new and inits the recipient info from the main windows or the parent form
    ''' </summary>
    ''' <param name="strReportId"></param>
    Private Sub CreateAndInitRecipientJob(ByVal strReportId As String)
        ' Nur übergebenen Empfänger in Maske übernehmen
        CreateJobForReport(strReportId)
        ' Candidates come from the first source that applies: the main window when its active tab
        ' has a selection, else an owner form implementing IMainForm, else the global main form
        ' when there is no owner form.
        Dim possibleRecipients As List(Of clRowIdentifier) = Nothing
        If frmMain.GetInstance IsNot Nothing AndAlso frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem IsNot Nothing Then
            possibleRecipients = frmMain.GetInstance.GetPossibleRecipientsForArchive
        Else
            'Gibt es überhaupt einen Parent (z.B. Vorgang)
            If OwnerForm IsNot Nothing Then
                If TypeOf OwnerForm Is IMainForm Then
                    possibleRecipients = DirectCast(OwnerForm, IMainForm).GetPossibleRecipientsForArchive
                End If

            Else
                If mdGlobals.MainForm IsNot Nothing Then
                    possibleRecipients = mdGlobals.MainForm.GetPossibleRecipientsForArchive
                End If
            End If
        End If
        Dim defaultRecipient As clRowIdentifier = Nothing
        If possibleRecipients IsNot Nothing Then
            ' Later matches overwrite earlier ones, so the last candidate whose key field ID
            ' occurs in the report's filter parameter is used.
            For i As Integer = 0 To possibleRecipients.Count - 1
                If possibleRecipients(i) IsNot Nothing Then

                    ' A plain substring test on the parameter text. Example: candidates A and B
                    ' whose key fields are "AB001" and "CD001", with parameter "CD001&XY002",
                    ' select B.
                    If mdTypes.MakeText(moCurrentJob.ReportData.Parameter).Contains(possibleRecipients(i).Table.KeyField.FieldID) Then
                        defaultRecipient = possibleRecipients(i)
                    End If

                End If
            Next
        End If
        ' With no match the first candidate is used; with no candidates the job keeps the
        ' recipient set up by clPrintJob.
        If defaultRecipient IsNot Nothing Then
            moCurrentJob.Recipient = defaultRecipient
        Else
            If possibleRecipients IsNot Nothing AndAlso possibleRecipients.Count > 0 Then
                moCurrentJob.Recipient = possibleRecipients(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposes the previous report and builds a job for the report key in RE.Table with that
    ''' table's default owner.
    ''' </summary>
    Private Sub CreateJobForReport(ByVal strReportId As String, Optional ByVal bInitRecipient As Boolean = True)
        If moCurrentJob IsNot Nothing Then
            moCurrentJob.DisposeReport()
        End If
        'Neuen Empfänger-Daten
        moCurrentJob = New clPrintJob(Me.DataBlock, New clRowIdentifier(strReportId, RE.Table.DefaultOwner, RE.Table))
        moCurrentJob.AllowDistributionLockOverride = True
        ' Printer and archive choice are taken from the toolbar now; btnPrintReport_Click reads
        ' them again before printing.
        moCurrentJob.Output = mdTypes.MakeText(cboPrinters.SelectedItem)
        moCurrentJob.ArchiveReport = btnArchiveReport.Checked
        ' ShowFile True and FirstPages 0 are the run defaults; printing sets ShowFile again
        ' according to the chosen output.
        moCurrentJob.ShowFile = True
        moCurrentJob.FirstPages = 0

    End Sub

    ''' <summary>
    ''' Setting the property needs the window handle, so reading Handle creates it if the form has
    ''' none yet.
    ''' </summary>
    Public Property CloseButtonEnabled As Boolean
        Get
            Return mbCloseButtonEnabled
        End Get
        Set(value As Boolean)
            ' 0 enables the system menu's Close item, MF_GRAYED greys it.
            EnableMenuItem(GetSystemMenu(Handle, False), SC_CLOSE, mdToolsPrivate.IIf(value, 0, MF_GRAYED))
            mbCloseButtonEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' While closing is disabled every close request is cancelled, except one caused by Windows
    ''' shutting down, and the base handler is then not called.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If mbCloseButtonEnabled = False AndAlso e.CloseReason <> CloseReason.WindowsShutDown Then
            e.Cancel = True
        Else
            MyBase.OnFormClosing(e)
        End If
    End Sub

    ''' <summary>
    ''' Runs the current job and shows its result while the toolbar and close command are disabled;
    ''' a Finally block restores them whatever path the run takes.
    ''' </summary>
    Private Sub RunReport()
        'Wegen Filterkollision Senario Bsp: Es ist Produkt Zeiteinrag mit produktfreiem Quellid (enOwnerOther) gegeben.
        SetUniqueIDsFromReferenceDataBlock()

        ' With this setting on, the reference block (or DataBlock when there is none) must hold a
        ' row for at least one of the report's filter tables. Example: filters on tables AB and
        ' CD, with a reference row for CD, lets the run continue; with none, an error listing the
        ' checked tables is shown and the run stops.
        If mdGlobals.Settings.DBProps.PreventPrintPreviewReportRunWithoutMatchingSelectedRecord.Value Then
            Dim reportFilterTables = GetCurrentReportFilterTables()
            If reportFilterTables.Count > 0 Then
                Dim usedFilterTable As String = Nothing
                Dim msg = ""
                For Each tableId In reportFilterTables
                    If mdGlobals.TableMap.ContainsKey(tableId) Then
                        Dim entry = mdGlobals.TableMap(tableId)
                        msg &= $"- {entry.FriendlyName} ({entry.TableID}){vbCrLf}"
                        ' Coalesce uses moReferenceDataBlock unless it is Nothing.
                        If mdTools.Coalesce(moReferenceDataBlock, DataBlock).Rows.ContainsKey(entry) Then
                            usedFilterTable = tableId
                            Exit For
                        End If
                    End If
                Next
                If mdTools.IsEmpty(usedFilterTable) Then
                    ShowError(_TF("Es ist kein passender Datensatz ausgewählt der auf den folgenden Berichtsfilter passt:" & vbCrLf & "{0}", msg))
                    Exit Sub
                End If
            End If
        End If

        'setFilterFieldIDs
        UpdateDefaultFilterFieldIDs()

        ' The progress dialog lives for the whole run; some paths dispose it early before showing
        ' a message.
        Using ap = frmIndeterminatedProgress.ShowProgress(Me)
            Try

                ' An early exit here still passes through the Finally block below, which restores
                ' the viewer, toolbar and close command.
                If moCurrentJob Is Nothing Then Exit Sub


                ' Remembers the main window's record so btnPrintReport_Click can notice when it
                ' changed before printing.
                moMainWindowSelectedItemAtRunReport = mdGlobals.MainForm.GetCurrentRecord()
                ' Greys the close command for the run, because the DoEvents loop below processes
                ' user input while the report runs.
                CloseButtonEnabled = False


                ' Hiding the viewer and disabling the toolbar keeps input processed by DoEvents
                ' from starting another run.
                pnlViewer.Visible = False
                ToolStripContainer.Enabled = False

                ' Set again below with the report name once the run succeeds.
                SetTitle(_T("Berichtserstellung"))

                Using mdHourglass.SetHourglass
                    ' Places the viewer matching the report type before the run;
                    ' SetReportResultToView calls InitMode again afterwards.
                    InitMode(moCurrentJob.ReportData.ReportType)

                    ' Reports with a receipt type run with a receipt number but without
                    ' incrementing it; btnPrintReport_Click generates the real number when
                    ' printing.
                    If moCurrentJob.ReportData.BelegTyp > 0 Then
                        moCurrentJob.WithBelegNo = True
                        moCurrentJob.IncrementDocumentNumber = False

                        ' The suffix is "SP_" plus the current term, plus "_" and the recipient's
                        ' owner when the recipient table is product-owned. Example: term T and
                        ' owner P give "SP_T_P". A recipient must be set at this point.
                        moCurrentJob.Suffix = "SP_" & CurrentCalcTerm.Term & If(moCurrentJob.Recipient.Table.OwnerType = enOwnerType.enOwnerProdukt, "_" & moCurrentJob.Recipient.Owner, "")
                    End If

                    Dim strResult As String = Nothing
                    ' Problematisch bei warding...
                    If moCurrentJob.ReportData.ReportType = mdReport.enReportType.enRT_A2A Then
                        ' A2A reports with an empty template close the progress dialog before
                        ' running.
                        If clA2AReport.HasEmptyTemplate(moCurrentJob.ReportData) Then
                            ap.Dispose()
                        End If
                    End If

                    'Run via mw api
                    Dim bRunAtWebserver As Boolean = False
                    Dim strTSQLQuery = moCurrentJob.ReportData.SQL
                    Dim strPSQLCmd = mdReport.GetPSQLStatements(strTSQLQuery)
                    If mdTools.IsNotEmpty(strPSQLCmd) Then
                        ' Only activate Web usage if min 1.0.5840
                        If mdEService.GetMwVersion >= New Version(1, 0, 5840) Then
                            bRunAtWebserver = True
                            ' In Testphase immer fragen (nur bei Berichten mit SQL Anweisung)
                            If strTSQLQuery.Contains("/*T-SQL*/") Then
                                bRunAtWebserver = Ask("Abfrage testen", "Wo soll der Bericht ausgeführt werden?", _Option("Web", 1000), _Option("Lokal", 2000)) = 1000

                            End If
                        Else
                            ShowInfoOnce(Nothing, _TF("Die Abfrage kann nur lokal ausgeführt werden, da die Service-Api-Version (mw) leider zu alt ist."))
                        End If
                    End If
                    ' The case, when set, overrides the job's recipient source before either run
                    ' path.
                    If Me.moCase IsNot Nothing Then
                        moCurrentJob.RecipientSource = Me.moCase.Identifier
                    End If

                    If bRunAtWebserver Then

                        ' An unset address usage is passed as 0.
                        Dim AddressUsage As Integer = moCurrentJob.AddressUsage.GetValueOrDefault(0)
                        Dim OutputFormatSetting = "PDF"
                        ' HTML and mail export formats request "E-Mail" output from the service;
                        ' every other format requests "PDF".
                        If moCurrentJob.ReportData.EServiceExportFormat.IsAnyOf(mdReport.enExportFormat.HTML, mdReport.enExportFormat.MAIL) Then
                            OutputFormatSetting = "E-Mail"
                        End If
                        ' The service result is expected to be a mail attachment; TryCast yields
                        ' Nothing for any other type.
                        Dim res =
                                TryCast(mdReport.ExecuteAtWebserver(
                                DataBlock,
                                moCurrentJob.ReportData.Identifier.Key,
                                strPSQLCmd,
                                moCurrentJob.ReportData.Parameter,
                                AddressUsage,
                                "document", OutputFormatSetting), System.Net.Mail.Attachment) 'als Document, damit es auch als PDF oder E-Mail erzeugt wird.
                        ' Reads the attachment content as a MemoryStream so the whole result
                        ' becomes one byte array.
                        Dim data = DirectCast(res.ContentStream, IO.MemoryStream).ToArray
                        ' Report generieren und Daten übertragen (siehe Original)

                        moCurrentJob.Report = moCurrentJob.ReportData.LoadReport(moCurrentJob)
                        ' The attachment's content type selects where the bytes go:
                        ' "application/pdf" into the PDF of a clPDFReport, "message/rfc822" into
                        ' the MHTML of a clHTMLReport. Both mark the job finished; any other type
                        ' only shows an error and leaves the status unchanged.
                        If res.ContentType.Name.EqualsCI("application/pdf") Then
                            DirectCast(moCurrentJob.Report, clPDFReport).PDF.BinaryData = data
                            moCurrentJob.Status = clPrintJob.enPrintJobStatus.enFinished
                        ElseIf res.ContentType.Name.EqualsCI("message/rfc822") Then
                            DirectCast(moCurrentJob.Report, clHTMLReport).MHTML.BinaryData = data
                            moCurrentJob.Status = clPrintJob.enPrintJobStatus.enFinished
                        Else
                            ShowError("Unexpected content type " & res.ContentType.ToString)
                        End If
                    Else
                        'Run local       
                        If mdTools.IsNotEmpty(moCurrentJob.ReportData.Parameter) Then
                            ' A filter parameter that parses to an empty WHERE part asks the user;
                            ' option 2000 stops the run, while 1000 runs without the filter.
                            If mdTools.IsEmpty(clDataEngine.ParseWhereClause(DataBlock, moCurrentJob.ReportData.Parameter, Nothing, Nothing)) Then
                                If mdTools.ShowInfo(Me, _T("Ungültiger Filter im Bericht"), _TF("Der Filter ""{0}"" konnte nicht geparst werden. Es kam ein leerer WHERE-Teil für die Abfrage zurück.", moCurrentJob.ReportData.Parameter), , , New String() {_Option("Berichtsausführung trotzdem fortsetzen", 1000), _Option("Abbrechen", 2000)}) = 2000 Then
                                    Exit Sub
                                End If
                            End If
                        End If
                        ' The report runs asynchronously while DoEvents keeps the window painting;
                        ' EndLoadAndRunReport returns error text, and an empty result means
                        ' success.
                        Dim AsyncResult As IAsyncResult = moCurrentJob.BeginLoadAndRunReport()
                        Do While Not AsyncResult.IsCompleted
                            Application.DoEvents()
                        Loop
                        strResult = moCurrentJob.EndLoadAndRunReport(AsyncResult)
                    End If

                    'Fehler beim Druck
                    If Not String.IsNullOrEmpty(strResult) Then
                        ' On error the progress dialog is closed, the viewer emptied and the
                        ' toolbar enabled before the hint; the parameter cache tells a user
                        ' cancellation apart from a failure.
                        ap.Dispose()
                        pnlViewer.Controls.Clear()
                        ToolStripContainer.Enabled = True
                        If mdReport.IsUserCanceled(moCurrentJob.ReportData.ParameterCache) Then
                            mdTools.ShowHint(Me, _T("Abbruch beim Berichtsdruck"), _T("Die Abfrage wurde durch den Benutzer abgebrochen."))
                        Else
                            mdTools.ShowHint(Me, _T("Fehler beim Berichtsdruck"), strResult)
                        End If
                        Exit Sub
                    End If

                    ' OriginalWithPreletter and CarbonCopy entries are not Original, so they count
                    ' as further recipients in res2.
                    Dim originalRecipient = moCurrentJob.ResultLetterRecipientsList.FirstOrDefault(Function(x) x.RecipientType = clPrintJob.enLetterRecipientType.Original)
                    Dim res2 As List(Of clPrintJob.clLetterRecipientInfo) = moCurrentJob.ResultLetterRecipientsList.Where(Function(x) x.RecipientType <> clPrintJob.enLetterRecipientType.Original).ToList
                    Dim distributionLockInfo As String = ""
                    ' With further recipients and a filter parameter, every recipient, the
                    ' original included, gets a block with its type, key, indented address and any
                    ' distribution lock; otherwise only a lock on the original recipient is
                    ' reported.
                    If res2.Count > 0 AndAlso mdTools.IsNotEmpty(moCurrentJob.ReportData.Parameter) Then
                        For Each item In moCurrentJob.ResultLetterRecipientsList
                            ' Suche Adressdatensatz heraus und baue eine Adressstring
                            Dim recipientAddress = mdToolsPrivate.Trim(clAddress.GetAddress(DataBlock, "AD_Anschrift", item.RecipientAddress.Key))
                            If mdTools.IsNotEmpty(distributionLockInfo) Then distributionLockInfo &= vbNewLine
                            If item.RecipientType = clPrintJob.enLetterRecipientType.Original Then
                                distributionLockInfo &= _TF("Original an {0}:" & vbNewLine & "==================" & vbNewLine & "{1}", item.RecipientAddress.Key, mdTools.Indent(recipientAddress, 3))
                            ElseIf item.RecipientType = clPrintJob.enLetterRecipientType.OriginalWithPreletter Then
                                distributionLockInfo &= _TF("Original mit Vorbrief an {0}:" & vbNewLine & "==================" & vbNewLine & "{1}", item.RecipientAddress.Key, mdTools.Indent(recipientAddress, 3))
                            ElseIf item.RecipientType = clPrintJob.enLetterRecipientType.CarbonCopy Then
                                distributionLockInfo &= _TF("Kopie an {0}:" & vbNewLine & "==================" & vbNewLine & "{1}", item.RecipientAddress.Key, mdTools.Indent(recipientAddress, 3))
                            End If
                            ' The lock notice is appended after the address block of the locked
                            ' recipient.
                            If item.DistributionLocked Then distributionLockInfo &= _T("  -> Empfänger besitzt eine Versandsperre!") & vbNewLine
                        Next

                    Else
                        If originalRecipient IsNot Nothing AndAlso originalRecipient.DistributionLocked Then
                            distributionLockInfo &= _T("Versandsperre beim Empfänger des Originalschreibens aktiv!") & vbNewLine
                        End If
                    End If


                    ' The recipient summary is shown for 10000 ms (10 seconds) near the report
                    ' button, at a point derived from (50, 100) by mdTools.TranslatePoint between
                    ' the toolbar and pnlViewer.
                    If mdTools.IsNotEmpty(distributionLockInfo) Then
                        Dim loc = mdTools.TranslatePoint(New Point(50, 100), btnReportShow.GetCurrentParent, pnlViewer)
                        ctlInfoToolTip.Show(distributionLockInfo, btnReportShow.GetCurrentParent, loc, 10000)
                    End If


                    SetTitle(_TF("Berichtserstellung: {0}", moCurrentJob.ReportData.Name))
                    ' When archiving was requested but the finished job cannot archive, the button
                    ' is unchecked under the lock so the registry default stays unchanged, then
                    ' disabled, and the title says no archiving takes place. Otherwise the title
                    ' shows the archive target's key and table name.
                    If btnArchiveReport.Checked Then
                        If Not moCurrentJob.ArchiveReport OrElse moCurrentJob.Archive Is Nothing Then
                            btnArchiveReport.ToolTipText = _T("Dieser Bericht kann nicht archiviert werden!")
                            mbLockArchiveReportButtonHandler = True
                            btnArchiveReport.Checked = False
                            mbLockArchiveReportButtonHandler = False
                            btnArchiveReport.Enabled = False
                            SetTitle(_TF("Berichtserstellung: {0} ( keine Archivierung )", moCurrentJob.ReportData.Name))
                        Else
                            SetTitle(_TF("Berichtserstellung: {0} ({1} {2})", moCurrentJob.ReportData.Name, moCurrentJob.Archive.Target.Key, moCurrentJob.Archive.Target.Table.FriendlyName))
                        End If
                    End If

                    ' Only reached after a run without error text.
                    SetReportResultToView(moCurrentJob)
                End Using

            Catch ex As Exception
                ShowError(ex)
            Finally
                ' Restores the viewer, toolbar and close command after success, error or early
                ' exit.
                pnlViewer.Visible = True
                ToolStripContainer.Enabled = True
                CloseButtonEnabled = True
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Places the viewer for the report type and passes it the finished report in the form that
    ''' viewer accepts; a missing report only shows an error.
    ''' </summary>
    Private Sub SetReportResultToView(ByVal oResultPrintJob As clPrintJob)
        InitMode(oResultPrintJob.ReportData.ReportType)
        If oResultPrintJob.Report Is Nothing Then
            ShowError(_T("Es konnte kein Ergebnisdokument erzeugt werden"))
        Else
            Select Case oResultPrintJob.ReportData.ReportType
                Case mdReport.enReportType.enRT_ActiveReports, mdReport.enReportType.enRT_ActivePageReports
                    ' Active reports are exported to PDF in memory and shown in the shared PDF
                    ' viewer.
                    Dim moResultStream As New IO.MemoryStream(512 * 1024)
                    DirectCast(oResultPrintJob.Report, clActiveReport).ExportToPdf(moResultStream)
                    ctlPdfViewer.Data = moResultStream.ToArray()
                Case mdReport.enReportType.enRT_Word
                    ' The 2007 preview receives the result directly; the older Word control gets
                    ' the document bytes in its file handler, which is also handed to the report,
                    ' and is then refreshed.
                    If ucWinWord2007.CanUseWW2007 Then
                        ctlWinWord2007Preview.PreviewDocument = DirectCast(oResultPrintJob.Report, clWinWord2007Report).GetResult()
                    Else
                        ctlWinWord.FileHandler.DocumentInternal = DirectCast(oResultPrintJob.Report, clWordReport).GetRunReportResult()
                        DirectCast(oResultPrintJob.Report, clWordReport).SetFileHandler(ctlWinWord.FileHandler)
                        ctlWinWord.Refresh()
                    End If

                Case mdReport.enReportType.enRT_Query
                    ' Columns are cleared before binding so those of a previous query result do
                    ' not remain.
                    ctlQuery.Columns.Clear()
                    ctlQuery.DataSource = DirectCast(oResultPrintJob.Report, clDataReport).Data
                Case mdReport.enReportType.enRT_PDFMerge
                    Dim binaryData() As Byte = DirectCast(oResultPrintJob.Report, clPDFReport).PDF.BinaryData
                    Dim locations = DirectCast(oResultPrintJob.Report, clPDFReport).QRBarcodeLocations
                    ' A QR code is stamped into the preview when archiving, barcode printing and a
                    ' DMS barcode key are all set and the first barcode location is valid; if
                    ' stamping fails, the error is shown and the unstamped PDF is displayed.
                    If moCurrentJob.ArchiveReport AndAlso moCurrentJob.PrintBarcode AndAlso Not String.IsNullOrEmpty(moCurrentJob.DMSBarCodeKey) AndAlso locations IsNot Nothing AndAlso locations.Length > 0 AndAlso locations(0).valid Then
                        Try
                            Dim Stream As New IO.MemoryStream()
                            Dim bitmap = clActiveReport.GetQRCode(moCurrentJob.DMSBarCodeKey)
                            PdfFormFiller.AddQRBarcode(DirectCast(oResultPrintJob.Report, clPDFReport).PDF.Stream, Stream, bitmap, locations)
                            binaryData = Stream.ToArray()
                        Catch ex As Exception
                            ShowError(ex, _T("Fehler beim erzeugen des PDFs mit QR-Barcode-Vorschau"))
                        End Try
                    End If
                    ctlPdfViewer.Data = binaryData

                Case mdReport.enReportType.enRT_HTMLMerge
                    ctlMhtml.MHTMLDocument = DirectCast(oResultPrintJob.Report, clHTMLReport).MHTMLDocument
                Case mdReport.enReportType.enRT_MetaReport
                    ctlPdfViewer.Data = DirectCast(oResultPrintJob.Report, clMetaReport).ResultPrintPDF

                Case mdReport.enReportType.enRT_SimpleRtfOrDocx
                    ctlSimpleRtfOrDocDummyViewer.Data = DirectCast(oResultPrintJob.Report, clSimpleRtfOrDocXReport).Result
                Case mdReport.enReportType.enRT_A2A
                    Dim a2aReport = DirectCast(oResultPrintJob.Report, clA2AReport)
                    ' A2A results are routed by MIME type: "rtf" to the A2A viewer, "pdf" to the
                    ' PDF viewer after switching to it; other types show an error.
                    If a2aReport.Result.MimeType = "rtf" Then
                        Me.InitMode(mdReport.enReportType.enRT_A2A)
                        ctlA2AViewer.Data = a2aReport.Result.BinaryData
                    ElseIf a2aReport.Result.MimeType = "pdf" Then
                        Me.InitMode(mdReport.enReportType.enRT_PDFMerge)
                        ctlPdfViewer.Data = a2aReport.Result.BinaryData
                    Else
                        ShowError(_TF("unsupported result type {0}", a2aReport.Result.MimeType))
                    End If

                Case mdReport.enReportType.enRT_SelectReport
                    ' Variant reports cannot be shown; the exception reaches RunReport's error
                    ' handler.
                    Throw New NotImplementedException(_T("Diese Funktion ist bei einem Variantenbericht nicht implementiert"))

                Case Else
                    'Nichts anzeigbar
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Prints the current job, running the report first if no job exists, and re-reads the printer
    ''' and archive choices from the toolbar.
    ''' </summary>
    Private Sub btnPrintReport_Click(sender As Object, e As EventArgs) Handles btnPrintReport.Click
        Try
            ToolStripContainer.Enabled = False
            Using mdHourglass.SetHourglass
                ' With no job yet, the selected report is run first.
                If moCurrentJob Is Nothing Then
                    btnRun_Click(sender, e)
                End If

                If moCurrentJob Is Nothing Then
                    Exit Sub
                End If

                'if the report doesn't completed successfully than print nothing
                If moCurrentJob.Status <> clPrintJob.enPrintJobStatus.enFinished AndAlso moCurrentJob.Status < clPrintJob.enPrintJobStatus.enWaitForGeneration Then
                    Exit Sub
                End If

                ' When enabled in the settings and the main window's record changed since the run,
                ' the user picks: 1000 reruns the report and stops without printing, 2000
                ' reselects the earlier record and continues, anything else cancels.
                If moMainWindowSelectedItemAtRunReport IsNot Nothing AndAlso mdGlobals.Settings.DBProps.ShowPrintPreviewWarningWhenActiveRecordChanged.Value AndAlso mdGlobals.MainForm.GetCurrentRecord <> moMainWindowSelectedItemAtRunReport Then
                    Dim a = ShowInfo(_T("Druckvorschau"), _T("Achtung!" & vbCrLf & "Der ausgewählte Datensatz hat sich seit dem letzten Berichtslauf geändert, der Druck findet deshalb u.U. nicht für den erwarteten Empfänger statt!"), , , New String() {_T("Bericht neu erzeugen und anschließend drucken"), _T("Vorherigen Datensatz setzen und Druck fortsetzen"), _T("Druck abbrechen")})
                    If a = 1000 Then
                        btnRun_Click(sender, e)
                        Exit Sub
                    ElseIf a = 2000 Then
                        'Setze selektierten Datensatz
                        If TypeOf mdGlobals.MainForm Is frmMain Then
                            DirectCast(mdGlobals.MainForm, frmMain).DataExplorer.SelectItem(moMainWindowSelectedItemAtRunReport)
                        End If

                        ' Lets the main window process the reselection before it is checked again;
                        ' if it did not take, printing is cancelled.
                        Application.DoEvents()
                        If mdGlobals.MainForm.GetCurrentRecord <> moMainWindowSelectedItemAtRunReport Then
                            Exit Sub
                        End If


                    Else
                        Exit Sub
                    End If


                End If

                ' Picks up toolbar changes the user made after the run.
                moCurrentJob.Output = mdTypes.MakeText(cboPrinters.SelectedItem)
                moCurrentJob.ArchiveReport = btnArchiveReport.Checked

                ' A job whose archive entry already exists is not archived again.
                If btnArchiveReport.Checked AndAlso moCurrentJob.Archive IsNot Nothing AndAlso moCurrentJob.Archive.Archived Then
                    moCurrentJob.ArchiveReport = False
                End If

                ' The run left the receipt number unincremented, so it is generated here; with
                ' central events the fixed table ID "7Q" is used, otherwise the receipt's own
                ' table ID, and the number is copied into the receipt.
                If moCurrentJob IsNot Nothing AndAlso moCurrentJob.WithBelegNo AndAlso Not moCurrentJob.IncrementDocumentNumber Then
                    If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                        moCurrentJob.Documentnumber = clReceipt.GenerateDocumentNumber(DataBlock, moCurrentJob.WithBelegNo, moCurrentJob.ReportData.BelegTyp, "", "7Q", moCurrentJob.InternalKey, moCurrentJob.DocumentDate.Value, True)
                    Else
                        moCurrentJob.Documentnumber = clReceipt.GenerateDocumentNumber(DataBlock, moCurrentJob.WithBelegNo, moCurrentJob.ReportData.BelegTyp, "", moCurrentJob.Receipt.TableID, moCurrentJob.InternalKey, moCurrentJob.DocumentDate.Value, True)
                        moCurrentJob.Receipt.DocumentNumber = moCurrentJob.Documentnumber
                    End If
                End If

                ' An archive entry without an ID is set up now; the suffix is saved and restored
                ' around the call, so the value built in RunReport is kept.
                If moCurrentJob.ArchiveReport AndAlso moCurrentJob.Archive IsNot Nothing AndAlso String.IsNullOrEmpty(moCurrentJob.Archive.ID) Then
                    Dim farkwSuffix = moCurrentJob.Suffix
                    moCurrentJob.SetupArchiveAndDocumentNumber()
                    moCurrentJob.Suffix = farkwSuffix
                End If

                'Hack um eine Datei auszugeben
                Select Case moCurrentJob.Output
                    ' File export outputs show the produced file; every other output prints
                    ' without showing it.
                    Case "Datei: PDF Export", _
                         "Datei: Word Export", _
                         "Datei: Excel Export", _
                         "Datei: TIFF Export", _
                         "Datei: HTML Export"

                        moCurrentJob.ShowFile = True
                    Case Else
                        ' Mit Responses mehr Nachfragen
                        moCurrentJob.ShowFile = False
                End Select

                ' Performs the actual printing with the settings collected above.
                moCurrentJob.PrintReport(False)

                'Aktuelle Werte sichern
                If Not IsReEditDocumentMode Then
                    ' The printer is remembered for the next session, except in re-edit mode.
                    mdRegistry.SetSetting("MainDlgPrinter", mdTypes.MakeText(cboPrinters.ComboBox.SelectedItem))
                End If
            End Using
        Catch ex As Exception
            mdTools.ShowError(ex)
        Finally
            ' The toolbar is enabled again even if printing throws.
            ToolStripContainer.Enabled = True
        End Try
        ' Outside the Try block, so a re-edit form closes after a print attempt, even a failed
        ' one.
        If Me.IsReEditDocumentMode Then Me.Close()
    End Sub

    ''' <summary>
    ''' An empty group text applies the default report list filter; any other text builds a group
    ''' filter containing that text. The list is then refilled and its selection cleared.
    ''' </summary>
    Private Sub cbReportGroups_SelectedIndexAndTextChange(sender As Object, e As System.EventArgs) Handles cbReportGroups.SelectedIndexChanged, cbReportGroups.TextChanged

        Dim oTagHandler = SearchBoxContainer.SearchBox.Extension.TagHandler
        Dim sSelectedText = cbReportGroups.Text
        If String.IsNullOrEmpty(sSelectedText) Then
            oTagHandler("listfilter") = "97800,0"
        Else
            oTagHandler("listfilter") = "90697," & sSelectedText & "+90801,!11"
        End If

        DataBlock.FillControlList(Me.SearchBoxContainer.SearchBox, oTagHandler, Nothing)
        SearchBoxContainer.SearchBox.Clear()
    End Sub

    ''' <summary>
    ''' Fills the group combo from RG.Table with the rights manager's filter added, after clearing
    ''' it.
    ''' </summary>
    Private Sub FillGroupList()
        Dim oTable = RG.Table
        Dim oFields As New clSQLQueryNew.clFieldList
        oFields.Add(oTable.KeyField)
        oFields.Add(oTable.KeyField)
        Dim oSorts As New clSQLQueryNew.clSortList
        oSorts.Add(New clSQLQueryNew.clSortList.clSortListEntry(oTable.KeyField, True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
        Dim oFilters As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oFilters.AddSimplePart("97800", False)
        mdGlobals.RightsManager.AddFilterConditionToFilter(Me.DataBlock, "97", oFilters)

        cbReportGroups.ComboBox.Items.Clear()
        cbReportGroups.ComboBox.ValueMember = "Key"
        cbReportGroups.ComboBox.DisplayMember = "Col1Text"
        ' A DummyTable row is added first, ahead of the group rows.
        cbReportGroups.Items.Add(New clRowData(DummyTable))

        ' Each returned row is added as a combo item; ValueMember and DisplayMember set above
        ' choose its key and shown text.
        For Each row As clRowData In DataBlock.GetDataEngine.GetListNew(oTable, Nothing, oFields, Nothing, oFilters, oSorts, -1, 0, False).Rows
            cbReportGroups.ComboBox.Items.Add(row)
        Next


    End Sub

    ''' <summary>
    ''' An empty selection leaves the tooltip and filter panel unchanged; a report selection loads
    ''' its data for the description and rebuilds the filter panel.
    ''' </summary>
    Private Sub SearchBoxContainer_Click(sender As Object, e As EventArgs) Handles SearchBoxContainer.Change
        If Not String.IsNullOrEmpty(SearchBoxContainer.SearchBox.SelectedKey) Then

            SearchBoxContainer.ToolTipText = New clReportData(DataBlock, SearchBoxContainer.SearchBox.SelectedKey).Description
            UpdateFilterFieldIDSelectorPanel()
        End If
    End Sub

    ''' <summary>
    ''' Puts the keyboard focus on the group combo when the form first appears.
    ''' </summary>
    Private Sub frmPrintPreview_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        cbReportGroups.Focus()
    End Sub

    ''' <summary>
    ''' Loads the selected report's data on every call and returns its filter parameter, or an empty
    ''' string when no report is selected or it has no parameter.
    ''' </summary>
    Public Function GetCurrentReportFilterFieldIDs() As String
        Dim strCurrentFilterFieldIDList As String = ""
        If Not String.IsNullOrEmpty(SearchBoxContainer.SearchBox.SelectedKey) Then
            Dim oReportData As New clReportData(DataBlock, SearchBoxContainer.SearchBox.SelectedKey)
            If oReportData IsNot Nothing AndAlso oReportData.Parameter IsNot Nothing Then
                strCurrentFilterFieldIDList = oReportData.Parameter
            End If
        End If
        Return strCurrentFilterFieldIDList
    End Function

    ''' <summary>
    ''' Splits on '&amp;', '|' and '+', keeps tokens exactly five characters long and returns their
    ''' first two characters once each, in order of first appearance. Example:
    ''' "AB123&amp;CD456|AB789+X" gives AB and CD.
    ''' </summary>
    Public Function GetFilterTables(strFilterFieldIDs As String) As List(Of String)
        Dim strFilterIDArray() As String = strFilterFieldIDs.Split("&|+".ToCharArray)
        Dim oResult As New List(Of String)
        For Each strFilterID As String In strFilterIDArray
            If strFilterID.Length = 5 AndAlso Not oResult.Contains(strFilterID.Left(2)) Then
                oResult.Add(strFilterID.Left(2))
            End If
        Next
        Return oResult
    End Function

    ''' <summary>
    ''' Combines the two functions above for the report chosen in the search box.
    ''' </summary>
    Public Function GetCurrentReportFilterTables() As List(Of String)
        Dim strCurrentFilterFieldIDList As String = GetCurrentReportFilterFieldIDs()
        Return GetFilterTables(strCurrentFilterFieldIDList)
    End Function

    ''' <summary>
    ''' Builds one filter row per report filter table, up to nine rows 22 pixels apart, sets each
    ''' row's list and default, hides or shows the product selector, removes rows no longer needed
    ''' and resizes the panel. Nothing changes in re-edit mode or when the filter string equals
    ''' lastFilterFieldIDList.
    ''' </summary>
    Private Sub UpdateFilterFieldIDSelectorPanel()
        If Not IsReEditDocumentMode Then

            Dim strCurrentFilterFieldIDList As String = GetCurrentReportFilterFieldIDs()

            If lastFilterFieldIDList <> strCurrentFilterFieldIDList Then
                LabelProduktauswahl.Visible = False
                cbProdukt.Visible = False

                Dim cntMatchingTables As Integer = 0

                Dim controlNum As Integer = 1
                For Each strTableID In GetFilterTables(strCurrentFilterFieldIDList)
                    ' Rows beyond the first are cloned only when missing, so rows from an earlier
                    ' report are reused.
                    If controlNum > 1 Then
                        If Not pnlFilterFieldIDs.Controls.ContainsKey(gmstrLblName & controlNum) Then
                            ' Row n is placed 22 * (n - 1) pixels below row 1; row 3 is 44 pixels
                            ' lower.
                            CloneControl(gmstrLblName, controlNum.ToString(), 22 * (controlNum - 1))
                            Dim tmpSearchBox = DirectCast(CloneControl(gmstrSearchboxName, controlNum.ToString(), 22 * (controlNum - 1)), ucSearchBox)
                            AddHandler tmpSearchBox.Change, AddressOf ucSearchBoxFilterFieldId_Change
                            Dim tmpChkBox = DirectCast(CloneControl(gmstrchkName, controlNum.ToString(), 22 * (controlNum - 1)), ucCustomFormCheckBox)
                            ' Clones start checked and get the handlers that the designer's
                            ' Handles clauses give to row 1.
                            tmpChkBox.Checked = True
                            AddHandler tmpChkBox.CheckedChanged, AddressOf chkFilterFieldId_CheckedChanged
                        End If
                    End If

                    'Setting Label text.
                    pnlFilterFieldIDs.Controls(gmstrLblName & controlNum).Text = strTableID

                    ' System-owned tables filter by their default owner, the others by the key of
                    ' the product selected in cbProdukt, which is Nothing when none is selected.
                    Dim strOwner = If(mdGlobals.TableMap(strTableID).OwnerType = enOwnerType.enOwnerSystem, mdGlobals.TableMap(strTableID).DefaultOwner, DirectCast(cbProdukt.SelectedItem, clRowData)?.Key)

                    RequerySearchBoxList(controlNum, strTableID, strOwner)

                    'Checkbox aus klicken, wenn es den ausgewählten Datensatz nicht gibt.
                    Dim chkTableActive = DirectCast(pnlFilterFieldIDs.Controls(gmstrchkName & controlNum), ucCustomFormCheckBox)
                    ' A table with no unique ID in DataBlock raises the warning or opens the
                    ' filter panel, unchecks the row so the user can pick a record, and counts as
                    ' non-matching.
                    If Not DataBlock.TableMap.ContainsKey(strTableID) OrElse String.IsNullOrEmpty(DataBlock.GetUniqueID(strTableID)) Then

                        If mdGlobals.Settings.DBProps.ShowPrintPreviewWarningWhenActiveRecordChanged.Value Then
                            ShowNonMatchingSelectedRecordWarning(True)
                        Else
                            btnShowFilterFieldIDs.Checked = True
                        End If


                        chkTableActive.Checked = False
                        cntMatchingTables += 1
                    ElseIf mdGlobals.MainForm IsNot Nothing Then
                        ' With a main form, the table counts as non-matching when none of its
                        ' selected rows belongs to it; without one, the active tab's selected item
                        ' of frmMain is compared.
                        If mdGlobals.MainForm.GetSelectedRIDs.FindIndex(Function(rid As clRowIdentifier) rid.TableID = strTableID) = -1 Then
                            cntMatchingTables += 1
                        End If
                    Else
                        If frmMain.GetInstance?.DataExplorer?.ActiveTab?.SelectedItem?.TableID <> strTableID Then
                            cntMatchingTables += 1
                        End If
                    End If
                    ' Called directly so the search box's enabled state and defaults follow the
                    ' checkbox even when Checked did not change.
                    chkFilterFieldId_CheckedChanged(chkTableActive, EventArgs.Empty)
                    controlNum += 1

                    'At least one selected ProduktID makes Produktselection visible.
                    If mdGlobals.TableMap.ContainsKey(strTableID) Then
                        If mdGlobals.TableMap(strTableID).OwnerType = enOwnerType.enOwnerProdukt Then
                            LabelProduktauswahl.Visible = True
                            cbProdukt.Visible = True
                        End If
                    End If

                    'Abort at -more than 9- ?!
                    If controlNum = 10 Then Exit For
                Next

                'Delete superfluous Controls
                Dim lstControlToRemove As New List(Of Control)
                ' A control is removed when the last character of its name is not below controlNum
                ' as text. Example: two tables leave controlNum at 3, so controls named with
                ' suffixes 3 to 9 are removed.
                If controlNum > 1 Then
                    For Each ctl As Control In GetFilterFieldIDControls()
                        If ctl.Name(ctl.Name.Length - 1) >= controlNum.ToString Then lstControlToRemove.Add(ctl)
                    Next
                End If

                For Each ctl In lstControlToRemove
                    pnlFilterFieldIDs.Controls.Remove(ctl)
                    ctl.Dispose()
                Next

                'Ausblenden wenn keine Filter gesetzt werden müssen.
                If controlNum = 1 Then
                    ' Without filter tables the panel collapses and hides.
                    SetFilterFieldIdSplitPosition(0)
                    pnlFilterFieldIDs.Visible = False
                Else
                    ' Height is 22 pixels per row plus 8; three rows give 74 pixels, which also
                    ' moves pnlViewer down.
                    pnlFilterFieldIDs.Visible = True
                    'noch anzupassen
                    pnlFilterFieldIDs.Height = ((controlNum - 1) * 22) + 8
                    SetFilterFieldIdSplitPosition(pnlFilterFieldIDs.Height)
                End If

                ' The warning shows when every table counted as non-matching; with no filter
                ' tables both sides are 0, so it is requested then too.
                If cntMatchingTables = controlNum - 1 Then
                    ShowNonMatchingSelectedRecordWarning(True)
                Else
                    ShowNonMatchingSelectedRecordWarning(False)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a separate form on a new block that serves as both reference and own block and is not
    ''' registered as the singleton; the block is added to the form's components for disposal,
    ''' because the constructor does that only for distinct blocks.
    ''' </summary>
    Friend Shared Sub ShowInitWithExistingDocument(strFilename As String)
        Dim aDB = clDataEngine.GetNewDataBlock("frmPrintPreview.ShowInitWithExisingDocument")
        Dim actr = New frmPrintPreview(aDB, aDB)
        actr.components.Add(New clDisposableComponent(aDB))
        actr.InitWithExistingDocument(strFilename)
    End Sub

    ''' <summary>
    ''' Flips the toggle, shows or hides the panel, and moves the viewer edge accordingly.
    ''' </summary>
    Private Sub tsbShowFilterFieldIDs_Click(sender As System.Object, e As System.EventArgs) Handles btnShowFilterFieldIDs.Click
        btnShowFilterFieldIDs.Checked = Not btnShowFilterFieldIDs.Checked
        pnlFilterFieldIDs.Visible = btnShowFilterFieldIDs.Checked
        If Not btnShowFilterFieldIDs.Checked Then
            SetFilterFieldIdSplitPosition(0)
        Else
            SetFilterFieldIdSplitPosition(pnlFilterFieldIDs.Height)
        End If


        ' The panel is rebuilt when it is shown.
        If pnlFilterFieldIDs.Visible Then UpdateFilterFieldIDSelectorPanel()
    End Sub

    ''' <summary>
    ''' Creates a control of the row 1 template's type through its parameterless constructor and
    ''' copies only position, size and a new name; callers attach handlers, and RequerySearchBoxList
    ''' sets the search box tag.
    ''' </summary>
    Private Function CloneControl(ctlBaseName As String, newCtlSuffix As String, yOffset As Integer) As Control
        Dim OriginalControl As Control = pnlFilterFieldIDs.Controls(ctlBaseName & "1")
        Dim oCloneControl As Control = DirectCast(Activator.CreateInstance(OriginalControl.GetType), Control)
        oCloneControl.Left = OriginalControl.Left
        oCloneControl.Top = OriginalControl.Top + yOffset
        oCloneControl.Name = ctlBaseName & newCtlSuffix
        oCloneControl.Width = OriginalControl.Width
        oCloneControl.Height = OriginalControl.Height
        pnlFilterFieldIDs.Controls.Add(oCloneControl)

        Return oCloneControl
    End Function

    ''' <summary>
    ''' Reacts only after construction; a checked box disables its row's search box, then defaults
    ''' are reloaded from DataBlock's unique IDs.
    ''' </summary>
    Private Sub chkFilterFieldId_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterFieldId1.CheckedChanged
        If Me.Initialized Then
            Dim chkFilterField As ucCustomFormCheckBox = DirectCast(sender, ucCustomFormCheckBox)
            ' The row suffix is taken from the checkbox name; "chkFilterFieldId3" leads to
            ' "ucSearchBoxFilterFieldId3".
            DirectCast(pnlFilterFieldIDs.Controls.Item(gmstrSearchboxName & chkFilterField.Name.Substring(gmstrchkName.Length)), ucSearchBox).Enabled = Not chkFilterField.Checked
            UpdateDefaultFilterFieldIDs()

        End If
    End Sub

    ''' <summary>
    ''' Reads the table ID from the first two characters of the tag's "list" value and loads the
    ''' chosen record through DataBlock.GetRow.
    ''' </summary>
    Private Sub ucSearchBoxFilterFieldId_Change(eventSender As Object, eventArgs As EventArgs) Handles ucSearchBoxFilterFieldId1.Change
        If Me.Initialized Then
            Dim ucSB As ucSearchBox = DirectCast(eventSender, ucSearchBox)
            ' Setze die Suchbox-Optionen auf den gewünschten Wert
            Dim oTagHandler As New clTagHandler(ucSB.Tag)
            Dim strTableID = oTagHandler("list")
            If Not String.IsNullOrEmpty(strTableID) AndAlso strTableID.Length >= 2 Then
                strTableID = strTableID.Left(2)

                'Fixen Produkt wählen, andersweitig benutzer aus Liste
                Dim strProdukt = mdGlobals.Settings.DBProps.UID.StringValue
                ' The owner defaults to the UID database setting; product-owned tables use the
                ' product text from cbProdukt instead.
                If mdGlobals.TableMap(strTableID).OwnerType = enOwnerType.enOwnerProdukt Then
                    strProdukt = cbProdukt.Text
                End If

                'Trigger SearchBox reload
                If ucSB.Visible AndAlso ucSB.Enabled Then
                    ' The record is loaded only when the box is visible and enabled, that is when
                    ' its checkbox is unchecked.
                    DataBlock.GetRow(New clRowIdentifier(ucSB.SelectedKey, strProdukt, strTableID))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An unchecked filter toggle forces position 0; the viewer starts below the panel and takes
    ''' the remaining height of its parent.
    ''' </summary>
    Private Sub SetFilterFieldIdSplitPosition(pos As Integer)
        If Not btnShowFilterFieldIDs.Checked Then pos = 0
        pnlFilterFieldIDs.Height = pos
        pnlViewer.Top = pos
        pnlViewer.Height = pnlViewer.Parent.Height - pos
    End Sub

    ''' <summary>
    ''' Loads the default filter records into the filter search boxes.
    ''' </summary>
    Public Sub UpdateDefaultFilterFieldIDs()
        TransferFilterFieldIDs(True)
    End Sub

    ''' <summary>
    ''' With load False nothing happens; with True every filter search box gets DataBlock's record
    ''' for its table.
    ''' </summary>
    Public Sub TransferFilterFieldIDs(load As Boolean)
        For Each ctrl In GetFilterFieldIDControls()
            If TypeOf ctrl Is ucSearchBox Then
                Dim SearchBox As ucSearchBox = DirectCast(ctrl, ucSearchBox)
                Dim oTagHandler As New clTagHandler(SearchBox.Tag)
                Dim strTableID = oTagHandler("list")
                If Not String.IsNullOrEmpty(strTableID) AndAlso strTableID.Length >= 2 Then
                    strTableID = strTableID.Left(2)
                    If load Then
                        ' Set around the key changes so cbProdukt_SelectedIndexChanged ignores
                        ' them.
                        lockProduktSelectedIndexChanged = True
                        If mdGlobals.TableMap.ContainsKey(strTableID) Then
                            ' Product-owned tables take the key of DataBlock's row identifier for
                            ' that table; the others take the unique ID, assigned only when it
                            ' differs, so an unchanged key causes no change event.
                            If mdGlobals.TableMap(strTableID).OwnerType = enOwnerType.enOwnerProdukt Then
                                'Passende Produktid suchen    
                                SearchBox.SelectedKey = DataBlock.GetRowIdentifier(mdGlobals.TableMap(strTableID)).Key
                            Else
                                If SearchBox.SelectedKey <> DataBlock.GetUniqueID(strTableID) Then
                                    SearchBox.SelectedKey = DataBlock.GetUniqueID(strTableID)
                                End If
                            End If
                        End If
                        lockProduktSelectedIndexChanged = False
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves each filter row to the newly chosen product: the row identifier gets the new owner,
    ''' the row is loaded, the list is requeried with that owner and its key is selected.
    ''' </summary>
    Private Sub cbProdukt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbProdukt.SelectedIndexChanged
        If Not lockProduktSelectedIndexChanged Then
            For Each ctrl In GetFilterFieldIDControls()
                If TypeOf ctrl Is ucSearchBox Then
                    Dim SearchBox As ucSearchBox = DirectCast(ctrl, ucSearchBox)
                    Dim oTagHandler As New clTagHandler(SearchBox.Tag)
                    Dim strTableID = oTagHandler("list")
                    If Not String.IsNullOrEmpty(strTableID) AndAlso strTableID.Length >= 2 Then
                        strTableID = strTableID.Left(2)

                        Dim rid = DataBlock.GetRowIdentifier(mdGlobals.TableMap(strTableID))

                        If rid.Owner <> cbProdukt.Text Then
                            rid.Owner = cbProdukt.Text
                            DataBlock.GetRow(rid)

                            ' The row number is the last character of the search box name, a
                            ' single digit, matching the limit of nine rows.
                            Dim Num As Integer = Integer.Parse(SearchBox.Name.Substring(SearchBox.Name.Length - 1))

                            RequerySearchBoxList(Num, strTableID, rid.Owner)
                            DirectCast(pnlFilterFieldIDs.Controls.Item(gmstrSearchboxName & Num), ucSearchBox).SelectedKey = rid.Key
                        End If

                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Sets the search box tag to the list, listall and listfilter entries for the table and owner.
    ''' Example: table "AB" and owner "P1" give "list,AB|listall,1|listfilter,AB999,P1". The list is
    ''' then filled around DataBlock's current row for that table.
    ''' </summary>
    Private Sub RequerySearchBoxList(num As Integer, filterTableId As String, owner As String)
        Dim ctrl As Control = pnlFilterFieldIDs.Controls.Item(gmstrSearchboxName & num)
        ctrl.Tag = "list," & filterTableId & "|listall,1|listfilter," & filterTableId & "999," & owner
        Try
            Dim rid As clRowIdentifier = Nothing

            If DataBlock.TableMap.ContainsKey(filterTableId) Then
                rid = DataBlock.GetRowIdentifier(DataBlock.TableMap(filterTableId))
            End If

            ' A row identifier without an owner gets the first value returned by
            ' clDataEngine.GetDom before the list is filled.
            If rid IsNot Nothing AndAlso rid.Owner Is Nothing Then
                rid.Owner = clDataEngine.GetDom(DataBlock, "21999", enDOMFunction.DOMFirst, "", "Dummy")
            End If

            DataBlock.FillControlList(ctrl, New clTagHandler(ctrl.Tag.ToString), rid)
        Catch ex As Exception
            ' Errors while filling are logged and not shown, leaving the previous list in place.
            mdLogger.LogException("frmPrintPreview.RequerySearchBoxList", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the labels, checkboxes and search boxes of the panel, everything except the product
    ''' label and product combo.
    ''' </summary>
    Private Function GetFilterFieldIDControls() As List(Of Control)
        Dim oResult As New List(Of Control)
        For Each ctl As Control In pnlFilterFieldIDs.Controls
            If ctl IsNot Me.LabelProduktauswahl AndAlso ctl IsNot Me.cbProdukt Then
                oResult.Add(ctl)
            End If
        Next
        Return oResult
    End Function

    ''' <summary>
    ''' Nothing re-applies the stored state, True or False replaces it. Showing with a report filter
    ''' also writes a trace entry with the parameter and the recipient ID.
    ''' </summary>
    Private Sub ShowNonMatchingSelectedRecordWarning(Optional bShow As Boolean? = Nothing)
        If bShow.GetValueOrDefault(False) AndAlso Not String.IsNullOrEmpty(moCurrentJob?.ReportData?.Parameter) Then
            mdTracer.TraceWarn("Der ausgewählte Datensatz passt nicht zum Abfragetyp dieses Berichts: " & moCurrentJob.ReportData.Parameter & " != " & moCurrentJob.Recipient.FullID)
        End If

        If bShow IsNot Nothing Then mbShowNonMatchingSelectedRecordWarning = bShow
        ' The tooltip shows for 5000 ms, 20 pixels below the report button, unless the debug flag
        ' disables it; otherwise any shown warning is hidden.
        If mbShowNonMatchingSelectedRecordWarning AndAlso Not mdTypes.MakeBool(mdTools.GetDebugFlag("DISABLE_NON_MATCHING_REPORT_FILTER_IDS_WARNING")) Then
            'Show Tooltip
            Dim loc = btnReportShow.Bounds.Location
            loc.Offset(0, 20)
            ctlWarningToolTip.Show(_T("Der ausgewählte Datensatz passt nicht zum Abfragetyp dieses Berichts"), btnReportShow.GetCurrentParent, loc, 5000)
        Else
            'Hide Tooltip
            ctlWarningToolTip.Hide(btnReportShow.GetCurrentParent)

        End If
    End Sub

    ''' <summary>
    ''' Opens a saved letter for editing and printing. The file holds a fixed four-byte signature, a
    ''' version byte that must be 1, a four-byte length and that many bytes of UTF-8 XML, then a
    ''' four-byte length and the document bytes.
    ''' </summary>
    Friend Sub InitWithExistingDocument(ByVal strEditableDocumentPath As String)
        Try
            If Not IO.File.Exists(strEditableDocumentPath) Then
                Throw New MimevelException(_TF("Die Datei {0} wurde nicht gefunden", strEditableDocumentPath))
            End If
            ShowWithPos()

            SetTitle(_T("Nachbearbeitung eines bestehenden Schreibens"))
            ' Im Moment nur zum Debuggen
            IsReEditDocumentMode = True

            Dim data As Byte() = Nothing
            Dim xmlStr As String
            Dim xdoc As XDocument
            Dim reportId As String
            Using stream As IO.Stream = IO.File.OpenRead(strEditableDocumentPath)
                Dim buffer As Byte() = New Byte(3) {}
                ' ReadExactly throws when the file ends before the requested bytes are read.
                stream.ReadExactly(buffer, 0, 4)
                If buffer(0) <> &HCA OrElse buffer(1) <> &HCB OrElse buffer(2) <> &H3 OrElse buffer(3) <> &HDF Then
                    Throw New MimevelException("Falsche Dateikennung")
                End If
                stream.ReadExactly(buffer, 0, 1)
                If buffer(0) <> 1 Then
                    Throw New MimevelException("Unbekannte Version " & buffer(0))
                End If

                stream.ReadExactly(buffer, 0, 4)
                ' BitConverter reads the length in the machine's byte order; a length n gives an
                ' array 0 To n - 1 of n bytes, and 0 gives an empty array.
                Dim xmlData(0 To BitConverter.ToInt32(buffer, 0) - 1) As Byte
                stream.ReadExactly(xmlData, 0, xmlData.Length)
                xmlStr = System.Text.Encoding.UTF8.GetString(xmlData)
                stream.ReadExactly(buffer, 0, 4)
                ReDim data(0 To BitConverter.ToInt32(buffer, 0) - 1)
                stream.ReadExactly(data, 0, data.Length)
            End Using
            xdoc = XDocument.Parse(xmlStr)
            ' The report ID is taken from a ReportID element below any printjob element;
            ' CreateJobForReport then sets up the job for it.
            reportId = xdoc...<printjob>...<ReportID>.Value
            CreateJobForReport(reportId)
            moCurrentJob.AllowDistributionLockOverride = mdTypes.MakeBool(xdoc.<AllowDistributionLockOverride>.Value)
            ' Errors while restoring the job from the XML are logged, and the job keeps the state
            ' set up by CreateJobForReport.
            Try
                moCurrentJob.InitFromXml(xdoc)

                cboPrinters.SelectedItem = moCurrentJob.Output
                btnArchiveReport.Checked = moCurrentJob.ArchiveReport
                SearchBoxContainer.SearchBox.SelectedKey = reportId
            Catch ex As Exception
                mdLogger.LogException("frmPrintPreview ", ex)

            End Try
            ' Set again outside the inner Try so the button matches the job even when InitFromXml
            ' failed.
            btnArchiveReport.Checked = moCurrentJob.ArchiveReport
            ' A finished status lets btnPrintReport_Click print without running the report again.
            moCurrentJob.Status = clPrintJob.enPrintJobStatus.enFinished
            moCurrentJob.PrepareForMassReportArchiving(moCurrentJob.Recipient)
            Try
                ' When the job's archive table row is ready, DMS type, subject, description and
                ' public flag are copied from that existing archive entry; failures are logged.
                Dim RowData As clRowData = DataBlock.GetRow(moCurrentJob.Archive.Identifier.TableID)
                If RowData.Status = clRowData.enRowStatus.enReady Then
                    Dim archiv As New clArchiveManager(DataBlock, RowData.Identifier)

                    moCurrentJob.Archive.PrimaryFile.DMSType = archiv.PrimaryFile.DMSType
                    moCurrentJob.Archive.Subject = archiv.Subject
                    moCurrentJob.Archive.Description = archiv.Description
                    moCurrentJob.Archive.WebPublic = archiv.PrimaryFile.Public
                End If

            Catch ex As Exception
                mdLogger.LogException("frmPrintPreview ", ex)
            End Try

            ' Word letters are shown from the saved bytes; every other report type throws and is
            ' shown as an error.
            Select Case moCurrentJob.ReportData.ReportType
                Case mdReport.enReportType.enRT_Word
                    Me.InitMode(mdReport.enReportType.enRT_Word)
                    moCurrentJob.Report = New clWordReport(DataBlock, DataBlock.GetRow(New clRowIdentifier(reportId, RE.Table)), moCurrentJob, Nothing, False, Me.ctlWinWord.FileHandler, Nothing, True, Nothing)
                    Me.ctlWinWord.FileHandler.DocumentInternal = data
                    DirectCast(moCurrentJob.Report, clWordReport).SetFileHandler(ctlWinWord.FileHandler)
                    ctlWinWord.Refresh()
                Case Else
                    Throw New MimevelException("Das Format wird derzeit nicht unterstützt")
            End Select

        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Paints the info tooltip itself: background in the tooltip color, the standard border, then
    ''' the text vertically centred with NoPrefix, so '&amp;' in addresses is drawn literally.
    ''' </summary>
    Public Sub ctlInfoToolTip_OwnerDraw(ByVal sender As Object, _
    ByVal e As DrawToolTipEventArgs) Handles ctlInfoToolTip.Draw

        ' Draw the standard background.
        Using BackBrush As New SolidBrush(ctlInfoToolTip.BackColor)
            e.Graphics.FillRectangle(BackBrush, e.Bounds)
        End Using

        ' Draw the standard border.
        e.DrawBorder()

        ' Draw the custom text.
        Dim sf As New TextFormatFlags()
        sf = TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoFullWidthCharacterBreak
        e.DrawText(sf) ' Use the colors from above.
    End Sub

    ''' <summary>
    ''' Checked: the report is exported to PDF and shown in the PDF viewer while the previous viewer
    ''' is remembered. Unchecked: the remembered viewer is restored.
    ''' </summary>
    Private Sub tbbShowWithStationary_CheckedChanged(sender As Object, e As EventArgs) Handles btnShowWithStationary.CheckedChanged
        If moCurrentJob Is Nothing Then
            ' With no job, RunReport is called before the toggle is applied.
            RunReport()
        End If
        If moCurrentJob IsNot Nothing Then
            If btnShowWithStationary.Checked Then
                Dim mem As New IO.MemoryStream()
                ' The export uses the Saving intention and is shown from the bytes of the memory
                ' stream.
                moCurrentJob.Report.Export(mdReport.enExportFormat.PDF, mem, mdReport.enExportIntention.Saving)
                If ctlPdfViewer Is Nothing Then
                    InitPdfViewerControl()
                End If
                ctlPdfViewer.Data = mem.ToArray
                ' The current viewer is captured before SetActiveViewerControl overwrites
                ' moCurrentViewerCtl with the PDF viewer.
                Dim tmp = moCurrentViewerCtl
                SetActiveViewerControl(ctlPdfViewer)
                moNonStationaryViewerCtl = tmp
            Else
                SetActiveViewerControl(moNonStationaryViewerCtl)
            End If
        End If
    End Sub

#End Region

End Class
