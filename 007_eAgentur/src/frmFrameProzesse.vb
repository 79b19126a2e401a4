Public Class frmFrameProzesse
    Inherits eAgentur.frmDataExplorerForm

    ''' <summary>
    ''' Header and custom form name for the system configuration page that is added to the process
    ''' tab.
    ''' </summary>
    Private Const SYSTEM_CONFIG_TAB_HEADER = "Systemkonfiguration"
    Private Const SYSTEM_CONFIG_CUSTOM_FORM = "Process_Config"

    ''' <summary>
    ''' Stays False unless other code sets it through RightsChanged; nothing in this class resets
    ''' it.
    ''' </summary>
    Private mbChangedRights As Boolean = False

#Region "  Constructors  "
    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Controls are translated only after the base OnLoad has run.
        mdLocalizer.TranslateControl(Me)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock)
        ' Passes the DataBlock and fixed flag values to the base explorer form.
        MyBase.New(DataBlock, "", False, True)
        InitializeComponent()
        SetTitle(_T("Prozesse", Nothing))
        ' Initialized is set to True before Init is called.
        Initialized = True
        Init(Nothing)
    End Sub
#End Region

#Region "  Functions  "
    Public Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmFrameProzesse
        ' Asks mdForm for the single window of this type and passes the DataBlock in the
        ' constructor argument array, even when it is Nothing; DirectCast throws if a different
        ' type comes back.
        Return DirectCast(mdForm.GetSingletonFormInstance(GetType(frmFrameProzesse), New Object() {DataBlock}, False), frmFrameProzesse)
    End Function

    Protected Overrides Sub InitToolbar()
        ' Adds nothing to the base toolbar.
        MyBase.InitToolbar()
    End Sub

    ''' <summary>
    ''' Write-only, so the flag can only be set from outside; the close handler is the only reader.
    ''' </summary>
    Friend WriteOnly Property RightsChanged As Boolean
        Set(value As Boolean)
            mbChangedRights = value
        End Set
    End Property

    ''' <summary>
    ''' Handles this form's own FormClosed event; the advice to log in again is shown only when
    ''' rights changes were flagged.
    ''' </summary>
    Private Sub frmFrameCustomForms_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If mbChangedRights Then
            ShowInfo(_T("Änderungen werden unmittelbar gültig.", Nothing), _T("Es wird empfohlen, sich neu am System anzumelden, um alle Rechteänderungen wirksam werden zu lassen.", Nothing), Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected user or group into a new record of table 98, including its role scopes
    ''' and user-group links. The method queues all rows in one bulk object and saves them with a
    ''' single call.
    ''' </summary>
    Private Sub CopyRights()
        ' The selection must belong to table 98; otherwise a hint is shown and nothing is copied.
        If DataExplorer.ActiveTab.SelectedItem.Table.TableID <> "98" Then
            ShowHint(_T("Bitte wählen Sie den Benutzer oder die Benutzergruppe aus von dem/der die Rechte kopiert werden sollen.", Nothing))
            Exit Sub
        End If
        Dim rowUserSource As clRowData = DataBlock.GetRow(xtbl.US.Table, False)
        ' Field 98800 must be exactly "group" or "user" (case-sensitive array Contains), so for
        ' example a row typed "API-Backoffice" is rejected with the same hint.
        If Not {"group", "user"}.Contains(rowUserSource.FieldData("98800", Nothing).ValueString) Then
            ShowHint(_T("Bitte wählen Sie den Benutzer oder die Benutzergruppe aus von dem/der die Rechte kopiert werden sollen.", Nothing))
            Exit Sub
        End If

        Dim strNewRecord As String = clAddNewHelper.GetNewRecordMessageForTableId(DataBlock, "98")
        Dim frmNewRecord As New frmNewRecord(DataBlock)

        ' The copy happens only if the key dialog ends with Ok; Cancel leaves everything
        ' unchanged.
        If frmNewRecord.ShowInputBox(strNewRecord, "98") = MsgBoxResult.Ok Then
            Dim skb As New clRowObjectsBulk
            Dim rowUserTarget As clRowData = rowUserSource.CloneRowForAddNew(DataBlock)
            ' The clone takes the key entered in the dialog, and the copied child rows below are
            ' re-pointed to that key.
            rowUserTarget.Key = frmNewRecord.Key
            rowUserTarget.SaveBulk(skb)

            'copy RoleScope
            Dim sq As New clSQLQueryNew(xtbl.RS.Table, enSqlFlags.None)
            ' Selects the RS rows whose 99698 field holds the source key.
            sq.Where.AddSimplePart("99698", rowUserSource.Key)
            For Each rowRoleScope In sq.GetRowDataList(DataBlock)
                Dim rowInDB As clRowData = rowRoleScope.CloneRowForAddNew(DataBlock)
                ' Moves each cloned role scope from the source key to the target key.
                rowInDB.SetFieldData("99698", rowUserTarget.Key, False)
                rowInDB.SaveBulk(skb)
            Next

            'copy User-Group
            sq = New clSQLQueryNew(xtbl.UG.Table, enSqlFlags.None)
            ' Selects the UG rows whose 9A800 field holds the source key.
            sq.Where.AddSimplePart("9A800", rowUserSource.Key)
            For Each rowUserGroups In sq.GetRowDataList(DataBlock)
                Dim rowInDB As clRowData = rowUserGroups.CloneRowForAddNew(DataBlock)
                rowInDB.SetFieldData("9A800", rowUserTarget.Key, False)
                rowInDB.SaveBulk(skb)
            Next

            ' Nothing is written until this call; if the source has no child rows, only the new
            ' user or group row is saved.
            skb.Save(DataBlock, Nothing, Nothing, True, Nothing)

            ' Copying a plain user shows no confirmation; only a group copy does.
            If rowUserTarget.FieldData("98800", Nothing).ValueString.Equals("group") Then
                ShowHint(_T("Die Gruppenrechte und Funktionen wurden kopiert.", Nothing))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the stored "Main_ProcessesRights" configuration, then builds the tabs in this order:
    ''' Prozesse, Benutzer, the license-gated API-User tab, then Batchjobs. Any exception is shown
    ''' via ShowError, and InitTree is then not reached.
    ''' </summary>
    Protected Overrides Sub LoadDataExplorer(ByVal ctrDataExplorer As ucDataExplorer)
        Try
            With ucDataExplorer.Configuration.Deserialize(mdCustomForm.GetCustomForm(DataBlock, "Main_ProcessesRights").XML)
                ' The stored settings are applied only when deserialization yields a Config.
                If .Config IsNot Nothing Then SetConfiguration(.Config)
            End With

            Dim oConfg As New ucDataExplorer.Configuration
            Dim oTabDef As New ucDataExplorer.TabDefinition

            oTabDef.Text = "Prozesse"
            ' Columns shown for process rows of table A0 at the first tree level.
            oTabDef.RealLevels(0)(0).Fields = {"A0800", "A0000"}
            oTabDef.RealLevels(0)(0).Table = "A0"
            oTabDef.RealLevels(0)(0).Icon = xtbl.PZ.Table.Icon
            oTabDef.RealLevels(0)(0).Header = "Prozess_Kopfzeile"
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabProzesse", "Allgemein", "Prozess_Allgemein", Nothing))
            ' The designer page gets its own frmProcessDesigner bound to this explorer;
            ' mnuSearchProcess looks this page up by the name "TabProzessDesigner".
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabProzessDesigner", "Designer", New frmProcessDesigner(ctrDataExplorer)))
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabProcessConfig", SYSTEM_CONFIG_TAB_HEADER, SYSTEM_CONFIG_CUSTOM_FORM, Nothing))
            oTabDef.Name = "TabMainProzesse"

            oConfg.Tabs.Add(oTabDef)
            ' The finished process tab is already in oConfg, so the variable can be reused for the
            ' next tab.
            oTabDef = New ucDataExplorer.TabDefinition

            oTabDef.Text = "Benutzer"
            oTabDef.RealLevels(0)(0).Fields = {"98000", "98800"}
            oTabDef.RealLevels(0)(0).Table = "98"
            oTabDef.RealLevels(0)(0).Icon = xtbl.US.Table.Icon
            oTabDef.RealLevels(0)(0).Header = "Rechte_Kopfzeile"
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBenutzerAllgemein", "Allgemein", "Benutzer_Allgemein", Nothing))
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabRechteDetails", "Rechte", "Rechte_Details", Nothing))
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabBenutzerGruppenmitglieder", "Gruppenmitglieder", "Benutzer_Gruppenmitglieder", "9A", "9A800,9A500", "9A800", "", "", False, Nothing, Nothing, -1))

            Dim pageDescriptorStack As ucDataExplorer.clPageList.clPageDescriptorStack

            ' Starts empty and then holds two pages: Active Directory groups and user groups.
            pageDescriptorStack = New ucDataExplorer.clPageList.clPageDescriptorStack("TabBenutzerGruppenmitglieder", "Benutzergruppen", New ucDataExplorer.clPageList.clPageDescriptor() {})

            pageDescriptorStack.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBenutzerADGruppen", "Activedirectory Gruppen", "Benutzer_ActiveDirectoryGroups", Nothing))
            pageDescriptorStack.Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabBenutzerGruppen", "Benutzergruppen", "Benutzer_Benutzergruppen", "9A", "9A698", "9A698", "9A800,@98000", "9A800,@98000", True, Nothing, Nothing, -1))

            oTabDef.RealLevels(0)(0).Pages.Add(pageDescriptorStack)

            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabRechteEffektiveRechte", "Effektive Rechte", "Rechte_EffektiveRechte", Nothing))
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabRechteBenutzerFunktionen", "Mein Menü", "Benutzer_Funktionen", Nothing))
            ' The individual-parameter page is added only when the lookup list exists and has at
            ' least one entry. Its keys are appended to the filter; for example, keys X and Y give
            ' "9I800,X,Y".
            If Not LookupList.GetList("BackOfficeUserParameter", False, "") Is Nothing AndAlso LookupList.GetList("BackOfficeUserParameter", False, "").Any Then
                oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabRechteBenutzerIndividualSettings", "Individuelle Parameter", "User_Parameter", "9I", String.Join(",", {"9I000", "9I800", "9I801"}), "9I800", "9I800," & String.Join(",", LookupList.GetList("BackOfficeUserParameter", False, "").Select(Function(oEntry) oEntry.Key).ToArray), "", False, "", Nothing, -1))
            Else
                Dim sMsg = _T("Es wurden im System keine individuellen Parameter konfiguriert.", Nothing)
                ' In production the missing configuration is only logged; other environments show
                ' the message through ShowInfoOnce.
                If Settings.DBProps.Environment = enEnvironmentType.PRODUCTION Then
                    mdLogger.LogError("frmFrameProzesse.LoadDataExplorer", sMsg, Nothing)
                Else
                    ShowInfoOnce(Me, sMsg)
                End If
            End If

            ' Lists the same 98800 type values as the API-User tab's filter, each prefixed with
            ' "!".
            oTabDef.RealLevels(0)(0).StaticFilter = "98800,!mimevelOnlineAPI+98800,!API-Backoffice+98800,!API-Frontdesk+98800,!API-Backoffice"
            oTabDef.Name = "TabMainRechte"
            oConfg.Tabs.Add(oTabDef)

            ' The API-User tab is built only if at least one of the three licenses is present.
            If LicenseCheckPositive(eAgentur.mdLicense.enLicenseTask.StartOpenDataImport) OrElse _
                LicenseCheckPositive(eAgentur.mdLicense.enLicenseTask.StartMimevelLive) OrElse
                LicenseCheckPositive(eAgentur.mdLicense.enLicenseTask.StartMimevelOnline) Then
                oTabDef = New ucDataExplorer.TabDefinition

                oTabDef.Text = "API-User"
                oTabDef.RealLevels(0)(0).Fields = {"98000", "98800"}
                oTabDef.RealLevels(0)(0).Table = "98"
                oTabDef.RealLevels(0)(0).Icon = xtbl.US.Table.Icon
                oTabDef.RealLevels(0)(0).Header = "Rechte_Kopfzeile"
                oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBenutzerAllgemein", "Allgemein", "Benutzer_Allgemein", Nothing))
                oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabRechteDetails", "Rechte", "Rechte_Details", Nothing))
                oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabRechteEffektiveRechte", "Effektive Rechte", "Rechte_EffektiveRechte", Nothing))
                oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabxpectoOnlineAPIUserParameters", "Parameter", "User_mimevelOnlineAPIParameters", "9I", String.Join(",", {"9I000", "9I800", "9I801"}), "9I800", "", "", False, "", Nothing, -1))
                Dim oLoginsDetails As New ucDataExplorer.clPageList.clPageDescriptorMasterDetail("TabxpectoOnlineAPIUserLogins", "Authentifizierung", "User_mimevelOnlineAPILogin", "45", String.Join(",", {"45000", "45804", "45808"}), "45804", "", "", False, "", Nothing, -1)
                ' Limits the authentication page to one login row.
                oLoginsDetails.MaxRows = 1
                oTabDef.RealLevels(0)(0).Pages.Add(oLoginsDetails)
                ' Lists the API user type values of field 98800, joined with "|".
                oTabDef.RealLevels(0)(0).StaticFilter = "98800,mimevelOnlineAPI|98800,API-Backoffice|98800,API-Frontdesk|98800,API-OpenData"
                oTabDef.Name = "TabMainAPIUsers"
                oConfg.Tabs.Add(oTabDef)
            End If

            oTabDef = New ucDataExplorer.TabDefinition

            oTabDef.Text = "Batchjobs"
            oTabDef.RealLevels(0)(0).Fields = {"9D000", "9D800", "9D801", "9D802", "9D803"}
            oTabDef.RealLevels(0)(0).Table = "9D"
            oTabDef.RealLevels(0)(0).Icon = xtbl.BJ.Table.Icon
            oTabDef.RealLevels(0)(0).Header = "Batchjob_Kopfzeile"
            oTabDef.RealLevels(0)(0).Pages.Add(New ucDataExplorer.clPageList.clPageDescriptorCustomForm("TabBatchJobAllgemein", "Allgemein", "Batchjob_Allgemein", Nothing))
            oTabDef.Name = "TabMainBatchjobs"
            oConfg.Tabs.Add(oTabDef)

            ' The tree is built only from the configuration assembled in this method.
            ctrDataExplorer.InitTree(oConfg, Nothing, True)

        Catch exc As Exception
            ShowError(exc, Nothing, True)
        End Try
    End Sub


    ''' <summary>
    ''' For table 98 in the API-User tab, fills field 98800 from the licenses before the base class
    ''' adds the record. The tab is recognised either by the passed tab name or by the active tab's
    ''' name, and "?." lets a missing active tab simply not match. Other tables pass through
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub AddNewRecord(strTableID As String, strTabName As String, Optional ByVal oDefaultValues As clRowData = Nothing)
        If strTableID = "98" Then
            If MakeText(strTabName).Equals("TabMainAPIUsers") OrElse "TabMainAPIUsers".Equals(DataExplorer.ActiveTab?.TabDef?.Name) Then
                ' Without caller defaults, a new US row marked as prepared for adding carries the
                ' type.
                If oDefaultValues Is Nothing Then
                    oDefaultValues = New clRowData(xtbl.US.Table)
                    oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
                End If
                ' The licenses are checked in a fixed priority: with both mimevelLive and
                ' mimevelOnline present, the type becomes "API-Backoffice".
                If LicenseCheckPositive(eAgentur.mdLicense.enLicenseTask.StartMimevelLive) Then
                    oDefaultValues.SetFieldData("98800", "API-Backoffice", False)
                ElseIf LicenseCheckPositive(eAgentur.mdLicense.enLicenseTask.StartMimevelOnline) Then
                    oDefaultValues.SetFieldData("98800", "API-Frontdesk", False)
                ElseIf LicenseCheckPositive(eAgentur.mdLicense.enLicenseTask.StartOpenDataImport) Then
                    oDefaultValues.SetFieldData("98800", "API-OpenData", False)
                Else
                    ' The exception is thrown before the base call, so no record is added.
                    Throw New mimevel.common.Exceptions.MimevelException("Es kann keine API User angelegt werden, es muss mindestens eine Lizenz für mimevelLive, mimevelOnline oder den OpenData import vorhanden sein.")
                End If
            End If
        End If
        MyBase.AddNewRecord(strTableID, strTabName, oDefaultValues)
    End Sub

    Public Sub mnuCopyRights(ByVal sender As Object)
        Try
            ' Like the other menu handlers, this ignores sender and reports any exception through
            ' ShowError.
            CopyRights()
        Catch exc As Exception
            ShowError(exc, Nothing, True)
        End Try
    End Sub

    Public Sub mnuFillStoreUsers(ByVal sender As Object)
        Try
            clUserLocal.StoreUsers(DataBlock)
            ' Requeries the table 98 tab's tree so that the stored users appear.
            DataExplorer.GetTab("98", -1, Nothing).FilterTree.Requery()
        Catch exc As Exception
            ShowError(exc, Nothing, True)
        End Try
    End Sub

    Public Sub mnuImportProcess(ByVal sender As Object)
        Try
            Dim dlg As New clCommonDialog()
            Dim strFileName As String = Nothing

            ' strFileName is read after the call, so the dialog fills it; the filter allows only
            ' XML files.
            If dlg.VBGetOpenFileName(strFileName, "", True, False, False, False, "Prozess (*.xml)|*.xml", 1, "", "", Nothing) Then
                ' The file is decoded as UTF-8 and parsed into rows, and the imported process row
                ' is then selected in the explorer.
                Dim strContent As String = System.Text.Encoding.UTF8.GetString(LoadFile(strFileName, Integer.MaxValue))
                Dim rowNewProcess As clRowData = clProcess.ImportProcess(DataBlock, clRowData.RowListFromValidXML(strContent, True))
                DataExplorer.SelectItem(rowNewProcess, False)
            End If
        Catch exc As Exception
            ShowError(exc, Nothing, True)
        End Try
    End Sub

    Public Sub mnuExportProcess(ByVal sender As Object)
        Try
            Dim dlg As New clCommonDialog()

            ' Export requires a selected process row of table A0.
            If DataExplorer.ActiveTab.SelectedItem.Table.TableID <> "A0" Then
                ShowHint(_T("Bitte wählen Sie einen Prozess aus.", Nothing))
                Exit Sub
            End If

            Dim process As clRowData = DataBlock.GetRow(DataExplorer.ActiveTab.SelectedItem, True, False)
            ' The suggested file name is field A0800 plus ".xml"; if the field is Nothing, VB
            ' concatenation yields just ".xml".
            Dim strProcessFileName As String = process.FieldData("A0800", Nothing).ValueStringNullable & ".xml"

            If dlg.VBGetSaveFileName(strProcessFileName, "", True, "Prozess (*.xml)|*.xml", 1, "", "", "") Then
                ' The exported process text is written as UTF-8 bytes to the chosen path.
                WriteBinaryFile(strProcessFileName, System.Text.Encoding.UTF8.GetBytes(clProcess.ExportProcess(DataBlock, process)))
            End If
        Catch exc As Exception
            ShowError(exc, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the process that contains a searched state or action, opens its designer and
    ''' highlights the item.
    ''' </summary>
    Public Sub mnuSearchProcess(ByVal sender As Object)
        Try
            Dim frmSearch As New frmSearchProcessStateOrActionDialog()

            If frmSearch.ShowDialog(Me) = DialogResult.OK Then
                Dim strProcessID As String = Nothing

                Dim strKey As String = frmSearch.SearchText
                If frmSearch.SearchedObjectType = "A2" Then
                    ' For type A2, the search text is first mapped through A2000 to the A26A1
                    ' value, which then serves as the A1 key.
                    strKey = MakeText(DataBlock.GetDom("A26A1", enDOMFunction.DOMFirst, "A2000," & frmSearch.SearchText, Nothing, Nothing, False))
                End If
                ' Looks up the A16A0 process ID for the A1000 key; an empty result leads to the
                ' not-found message.
                strProcessID = MakeText(DataBlock.GetDom("A16A0", enDOMFunction.DOMFirst, "A1000," & strKey, Nothing, Nothing, False))

                If IsNotEmpty(strProcessID) Then
                    DataExplorer.SelectItem(New clRowIdentifier(strProcessID, xtbl.PZ.Table), False)
                    DataExplorer.GetTab("A0", -1, Nothing).ActiveDataPane.TryShowTab("TabProzessDesigner")
                    ' Takes the first control of the active page; TryCast yields Nothing if that
                    ' control is not the designer, and the item is then not selected.
                    Dim oProcessDesigner = TryCast(DataExplorer.GetTab("A0", -1, Nothing).ActiveDataPane.ActiveTab.Controls(0), frmProcessDesigner)
                    ' The designer receives the original search text, not the mapped key.
                    If oProcessDesigner IsNot Nothing Then oProcessDesigner.SelectProcessItem(frmSearch.SearchedObjectType, frmSearch.SearchText)
                Else
                    MessageBox.Show(_T("Der gesuchte Wert wurde nicht gefunden.", Nothing))
                End If
            End If
        Catch exc As Exception
            ShowError(exc, Nothing, True)
        End Try
    End Sub

    Public Sub mnuPrintPreview(ByVal sender As Object)
        ' Passes True to DoPrintAndPreview for the preview variant.
        DoPrintAndPreview(True)
    End Sub
#End Region
End Class
