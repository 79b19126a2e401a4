' Provides the holdings (Beteiligungen) explorer frame on the mandator-management base form. It
' presets a field when records of table I0 are added, triggers instalment generation and structure
' calculation on the forms embedded in certain tabs, and opens a repayment-plan report. It also
' keeps obsolete menu entry points that forward to base-class handlers after a rights check.
Imports eAgentur.xtbl

Public Class frmFrameShareholder
    Inherits frmMandatorManagementDataExplorerForm

#Region " Windows Form Designer generated code "

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_Shareholder", True, True)
        SetTitle(_T("Beteiligungen", Nothing))

        ' Meta-reports for this frame are taken from this group.
        MetaReportsGroup = "Beteiligungen-Metareports"

        Me.Icon = SoftwareIcon

        Me.CloseOnEscape = False

        Me.Initialized = True

        Init(Nothing)
    End Sub
    Public Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmFrameShareholder
        Return DirectCast(GetSingletonFormInstance(GetType(frmFrameShareholder), New Object() {DataBlock}, False), frmFrameShareholder)
    End Function

#End Region

    ' Erstparametrierung der Anwendung und Key

    Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
        Return mdLicense.enLicenseTask.StartDalmeRiaPortfolio
    End Function

    ''' <summary>
    ''' For table I0, sets I0801 to 2 unless the caller's defaults already contain that field. If no
    ''' defaults were passed, a new TE row marked for adding is created to hold the value; other
    ''' tables pass through unchanged.
    ''' </summary>
    Public Overrides Sub AddNewRecord(ByVal strTableID As String,
       Optional ByVal oDefaultValues As clRowData = Nothing)
        If strTableID = "I0" Then

            If oDefaultValues Is Nothing OrElse Not oDefaultValues.Fields.Contains(FieldMap.Item("I0801")) Then
                If oDefaultValues Is Nothing Then

                    oDefaultValues = New clRowData(TE.Table)

                    oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
                End If

                'Investmentvermögen F0
                oDefaultValues.SetFieldData("I0801", 2, False)
            End If
        End If

        MyBase.AddNewRecord(strTableID, oDefaultValues)
    End Sub

    'Berechung der Raten für das Portfolio ausführen
    Public Sub mnuPortfolioRatenErzeugen(sender As Object)
        ' Instalments are generated by the "RatenErzeugen" action of the first form in the
        ' data-pane stack of the loan tab.
        If Not DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabAssetDarlehen" Then
            ShowHint(_T("Die Raten können nur im Reiter ""Darlehen"" erzeugt werden."))
            Return
        End If

        CType(CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmDataPaneStack).GetForm(0), frmCustomForm).CustomForm.ExecuteAction("RatenErzeugen")


    End Sub
    'Struktur berechnen
    Public Sub mnuCalcMandatorStructure(sender As Object)
        ' Works only in the structure tab and handles two layouts. A custom form whose first
        ' tab-definition control has a frmMandatorStruktur in its nested pane, or a
        ' frmMandatorStruktur as the tab's direct child. In any other case nothing happens.
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name = "TabMandatorStructure" Then
            If TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmCustomForm Then
                Dim frm As frmCustomForm = DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm
                Dim mpform As ucCustomFormTabDefControl
                If frm.CustomForm.Controls.OfType(Of ucCustomFormTabDefControl).Count > 0 Then
                    mpform = frm.CustomForm.Controls.OfType(Of ucCustomFormTabDefControl).First()
                    If TypeOf mpform.moDataPaneForm?.ActiveTab?.ChildForm Is frmMandatorStruktur Then
                        DirectCast(mpform.moDataPaneForm.ActiveTab.ChildForm, frmMandatorStruktur).CalculateStructure()
                        Return
                    End If

                End If
            ElseIf TypeOf DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm Is frmMandatorStruktur Then
                DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMandatorStruktur).CalculateStructure()

            End If
        End If

    End Sub
    <Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsUploadReport verwenden")>
    Public Sub mnuExportMandatorStructure(sender As Object)
        ' Obsolete entry point that forwards to the base-class handler only when the rights check
        ' passes.
        If RightsManager.CheckRight("mnuMandatorManagementToolsUploadReport", "") Then
            mnuMandatorManagementToolsExportMandatorStructure(sender)
        End If
    End Sub
    'Berechung "Tilgungsplan" ausführen
    Public Sub mnuPortfolioBerichtTilgungsplan(sender As Object)
        ' Opens the "Tilgungsplan" report without extra parameters.
        BerichtAnzeigen("Tilgungsplan", Nothing, Nothing)
    End Sub

    <Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsShowChanges verwenden")>
    Public Sub mnuChangesShow(sender As Object)
        ' Obsolete wrapper that delegates to the base-class handler when the user holds its right.
        If RightsManager.CheckRight("mnuMandatorManagementToolsShowChanges", "") Then
            mnuMandatorManagementToolsShowChanges(sender)
        End If
    End Sub

    <Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsDataCheck verwenden")>
    Public Sub mnuDataCheck(sender As Object)
        ' Obsolete wrapper that delegates to the base-class data check when the user holds its
        ' right.
        If RightsManager.CheckRight("mnuMandatorManagementToolsDataCheck", "") Then
            mnuMandatorManagementToolsDataCheck(sender)
        End If
    End Sub
    <Obsolete("frmMandatorManagementDataExplorerForm.mnuMandatorManagementToolsMandatorStructureReport verwenden")>
    Public Sub mnuPortfolioReportStructure(sender As Object)
        If RightsManager.CheckRight("mnuMandatorManagementToolsMandatorStructureReport", "") Then
            mnuMandatorManagementToolsMandatorStructureReport(sender)
        End If
    End Sub

End Class
