Option Strict On
Option Explicit On


Imports System.Xml
Imports eAgentur.Fields
Imports eAgentur.clPrintReportMassActionRunner


Public Class frmProvPrintOut
    Inherits frmManagedForm

#Region "Public Properties"

    ' Parameter
    Public TemplatePrintJob As PrintReportRunnerData
    Public Company As clCompany
#End Region

    Public Sub New(ByVal Datablock As clDataBlock)

        MyBase.New(Datablock, False)

        InitializeComponent()
        MyBase.Initialized = True
    End Sub

    Public Sub New()

        InitializeComponent()
    End Sub

#Region "Form Event Handlers"

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)

        ' Translate 
        mdLocalizer.TranslateControl(Me)
        SetTitle(_T("", Nothing))
    End Sub


    Public Sub Fill(oCompany As clCompany, nDocCount As Integer)

        ' Get rowidentifier from table map
        Dim tmeCompany As mdFieldmap.TableMap.Entry = DataBlock.TableMap("23")

        ' Create row identifier for company 
        Dim oCampaignRow As New clRowIdentifier(oCompany.ShortName, oCompany.CompAccountOwner, tmeCompany)

        ' Fill controls, data bound
        DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, oCampaignRow)


        SetTitle(_TF("Abrechnungen drucken (Firma {0}, {1} Dokumente)", oCompany.ShortName, nDocCount.ToString()))
        Company = oCompany
        FillReportList(oCampaignRow)

        ' Choose printer same as in process
        Me.comboPrinterBelegDruck.LoadCombo(DataBlock)
        Me.comboPrinterTestDruck.LoadCombo(DataBlock)

        Me.dateUploadDeferred.Data = Date.Today
        Dim sLastTime As String = GetSetting("SendTime", "18:00", "")
        Try
            Dim nStdUpload As Integer = MakeInt(sLastTime.Left(2))
            Dim nMinUpload As Integer = MakeInt(sLastTime.Substring(3, 2))
            dateUploadDeferred.DateValue = dateUploadDeferred.DateValue.Value.Add(New TimeSpan(nStdUpload, nMinUpload, 0))
        Catch ex As Exception
            SetSetting("SendTime", "18:00", "")
            Me.dateUploadDeferred.Data = Date.Today
            dateUploadDeferred.DateValue = dateUploadDeferred.DateValue.Value.Add(New TimeSpan(18, 0, 0))
        End Try
        Me.chkUploadDeferred.Checked = GetSetting("SendDelayed", False, "")

        ' get last selected printerkey from mycompanyregistry
        Me.comboPrinterTestDruck.SelectedKey = GetSetting("ProvDlgPrinter", "Datei: PDF Export", "TestDruck")
        Me.comboPrinterBelegDruck.SelectedKey = GetSetting("ProvDlgPrinter", "Datei: PDF Export", "BelegDruck")
        Me.comboReport.SelectedKey = Coalesce(GetSetting("ProvDlgReport", String.Empty, oCompany.ShortName), GetSetting("ProvDlgReport", String.Empty, ""))

        ' open files / masterfile default
        Me.chkOpenFilesTestDruck.Checked = GetSetting("ProvDlgPrinterOpenFile", False, "TestDruck")
        Me.chkOpenFilesBelegDruck.Checked = GetSetting("ProvDlgPrinterOpenFile", False, "BelegDruck")
        Me.chkOpenMasterFileTestDruck.Checked = GetSetting("ProvDlgPrinterOpenMasterFile", True, "TestDruck")
        Me.chkOpenMasterFileBelegDruck.Checked = GetSetting("ProvDlgPrinterOpenMasterFile", True, "BelegDruck")


        ' uploadprinter in vermeittlerportal nur wenn notwendig anzeigen
        If Not Settings.DBProps.EServiceUploadPrinter.Value Then
            Me.chkUploadBelegDruck.Visible = False
            Me.chkUploadDeferred.Enabled = True
        End If

        Me.dateUploadDeferred.Enabled = Me.chkUploadDeferred.Checked AndAlso Me.chkUploadDeferred.Enabled

    End Sub

    Private Sub FillReportList(oCompany As clRowIdentifier)
        If oCompany IsNot Nothing Then
            Dim lstRows As List(Of clRowData) = clProvPrintOutWorker.GetReportList(DataBlock, oCompany)
            comboReport.LoadWithArray(lstRows, False, Nothing)
        End If
    End Sub


    Private Sub cmdDruck_Click(sender As Object, e As EventArgs) Handles cmdRunTestDruck.Click, cmdRunBelegDruck.Click

        Try
            ' Sender retypen
            Dim oSender As Button = CType(sender, Button)

            ' der key der geänderten combo extrahieren aus der senderkeys ermitteln (chkPrintPagesSendkey muss name zeichenidentisch der entsprechenden combo sein und chkPrintPagesSendkey sein)
            Dim sSenderKey As String = oSender.Name.Replace("cmdRun", "")

            ' PrinterKey der entsprechenden combo ermitteln
            Dim sPrinterKey As String = CType(oSender.Parent.Controls("comboPrinter" & sSenderKey), ucPrinterCombo).SelectedKey

            ' the report id selected in comboReport        
            Dim sReportId As String = comboReport.SelectedKey

            ' firma übernehmen
            Dim sCompany As String = Company.ShortName                      ' Ablauf + Standard

            ' drucker datedi benutzt chkprintpages zu bestimmen für welche dokumente beim belegdruck pdfs erzeugt werden sollen (nur dann know chkprintcases.enabeled)
            Dim nNumPagesToPrint As Integer? = Nothing
            If CType(oSender.Parent.Controls("chkPrintPages" & sSenderKey), CheckBox).Checked Then
                ' teildruck nur erste x seiten drucken
                nNumPagesToPrint = MakeInt(CType(oSender.Parent.Controls("txtNumPages" & sSenderKey), TextBox).Text)
            End If

            ' open files checked
            Dim bOpenFiles As Boolean = CType(oSender.Parent.Controls("chkOpenFiles" & sSenderKey), CheckBox).Checked AndAlso CType(oSender.Parent.Controls("chkOpenFiles" & sSenderKey), CheckBox).Enabled

            ' only run upload to eservice checkbox on beleg druck tab and belegdruck sender
            Dim bUploadToEService As Boolean = Me.chkUploadBelegDruck.Checked OrElse Not Me.chkUploadBelegDruck.Visible
            ' ist uploadzeitpunkt gesetzt? hier benötigt als xml - parameter des delayed erzeugens - deswegen in das match XML einbauen
            Dim dateUploadAt As Date? = Nothing
            If chkUploadDeferred.Checked Then dateUploadAt = Me.dateUploadDeferred.DateValue.Value


            Dim bOpenMasterFile As Boolean = CType(oSender.Parent.Controls("chkOpenMasterFile" & sSenderKey), CheckBox).Checked

            ' Belegdruck nur bei Klick auf den Belegdruck
            Dim bRunDocumentNumbering As Boolean = sender Is cmdRunBelegDruck

            ' create Printjob        
            TemplatePrintJob = clProvPrintOutWorker.GetPrintJob(bRunDocumentNumbering, sReportId, sPrinterKey, sCompany, nNumPagesToPrint, bUploadToEService, dateUploadAt, bOpenFiles, bOpenMasterFile)

            ' einstellungen in die registry speichern
            If dateUploadAt IsNot Nothing Then
                SetSetting("SendTime", dateUploadAt.Value.ToString("HH:mm"), "")
                SetSetting("SendDelayed", True, "")
            End If
            SetSetting("ProvDlgPrinter", Me.comboPrinterBelegDruck.SelectedKey, "BelegDruck")
            SetSetting("ProvDlgPrinter", Me.comboPrinterTestDruck.SelectedKey, "TestDruck")
            SetSetting("ProvDlgReport", Me.comboReport.SelectedKey, "")
            SetSetting("ProvDlgReport", Me.comboReport.SelectedKey, Me.Company.ShortName)
            SetSetting("ProvDlgPrinterOpenFile", Me.chkOpenFilesBelegDruck.Checked, "BelegDruck")
            SetSetting("ProvDlgPrinterOpenFile", Me.chkOpenFilesTestDruck.Checked, "TestDruck")
            SetSetting("ProvDlgPrinterOpenMasterFile", Me.chkOpenMasterFileBelegDruck.Checked, "BelegDruck")
            SetSetting("ProvDlgPrinterOpenMasterFile", Me.chkOpenMasterFileTestDruck.Checked, "TestDruck")

            ' success close dialog
            MyBase.DialogResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception
            ' show error message
            ShowError(ex, Nothing, True)

            ' dont't close dialog
            MyBase.DialogResult = Windows.Forms.DialogResult.None
        End Try

    End Sub

    Private Sub comboPrinter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboPrinterBelegDruck.SelectedIndexChanged, comboPrinterTestDruck.SelectedIndexChanged

        ' Sender retypen
        Dim oSender As ucPrinterCombo = CType(sender, ucPrinterCombo)

        ' der key der geänderten combo extrahieren aus der senderkeys ermitteln (chkPrintPagesSendkey muss name zeichenidentisch der entsprechenden combo sein und chkPrintPagesSendkey sein)
        Dim sSenderKey As String = oSender.Name.Replace("comboPrinter", "")

        If oSender.SelectedKey = "Datei: eService Upload" Then
            ' if senderkey = provide upload then show message - "cannot be chosen here in addition use of item on provsingleprintout to clearify behaviour with upload checkbox
            ShowHint(Me, _T("Der Upload in das Vermittlerportal über den Drucker ""{0}"" kann nicht direkt gewählt werden. Bitte benutzen Sie die entsprechende Option beim Belegdruck.", "Datei: eService Upload"), _T("", Nothing))
            oSender.SelectedKey = "Datei: PDF Export"
        Else
            ' numpagestoprint PAGESADVANCED ist erforderlich zum einen um den algorithmus festzulegen. Aber auch um die Checkboxn enable zu schalten

            ' find checkboxes in parent according to the sender
            oSender.Parent.Controls("txtNumPages" & sSenderKey).Enabled = oSender.SelectedKey.StartsWith("Drucker: ")
            oSender.Parent.Controls("chkPrintPages" & sSenderKey).Enabled = oSender.SelectedKey.StartsWith("Drucker: ")
            oSender.Parent.Controls("chkOpenFiles" & sSenderKey).Enabled = oSender.SelectedKey.StartsWith("Datei: ")
            oSender.Parent.Controls("chkOpenMasterFile" & sSenderKey).Enabled = oSender.SelectedKey = "Datei: PDF Export"
        End If

    End Sub

    Private Sub chkUploadBelegDruck_CheckedChanged(sender As Object, e As EventArgs) Handles chkUploadBelegDruck.CheckedChanged
        Me.chkUploadDeferred.Enabled = Me.chkUploadBelegDruck.Checked OrElse Not Settings.DBProps.EServiceUploadPrinter.Value
        Me.chkUploadDeferred_CheckedChanged(sender, e)
    End Sub

    Private Sub chkUploadDeferred_CheckedChanged(sender As Object, e As EventArgs) Handles chkUploadDeferred.CheckedChanged
        Me.dateUploadDeferred.Enabled = Me.chkUploadDeferred.Checked AndAlso Me.chkUploadDeferred.Enabled
    End Sub

#End Region


End Class
