''' <summary>
''' Collects the settings for printing or exporting a batch of documents with one report, either as
''' a test print or as a document print that archives. The caller must call Fill before showing the
''' dialog. Fill narrows the report combo through a filter appended to its Tag, fills the controls
''' from the data block and restores the saved printer and checkbox choices for each group. Both run
''' buttons share one handler, which finds its group's controls by the suffix of the button name,
''' builds a single report entry, wraps it in TemplatePrintJob, saves every choice and returns OK.
''' The caller then reads TemplatePrintJob and TestPrint, while printer changes enable only the
''' options that fit the chosen output.
''' </summary>
Public Class frmFondsCalcPrintOut
    Inherits frmManagedForm
    ''' <summary>
    ''' Stays Nothing until a run button completes without error, so the caller should read it only
    ''' after DialogResult OK.
    ''' </summary>
    Public TemplatePrintJob As clPrintReportMassActionRunner.PrintReportRunnerData
    ''' <summary>
    ''' Set to True by the test button and to False by the document button.
    ''' </summary>
    Public TestPrint As Boolean = False
    ''' <summary>
    ''' Copied from Fill; it selects the report filter, allows the master-file override for file
    ''' exports and stops caption updates in list mode.
    ''' </summary>
    Dim bList As Boolean = False
    Public Sub New(ByVal Datablock As clDataBlock)
        MyBase.New(Datablock, False)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Only this constructor marks the form as initialized; the parameterless one serves the
        ' designer.
        Initialized = True

    End Sub
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        SetTitle(mdGlobals._T("Einzelbelege und Listen drucken und exportieren"))
    End Sub

    Public Sub Fill(oFillBase As clRowIdentifier, nDocCount As Integer, bList As Boolean, bDefinedReports As Boolean)
        Me.bList = bList
        ' The two appended filter clauses differ only in one bit flag, so the combo offers either
        ' lists or standard reports.
        If bList Then
            'Nur Listen und Listenfilter
            comboReport.Tag = mdTypes.MakeText(comboReport.Tag) & "|listfilter,90005,BIT8192+97800,0"
        Else
            'Nur Standardberichte 
            comboReport.Tag = mdTypes.MakeText(comboReport.Tag) & "|listfilter,90005,BIT4096+97800,0"
        End If

        ' Must follow the Tag change, because the report list is built from the Tag during this
        ' fill.
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, oFillBase)
        SetTitle(mdGlobals._TF("Einzelbelege und Listen drucken und exportieren ({0} Dokumente)", nDocCount.ToString))

        comboPrinterBelegDruck.LoadCombo(DataBlock)
        comboPrinterTestDruck.LoadCombo(DataBlock)

        ' Each group stores its own value under its suffix; printers default to PDF export,
        ' open-file to False and open-master-file to True.
        comboPrinterTestDruck.SelectedKey = mdRegistry.GetSetting("FondsCalcPrinter", "Datei: PDF Export", "TestDruck")
        comboPrinterBelegDruck.SelectedKey = mdRegistry.GetSetting("FondsCalcPrinter", "Datei: PDF Export", "BelegDruck")
        chkOpenFilesTestDruck.Checked = mdRegistry.GetSetting("FondsCalcPrinterOpenFile", False, "TestDruck")
        chkOpenFilesBelegDruck.Checked = mdRegistry.GetSetting("FondsCalcPrinterOpenFile", False, "BelegDruck")

        chkOpenMasterFileTestDruck.Checked = mdRegistry.GetSetting("FondsCalcPrinterOpenMasterFile", True, "TestDruck")
        chkOpenMasterFileBelegDruck.Checked = mdRegistry.GetSetting("FondsCalcPrinterOpenMasterFile", True, "BelegDruck")


        ' With predefined reports the combo is hidden, and the click handler then leaves
        ' WithBelegNo untouched.
        comboReport.Visible = Not bDefinedReports
    End Sub

    Private Sub cmdDruck_Click(sender As Object, e As EventArgs) Handles cmdRunTestDruck.Click, cmdRunBelegDruck.Click
        Try
            Dim cmd As Button = sender
            ' For example, cmdRunBelegDruck gives "BelegDruck" and so "comboPrinterBelegDruck";
            ' renamed controls or controls outside the button's parent break these lookups.
            Dim sName = cmd.Name.Replace("cmdRun", "")
            Dim rep As clPrintReportMassActionRunner.PrintReportRunnerSingle
            rep = New clPrintReportMassActionRunner.PrintReportRunnerSingle
            rep.ReportID = comboReport.SelectedKey
            rep.Printer = DirectCast(cmd.Parent.Controls("comboPrinter" & sName), ucPrinterCombo).SelectedKey
            If DirectCast(cmd.Parent.Controls("chkPrintPages" & sName), CheckBox).Checked Then
                ' FirstPages is set only when the page limit is checked, and the text is converted
                ' with MakeInt.
                rep.FirstPages = mdTypes.MakeInt(DirectCast(cmd.Parent.Controls("txtNumPages" & sName), TextBox).Text)
            End If
            ' The checkbox must also be enabled, because a restored setting can leave a disabled
            ' box checked.
            rep.ShowFile = DirectCast(cmd.Parent.Controls("chkOpenFiles" & sName), CheckBox).Checked _
                 AndAlso DirectCast(cmd.Parent.Controls("chkOpenFiles" & sName), CheckBox).Enabled
            If sender Is cmdRunBelegDruck Then
                rep.Archive = True
                Dim oReportData = New clReportData(DataBlock, New clRowIdentifier(comboReport.SelectedKey, eAgentur.xtbl.RE.Table))
                ' A report whose BelegTyp is above zero gets document numbers; any other visible
                ' report gets none.
                If comboReport.Visible AndAlso oReportData.BelegTyp > 0 Then
                    rep.WithBelegNo = True
                ElseIf comboReport.Visible Then
                    rep.WithBelegNo = False
                End If
                TestPrint = False
            Else
                TestPrint = True
                rep.WithBelegNo = False
                rep.Archive = False
            End If
            ' In list mode, a checked master-file box forces the file to open for these export
            ' targets even when open-file is off; its enabled state is ignored here.
            If Not rep.ShowFile AndAlso rep.Printer.IsAnyOf("Datei: Excel Export", "Datei: Word Export", "Datei: TIFF Export", "Datei: HTML Export", "Datei: Exportformat") AndAlso bList _
                AndAlso DirectCast(cmd.Parent.Controls("chkOpenMasterFile" & sName), CheckBox).Checked Then
                rep.ShowFile = True
            End If
            TemplatePrintJob = New clPrintReportMassActionRunner.PrintReportRunnerData(New clPrintJobSource(enPrintJobSource.FondsCalcPrintOut, rep.ReportID))
            TemplatePrintJob.Reports = New clPrintReportMassActionRunner.PrintReportRunnerSingle() {rep}
            TemplatePrintJob.OpenMasterFile = DirectCast(cmd.Parent.Controls("chkOpenMasterFile" & sName), CheckBox).Checked


            ' The choices of both groups are saved, not only those of the clicked button.
            mdRegistry.SetSetting("FondsCalcPrinter", comboPrinterBelegDruck.SelectedKey, "BelegDruck")
            mdRegistry.SetSetting("FondsCalcPrinter", comboPrinterTestDruck.SelectedKey, "TestDruck")
            mdRegistry.SetSetting("FondsCalcReport", comboReport.SelectedKey)
            mdRegistry.SetSetting("FondsCalcPrinterOpenFile", chkOpenFilesBelegDruck.Checked, "BelegDruck")
            mdRegistry.SetSetting("FondsCalcPrinterOpenFile", chkOpenFilesTestDruck.Checked, "TestDruck")
            mdRegistry.SetSetting("FondsCalcPrinterOpenMasterFile", chkOpenMasterFileBelegDruck.Checked, "BelegDruck")
            mdRegistry.SetSetting("FondsCalcPrinterOpenMasterFile", chkOpenMasterFileTestDruck.Checked, "TestDruck")
            ' Setting OK closes the modal dialog.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            mdTools.ShowError(ex)
            ' None keeps the dialog open after the error is shown.
            Me.DialogResult = Windows.Forms.DialogResult.None
        End Try
    End Sub
    Private Sub comboPrinter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboPrinterTestDruck.SelectedIndexChanged, comboPrinterBelegDruck.SelectedIndexChanged
        Dim cmb As ucPrinterCombo = sender
        Dim sName = cmb.Name.Replace("comboPrinter", "")
        ' The upload target is rejected, and the combo is set back to PDF export.
        If cmb.SelectedKey = "Datei: eService Upload" Then
            mdTools.ShowHint(Me, mdGlobals._T("Der Upload in das Vermittlerportal über den Drucker ""{0}"" kann nicht direkt gewählt werden. Bitte benutzen Sie die entsprechende Option beim Belegdruck.", "Datei: eService Upload"), mdGlobals._T("Bitte kontaktieren Sie den Support, damit der verwendete Posteingang und die Bereitstellung von Belegen im Portal überprüft werden kann."))
            cmb.SelectedKey = "Datei: PDF Export"
            Exit Sub
        End If

        ' Keys starting with "Drucker: " are physical printers, where a page limit applies;
        ' "Datei: " keys are file outputs.
        cmb.Parent.Controls("txtNumPages" & sName).Enabled = cmb.SelectedKey.StartsWith("Drucker: ")
        cmb.Parent.Controls("chkPrintPages" & sName).Enabled = cmb.SelectedKey.StartsWith("Drucker: ")
        cmb.Parent.Controls("chkOpenFiles" & sName).Enabled = cmb.SelectedKey.StartsWith("Datei: ")
        cmb.Parent.Controls("chkOpenMasterFile" & sName).Enabled = cmb.SelectedKey = "Datei: PDF Export"
    End Sub

    Private Sub comboReport_SelectedIndexChanged(oSender As Object, oEventArgs As EventArgs) Handles comboReport.SelectedIndexChanged
        ' An empty selection leaves the captions unchanged.
        If mdTools.IsNotEmpty(Me.comboReport.SelectedKey) Then
            SetCmdRunbelegDruckText()
        End If
    End Sub
    Private Sub SetCmdRunbelegDruckText()
        ' In list mode the captions are never changed.
        If Not bList Then
            Dim oReportData = New clReportData(DataBlock, New clRowIdentifier(comboReport.SelectedKey, eAgentur.xtbl.RE.Table))
            ' A report with a BelegTyp above zero is labelled as a document print, any other as an
            ' event print, and both captions mention archiving.
            If oReportData.BelegTyp > 0 Then
                cmdRunBelegDruck.Text = mdGlobals._T("Belegdruck")
                groupBelegDruck.Text = mdGlobals._T("Belegdruck (inkl. Belegnummern erzeugen und Belege archivieren)")
            Else
                cmdRunBelegDruck.Text = mdGlobals._T("Ereignisdruck")
                groupBelegDruck.Text = mdGlobals._T("Ereignisdruck (inkl. Belegnummern erzeugen und Belege archivieren)")
            End If
        End If
    End Sub
End Class
