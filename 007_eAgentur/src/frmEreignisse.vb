' Lists the event references attached to the record shown in the data explorer, and lets the user
' add, edit, delete and export them. Fill collects the parent row identifiers of the current
' record, keeps them in the mri* fields, loads the matching references through GetEvents and binds
' them to gridEvents. It then has CreateAddEventOptions build the level choices that btnAdd_Click
' offers. Adding and editing both go through ShowItemEditDialog, which copies the event's fields
' into a nested custom-form dialog and, on OK, copies changed fields and files back. Changes stay
' in moItems and mcolDeletedFiles until Save writes them in bulk.
Imports eAgentur.Net.Tools

Partial Public Class frmEreignisse
    Inherits frmDataPaneForm
    Implements ICustomFormRelatedSavable, INotificationListener

    ''' <summary>
    ''' Nested custom-form dialog used by ShowItemEditDialog to edit one event reference together
    ''' with its event and files; it reads from and writes into the DataBlock it was built with.
    ''' </summary>
    Class frmEditEventItemDialog
        Inherits frmCustomFormDialog

        Sub New(oDataBlock As clDataBlock, strCustomFormName As String, strTitle As String, Optional strInitTag As String = "", Optional bShowOKCancel As Boolean = False)
            MyBase.New(oDataBlock, strCustomFormName, strTitle, strInitTag, bShowOKCancel, True)
        End Sub

        ''' <summary>
        ''' Must be assigned before ShowAndFill, because ShowAndFill enumerates the array directly;
        ''' ShowItemEditDialog sets it from the event's NewFiles.
        ''' </summary>
        WriteOnly Property colUnsavedFiles As clFile()
            Set(value As clFile())
                Me.arrUnsavedFiles = value
            End Set
        End Property

        Private arrUnsavedFiles As clFile()

        ''' <summary>
        ''' Loads the rows behind oRI into the DataBlock and fills the form, adds unsaved files to
        ''' the Files list, adjusts a few controls, and then shows the dialog modally or
        ''' non-modally.
        ''' </summary>
        Overrides Function ShowAndFill(Optional oRI As clRowIdentifier = Nothing, Optional bModal As Boolean = False, Optional oControlData As Dictionary(Of String, Object) = Nothing, Optional ParentWindow As Form = Nothing) As DialogResult
            ' The progress indicator is disposed at End Using, so it covers only the row loading
            ' and form filling, not the time the dialog stays open.
            Using frmIndeterminatedProgress.ShowProgress(ParentWindow)
                If oRI IsNot Nothing Then
                    ' For a table "20" identifier, the customer row of the contract is loaded
                    ' first, so customer fields are in the DataBlock before Fill runs.
                    If oRI.Table.TableID = "20" Then
                        If IsNotEmpty(oRI.Key) Then
                            Dim oContract = New clContract(DataBlock, oRI.Key, oRI.Owner)
                            DataBlock.GetRow(oContract.GetCustomer().Identifier, True, False)
                        End If
                    End If

                    ' The row is loaded before Fill so the form reads current data; a row still
                    ' prepared for adding marks the form as a new record.
                    DataBlock.GetRow(oRI, False, False)
                    moCF.Fill(clDataBlock.enFillMode.enFillAll, oRI, oControlData)
                    If CType(oRI, clRowData).Status = clRowData.enRowStatus.enPreparedForAdding Then
                        moCF.IsNewRecord = True
                    End If
                Else
                    ' Without an identifier, only descriptions and lists are filled and no record
                    ' data is loaded.
                    moCF.Fill(clDataBlock.enFillMode.enFillDescAndLists, Nothing, oControlData)
                End If

            End Using

            ' Files not yet saved have no stored rows, so each is turned into a row from its
            ' properties and appended to the Files master-detail list so the user can see and edit
            ' it.
            Dim oMasterDetails = moCF.Controls.Find("Files", True).OfType(Of ucMasterDetail)().First()
            If oMasterDetails IsNot Nothing Then
                For Each oFile In arrUnsavedFiles
                    oFile.FillRowFromProperties()
                    oMasterDetails.moRows.Add(New ucMultiRowControl.clMasterDetailRow(oFile.Row))
                Next
            End If

            ' With enDalmeRia, the event combo box is preset from the 7K800 entry that
            ' ShowItemEditDialog adds when the event has a type; otherwise the Complaints group is
            ' enabled only when the parent window is a frmEreignisse.
            If Software = enSoftware.enDalmeRia Then
                Dim oComboEvent = moCF.Controls.Find("Ereignis", True).OfType(Of ucCustomFormComboBox)().First()
                If oComboEvent IsNot Nothing Then
                    If (oControlData.ContainsKey("7K800")) Then
                        oComboEvent.Text = MakeText(oControlData.Item("7K800"))
                    End If
                End If
            Else
                Dim oComplaintGroupBox = (Me.Controls.Find("Complaints", True)).First
                If (oComplaintGroupBox IsNot Nothing) Then
                    If (TypeOf oComplaintGroupBox Is System.Windows.Forms.GroupBox) Then
                        Dim oComplaintGroupBoxObject = DirectCast(oComplaintGroupBox, Windows.Forms.GroupBox)
                        If ((ParentWindow IsNot Nothing) AndAlso (TypeOf ParentWindow Is frmEreignisse)) Then
                            oComplaintGroupBoxObject.Enabled = True
                        Else
                            oComplaintGroupBoxObject.Enabled = False
                        End If
                    End If
                End If
            End If

            ' A modal call returns the user's choice; a non-modal call returns OK at once, before
            ' the user has acted.
            Dim arrResult As DialogResult
            If bModal = True Then
                arrResult = ShowDialogWithPos(ParentWindow)
            Else
                ShowWithPos(ParentWindow)
                arrResult = Windows.Forms.DialogResult.OK
            End If
            Return arrResult
        End Function

        ''' <summary>
        ''' Runs on every close, whichever button was used, and writes each field of the dialog back
        ''' into the shared DataBlock after the base handling.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)

            For Each oFieldData In GetFieldData()
                Me.DataBlock.SetFieldData(oFieldData)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The values double as return codes of the choice dialogs built in CreateAddEventOptions;
    ''' btnAdd_Click matches them in its Select Case. Abbort has no case there, so choosing it adds
    ''' nothing. Each value must stay distinct.
    ''' </summary>
    Private Enum enEventLevel As Integer
        Address = 1000
        Agent = 2000
        Customer = 3000
        Holding = 4000
        Contract = 5000
        Mandator = 6000
        Issuer = 7000
        Product = 8000
        Distributor = 9000
        ProductTariff = 10000
        [Event] = 90000
        Abbort = 100000
    End Enum

    ''' <summary>
    ''' Rebuilt by every Fill; items removed by btDelete_Click go to its Deleted collection and are
    ''' only deleted in the database by Save.
    ''' </summary>
    Dim moItems As New clBindingListView(Of clEventReference)
    ''' <summary>
    ''' Files removed in edit dialogs are collected here and physically deleted at the end of Save.
    ''' </summary>
    Dim mcolDeletedFiles As New List(Of clFile)
    ''' <summary>
    ''' Starts as True; Fill sets it to True while it rebuilds and then restores the earlier value
    ''' rather than forcing False.
    ''' </summary>
    Dim mbBlockUpdates As Boolean = True
    ''' <summary>
    ''' These identifiers hold the parents of the record from the last Fill, one per table;
    ''' ClearCurrentIdentifiers resets them all to Nothing first, so a table missing from the
    ''' parents stays Nothing. The Ask* functions and btnAdd_Click read them.
    ''' </summary>
    Dim mriCustomer As clRowIdentifier = Nothing
    Dim mriContract As clRowIdentifier = Nothing
    Dim mriCarer As clRowIdentifier = Nothing
    Dim mriAddress As clRowIdentifier = Nothing
    Dim mriMandator As clRowIdentifier = Nothing
    Dim mriIssuer As clRowIdentifier = Nothing
    Dim mriDistributor As clRowIdentifier = Nothing
    Dim mriProduct As clRowIdentifier = Nothing
    Dim mriProductTariff As clRowIdentifier = Nothing
    ''' <summary>
    ''' Option strings for the level dialog; CreateAddEventOptions always ends the list with
    ''' Abbrechen.
    ''' </summary>
    Dim mcolAddOptions As New List(Of String)

    ''' <summary>
    ''' Constructor used by the designer; it builds the controls and marks the form initialized.
    ''' </summary>
    Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponentInternal()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Initialized = True

    End Sub

    ''' <summary>
    ''' Translates the controls and sets tooltips and the title once the form loads.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)

        ToolTips.SetToolTip(btAdd, mdGlobals._T("Neues Ereignis erzeugen"))
        ToolTips.SetToolTip(btDelete, mdGlobals._T("Löscht das ausgewählte Ereignis"))
        ToolTips.SetToolTip(btReEditDocument, mdGlobals._T("Öffnet das archivierte Word-Dokument zur erneuten Bearbeitung und Druck"))
        ToolTips.SetToolTip(btExport, mdGlobals._T("Ereignise exportieren"))
        ' Deleting touches references, events and files, so the button is enabled only with save
        ' and delete rights on all three tables 7L, 7K and 7Q; btDelete_Click repeats the same
        ' check.
        btDelete.Enabled = (RightsManager.CheckRightSaveAllow("7L") AndAlso RightsManager.CheckRightDeleteAllow("7L") AndAlso
                            RightsManager.CheckRightSaveAllow("7K") AndAlso RightsManager.CheckRightDeleteAllow("7K") AndAlso
                            RightsManager.CheckRightSaveAllow("7Q") AndAlso RightsManager.CheckRightDeleteAllow("7Q"))

        Me.SetTitle(_T("frmEreignisse"))
    End Sub

    ''' <summary>
    ''' Handles the form's Load event; when a non-system theme is active, the search box border is
    ''' removed.
    ''' </summary>
    Private Sub frmBarcodeInfo_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not clTheme.IsSystemTheme Then
            Me.SearchTextBox.BorderStyle = BorderStyle.None
        End If
    End Sub

    ''' <summary>
    ''' Constructor used when the form is hosted in a data explorer; the re-edit button is shown
    ''' only when the archive keeps an editable copy of documents.
    ''' </summary>
    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponentInternal()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Initialized = True

        btReEditDocument.Visible = Settings.DBProps.ArchiveKeepAdditionalEditableDocument.Value
    End Sub

    Private Sub InitializeComponentInternal()

        'Dieser Aufruf ist für den Designer erforderlich.
        Me.InitializeComponent()

        Me.btAdd.Image = mdGlobals.IconStore.GetImage("add", 16, clIconStore.enIconState.NormalIcon)
        Me.btDelete.Image = mdGlobals.IconStore.GetImage("delete", 16, clIconStore.enIconState.NormalIcon)
        Me.btExport.Image = mdGlobals.IconStore.GetImage("documentupload", 16, clIconStore.enIconState.NormalIcon)
        Me.btReEditDocument.Image = mdGlobals.IconStore.GetImage("word", 16, clIconStore.enIconState.NormalIcon)

        Me.gridEvents.SearchTextBoxControl = Me.SearchTextBox

        clNotificationBroker.Register(clEvent_New.cstrListChanged, Me)

    End Sub

    ''' <summary>
    ''' Writes pending changes in two phases: first one bulk for all remaining references, their
    ''' events and files, then a pass over deleted references that deletes their linked rows,
    ''' possibly their events, and finally the collected files.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing) Implements ICustomFormRelatedSavable.Save
        Dim oBulk = New clRowObjectsBulk()

        ' Every reference still in the list is added to the same bulk, so all of them go to the
        ' database in a single Save call.
        For Each oEventReference In moItems
            oEventReference.SaveBulk(oBulk)
            If oEventReference.Event IsNot Nothing Then
                oEventReference.Event.SaveBulk(oBulk)
                oEventReference.Event.SaveFilesBulk(oBulk)
            End If
        Next
        oBulk.Save(Me.DataBlock)

        ' For each deleted reference, its EM rows are selected by the reference identifier against
        ' fields 7J800, 7J801 and 7J802 and deleted in their own bulk before the reference itself.
        For Each oER In moItems.Deleted
            Dim sqlDOMForER = New clSQLQueryNew(xtbl.EM.Table, enSqlFlags.None)
            sqlDOMForER.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oER.Identifier, "7J800", "7J801", "7J802"))

            Dim oBulkER = New clRowObjectsBulk()
            For Each oRowData In sqlDOMForER.GetRowDataList(DataBlock)
               oRowData.DeleteBulk(oBulkER)
            Next
            oBulkER.Save(Me.DataBlock)

            ' Counts, through the DataBlock's DOM function, the 7L67K entries that carry this
            ' reference's EreignisID.
            Dim intDOMCount = mdTypes.MakeInt(DataBlock.GetDom("7L67K", enDOMFunction.DOMCount, {New String() {"7L67K", oER.EreignisID}}))

            ' With a count of 1, this reference is the only one pointing at the event, so the
            ' event is deleted and its files are queued; with a count of 2 or more, the event is
            ' kept for the other references.
            If intDOMCount = 1 Then
               mcolDeletedFiles.AddRange(oER.Event.Files)
               oER.Event.Delete()
            End If
            oER.Delete()
        Next

        'Alle noch vorhandenen Dateien tatsächlich löschen, wenn der Datensatz nicht aktiv bleibt
        For Each oFile In mcolDeletedFiles
            ' Runs after all references are processed, so files queued here and by
            ' ShowItemEditDialog are deleted together.
            oFile.Delete()
        Next

        ' Drops the ER, EE, FI and EM rows held in the DataBlock, so rows from this save are not
        ' left in the shared block.
        Me.DataBlock.Rows.Remove(xtbl.ER.Table)
        Me.DataBlock.Rows.Remove(xtbl.EE.Table)
        Me.DataBlock.Rows.Remove(xtbl.FI.Table)
        Me.DataBlock.Rows.Remove(xtbl.EM.Table)
    End Sub

    ''' <summary>
    ''' Loads the rows that an event reference points at into oDataBlock, so that a form opened on
    ''' the reference finds its target and its parents.
    ''' </summary>
    Public Shared Sub SetParentRowIDsInDataBlock(oDataBlock As clDataBlock, riEventReference As clRowIdentifier)
        Dim oER As New clEventReference(oDataBlock, oDataBlock.GetRow(riEventReference, False, False))

        If oER.Target IsNot Nothing AndAlso Not oER.Target.IsEmpty() Then
            oDataBlock.GetRow(oER.Target, False, False)
        End If

        ' The target table decides which parent rows follow: "10" loads a KU row, "20" and "80"
        ' set contract and customer identifiers, "50" loads a BE row and "H0" an MO row.
        If oER.TargetTable = "10" Then
            oDataBlock.GetRow(New clRowIdentifier(oER.TargetID, oER.TargetOwner, xtbl.KU.Table), False, False)
        ElseIf oER.TargetTable = "20" Then
            ' For table "20", the BN identifier starts with an empty key and is completed from the
            ' contract's field 20610 once the contract identifier is set.
            Dim riVT = New clRowIdentifier(oER.TargetID, oER.TargetOwner, xtbl.VT.Table)
            Dim riBN = New clRowIdentifier("", oER.TargetOwner, xtbl.BN.Table)

            If Not riVT.IsEmpty() Then
                oDataBlock.SetUniqueID(riVT)
            End If

            ' Only when the BN key is still empty and a contract exists; 20610 is read after
            ' SetUniqueID on the contract, so it comes from that contract.
            If riBN.IsEmpty() AndAlso Not riVT.IsEmpty() Then
                riBN.Key = oDataBlock("20610").ValueString
            End If

            If Not riBN.IsEmpty() Then
                oDataBlock.SetUniqueID(riBN)
            End If

            ' The KU identifier takes the BN key and, as owner, the Coalesce of fields 80710 and
            ' 20710.
            Dim riKU = New clRowIdentifier(riBN.Key, Coalesce(oDataBlock("80710").ValueString,
                                                              oDataBlock("20710").ValueString), xtbl.KU.Table)
            If Not riKU.IsEmpty() Then
                oDataBlock.SetUniqueID(riKU)
            End If
        ElseIf oER.TargetTable = "80" Then
            ' For table "80", the target itself is the BN identifier, and the KU owner comes from
            ' field 80710 only.
            Dim riBN = New clRowIdentifier(oER.TargetID, oER.TargetOwner, xtbl.BN.Table)
            Dim riKU = New clRowIdentifier(riBN.Key, oDataBlock("80710").ValueString, xtbl.KU.Table)
            If Not riKU.IsEmpty() Then
                oDataBlock.SetUniqueID(riKU)
            End If
        ElseIf oER.TargetTable = "50" Then
            oDataBlock.GetRow(New clRowIdentifier(oER.TargetID, oER.TargetOwner, xtbl.BE.Table), False, False)
        ElseIf oER.TargetTable = "H0" Then
            oDataBlock.GetRow(New clRowIdentifier(oER.TargetID, oER.TargetOwner, xtbl.MO.Table), False, False)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the list for oIdentifier: resets and reassigns the parent identifiers, picks the
    ''' grid columns, reloads events while keeping the selection, and rebuilds the add options.
    ''' </summary>
    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        ' The UI change runs on the control's thread if needed; grpActions is hidden for
        ' enDalmeRia with "H0" or for any table outside the listed set, and is never shown again
        ' here.
        Me.InvokeIfRequired(
            Sub()
                If Software = enSoftware.enDalmeRia AndAlso IsOneOf(oIdentifier.TableID, "H0") Then
                    grpActions.Visible = False
                ElseIf IsOneOf(oIdentifier.TableID, "10", "80", "20", "B0", "50", "2A", "21", "29", "23") = False Then
                    grpActions.Visible = False
                End If
            End Sub)

        ' The old flag value is kept so a nested Fill does not release updates early.
        Dim bBlockOld = mbBlockUpdates
        mbBlockUpdates = True

        '1. Alle CurrentIdentifieres auf null setzen. Wenn die Kopfdaten geladen sind, werden diese danach wieder gesetzt.
        ClearCurrentIdentifiers()

        ' The product list of the record is needed later by CreateAddEventOptions for the
        ' Beteiligung and Vertrag levels.
        Dim colProducts As List(Of String) = clArchiveManager.GetProductList(Me.DataBlock, oIdentifier)

        ' The selection is read before rebinding so it can be restored after the new list is
        ' bound.
        Dim colSelectedRows = gridEvents.SelectedIdentifiers
        Dim arrParentRowIDs As IEnumerable(Of clRowIdentifier) = clArchiveManager.GetParentRowIDs(Me.DataBlock, oIdentifier)

        ' For table "B0", products of parents from "10" and "50" are added too, so a B0 record can
        ' offer levels that depend on products.
        If oIdentifier.TableID = "B0" Then
            For Each oId In arrParentRowIDs
                If IsAnyOf(oId.TableID, "10", "50") Then
                    colProducts.AddRange(clArchiveManager.GetProductList(Me.DataBlock, oId))
                End If
            Next
        End If
        MyBase.Fill(nMode, oIdentifier)

        ' A "B0" or "2A" record is itself the address or issuer; any other record takes its
        ' identifiers from the parents, and a later parent of the same table overwrites an earlier
        ' one.
        If oIdentifier IsNot Nothing AndAlso oIdentifier.TableID = "B0" Then
            Me.mriAddress = oIdentifier
        ElseIf oIdentifier IsNot Nothing AndAlso oIdentifier.TableID = "2A" Then
            Me.mriIssuer = oIdentifier
        Else
            For Each oParentRowsID In arrParentRowIDs
                Select Case oParentRowsID.TableID
                    Case "B0"
                        Me.mriAddress = oParentRowsID
                    Case "10"
                        Me.mriCustomer = oParentRowsID
                    Case "20"
                        Me.mriContract = oParentRowsID
                    Case "50"
                        Me.mriCarer = oParentRowsID
                    Case "H0"
                        Me.mriMandator = oParentRowsID
                    Case "2A"
                        Me.mriIssuer = oParentRowsID
                    Case "23"
                        Me.mriDistributor = oParentRowsID
                    Case "21"
                        Me.mriProduct = oParentRowsID
                    Case "29"
                        Me.mriProductTariff = oParentRowsID
                End Select
            Next
        End If

        ' The column layout depends on the software and the record table; any table not named here
        ' uses MainColumns.
        Dim oColumncongif As XElement = Nothing
        If Software = enSoftware.enDalmeRia AndAlso IsOneOf(oIdentifier.TableID, "H0") Then
            oColumncongif = Configuration.GetConfig("MainColumns_dalmeRia")
        ElseIf IsOneOf(oIdentifier.TableID, "2A", "21", "29") Then
            oColumncongif = Configuration.GetConfig("CorporationColumns")
        ElseIf IsOneOf(oIdentifier.TableID, "23") Then
            oColumncongif = Configuration.GetConfig("DistributorColumns")
        Else
            oColumncongif = Configuration.GetConfig("MainColumns")
        End If
        Me.gridEvents.ColumnConfiguration = oColumncongif

        ' Each Fill replaces moItems with a new list, so Deleted entries from before are no longer
        ' in the bound list.
        Me.moItems = GetEvents(Me.DataBlock, arrParentRowIDs, chkShowChilds.Checked)
        Me.gridEvents.DataSource = moItems
        ' The earlier selection is restored by identifier; if none of those rows is still present,
        ' the first row is selected.
        Me.gridEvents.SelectedIdentifiers = colSelectedRows
        If Me.gridEvents.SelectedItem Is Nothing Then
            Me.gridEvents.SelectFirstRow()
        End If

        '4. Updates wieder freigeben
        mbBlockUpdates = bBlockOld

        ' Runs after MyBase.Fill and GetEvents, with the same parent list that loaded the events.
        CreateAddEventOptions(arrParentRowIDs, colProducts)
    End Sub

    ''' <summary>
    ''' Builds the level choices for btnAdd_Click from the tables found among the parent
    ''' identifiers; each choice carries its enEventLevel value, and Abbrechen is always added last.
    ''' </summary>
    Private Sub CreateAddEventOptions(arrParentRowIDs As IEnumerable(Of clRowIdentifier), colProducts As List(Of String))
        mcolAddOptions.Clear()
        Dim oParentList As List(Of String) = New List(Of String)
        oParentList.AddRange(arrParentRowIDs.Select(Function(oId) oId.TableID))
        ' Address is offered whenever any parent comes from 10, 80, 20, B0, H0 or 50.
        If oParentList.Any(Function(strTableId) IsOneOf(strTableId, "10", "80", "20", "B0", "H0", "50")) Then
            mcolAddOptions.Add(mdGlobals._Option("Adresse", enEventLevel.Address))
        End If
        ' bIsIssuer is True when no parent comes from 2A, 21 or 23; only then is the plain
        ' Ereignis level offered.
        Dim bIsIssuer As Boolean = Not oParentList.Any(Function(strTableId) IsOneOf(strTableId, "2A", "21", "23"))
        If oParentList.Contains("50") Then
            mcolAddOptions.Add(mdGlobals._Option("Vertriebspartner", enEventLevel.Agent))
        End If
        If oParentList.Contains("10") Then
            mcolAddOptions.Add(mdGlobals._Option("Kunde", enEventLevel.Customer))
        End If
        ' Example: parents 10 and B0 with two products give Adresse, Kunde, Beteiligung, Vertrag,
        ' Ereignis and Abbrechen; with no products, Beteiligung and Vertrag are left out.
        If oParentList.Contains("80") OrElse (colProducts.Count > 0 AndAlso oParentList.Contains("10")) Then
            mcolAddOptions.Add(mdGlobals._Option("Beteiligung", enEventLevel.Holding))
        End If
        If oParentList.Contains("20") OrElse (colProducts.Count > 0 AndAlso oParentList.Contains("10")) Then
            mcolAddOptions.Add(mdGlobals._Option("Vertrag", enEventLevel.Contract))
        End If
        If oParentList.Contains("H0") Then
            mcolAddOptions.Add(mdGlobals._Option("Mandant", enEventLevel.Mandator))
        End If
        If oParentList.Contains("23") Then
            mcolAddOptions.Add(mdGlobals._Option("Abrechnungsfirma", enEventLevel.Distributor))
        End If
        If oParentList.Contains("2A") Then
            mcolAddOptions.Add(mdGlobals._Option("Gesellschaft", enEventLevel.Issuer))
        End If
        If oParentList.Contains("21") Then
            mcolAddOptions.Add(mdGlobals._Option("Produkt", enEventLevel.Product))
        End If
        If oParentList.Contains("29") Then
            mcolAddOptions.Add(mdGlobals._Option("Tarif", enEventLevel.ProductTariff))
        End If
        If bIsIssuer Then
            mcolAddOptions.Add(mdGlobals._Option("Ereignis", enEventLevel.Event))
        End If
        ' Abbrechen is always last, so a list of exactly two entries has one real level, which
        ' btnAdd_Click picks without asking.
        mcolAddOptions.Add(mdGlobals._Option("Abbrechen", enEventLevel.Abbort))
    End Sub

    ''' <summary>
    ''' Called at the start of Fill so identifiers from the previous record never survive into the
    ''' next one.
    ''' </summary>
    Private Sub ClearCurrentIdentifiers()
        mriCustomer = Nothing
        mriContract = Nothing
        mriCarer = Nothing
        mriAddress = Nothing
        mriMandator = Nothing
        mriIssuer = Nothing
        mriDistributor = Nothing
        mriProduct = Nothing
        mriProductTariff = Nothing
    End Sub

    ''' <summary>
    ''' Selects the reference by identifier and scrolls it into view.
    ''' </summary>
    Public Sub SelectRow(ri As clRowIdentifier)
        gridEvents.SelectedIdentifier = ri
        gridEvents.EnsureVisible(gridEvents.SelectedRow)
    End Sub

    ''' <summary>
    ''' Refills with the same FillBase so GetEvents runs again with the new child setting.
    ''' </summary>
    Private Sub chkShowChilds_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowChilds.CheckedChanged
        Fill(clDataBlock.enFillMode.enFillAll, FillBase)
    End Sub

    ''' <summary>
    ''' After a rebind the selection may change, so the re-edit button state is recomputed.
    ''' </summary>
    Private Sub gridEvents_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles gridEvents.DataBindingComplete
        UpdateCanReEditDocumentButton()
    End Sub

    ''' <summary>
    ''' Builds the OR filter for the parent identifiers; with no filter parts and no parent event
    ''' nothing is queried and an empty list comes back. Otherwise each hierarchical row becomes one
    ''' event reference.
    ''' </summary>
    Private Shared Function GetERs(oDataBlock As clDataBlock, arrParentRowIDs As IEnumerable(Of clRowIdentifier), bIncludeChilds As Boolean,
                                   Optional strParentEvent As String = "") As List(Of clEventReference)
        Dim arrRows As New List(Of clRowData)()
        Dim arr As New List(Of clEventReference)

        Dim oSqlFilter = clEventReference.GetOrFilterForER(oDataBlock, arrParentRowIDs)
        If oSqlFilter.Parts.Count = 0 AndAlso IsEmpty(strParentEvent) Then
            Return arr
        End If

        Dim oSqlERs As clSQLQueryNew = clEventReference.GetSQLForERs(oDataBlock, oSqlFilter, bIncludeChilds, strParentEvent, clEventReference.enFilesSelect.All)

        For Each oRow In oSqlERs.GetHierarchicalRowDataList(oDataBlock)
            arrRows.Add(oRow)
            arr.Add(New clEventReference(oDataBlock, oRow))
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Holt die Events, die zu einer Liste von ParentRowIDs passen.
    ''' </summary>
    Public Shared Function GetEvents(oDataBlock As clDataBlock, arrParentRowIDs As IEnumerable(Of clRowIdentifier), bIncludeChilds As Boolean) As clBindingListView(Of clEventReference)
        ' Reads the event ID from a "7L" parent's 7L67K field or from a "7K" parent's key; if
        ' several such parents exist, the last one wins.
        Dim oItems = New clBindingListView(Of clEventReference)
        Dim strErEreignisID As String = ""

        For Each oParentRowID In arrParentRowIDs
            If oParentRowID.TableID = "7L" Then
               Dim oRowEreignisMeldung = oDataBlock.QueryRow(oParentRowID, False)
               Dim oFieldData = oRowEreignisMeldung.FieldData("7L67K", Nothing)
               strErEreignisID = oFieldData.ValueString
            ElseIf oParentRowID.TableID = "7K" Then
                strErEreignisID = oParentRowID.Key
            End If
        Next

        ' References already in the list by Identifier are skipped, so each reference appears
        ' once.
        For Each oER In GetERs(oDataBlock, arrParentRowIDs, bIncludeChilds, strErEreignisID)
            If oItems.BaseList.Find(Function(oTestRef) oTestRef.Identifier.Equals(oER.Identifier)) Is Nothing Then
                oItems.Add(oER)
            End If
        Next
        ' Sorts newest first by StartDate, with Created descending as the tie-breaker.
        Dim oListSortDescriptionList = New List(Of ComponentModel.ListSortDescription)

        Dim oPropDescCollection = ComponentModel.TypeDescriptor.GetProperties(GetType(clEventReference))

        oListSortDescriptionList.Add(New ComponentModel.ListSortDescription(oPropDescCollection.Find("StartDate", False),
                                                                        ComponentModel.ListSortDirection.Descending))
        oListSortDescriptionList.Add(New ComponentModel.ListSortDescription(oPropDescCollection.Find("Created", False),
                                                                       ComponentModel.ListSortDirection.Descending))
        oItems.ApplySort(New ComponentModel.ListSortDescriptionCollection(oListSortDescriptionList.ToArray))
        Return oItems

    End Function

    ''' <summary>
    ''' Every reference uses the same custom form, whatever its content.
    ''' </summary>
    Private Shared Function GetEventCustomForm(oEventReference As clEventReference) As String
        Return "Ereignis_Allgemein"
    End Function

    ''' <summary>
    ''' The title depends on the target table; tables not listed keep the generic Ereignis
    ''' bearbeiten title.
    ''' </summary>
    Private Shared Function GetEventDialogTitle(oEventReference As clEventReference) As String
        Dim strTitle = "Ereignis bearbeiten"
        Select Case oEventReference.TargetTable
            Case "10"
                strTitle = _TF("Ereignis zum Kunden {0}", oEventReference.TargetID)
            Case "20"
                strTitle = _TF("Ereignis zum Vertrag {0}/{1})", oEventReference.TargetID, oEventReference.TargetOwner)
            Case "80"
                strTitle = _TF("Ereignis zur Beteiligung {0}", oEventReference.TargetOwner)
            Case "50"
                strTitle = _TF("Ereignis zum Vermittler {0}", oEventReference.TargetID)
            Case "H0"
                strTitle = _TF("Ereignis zum Mandanten {0}", oEventReference.TargetID)
        End Select
        Return strTitle
    End Function

    ''' <summary>
    ''' Edits one reference in a modal frmEditEventItemDialog; on OK it copies changed 7K fields and
    ''' file edits into the reference's event, reports each change to frmParent and collects removed
    ''' files in colDeletedFiles. A reference without an event yields Abort after an error message.
    ''' </summary>
    Public Shared Function ShowItemEditDialog(oDataBlock As clDataBlock, oEventReference As clEventReference, oItems As clBindingListView(Of clEventReference),
                                        Optional frmParent As frmManagedForm = Nothing, Optional colDeletedFiles As List(Of clFile) = Nothing, Optional arNewFile As clFile() = Nothing) As System.Windows.Forms.DialogResult
        Dim strForm As String
        Dim strTitle As String
        If oEventReference.Event Is Nothing Then
            mdTools.ShowError(_T("Es wurde eine Ereignisreferenz ohne Ereignis übergeben."))
            Return DialogResult.Abort
        End If
        strForm = GetEventCustomForm(oEventReference)
        strTitle = GetEventDialogTitle(oEventReference)

        Dim oDlgFrmREEditEvent = New frmEditEventItemDialog(oDataBlock, strForm, strTitle, "", True)

        ' EreignisMeldung direkt über Custom Form editieren
        Dim colControls As New Dictionary(Of String, Object)
        ' The event row is cloned into the EE slot of the DataBlock, so the form edits a copy and
        ' the event changes only through the copy-back after OK.
        oDataBlock.GetRow(oEventReference.Identifier, False, False)
        If oEventReference.Event IsNot Nothing Then
            oEventReference.Event.FillRowFromProperties()
            oDataBlock.Rows(xtbl.EE.Table) = oEventReference.Event.Row.Clone()
        Else
            oDataBlock.GetRow(New clRowIdentifier(oEventReference.EreignisID, xtbl.EE.Table), False, False)
        End If

        ' Each event property whose FieldIDs attribute has a readable 7K field known to the EE
        ' table gives an initial control value and a DataBlock field value.
        For Each oPropInfo In oEventReference.Event.GetType().GetProperties()
            For Each oAttribute In oPropInfo.GetCustomAttributes(False)
                If TypeOf oAttribute Is FieldIDs Then
                    Dim oFieldID = DirectCast(oAttribute, FieldIDs).GetAttribute("7K")

                    If (oFieldID IsNot Nothing) AndAlso oFieldID.CanGet AndAlso oFieldID.GetID.StartsWith("7K") Then
                        If (xtbl.EE.Table.FieldMap.ContainsKey(oFieldID.GetID)) Then
                            Dim oPropValue = oPropInfo.GetValue(oEventReference.Event, Nothing)
                            ' Date.MinValue means an unset date, so it is passed as Nothing and
                            ' the control stays empty.
                            If (oPropValue IsNot Nothing) AndAlso (TypeOf (oPropValue) Is Date) AndAlso (MakeDate(oPropValue) = Date.MinValue) Then
                                oPropValue = Nothing
                            End If
                            ' The control name is the real field name without its first three
                            ' characters; Dictionary.Add throws if two properties map to the same
                            ' name.
                            colControls.Add(xtbl.EE.Table.FieldMap(oFieldID.GetID).RealFieldName.Substring(3), oPropValue)
                            oDataBlock.SetFieldData(oFieldID.SetID, oPropValue)
                        End If
                    End If
                End If
            Next
        Next

        ' The owner and, when set, the event type under 7K800 are added; ShowAndFill reads 7K800
        ' to preset the event combo box.
        colControls.Add(xtbl.EE.Table.OwnerField.RealFieldName.Substring(3), oEventReference.Event.Owner)
        If Not String.IsNullOrEmpty(oEventReference.Event.Event) Then colControls.Add("7K800", oEventReference.Event.Event)

        oDlgFrmREEditEvent.colUnsavedFiles = oEventReference.Event.NewFiles.ToArray()
        Dim arrResult As DialogResult = oDlgFrmREEditEvent.ShowAndFill(oEventReference.Identifier, True, colControls, frmParent)
        If arrResult = DialogResult.OK Then
            ' Änderungen an der Ereignisreferenz übernehmen.
            For Each oFieldDataPair In oDlgFrmREEditEvent.GetFieldData()
                ' Only 7K fields whose value differs from the event are set, so unchanged fields
                ' do not raise Changed.
                If (oFieldDataPair.FieldID.StartsWith("7K")) AndAlso (Not clRowData.FieldDataEqual(oFieldDataPair, oEventReference.Event.GetFieldData(oFieldDataPair.FieldID))) Then
                    oEventReference.Event.SetField(oFieldDataPair)
                    If (frmParent IsNot Nothing) Then
                        frmParent.RaiseChanged(frmParent, oFieldDataPair)
                    End If
                End If
            Next

            ' Änderungen an den Dateien übernehmen
            Dim oFilesControl = oDlgFrmREEditEvent.Controls.Find("Files", True).First()
            ' Rows known to the event update changed fields of that file; unknown rows become new
            ' files; rows in Deleted remove their file from the event.
            If (TypeOf (oFilesControl) Is ucMasterDetail) Then
                Dim oMasterDetails = CType(oFilesControl, ucMasterDetail)
                For Each oMasterDetailRow In oMasterDetails.moRows
                    Dim oCurrentFile = oEventReference.Event.GetFile(CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).Identifier)
                    If (oCurrentFile IsNot Nothing) Then
                        For Each oFieldInfo In CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).Fields
                            If (Not clRowData.FieldDataEqual(oCurrentFile.GetFieldData(oFieldInfo.FieldID), CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).FieldData(oFieldInfo.FieldID))) Then
                                oCurrentFile.SetField(CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).FieldData(oFieldInfo.FieldID))
                                If (frmParent IsNot Nothing) Then
                                    frmParent.RaiseChanged(frmParent, CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).FieldData(oFieldInfo.FieldID))
                                End If
                            End If
                        Next
                    Else
                        oEventReference.Event.AddFile(New clFile(oDataBlock, CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow)))
                        If (frmParent IsNot Nothing) Then
                            frmParent.RaiseChanged(frmParent, CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).FieldData("7Q000"))
                        End If
                    End If
                Next
                For Each oMasterDetailRow In oMasterDetails.moRows.Deleted
                    Dim oFile = oEventReference.Event.GetFile(CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).Identifier)
                    If (oFile IsNot Nothing) Then
                        oEventReference.Event.RemoveFile(oFile)
                        If Not colDeletedFiles Is Nothing Then colDeletedFiles.Add(oFile)
                        If (frmParent IsNot Nothing) Then
                            frmParent.RaiseChanged(frmParent, CType(oMasterDetailRow, ucMultiRowControl.clMasterDetailRow).FieldData("7Q000"))
                        End If
                    End If
                Next
            End If

            ' Wenn Outlook aktiv ist, direkt die E-Mail mit verknüpfen, damit sofort das Ereignis gefunden werden kann.
            If (clEmailMessage.CurrentOutlookEmail IsNot Nothing) Then
                ' When an e-mail is current, it is saved against the event; the DMS type comes
                ' from the event file named like cstrFilenameEMail, the last match winning.
                Dim strDMSType As String = String.Empty
                If (oEventReference.Event.Files IsNot Nothing) Then
                    For Each oEventFile In oEventReference.Event.Files
                        If (clArchive.cstrFilenameEMail.Equals(oEventFile.File)) Then
                            strDMSType = oEventFile.DMSType
                        End If
                    Next
                End If
                clEmailMessage.SaveCurrentOutlookEmail(oDataBlock, oEventReference.Event.Identifier, False, oEventReference, strDMSType)
            End If
        End If

        ' Auch wenn ok gedrückt wurde, die Anzahl übernehmen (bei neuem Ereignis ist es auch nicht verfügbar!)
        Dim oDataGrid = oDlgFrmREEditEvent.Controls.Find("InboxItems", True).First()
        ' The recipient count is taken from the InboxItems grid whether or not the user pressed
        ' OK.
        If (oDataGrid IsNot Nothing) Then
            Dim oInboxGrid = CType(oDataGrid, ucDataGridView)
            oEventReference.RecipientsCount = oInboxGrid.RowCount
        End If

        Return arrResult
    End Function

    ''' <summary>
    ''' Creates a new reference with an event for oRecipient, starting today, and opens the edit
    ''' dialog; a Nothing recipient, from a cancelled or impossible choice, ends here.
    ''' </summary>
    Private Sub AddAndEditNewItem(oRecipient As clRowIdentifier)
        If oRecipient Is Nothing Then
            Exit Sub
        End If

        Dim oDlgResult As DialogResult

        Dim oEventReference As clEventReference = clEventReference.CreateNewEventReferenceWithEvent(DataBlock, oRecipient)

        oEventReference.Event.DateBegin = Today()

        Dim strDMSType As String = String.Empty

        ' With enDalmeRia on a "H0" record, the user first picks the kind of event; Abbrechen
        ' (10000) stops without adding.
        If (Software = enSoftware.enDalmeRia) AndAlso (oRecipient.TableID = "H0") Then
            Dim colChoices = New String() {mdGlobals._Option("Bericht", 1000), mdGlobals._Option("E-Mail", 2000), mdGlobals._Option("Telefonat", 3000),
                                        mdGlobals._Option("Gründung", 4000), mdGlobals._Option("Beschluss", 5000), mdGlobals._Option("Versammlung", 6000), mdGlobals._Option("Wirtschaftsabschluss", 7000),
                                        mdGlobals._Option("Vollmacht", 8000), mdGlobals._Option("Sonstige", 9000), mdGlobals._Option("Abbrechen", 10000)}
            Dim nAnswer As Integer = mdTools.ShowInfo(Me.ParentForm, mdGlobals._T("Neues Ereignis anlegen"), mdGlobals._T("Welches Ereignis wollen Sie anlegen?"), Nothing, Nothing, colChoices, TaskDialog.TaskDialogIcon.Information)
            ' Choices 4000 to 8000 create a DMS event with a DMS type; 9000 creates a DMS event
            ' without one; any other answer leaves the event type as created and still opens the
            ' dialog.
            Select Case nAnswer
                Case 10000
                    Exit Sub
                Case 1000
                    oEventReference.Event.Event = "Bericht"
                Case 2000
                    oEventReference.Event.Event = "E-Mail"
                Case 3000
                    oEventReference.Event.Event = "Telefonat"
                Case 4000
                    oEventReference.Event.Event = "DMS"
                    strDMSType = "Satzung"
                Case 5000
                    oEventReference.Event.Event = "DMS"
                    strDMSType = "Beschluss"
                Case 6000
                    oEventReference.Event.Event = "DMS"
                    strDMSType = "Protokoll"
                Case 7000
                    oEventReference.Event.Event = "DMS"
                    strDMSType = "Wirtschaftsabschluss"
                Case 8000
                    oEventReference.Event.Event = "DMS"
                    strDMSType = "Vollmacht"
                Case 9000
                    oEventReference.Event.Event = "DMS"
            End Select
        End If


        ' With a DMS type, a new file carrying that type is added, which the dialog then shows
        ' among the unsaved files.
        If (IsNotEmpty(strDMSType)) Then
            oEventReference.Event.AddNewFile.DMSType = strDMSType
        End If
        oDlgResult = ShowItemEditDialog(Me.DataBlock, oEventReference, moItems, Me, mcolDeletedFiles)

        ' Only on OK is the reference inserted at the top of the list and selected; it is stored
        ' in the database later by Save.
        If oDlgResult = DialogResult.OK Then
            moItems.Insert(0, oEventReference)
            gridEvents.Refresh()
            RaiseChanged(Me, oEventReference.TableID)
            SelectRow(oEventReference.Identifier)
        End If

    End Sub

    ''' <summary>
    ''' Asks for a customer first; with none there is no target. Then it returns a holding
    ''' identifier from a product choice, or a contract, reusing mriContract when that fits.
    ''' </summary>
    Private Function AskContractTarget(strTableID As String) As clRowIdentifier
        Dim riTargetPerson As clRowIdentifier = AskPersonTarget("10")
        If riTargetPerson Is Nothing Then Return Nothing

        Select Case strTableID
            Case "80", "10"
                If (mriContract IsNot Nothing) AndAlso (String.IsNullOrEmpty(mriContract.Key)) Then
                    Return mriContract
                Else
                    ' The product list is limited to the customer's products; a chosen product P
                    ' for customer key K gives the identifier (K, P) in table "80".
                    Dim strProduct = frmComboBoxBox.AskProduct(DataBlock, Me, Nothing, "filter,21999," &
                                                                String.Join(",", clArchiveManager.GetProductList(DataBlock, riTargetPerson).ToArray()))
                    If IsNotEmpty(strProduct) Then
                        Return New clRowIdentifier(riTargetPerson.Key, strProduct, "80")
                    Else
                        Return Nothing
                    End If
                End If
            Case "20"
                ' A cached contract with a non-empty key is returned directly; otherwise the user
                ' picks a contract limited to the customer's products and 20610 equal to the
                ' customer key.
                If (mriContract IsNot Nothing) AndAlso (IsNotEmpty(mriContract.Key)) Then
                    Return mriContract
                Else
                    Dim oFrmCmbBox As New frmComboBoxBox(DataBlock)
                    Dim oDlgResult As Boolean = oFrmCmbBox.Ask(_T("Vertrag für Ereignis auswählen"), _T("Vertrag"), "list,20|listall,1|filter,20999," & String.Join(",", clArchiveManager.GetProductList(DataBlock, riTargetPerson).ToArray()) & "+20610," & riTargetPerson.Key, Nothing, , , Me)
                    If Not oDlgResult Then Return Nothing
                    Return oFrmCmbBox.SelectedIdentifier
                End If
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Needs an address from the last Fill; customer and carer levels reuse their cached
    ''' identifiers, other tables always ask.
    ''' </summary>
    Private Function AskPersonTarget(strTargetTable As String) As clRowIdentifier
        If (mriAddress Is Nothing) Then Return Nothing


        Dim oDlg As New frmComboBoxBox(DataBlock)
        Dim strMsg As String = String.Empty
        Select Case strTargetTable
            Case "10"
                If (mriCustomer IsNot Nothing) Then Return mriCustomer
                strMsg = _T("Kunde")
            Case "50"
                If (mriCarer IsNot Nothing) Then Return mriCarer
                strMsg = _T("Mitarbeiter")
            Case "13"
                strMsg = _T("Interessent")
            Case "11"
                strMsg = _T("Weiteren Datensatz")
        End Select

        ' Example: table "10", address key K and owner O give the filter
        ' list,10|filter,106B0,K+10999,O.
        Dim bResult As Boolean = oDlg.Ask(_TF("{0} für Ereignis auswählen", strMsg),
                                          strMsg,
                                          "list," & strTargetTable & "|filter," & strTargetTable & "6B0," & mriAddress.Key & "+" & strTargetTable & "999," & mriAddress.Owner, Nothing, , , Me)
        If (bResult = True) Then Return oDlg.SelectedIdentifier
        Return Nothing
    End Function

    ''' <summary>
    ''' Needs an issuer from the last Fill; a cached product or tariff is returned directly,
    ''' otherwise the user picks one filtered by the issuer.
    ''' </summary>
    Private Function AskIssuerTarget(strTargetTable As String) As clRowIdentifier
        If (mriIssuer Is Nothing) Then Return Nothing


        Dim oDlg As New frmComboBoxBox(DataBlock)
        Select Case strTargetTable
            Case "21"
                If (mriProduct IsNot Nothing) Then Return mriProduct
                If (oDlg.Ask(_T("Produkt für Ereignis auswählen"), "Produkt", "list," & strTargetTable & "|filter," & strTargetTable & "62A," & mriIssuer.Key & "+21724," & mriIssuer.Owner, Nothing, , , Me) = True) Then
                    Return oDlg.SelectedIdentifier
                End If
            Case "29"
                If (mriProductTariff IsNot Nothing) Then Return mriProductTariff
                ' With a product known, tariffs are filtered by its owner; without one, by all
                ' products of the issuer.
                If (mriProduct IsNot Nothing) Then
                    If (oDlg.Ask(_T("Tarif für Ereignis auswählen"), _T("Tarif"), "list," & strTargetTable & "|listall,1|filter,29999," & mriProduct.Owner, Nothing, , , Me) = True) Then
                        Return oDlg.SelectedIdentifier
                    End If
                Else
                    If (oDlg.Ask(_T("Tarif für Ereignis auswählen"), _T("Tarif"), "list," & strTargetTable & "|listall,1|filter,29999," & String.Join(",", clArchiveManager.GetProductList(DataBlock, mriIssuer).ToArray()), Nothing, , , Me) = True) Then
                        Return oDlg.SelectedIdentifier
                    End If
                End If
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the level for a new event and resolves it to a target identifier before opening the
    ''' edit dialog.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btAdd.Click
        Dim nAddLevel As Integer
        ' With one real level plus Abbrechen, the level value is read from the text after the
        ' first "|"; for "x|3000" this gives 3000 and the customer level.
        If (mcolAddOptions.Count = 2) Then
            nAddLevel = MakeInt(mcolAddOptions(0).ToString().Split("|")(1))
        Else
            nAddLevel = mdTools.ShowInfo(Me, _T("Auswahl der Ebene"), _T("Bitte wählen Sie die Ebene, zu der das neue Ereignis erfasst werden soll."), "", Nothing, mcolAddOptions.ToArray(), TaskDialog.TaskDialogIcon.Information)
        End If
        ' Abbrechen and a closed dialog match no case, so nothing is added.
        Select Case nAddLevel
            Case enEventLevel.Address
                AddAndEditNewItem(mriAddress)
            Case enEventLevel.Agent
                AddAndEditNewItem(AskPersonTarget("50"))
            Case enEventLevel.Customer
                AddAndEditNewItem(AskPersonTarget("10"))
            Case enEventLevel.Holding
                AddAndEditNewItem(AskContractTarget("80"))
            Case enEventLevel.Contract
                AddAndEditNewItem(AskContractTarget("20"))
            Case enEventLevel.Mandator
                AddAndEditNewItem(mriMandator)
            Case enEventLevel.Distributor
                AddAndEditNewItem(mriDistributor)
            Case enEventLevel.Issuer
                AddAndEditNewItem(mriIssuer)
            Case enEventLevel.Product
                AddAndEditNewItem(AskIssuerTarget("21"))
            Case enEventLevel.ProductTariff
                AddAndEditNewItem(AskIssuerTarget("29"))
            Case enEventLevel.Event
                AddAndEditNewItem(Me.FillBase)
        End Select
    End Sub

    ''' <summary>
    ''' Removes the selected reference from the view after a rights check and a confirmation;
    ''' database deletes happen in Save.
    ''' </summary>
    Private Sub btDelete_Click(sender As Object, e As EventArgs) Handles btDelete.Click
        Dim oItem As clEventReference = gridEvents.SelectedItem
        If (oItem IsNot Nothing) Then
            If (RightsManager.CheckRightSaveAllow("7L") = False) OrElse (RightsManager.CheckRightDeleteAllow("7L") = False) OrElse
                (RightsManager.CheckRightSaveAllow("7K") = False) OrElse (RightsManager.CheckRightDeleteAllow("7K") = False) OrElse
                (RightsManager.CheckRightSaveAllow("7Q") = False) OrElse (RightsManager.CheckRightDeleteAllow("7Q") = False) Then
                mdTools.ShowHint(_TF("Sie haben nicht die Berichtigung ein Ereignis zu löschen."))
                Exit Sub
            End If

            ' Hier müssen ebenso alle mit Parents geholt werden!
            Dim arrParentRowIDs As IEnumerable(Of clRowIdentifier) = clArchiveManager.GetParentRowIDs(Me.DataBlock, oItem.Identifier)
            If GetEvents(Me.DataBlock, arrParentRowIDs, True).Count > 0 Then
                Dim oRet = ShowInfo(_T("Ereignis Löschen"), _T("Sie sind im Begriff ein Ereignis zu löschen das mit anderen Ereignissen verknüpft ist. Sollen die verknüpften Ereignisse mit gelöscht werden?"),
                              Nothing, Nothing, {_T("Ja, mit Unterereignissen löschen."), _T("Nein, Ereignis und verknüpfte Untereignisse nicht löschen.")})
                ' On 1000 every found event is queued in Deleted, while only the selected item
                ' leaves the bound list.
                If (oRet = 1000) Then
                    moItems.Deleted.AddRange(GetEvents(Me.DataBlock, arrParentRowIDs, True))
                    moItems.Remove(oItem)
                    RaiseChanged(Me, oItem.TableID)
                    Return
                End If
            Else
                ' Wenn es keine Untereiträge gibt, trotzdem noch prüfen, ob die Löschen-Abfrage geschaltet ist!
                If Not (Settings.DBProps.MasterDetailDeleteWithoutQuestion.Value) Then
                    Dim oRet = mdTools.ShowInfo(Me.ParentForm, _T("Ereignis löschen"), _T("Wollen Sie dieses Ereignis wirklich löschen?"),
                                  Nothing, Nothing, {_T("Ja"), _T("Nein")}, TaskDialog.TaskDialogIcon.Warning)
                    If (oRet = 1000) Then
                        moItems.Remove(oItem)
                        RaiseChanged(Me, oItem.TableID)
                        Return
                    End If
                Else
                    moItems.Remove(oItem)
                    RaiseChanged(Me, oItem.TableID)
                    Return
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the export query form for the current record; any exception is shown to the user
    ''' instead of escaping the handler.
    ''' </summary>
    Private Sub btExport_Click(sender As Object, e As EventArgs) Handles btExport.Click
        Try
            Dim oExportQueryForm = Use(New frmCustomFormDialog(DataBlock, "Zusatzfunktionen_EreignisExport", _T("Ereignisse exportieren"), ""))
            oExportQueryForm.ShowAndFill(Me.FillBase, True)
        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an edit column and an open-files column after the standard columns.
    ''' </summary>
    Private Sub gridEvents_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles gridEvents.AddIndividualColumns
        If Not bBefore Then
            gridEvents.AddColumn(mdGlobals._T("Ereignis bearbeiten"), "EditData", Nothing,
                                  Sub(oRow As DataGridViewRow)
                                      If ShowItemEditDialog(Me.DataBlock, oRow.DataBoundItem, moItems, Me, mcolDeletedFiles) = DialogResult.OK Then
                                          gridEvents.Refresh()
                                      End If
                                  End Sub, "edit,16", "", 1, "")
            Dim oOpenFilesColum = CType(gridEvents.AddColumn(mdGlobals._T("Dateien öffnen"), "ViewData", Nothing,
                                                        Sub(oRow As DataGridViewRow)
                                                            Dim oEventReference = CType(oRow.DataBoundItem, clEventReference)
                                                            If (oEventReference.Row.Status <> clRowData.enRowStatus.enPreparedForAdding) AndAlso
                                                               oEventReference.Event IsNot Nothing Then
                                                                ' With more than five files, 1000 opens all and 2000
                                                                ' opens the first five by Key among files that have
                                                                ' a path and are not obsolete.
                                                                If (oEventReference.Event.FileCount > 0) AndAlso (oEventReference.Event.FileWithFilesCount > 5) Then
                                                                    Dim oRet = ShowInfo(_T("Mehrere Dokumente verknüpft"), _T("Zu diesem Ereignis sind mehr als 5 Dokumente verknüpft. Sollen alle Dokumente oder nur die ersten 5 geöffnet werden?"), Nothing, Nothing, {_T("Ja Alle"), _T("Nur die ersten 5 Dokumente"), _T("Abbruch")})
                                                                    If (oRet = 1000) Then
                                                                        oEventReference.Event.OpenFiles(True)
                                                                    ElseIf (oRet = 2000) Then
                                                                        oEventReference.Event.Files.Where(Function(oFile) IsNotEmpty(oFile.File) AndAlso (oFile.Obsolete = False)).OrderBy(Function(oFile) oFile.Key).Take(5).ToList().ForEach(Sub(oFile) oFile.OpenFile())
                                                                    End If
                                                                ElseIf (oEventReference.Event.FileCount > 0) Then
                                                                    oEventReference.Event.OpenFiles(True)
                                                                End If
                                                            End If
                                                        End Sub, "vorwaerts,16", "", 2, ""), ucDataGridView.clButtonColumn)
            ' The open button is enabled only when the event has at least one file with a path
            ' that is not obsolete.
            oOpenFilesColum.Enabled = Function(oRow As DataGridViewRow)
                                          If (CType(oRow.DataBoundItem, clEventReference).Event Is Nothing) Then Return False
                                          Return CType(oRow.DataBoundItem, clEventReference).Event.Files.Where(Function(oFile) IsNotEmpty(oFile.File) AndAlso (oFile.Obsolete = False)).Count > 0
                                      End Function
        End If
    End Sub

    ''' <summary>
    ''' Keeps the grid's SelectedIdentifier in step with the bound item, so Fill can restore it
    ''' later.
    ''' </summary>
    Private Sub gridEvents_SelectionChanged(sender As Object, e As EventArgs) Handles gridEvents.SelectionChanged
        gridEvents.SelectedIdentifier = If(gridEvents.SelectedItem IsNot Nothing, CType(gridEvents.SelectedItem, clEventReference).Identifier, Nothing)
        UpdateCanReEditDocumentButton()
    End Sub

    ''' <summary>
    ''' Enables re-editing only for one file on a real file system that has a sibling file with
    ''' .editable appended, e.g. a.doc needs a.doc.editable.
    ''' </summary>
    Private Sub UpdateCanReEditDocumentButton()
        If Not Settings.DBProps.ArchiveKeepAdditionalEditableDocument.Value Then Exit Sub
        Dim bCanEdit = False
        Dim oEventReference As clEventReference = gridEvents.SelectedItem
        If oEventReference IsNot Nothing Then
            ' With no event, the comparison yields Nothing, which If treats as False.
            If oEventReference.Event?.FileCount = 1 Then
                Dim strFile As String = FixPath(oEventReference.Event?.Files(0).File)
                If clArchiveStorage.GetStorageSpec(strFile).StorageProvider.IsRealFilesystem Then
                    bCanEdit = IO.File.Exists(strFile & ".editable")
                End If
            End If
        End If
        btReEditDocument.Enabled = bCanEdit
    End Sub

    ''' <summary>
    ''' Opens the .editable copy in print preview, then refills because editing may add to the list.
    ''' </summary>
    Private Sub btReEditDocument_Click(sender As Object, e As EventArgs) Handles btReEditDocument.Click
        frmPrintPreview.ShowInitWithExistingDocument(FixPath(FixPath(CType(gridEvents.SelectedRows(0).DataBoundItem, clEventReference).Event?.Files(0).File)) & ".editable")
        Fill(clDataBlock.enFillMode.enFillAll, Me.FillBase)
    End Sub

    ''' <summary>
    ''' Reacts to list-changed notifications, for which the form registered during initialization.
    ''' </summary>
    Public Sub Notify(strEvent As String, strSubEvent As String, arrArgument() As Object) Implements INotificationListener.Notify
        ' Runs only for a created, visible form with a record; BeginInvoke moves the work to the
        ' UI thread and Visible is checked again there.
        If Me.IsHandleCreated AndAlso Me.Visible AndAlso Me.FillBase IsNot Nothing Then
            Me.BeginInvoke(
                Sub()
                    If Me.Visible AndAlso (strEvent = clEvent_New.cstrListChanged AndAlso strSubEvent = "NewItem") AndAlso
                        (Not IsDebugFlagTrue("DISABLE_95208_EVENT_LIST_REFRESH_ON_PRINT") AndAlso
                         IsAnyOf(CType(arrArgument(0), clArchiveManager).Target.TableID, "10",
                            "80", "20", "50", "H0")
                        ) Then
                        ' Only lists are refilled, for new items whose target table is 10, 80, 20,
                        ' 50 or H0.
                        Fill(clDataBlock.enFillMode.enFillLists, FillBase)
                    End If
                End Sub)

        End If
    End Sub
End Class
