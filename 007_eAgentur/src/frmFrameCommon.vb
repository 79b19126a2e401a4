''' <summary>
''' Data explorer window built from the "Main_Common" configuration that also holds handlers for
''' downloading public data, editing translations of the selected record and viewing portal
''' translations. AddNewRecord handles table "73" itself: it asks for a key and writes it into two
''' fields of a new autocounter row before adding and selecting that row. Every other table id goes
''' to the base implementation. The frontend handler fetches translations from two web server
''' addresses, merges them by key and lists them in a read-only grid window.
''' </summary>
Public Class frmFrameCommon
    Inherits frmDataExplorerForm

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_Common")

        SetTitle(_T(""))

        Icon = IconStore.GetImageAsIcon("globe", 48)
        Initialized = True
        Init()
    End Sub

    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()

        'Alle Nachschlagslisten ohne "Neu"-Button
        Const t As String = "mnuFileNewNachschlagslisten"

        ' The key check avoids indexing an action that the loaded configuration did not create.
        If Actions.ContainsKey(t) Then Actions(t).Text = _T("")
    End Sub

    Public Overrides Sub AddNewRecord(strTableID As String, strTabName As String, Optional oDefaultValues As clRowData = Nothing)
        If strTableID = "73" Then 'kGemeindeLL
            ' The row is created before the prompt, so cancelling leaves it unused and nothing is
            ' added.
            Dim oRowNew As clRowData = DataBlock.GetNewRowWithAutocounter(xtbl.LL.Table)

            Dim fn As New frmNewRecord(DataBlock)
            Dim vba As New clVBA(DataBlock, "frmFrameCommon: AddNewRecord")
            If fn.ShowInputBox(_T(""), strTableID) = vbOK Then
                ' The same entered key goes into both fields; for example, input "X" sets both
                ' 73801 and 73802 to "X".
                oRowNew.SetFieldData("73801", fn.Key)   'kGemeindeLL.AGS
                oRowNew.SetFieldData("73802", fn.Key)   'kGemeindeLL.BEZEICHNUNG=Name Gemeinde

                ' The new record is added through clAddNewHelper and its result is selected in the
                ' explorer with the non-throwing select.
                DataExplorer.SelectItemNoThrow(clAddNewHelper.AddNewRecord(Me, "73", oRowNew))
            End If
        Else
            MyBase.AddNewRecord(strTableID, oDefaultValues)
        End If
    End Sub

    Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameCommon
        Return DirectCast(mdForm.GetSingletonFormInstance(GetType(frmFrameCommon), New Object() {DataBlock}, False), frmFrameCommon)
    End Function

    Private Function GetTranslations(strUrl As String) As List(Of Tuple(Of String, String))
        ' An empty address gives an empty list, so the merge below still works when only one
        ' portal is configured.
        If Not IsNotEmpty(strUrl) Then Return New List(Of Tuple(Of String, String))
        ' The endpoint is formed by appending "/api/translations" directly to the configured
        ' address.
        Dim translations As List(Of Tuple(Of String, String)) = mdEService.GetFrontendTranslations(strUrl & "/api/translations")
        Return translations
    End Function

    Public Sub mnuDownloadPublicData(sender As Object)
        Try
            Dim FilesFromBuergerOnlineDialog As New frmCustomFormDialog(DataBlock, "Publicdata_Download", "Öffentliche Daten", "", False, False, "globe", False, False)

            FilesFromBuergerOnlineDialog.ShowAndFill()

        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    Public Sub mnuTranslations(sender As Object)
        Try
            Dim dlg As New frmCustomFormDialog(DataBlock, "Translation_Edit_Config", _T(""), "", True, False, "world", False, True)

            ' Ribbon click always activates first tab, which is customers, even though Address may be selected -> use selected item in DataPane stack, so form detail gets detected correctly
            Dim row As clRowIdentifier = DataExplorer.SelectedItem

            ' workaround because DataExplorer.SelectedItem has no functionality to use right dataform in stack
            If TypeOf (DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm) Is frmDataPaneStack Then
                Dim dpStack As frmDataPaneStack = CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmDataPaneStack)
                If TypeOf (dpStack.GetForm(1)) Is frmMasterDetail Then
                    Dim md As frmMasterDetail = CType(dpStack.GetForm(1), frmMasterDetail)
                    ' If the master-detail form has no active row, the explorer's selected item is
                    ' kept.
                    If md.MasterDetail.ActiveRow IsNot Nothing Then row = md.MasterDetail.ActiveRow
                End If
            End If

            ' A table without a translation context gets an info message and no dialog. If row is
            ' Nothing, this line throws, and the error goes to ShowError.
            If IsEmpty(mdLocalizer.GetTranslationContext(row.TableID)) Then
                ShowInfo(_T(""), _T(""))
                Return
            End If

            dlg.ShowAndFill(oRI:=row)

        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    Public Sub mnuFrontendTranslations(sender As Object)
        Try
            Dim translationsKD As List(Of Tuple(Of String, String)) = GetTranslations(Settings.DBProps.WebServerAddressKDPortal.StringValue)
            Dim translationsBO As List(Of Tuple(Of String, String)) = GetTranslations(Settings.DBProps.WebServerAddressVPPortal.StringValue)

            ' All portal KD entries come first in their order, and portal BO entries follow only
            ' if their key is absent from KD. For example, KD {("a","1")} and BO
            ' {("a","2"),("b","3")} give ("a","1"),("b","3").
            Dim mergedTranslations As List(Of Tuple(Of String, String)) = translationsKD.Select(Function(item) item) _
                                                                              .Concat(translationsBO.Where(Function(item) Not translationsKD.Exists(Function(x) x.Item1 = item.Item1)) _
                                                                                                    .Select(Function(item) item)) _
                                                                              .ToList()
            ShowTranslation(DataBlock, mergedTranslations)
        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the portal translations (key and text) in a window of their own, searchable and
    ''' exportable through the grid's menus.
    ''' </summary>
    Private Sub ShowTranslation(oDataBlock As clDataBlock, lstTranslations As List(Of Tuple(Of String, String)))
        ' The column headers go through _T, and each tuple fills a row by position as key and then
        ' text.
        Dim oTable As New DataTable
        oTable.Columns.Add(_T("Schlüssel"))
        oTable.Columns.Add(_T("Text"))
        For Each oTranslation In lstTranslations
            oTable.Rows.Add(oTranslation.Item1, oTranslation.Item2)
        Next
        Dim oForm As New Form With {.Text = _T("Frontend-Übersetzungen"), .Size = New Size(700, 500), .Icon = IconStore.GetImageAsIcon("world", 16)}
        Dim oGrid As New ucDataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True}
        oForm.Controls.Add(oGrid)
        oGrid.DataSource = oTable
        ' The window is shown modeless and owned by this form, so the handler returns at once and
        ' the window closes along with its owner.
        oForm.Show(Me)
    End Sub

End Class
